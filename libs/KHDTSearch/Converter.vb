Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' Turns a document into HTML for the preview and the brief mirrors, through dtSearch's FileConverter. It reads
''' RTF (whatever the file's extension), HTML (.htm, .html), Word .docx, Excel .xlsx and .xls, PowerPoint .pptx and
''' plain text; any other format, a missing file, a file over MaxSize or a conversion over TimeoutSeconds is
''' reported in ErrorCount and Errors instead.
''' </summary>
Public Class Converter

    ''' <summary>Output formats, with dtSearch's numbers.</summary>
    Public Enum OutputFormats
        Html = 226
    End Enum

    ''' <summary>Error numbers that start each line of Errors. 13 means the file could not be read at all.</summary>
    Private Const ERR_CANNOT_READ As Integer = 13
    Private Const ERR_TOO_LARGE As Integer = 20
    Private Const ERR_TIMEOUT As Integer = 21

    Public Property InputFile As String = ""
    Public Property OutputFormat As OutputFormats = OutputFormats.Html
    ''' <summary>True: the HTML goes to OutputString; False: it is written to OutputFile.</summary>
    Public Property OutputToString As Boolean
    Public Property OutputFile As String = ""
    ''' <summary>Hit marking for dtSearch: the markup around each hit listed in Hits. With no Hits nothing is marked.</summary>
    Public Property BeforeHit As String = ""
    Public Property AfterHit As String = ""
    Public Property Hits As String = ""
    Public Property InputFields As String = ""
    Public Property AlphabetLocation As String = ""
    ''' <summary>The longest a conversion may take, in seconds; 0 for no limit.</summary>
    Public Property TimeoutSeconds As Integer
    ''' <summary>The largest input file converted, in bytes; 0 for no limit.</summary>
    Public Property MaxSize As Integer

    Private msOutputString As String = ""
    Private mnErrorCount As Integer
    Private msErrors As String = ""

    ''' <summary>The HTML of the last Execute with OutputToString True; "" when it failed.</summary>
    Public ReadOnly Property OutputString As String
        Get
            Return msOutputString
        End Get
    End Property

    Public ReadOnly Property ErrorCount As Integer
        Get
            Return mnErrorCount
        End Get
    End Property

    ''' <summary>
    ''' One line per error of the last Execute: its number, a space and its text. The size and time texts name no
    ''' numbers, so that a caller can look for the error number alone (IndexOf("13 ")).
    ''' </summary>
    Public ReadOnly Property Errors As String
        Get
            Return msErrors
        End Get
    End Property

    ''' <summary>
    ''' Converts InputFile to HTML, into OutputString or OutputFile. On an error nothing is written and the
    ''' error is counted in ErrorCount and described in Errors.
    ''' </summary>
    Public Sub Execute()
        Dim abContent As Byte()
        Dim sHtml As String

        msOutputString = ""
        mnErrorCount = 0
        msErrors = ""

        Try
            abContent = File.ReadAllBytes(InputFile)
        Catch ex As Exception
            AddError(ERR_CANNOT_READ, "The input file cannot be opened: " & ex.Message)
            Return
        End Try

        If MaxSize > 0 AndAlso abContent.Length > MaxSize Then
            AddError(ERR_TOO_LARGE, "The input file is larger than MaxSize")
            Return
        End If

        If Not IsReadable(abContent) Then
            AddError(ERR_CANNOT_READ, "The input file's format cannot be converted")
            Return
        End If

        Dim oConverter As New dtSearch.Engine.FileConverter()
        oConverter.InputFile = InputFile
        oConverter.OutputFormat = CType(OutputFormat, dtSearch.Engine.OutputFormats)
        oConverter.OutputToString = True

        ' A conversion that runs past the time limit is left to finish on its own, and its result is dropped.
        Dim oThread As New Thread(AddressOf oConverter.Execute)
        oThread.IsBackground = True
        oThread.Start()
        If Not oThread.Join(If(TimeoutSeconds > 0, TimeoutSeconds * 1000, Timeout.Infinite)) Then
            AddError(ERR_TIMEOUT, "The conversion took longer than TimeoutSeconds")
            Return
        End If

        sHtml = oConverter.OutputString
        If sHtml = "" Then
            AddError(ERR_CANNOT_READ, "The input file could not be converted")
            Return
        End If

        If OutputToString Then
            msOutputString = sHtml
        Else
            Try
                File.WriteAllText(OutputFile, sHtml, Encoding.UTF8)
            Catch ex As Exception
                AddError(ERR_CANNOT_READ, "The output file cannot be written: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' True for the formats the converter reads: HTML, .docx, .xlsx, .xls and .pptx by their extension, RTF, and
    ''' text, which is any file with no NUL byte or one that starts with a UTF-16 byte order mark. Other binary or
    ''' zipped files, such as a Word .doc or a PowerPoint .ppt, hold NUL bytes.
    ''' </summary>
    Private Function IsReadable(abContent As Byte()) As Boolean
        Dim sExt As String = Path.GetExtension(InputFile).ToLowerInvariant()

        If {".htm", ".html", ".docx", ".xlsx", ".xls", ".pptx"}.Contains(sExt) Then Return True
        If abContent.Length >= 2 AndAlso ((abContent(0) = &HFF AndAlso abContent(1) = &HFE) OrElse (abContent(0) = &HFE AndAlso abContent(1) = &HFF)) Then Return True
        ' RTF is 7-bit text, so it passes here too.
        Return Array.IndexOf(abContent, CByte(0)) < 0
    End Function

    Private Sub AddError(nError As Integer, sText As String)
        mnErrorCount += 1
        msErrors &= nError & " " & sText & vbCrLf
    End Sub

End Class
