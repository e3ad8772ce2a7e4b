' Stand-in for Microsoft Word as reached through Microsoft.Office.Interop.Word. It opens documents by remembering
' their path and releases them on Close and Quit. It has no Word inside: it converts, exports, saves as and prints
' nothing, and those calls throw, so the callers take their error paths instead of polling for a PDF that never comes.

Namespace Microsoft.Office.Interop.Word

    Public Enum WdSaveOptions
        wdDoNotSaveChanges = 0
    End Enum

    Public Enum WdSaveFormat
        wdFormatDocument = 0
    End Enum

    Public Enum WdPaperSize
        wdPaperA4 = 7
    End Enum

    Public Enum WdOrientation
        wdOrientPortrait = 0
    End Enum

    Public Enum WdExportFormat
        wdExportFormatPDF = 17
    End Enum

    ''' <summary>
    ''' A Word instance: its open documents and the printer it would print to.
    ''' </summary>
    Public Class Application
        Private ReadOnly moDocuments As New Documents()

        Public ReadOnly Property Documents As Documents
            Get
                Return moDocuments
            End Get
        End Property

        ''' <summary>
        ''' The printer name is kept; there is no printer behind it.
        ''' </summary>
        Public Property ActivePrinter As String = ""

        ''' <summary>
        ''' Always throws: the stand-in has no printer, so no PDF is printed.
        ''' </summary>
        Public Sub PrintOut(Optional ByVal Background As Object = Nothing)
            Throw New NotSupportedException("Word stand-in: no printer, nothing printed to '" & ActivePrinter & "'.")
        End Sub

        ''' <summary>
        ''' Closes every document still open, without saving.
        ''' </summary>
        Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OriginalFormat As Object = Nothing, Optional ByVal RouteDocument As Object = Nothing)
            moDocuments.CloseAll()
        End Sub
    End Class

    ''' <summary>
    ''' The open documents of one Word instance.
    ''' </summary>
    Public Class Documents
        Private ReadOnly mlOpen As New List(Of Document)

        ''' <summary>
        ''' Opens sFileName: the document remembers its path. A missing file throws, as in Word.
        ''' </summary>
        Public Function Open(ByVal FileName As String, Optional ByVal ConfirmConversions As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing) As Document
            If IO.File.Exists(FileName) = False Then
                Throw New IO.FileNotFoundException("Word stand-in: the file does not exist.", FileName)
            End If
            Dim oDoc As New Document(Me, FileName)
            mlOpen.Add(oDoc)
            Return oDoc
        End Function

        ''' <summary>
        ''' A new empty document, with no path yet.
        ''' </summary>
        Public Function Add() As Document
            Dim oDoc As New Document(Me, "")
            mlOpen.Add(oDoc)
            Return oDoc
        End Function

        Friend Sub Forget(ByVal oDoc As Document)
            mlOpen.Remove(oDoc)
        End Sub

        Friend Sub CloseAll()
            For Each oDoc As Document In mlOpen.ToArray()
                oDoc.Close()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' An open document: its path and page setup. It holds no content.
    ''' </summary>
    Public Class Document
        Private ReadOnly moDocuments As Documents
        Private msPath As String
        Private ReadOnly moPageSetup As New PageSetup()

        Friend Sub New(ByVal oDocuments As Documents, ByVal sPath As String)
            moDocuments = oDocuments
            msPath = sPath
        End Sub

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return moPageSetup
            End Get
        End Property

        ''' <summary>
        ''' Writes nothing: the stand-in holds no content, so the file on disk stays as it was.
        ''' </summary>
        Public Sub Save()
        End Sub

        ''' <summary>
        ''' Always throws: the stand-in cannot write a Word file.
        ''' </summary>
        Public Sub SaveAs(ByVal FileName As String, ByVal FileFormat As WdSaveFormat)
            Throw New NotSupportedException("Word stand-in: cannot write '" & FileName & "'.")
        End Sub

        ''' <summary>
        ''' Always throws: the stand-in converts nothing, so no PDF is written.
        ''' </summary>
        Public Sub ExportAsFixedFormat(ByVal OutputFileName As String, ByVal ExportFormat As WdExportFormat)
            Throw New NotSupportedException("Word stand-in: '" & msPath & "' is not converted to '" & OutputFileName & "'.")
        End Sub

        ''' <summary>
        ''' Releases the document: it forgets its path and leaves its Word instance.
        ''' </summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OriginalFormat As Object = Nothing, Optional ByVal RouteDocument As Object = Nothing)
            msPath = ""
            moDocuments.Forget(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Paper size and orientation, kept as set.
    ''' </summary>
    Public Class PageSetup
        Public Property PaperSize As WdPaperSize
        Public Property Orientation As WdOrientation
    End Class

End Namespace
