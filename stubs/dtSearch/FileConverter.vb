' Replacement of the dtSearch Engine's FileConverter (namespace dtSearch.Engine, assembly dtSearch), written from
' its callers (MsgReader.SetHTMLBody and the KHDTSearch wrapper). It converts an RTF file to HTML through RtfPipe,
' a plain-text file to HTML, and passes an HTML file through; the result goes to OutputString.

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
        ''' Converts InputFile to HTML. A file that starts with {\rtf is RTF, a .htm or .html file is taken as it is, and
        ''' anything else is plain text. A missing or unreadable input gives "".
        ''' </summary>
        Public Sub Execute()
            Dim sHtml As String
            msOutputString = ""
            Try
                Dim sText As String = System.IO.File.ReadAllText(msInputFile)
                Dim sExt As String = System.IO.Path.GetExtension(msInputFile).ToLowerInvariant()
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
    End Class

End Namespace
