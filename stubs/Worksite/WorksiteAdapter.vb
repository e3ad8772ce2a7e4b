' Stand-in for VelvatixEvlavelIntegration.WorksiteAdapter, the maker's adapter to an iManage Worksite server,
' together with the server itself. The "server" is a folder on this machine, a database is a folder below it,
' and the documents of client C and matter M are the files in <server>\<database>\<C>\<M>\. Each document may
' have a plain key=value file "<document>.meta" beside it (keys: description, class, type, from, to, cc, sent).
' A document's Id is its path below the server folder: <database>/<C>/<M>/<file name>. The file is its only,
' and so its latest, version. Written from TalveLor's calls (IManageHandler.vb, SetImanage.xaml.vb).
Imports System.Globalization
Imports System.IO
Imports VelvatixEvlavelIntegration.Domain

''' <summary>
''' Connects to a document store folder, lists a matter's documents and copies a document out.
''' </summary>
Public Class WorksiteAdapter
    Private msServer As String

    ''' <summary>
    ''' The most documents a search returns.
    ''' </summary>
    Public Property MaxRowsForSearch As Integer = 500

    ''' <summary>
    ''' The most rows a listing other than a search returns (none of the calls here lists any).
    ''' </summary>
    Public Property MaxRowsNonSearch As Integer = 500

    ''' <summary>
    ''' Connects to the server, i.e. the store folder sServer. Throws when the folder does not exist.
    ''' </summary>
    Public Sub Connect(ByVal sServer As String)
        If Directory.Exists(sServer) = False Then
            Throw New DirectoryNotFoundException("Worksite server not found: " & sServer)
        End If
        msServer = Path.GetFullPath(sServer).TrimEnd("\"c, "/"c)
    End Sub

    ''' <summary>
    ''' Ends the connection.
    ''' </summary>
    Public Sub Disconnect()
        msServer = Nothing
    End Sub

    ''' <summary>
    ''' Returns the documents of a client and matter in a database, sorted by file name. An unknown database
    ''' throws; a client or matter without documents gives an empty list.
    ''' </summary>
    Public Function SearchDocumentsByClientAndMatter(ByVal oInput As SearchDocumentsByClientAndMatterInput) As Documents
        Dim sDatabase As String = Path.Combine(msServer, oInput.Database)
        Dim sMatter As String
        Dim oDocs As New Documents
        Dim aFiles As String()
        If String.IsNullOrEmpty(oInput.Database) OrElse Directory.Exists(sDatabase) = False Then
            Throw New DirectoryNotFoundException("Worksite database not found: " & oInput.Database)
        End If
        sMatter = Path.Combine(sDatabase, oInput.ClientId, oInput.MatterId)
        If Directory.Exists(sMatter) = False Then Return oDocs
        aFiles = Directory.GetFiles(sMatter)
        Array.Sort(aFiles, StringComparer.Ordinal)
        For Each sFile As String In aFiles
            If sFile.EndsWith(".meta", StringComparison.OrdinalIgnoreCase) Then Continue For
            If oDocs.Count >= MaxRowsForSearch Then Exit For
            oDocs.Add(ReadDocument(sFile, oInput.Database & "/" & oInput.ClientId & "/" & oInput.MatterId & "/" & Path.GetFileName(sFile)))
        Next
        Return oDocs
    End Function

    ''' <summary>
    ''' Copies the latest version of a document into the folder oInput.Path and returns the copy's path.
    ''' Throws when the Id names no document, or when the folder already holds a file of that name.
    ''' </summary>
    Public Function GetCopy(ByVal oInput As GetCopyInput) As GetCopyOutput
        Dim sFile As String = Path.GetFullPath(Path.Combine(msServer, oInput.DocumentId))
        Dim sTarget As String
        If sFile.StartsWith(msServer & Path.DirectorySeparatorChar) = False OrElse File.Exists(sFile) = False _
           OrElse sFile.EndsWith(".meta", StringComparison.OrdinalIgnoreCase) Then
            Throw New FileNotFoundException("Worksite document not found: " & oInput.DocumentId)
        End If
        sTarget = Path.Combine(oInput.Path, Path.GetFileName(sFile))
        File.Copy(sFile, sTarget)
        Return New GetCopyOutput With {.FilePath = sTarget}
    End Function

    ''' <summary>
    ''' Builds a Document from a file and its .meta file. Without metadata the description is the file name
    ''' and the type the file's extension in capitals.
    ''' </summary>
    Private Function ReadDocument(ByVal sFile As String, ByVal sId As String) As Document
        Dim oMeta As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim oDoc As New Document
        Dim nPos As Integer
        If File.Exists(sFile & ".meta") Then
            For Each sLine As String In File.ReadAllLines(sFile & ".meta")
                nPos = sLine.IndexOf("="c)
                If nPos > 0 Then oMeta(sLine.Substring(0, nPos).Trim) = sLine.Substring(nPos + 1).Trim
            Next
        End If
        oDoc.Id = sId
        oDoc.FileModifyDate = File.GetLastWriteTime(sFile)
        oDoc.Description = MetaValue(oMeta, "description", Path.GetFileNameWithoutExtension(sFile))
        oDoc.TypeId = MetaValue(oMeta, "type", Path.GetExtension(sFile).TrimStart("."c).ToUpperInvariant)
        oDoc.ClassId = MetaValue(oMeta, "class", "")
        oDoc.Custom13 = MetaValue(oMeta, "from", "")
        oDoc.Custom14 = MetaValue(oMeta, "to", "")
        oDoc.Custom15 = MetaValue(oMeta, "cc", "")
        If oMeta.ContainsKey("sent") Then
            oDoc.Custom21 = DateTime.Parse(oMeta("sent"), CultureInfo.InvariantCulture)
        End If
        Return oDoc
    End Function

    Private Function MetaValue(ByVal oMeta As Dictionary(Of String, String), ByVal sKey As String, ByVal sDefault As String) As String
        If oMeta.ContainsKey(sKey) Then Return oMeta(sKey)
        Return sDefault
    End Function
End Class
