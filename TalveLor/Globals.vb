Imports System.IO

''' <summary>
''' Shared helpers for temp folders, the process search path and file names.
''' </summary>
Public Class Globals

    Private Shared msEvlavelTempFolderPath As String
    Public Shared ReadOnly Property EvlavelTempFolderPath() As String
        ' Creates or locates the folder; "<application data>\Evlavel\DocMgr\Temp"
        ' Important to do all work in a GUID subfolder of this as otherwise may interfere with other instances
        ' Because, for instance, the temp files are stored by their original names, not by a guid
        Get

            Dim bExists As Boolean
            Dim sTempPath As String = ""

            ' Only a successful result is cached. A failure returns "" and the next call tries
            ' again.
            If String.IsNullOrEmpty(msEvlavelTempFolderPath) = False Then Return msEvlavelTempFolderPath
            'First get the application data folder
            Try
                sTempPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Catch ex As Exception
            End Try
            'This throws an argument exception if the Environment.Var TEMP
            'is not set for the user (this is the variable that will be used
            'and it will normally be set to the user
            If sTempPath = "" Then
                'First, if UserAppData failed, try temp
                Try
                    ' This is used when the application data folder cannot be found.
                    sTempPath = System.IO.Path.GetTempPath
                Catch ex As Exception
                End Try
            End If

            'Was the call successful
            bExists = False
            If sTempPath = "" Then
                Return ""
            End If

            'Remove trailing \ is there is one
            Try
                If Right(sTempPath, 1) = "\" Then
                    ' Dropping the trailing backslash stops the "\Evlavel" appended below from
                    ' doubling the separator.
                    sTempPath = sTempPath.Substring(0, sTempPath.Length - 1)
                End If
            Catch ex As Exception
            End Try

            Try
                bExists = System.IO.Directory.Exists(sTempPath)
            Catch ex As Exception
            End Try
            ' The base folder must already exist. Each level below is then created in turn, and
            ' any failure returns "".
            If bExists = False Then Return ""
            'Now add the evlavel bit
            sTempPath = sTempPath & "\Evlavel"
            Try
                If Not System.IO.Directory.Exists(sTempPath) Then System.IO.Directory.CreateDirectory(sTempPath)
            Catch ex As Exception
                Return ""
            End Try
            'Re-set these folders
            sTempPath = sTempPath & "\DocMgr"
            Try
                If Not System.IO.Directory.Exists(sTempPath) Then System.IO.Directory.CreateDirectory(sTempPath)
            Catch ex As Exception
                Return ""
            End Try
            sTempPath = sTempPath & "\Temp"
            Try
                If Not System.IO.Directory.Exists(sTempPath) Then System.IO.Directory.CreateDirectory(sTempPath)
            Catch ex As Exception
                Return ""
            End Try

            msEvlavelTempFolderPath = sTempPath
            Return sTempPath
        End Get
    End Property

    Public Shared Function CreateATempFolder(ByVal bClear As Boolean) As String
        ' Creates a temp folder and returns the path; it is a guid in:
        ' "<application data>\Evlavel\DocMgr\Temp"
        ' If requested, "<application data>\Evlavel\DocMgr\Temp" is first emptied of all other subfolders

        Dim sTempPath As String = "", sUniqueFolder As String = ""
        sTempPath = EvlavelTempFolderPath
        If sTempPath = "" Then Return ""

        'First clear out the outer temp folder if requested
        'NB now we are always clearing it manually when running the docmgr from the context menu
        'This is because we clear the temp directory when the dll is detached, so if there are two versions of the docmgr, running simultaneously,
        'the one started latter may clear the other's folder.
        If bClear = True Then
            Try
                ' Deletion is recursive. One failure, such as a locked file in another instance's
                ' folder, abandons the remaining folders silently.
                For Each sDir As String In System.IO.Directory.GetDirectories(sTempPath)
                    System.IO.Directory.Delete(sDir, True)
                Next
            Catch ex As Exception

            End Try
        End If

        'Create a unique sub-folder
        sUniqueFolder = sTempPath & "\" & Guid.NewGuid.ToString.Replace("-", "")
        ' A Guid without dashes gives a 32-character name that is unique per call. Returns "" if
        ' the folder cannot be created.
        Try
            System.IO.Directory.CreateDirectory(sUniqueFolder)
        Catch ex As Exception
            Return ""
        End Try

        Return sUniqueFolder

    End Function

    ''' <summary>
    ''' Puts sPath first on this process's PATH, moving it there if it is already present. Later
    ''' lookups and child processes then search it first. Machine and user PATH are untouched. For
    ''' example, PATH "C:\A;C:\B" with sPath "C:\B" becomes "C:\B;C:\A;". An empty sPath changes
    ''' nothing.
    ''' </summary>
    Friend Shared Sub AddPathToEnvPath(ByVal sPath As String)
        Dim sCurrPath As String, sNewPath As String = ""
        Dim sAfter As String = "", sBefore As String = ""
        Dim nInd As Integer, nPos As Integer

        Try
            If sPath = "" Then Exit Sub
            'Get current path
            sCurrPath = System.Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Process)
            'Was this the last component of the path
            sCurrPath = sCurrPath & ";"
            ' Matching is case-insensitive and includes the following semicolon, so "C:\B;" is
            ' found wherever it sits.
            nInd = sCurrPath.ToLower.IndexOf((sPath & ";").ToLower)
            If nInd > -1 Then
                'The path is already there; take out the existing entry
                nPos = sCurrPath.IndexOf(";", nInd)
                sBefore = sCurrPath.Substring(0, nInd)
                Try
                    ' This is the text after the removed entry, so it is not listed twice.
                    sAfter = sCurrPath.Substring(nPos + 1)
                Catch ex As Exception

                End Try
            Else
                'The path is not there yet
                sBefore = sCurrPath
                sAfter = ""
            End If
            sNewPath = sPath & ";" & sBefore & sAfter
            ' All errors are swallowed, leaving PATH as it was.
            System.Environment.SetEnvironmentVariable("PATH", sNewPath, EnvironmentVariableTarget.Process)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Replaces every character outside letters, digits and , _ $ £ # ( ) - + ! ; ~ with an
    ''' underscore, one for one, so length is preserved. For example, "a/b c.pdf" gives "a_b_c_pdf",
    ''' and the dot is lost too. Nothing or "" gives "novalue".
    ''' </summary>
    Public Shared Function MakeFilePathSafe(ByVal sOriginal As String) As String
        ' A file path is unsafe if it contains any of the following characters. 
        ' Most of these will never crop up by accident, and a path without these 
        ' characters could still be safe with particular user defaults.
        '\ / : * ? " ‘ << >> | + = , ; [ ] 

        'The characters that are safe are. 
        'A-Z 
        'a-z 
        '0-9 
        '_ (underscore) 
        '$ (dollar) 
        '£ (pound) 
        '# (hash) 
        '( (open bracket) 
        ' ) (close bracket) 
        '- (minus) 
        '+ (plus) 
        '! (bang) 
        '; (semi-colon) 
        '~ (tilde) 

        'Note

        'Non-English characters  
        'This article covers only the 26 letter standard English keyboard. Any non-English variations are not be covered due to the large variation of international keyboards. 
        'Extended ASCII (character values 128-255)  
        'Whilst these characters may work on your own file system, chances are it will cause migration problems. Avoid! 
        'Unicode  
        'Despite this being a multi-platform language release, Unicode is not well supported on all platforms. In particular MacOS, although in this case it is the generically the file system which has problems with conversion of Unicode file-names. Avoid! 

        Dim sTemp As String = "", sPosChar As String
        Dim i As Integer
        If String.IsNullOrEmpty(sOriginal) Then sOriginal = "novalue"
        For i = 0 To sOriginal.Length - 1
            sPosChar = sOriginal.Substring(i, 1)
            'letters
            Select Case True
                'a to z
                Case sPosChar >= "a" And sPosChar <= "z"
                    sTemp = sTemp & sPosChar
                    'A to Z
                Case sPosChar >= "A" And sPosChar <= "Z"
                    sTemp = sTemp & sPosChar
                    'numbers 0 to 9
                Case sPosChar >= "0" And sPosChar <= "9"
                    sTemp = sTemp & sPosChar
                    'safe
                Case sPosChar = "," _
                    Or sPosChar = "_" _
                    Or sPosChar = "$" _
                    Or sPosChar = "£" _
                    Or sPosChar = "#" _
                    Or sPosChar = "(" _
                    Or sPosChar = ")" _
                    Or sPosChar = "-" _
                    Or sPosChar = "+" _
                    Or sPosChar = "!" _
                    Or sPosChar = ";" _
                    Or sPosChar = "~"
                    sTemp = sTemp & sPosChar
                    'anything else becomes an underscore
                Case Else
                    sTemp = sTemp & "_"
            End Select
        Next
        Return sTemp
    End Function

    Public Shared ClosingDown As Boolean = False

End Class
