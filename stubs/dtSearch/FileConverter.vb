' Replacement of the dtSearch Engine's FileConverter (namespace dtSearch.Engine, assembly dtSearch), written from
' its callers (MsgReader.SetHTMLBody and the KHDTSearch wrapper). It converts an RTF file to HTML through RtfPipe,
' a plain-text file to HTML, and passes an HTML file through; Word .docx and Excel .xlsx/.xls (through NPOI) and
' PowerPoint .pptx (the text of its slides) go to HTML as their text. The result goes to OutputString.

Namespace Engine

    ''' <summary>
    ''' Output formats; only HTML is produced, with dtSearch's number for it.
    ''' </summary>
    Public Enum OutputFormats
        itHTML = 226
    End Enum

    Public Class FileConverter
        Private msInputFile As String = ""
        Private msOutputString As String = ""
        Private mbOutputToString As Boolean
        Private mnOutputFormat As OutputFormats = OutputFormats.itHTML

        Public Property InputFile() As String
            Get
                Return msInputFile
            End Get
            Set(ByVal sNew As String)
                msInputFile = sNew
            End Set
        End Property

        Public Property OutputFormat() As OutputFormats
            Get
                Return mnOutputFormat
            End Get
            Set(ByVal nNew As OutputFormats)
                mnOutputFormat = nNew
            End Set
        End Property

        Public Property OutputToString() As Boolean
            Get
                Return mbOutputToString
            End Get
            Set(ByVal bNew As Boolean)
                mbOutputToString = bNew
            End Set
        End Property

        ''' <summary>
        ''' The HTML of the last Execute with OutputToString True; "" when it failed.
        ''' </summary>
        Public ReadOnly Property OutputString() As String
            Get
                Return msOutputString
            End Get
        End Property

        ''' <summary>
        ''' Converts InputFile to HTML. A file that starts with {\rtf is RTF, a .htm or .html file is taken as it is, a
        ''' .docx, .xlsx, .xls or .pptx file gives its text, and anything else is plain text. A missing or unreadable
        ''' input gives "".
        ''' </summary>
        Public Sub Execute()
            Dim sHtml As String
            msOutputString = ""
            Try
                Dim sExt As String = System.IO.Path.GetExtension(msInputFile).ToLowerInvariant()
                Dim sText As String = ReadText(sExt)
                If sText.TrimStart().StartsWith("{\rtf", StringComparison.OrdinalIgnoreCase) Then
                    sHtml = RtfPipe.Rtf.ToHtml(New RtfPipe.RtfSource(New System.IO.StringReader(sText)), New RtfPipe.RtfHtmlSettings().WithFullDocument())
                ElseIf sExt = ".htm" OrElse sExt = ".html" Then
                    sHtml = sText
                Else
                    sHtml = "<html><body><p>" & Replace(System.Net.WebUtility.HtmlEncode(Replace(sText, vbCrLf, vbLf)), vbLf, "<br>" & vbCrLf) & "</p></body></html>"
                End If

                If mbOutputToString Then msOutputString = sHtml
            Catch ex As Exception
                msOutputString = ""
            End Try
        End Sub

        ''' <summary>
        ''' The text of InputFile: an Office document's text by its extension, any other file as it is.
        ''' </summary>
        Private Function ReadText(sExt As String) As String
            Using oStream As New System.IO.FileStream(msInputFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Select Case sExt
                    Case ".docx"
                        Return New NPOI.XWPF.Extractor.XWPFWordExtractor(New NPOI.XWPF.UserModel.XWPFDocument(oStream)).Text
                    Case ".xlsx"
                        Return New NPOI.XSSF.Extractor.XSSFExcelExtractor(New NPOI.XSSF.UserModel.XSSFWorkbook(oStream)).Text
                    Case ".xls"
                        Return New NPOI.HSSF.Extractor.ExcelExtractor(New NPOI.HSSF.UserModel.HSSFWorkbook(oStream)).Text
                    Case ".pptx"
                        ' The slides in their number order, a line for each paragraph (a:p) of its text runs (a:t).
                        Dim oDrawing As System.Xml.Linq.XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/main"
                        Dim oText As New System.Text.StringBuilder()
                        Using oZip As New System.IO.Compression.ZipArchive(oStream)
                            For Each oSlide In oZip.Entries.Where(Function(o) o.FullName Like "ppt/slides/slide*.xml").OrderBy(Function(o) Val(Mid(o.Name, 6)))
                                Using oXml As System.IO.Stream = oSlide.Open()
                                    For Each oPara In System.Xml.Linq.XDocument.Load(oXml).Descendants(oDrawing + "p")
                                        oText.AppendLine(String.Concat(oPara.Descendants(oDrawing + "t").Select(Function(o) o.Value)))
                                    Next
                                End Using
                            Next
                        End Using
                        Return oText.ToString()
                End Select
                Using oReader As New System.IO.StreamReader(oStream)
                    Return oReader.ReadToEnd()
                End Using
            End Using
        End Function
    End Class

End Namespace
