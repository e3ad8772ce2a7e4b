' Renders pages of a PDF to PNG images by running Ghostscript as a separate process. Setting
' PDFFile also picks the output folder: the PDF's own directory, or a new GUID folder from
' Globals.CreateATempFolder when no directory can be taken from the path. The page-range setters
' keep FirstPage no greater than LastPage. RenderImages reads the Ghostscript path from RegCode,
' builds the command line from the stored settings, waits for the process to finish, and returns
' the path of the first image. When it cannot run, it returns the PDF path instead.
Imports System.IO

Public Class PDFRendering

    Private msFile As String = ""
    Private msRenderTo As String
    Private msPaperSize As String = "a4"
    Private mnResolution As Integer = 300
    Private mnFirstPage As Integer
    Private mnLastPage As Integer

    Public Property RenderTo() As String
        Get
            Return msRenderTo
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                msRenderTo = ""
            Else
                msRenderTo = value
            End If
        End Set
    End Property

    Public Property FirstPage() As Integer
        Get
            Return mnFirstPage
        End Get
        Set(value As Integer)
            ' Values below 1 become 1, so a stored FirstPage of 0 can only mean it was never set.
            ' RenderImages relies on this.
            If value < 1 Then
                value = 1
            End If
            mnFirstPage = value
            ' Raising FirstPage past LastPage drags LastPage up with it. For example, FirstPage =
            ' 5 with LastPage = 2 gives pages 5 to 5.
            If mnFirstPage > mnLastPage Then mnLastPage = mnFirstPage
        End Set
    End Property

    Public Property LastPage() As Integer
        Get
            Return mnLastPage
        End Get
        Set(value As Integer)
            If value < 1 Then value = 1
            mnLastPage = value
            ' This mirrors FirstPage, so the last assignment wins. For example, LastPage = 3 after
            ' FirstPage = 5 gives pages 3 to 3.
            If mnFirstPage > mnLastPage Then mnFirstPage = mnLastPage
        End Set
    End Property

    Public Property Resolution() As Integer
        Get
            If mnResolution < 1 Then mnResolution = 300
            Return mnResolution
        End Get
        Set(value As Integer)
            If value < 1 Then value = 300
            mnResolution = value
        End Set
    End Property

    Public Property PaperSize() As String
        Get
            If String.IsNullOrEmpty(msPaperSize) Then msPaperSize = "a4"
            Return msPaperSize
        End Get
        Set(value As String)
            Try
                If String.IsNullOrEmpty(value) Then
                    msPaperSize = "a4"
                Else
                    msPaperSize = value
                End If
            Catch ex As Exception
                msPaperSize = "a4"
            End Try
        End Set
    End Property

    Public Property PDFFile() As String
        Get
            Return msFile
        End Get
        Set(value As String)
            msFile = value
            ' Any RenderTo set earlier is discarded here, so RenderTo must be set after PDFFile.
            msRenderTo = ""
            Try
                ' With no backslash, LastIndexOf gives -1 and Substring throws. The Catch leaves
                ' RenderTo empty, which leads to the temp-folder fallback.
                msRenderTo = msFile.Substring(0, msFile.LastIndexOf("\"))
            Catch ex As Exception
            End Try
            If msRenderTo = "" Then
                msRenderTo = Globals.CreateATempFolder(False)
            End If
        End Set
    End Property

    Public Function RenderImages(ByVal sGuid As String) As String

        'The pages in the pdf we are to print are to be described in the form
        '-dFirstPage=n -dLastPage=m

        '-sPAPERSIZE
        ' a0..a10, b0..b10, c0..c10, ledger, legal, letter and archE through archD
        '
        Dim sArguments As String = ""
        Dim sGSPath As String = ""
        Dim sOutPrefix As String
        Dim sOutFileParam As String
        Dim sPageParam As String = ""

        Dim sPaperSizeParam As String
        Dim sResolution As String
        Dim sRenderTo As String
        If String.IsNullOrEmpty(sGuid) Then sGuid = "Page"

        sArguments = " -dNOPAUSE -dBATCH -sDEVICE=png16m -dGraphicsAlphaBits=4"
        ' Each early exit returns the PDF path unchanged. Callers can compare the result with
        ' PDFFile to tell that no image was produced.
        If RegCode.IsGhostscriptActive = False Then
            Return msFile
        End If

        sGSPath = RegCode.GhostScriptPath
        If String.IsNullOrEmpty(sGSPath) Then Return msFile
        If String.IsNullOrEmpty(msRenderTo) Then Return msFile
        If Right(msRenderTo, 1) <> "\" Then
            sRenderTo = msRenderTo & "\"
        Else
            sRenderTo = msRenderTo
        End If

        If String.IsNullOrEmpty(msPaperSize) Then msPaperSize = "a4"
        sPaperSizeParam = " -sPAPERSIZE=" & msPaperSize

        'Work out the output file name
        sOutPrefix = sRenderTo & sGuid & "_%04d.png"  '-some random string
        ' Ghostscript replaces %04d with a zero-padded page counter, so page one becomes
        ' "<sGuid>_0001.png". The quotes keep paths with spaces intact.
        sOutFileParam = " -sOutputFile=" & ControlChars.Quote & sOutPrefix & ControlChars.Quote


        'Specify printing all pages 
        If mnFirstPage = 0 Then
            ' Leaving out the page switches makes Ghostscript render every page.
            sPageParam = ""
        Else
            sPageParam = " -dFirstPage=" & mnFirstPage.ToString & " -dLastPage=" & mnLastPage.ToString
        End If

        If mnResolution < 1 Then mnResolution = 300
        sResolution = " -r" & mnResolution.ToString

        sArguments = sArguments & sOutFileParam & sPageParam & sPaperSizeParam & sResolution & " -dQUIET " & ControlChars.Quote & msFile & ControlChars.Quote

        Try
            'Run the command
            Dim proc As Process
            Dim ps As ProcessStartInfo
            ps = New ProcessStartInfo
            ps.FileName = sGSPath
            ps.Arguments = sArguments
            ps.CreateNoWindow = True
            ps.WindowStyle = ProcessWindowStyle.Hidden
            proc = New Process
            proc.StartInfo = ps
            If proc.Start() Then
                ' Blocking until Ghostscript exits means the images are written before the path is
                ' returned.
                proc.WaitForExit()
            End If
            proc.Close()
            proc.Dispose()
            proc = Nothing
            ps = Nothing

        Catch ex As Exception
            MsgBox("Error running GhostScript: " _
                   & vbCrLf & vbCrLf & ex.ToString _
                   & vbCrLf & vbCrLf & ex.Message)
        End Try
        ' Ghostscript's counter numbers output pages from 1 even when a FirstPage is given, so
        ' this names the first image produced.
        Return sRenderTo & sGuid & "_0001.png"

    End Function
End Class
