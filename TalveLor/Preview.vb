' Shows a preview of a selected document in a WPF WebBrowser, turning most file types into a local
' HTML page that the browser can display. SubmitPreview records the document path or ID, the temp
' folder and the browser, then restarts a 500 ms DispatcherTimer, so a burst of selection changes
' collapses into one preview. The tick handler fetches or copies the document into the temp folder
' and asks GetPreviewDoc for a URI, which reuses or writes a sibling "<name>.html" file built by
' extension. Failure paths load about:blank and hide the browser, and each tick that gets past its
' first steps drops the stored browser reference.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Threading

Public Class Preview

    ''' <summary>
    ''' Temp folder that receives the document copy and its .html rendering; SubmitPreview sets it
    ''' and the tick handler reads it.
    ''' </summary>
    Private Shared msPreviewTemp As String


#Region " Main Preview "

    ''' <summary>
    ''' Because this is a WithEvents field, the Handles clause on the tick handler hooks up each new
    ''' timer stored here without an explicit AddHandler.
    ''' </summary>
    Private Shared WithEvents tmrSelectionChanged As DispatcherTimer

    ''' <summary>
    ''' Browser to update, held from SubmitPreview until the next tick finishes, when it is set back
    ''' to Nothing.
    ''' </summary>
    Private Shared mwbPreview As System.Windows.Controls.WebBrowser
    ''' <summary>
    ''' Local path of the document; when empty, the tick handler fetches the document by
    ''' msPreviewIMDocID instead.
    ''' </summary>
    Private Shared msPreviewDoc As String = ""
    Private Shared msPreviewIMDocID As String = ""
    ''' <summary>
    ''' When True, PDFs are returned to the browser as they are rather than rendered to page images.
    ''' </summary>
    Public Shared mbUseAdobe As Boolean

    ''' <summary>
    ''' Stops and discards any pending timer so that no queued preview fires; each step has its own
    ''' Try so that a failure in one does not skip the rest.
    ''' </summary>
    Public Shared Sub KillTimers()
        Try
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception
                End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Schedules a preview rather than showing it at once; the work happens in the tick handler
    ''' once the timer elapses.
    ''' </summary>
    Public Shared Sub SubmitPreview(ByVal sPreviewDoc As String, ByVal sPreviewIMDocID As String, ByVal sPreviewTemp As String, ByVal wbPreview As System.Windows.Controls.WebBrowser)
        ' Any earlier pending preview is cancelled first, so only the latest submission can reach
        ' the tick handler.
        Preview.KillTimers()

        Try

            ' Each field ends up equal to its argument; the comparisons only skip assignments of
            ' equal values.
            If msPreviewDoc <> sPreviewDoc Then
                msPreviewDoc = sPreviewDoc
            End If
            If msPreviewIMDocID <> sPreviewIMDocID Then
                msPreviewIMDocID = sPreviewIMDocID
            End If
            If msPreviewTemp <> sPreviewTemp Then
                msPreviewTemp = sPreviewTemp
            End If

            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged = Nothing
                Catch ex2 As Exception
                End Try
            End If

        Catch ex As Exception
            ' If storing the request fails, no timer starts and the browser is left as it was.
            Exit Sub
        End Try

        Try

            ' Debounce: with submissions at 0, 200 and 400 ms, each call replaces the timer, so
            ' only the one started at 400 ms survives and ticks at about 900 ms.
            tmrSelectionChanged = New DispatcherTimer()
            tmrSelectionChanged.Interval = TimeSpan.FromMilliseconds(500)
            tmrSelectionChanged.IsEnabled = True
            tmrSelectionChanged.Start()

        Catch ex As Exception
            ' If the timer cannot be started, it is cleared and the browser is blanked and hidden;
            ' Exit Sub then skips storing the browser.
            Try
                tmrSelectionChanged.Stop()
            Catch ex2 As Exception
            End Try
            Try
                tmrSelectionChanged.IsEnabled = False
            Catch ex2 As Exception
            End Try
            Try
                tmrSelectionChanged = Nothing
            Catch ex2 As Exception
            End Try
            Try
                wbPreview.Source = New Uri("about:blank")
                wbPreview.Visibility = Visibility.Hidden
                Exit Sub
            Catch ex2 As Exception
            End Try
        End Try

        ' The browser is stored after the timer is started; the tick handler reads it from this
        ' field.
        mwbPreview = wbPreview
    End Sub

    ''' <summary>
    ''' Does the deferred work: resolves the document to a copy in the temp folder, gets a URI from
    ''' GetPreviewDoc and shows or hides the browser according to it.
    ''' </summary>
    Private Shared Sub tmrSelectionChanged_Tick(sender As Object, e As EventArgs) Handles tmrSelectionChanged.Tick
        Dim sFileName As String = ""

        Try
            ' The timer is one-shot: it is stopped and dropped so that each submission produces at
            ' most one tick.
            tmrSelectionChanged.Stop()
            tmrSelectionChanged.IsEnabled = False
            tmrSelectionChanged = Nothing
        Catch ex As Exception
            ' If the field is already Nothing, Stop throws and the tick ends without touching the
            ' browser.
            Exit Sub
        End Try

        ' An empty path means the document has to be fetched by its ID; with both empty there is
        ' nothing to show.
        If msPreviewDoc = "" Then

            If msPreviewIMDocID = "" Then
                mwbPreview.Source = New Uri("about:blank")
                mwbPreview.Visibility = Visibility.Hidden
                mwbPreview = Nothing
                Exit Sub
            End If

            Try
                ' GetIMDocument is given the temp folder and returns the local path of the fetched
                ' file; an exception or an empty result blanks the browser.
                msPreviewDoc = IManageHandler.GetIMDocument(msPreviewIMDocID, msPreviewTemp)
            Catch ex As Exception
                mwbPreview.Source = New Uri("about:blank")
                mwbPreview.Visibility = Visibility.Hidden
                mwbPreview = Nothing
                Exit Sub
            End Try

            If msPreviewDoc = "" Then
                mwbPreview.Source = New Uri("about:blank")
                mwbPreview.Visibility = Visibility.Hidden
                mwbPreview = Nothing
                Exit Sub
            End If

            sFileName = msPreviewDoc

            Try
                ' Keeps the text after the last backslash: "C:\docs\a.pdf" gives "a.pdf"; with no
                ' backslash LastIndexOf returns -1, so the whole string is kept.
                sFileName = msPreviewDoc.Substring(msPreviewDoc.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try

        Else
            ' Unlike the fetched branch, a local file always has its temp copy and .html deleted
            ' below, so GetPreviewDoc builds a fresh rendering; a fetched document keeps any .html
            ' already in the temp folder and reuses it.
            sFileName = msPreviewDoc

            Try
                sFileName = msPreviewDoc.Substring(msPreviewDoc.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try

            Try

                ' File.Copy throws when the target exists, so a stale copy with the same name is
                ' deleted first, with the .html rendering made from it.
                If System.IO.File.Exists(msPreviewTemp & "\" & sFileName) Then System.IO.File.Delete(msPreviewTemp & "\" & sFileName)
                If System.IO.File.Exists(msPreviewTemp & "\" & sFileName & ".html") Then System.IO.File.Delete(msPreviewTemp & "\" & sFileName & ".html")
                BusyOrNot.SetBusy()
                System.IO.File.Copy(msPreviewDoc, msPreviewTemp & "\" & sFileName)

            Catch ex As Exception

                mwbPreview.Source = New Uri("about:blank")
                mwbPreview.Visibility = Visibility.Hidden
                mwbPreview = Nothing
                Exit Sub

            End Try

        End If

        ' An empty name arises when the path ends in a backslash, for example "C:\docs\" gives "".
        If sFileName = "" Then
            mwbPreview.Source = New Uri("about:blank")
            mwbPreview.Visibility = Visibility.Hidden
            mwbPreview = Nothing
            Exit Sub
        End If

        Try

            ' Copies the document only when the temp copy is absent and the source exists, which
            ' covers a fetched path that lies outside the temp folder; a copy failure blanks the
            ' browser.
            If msPreviewDoc <> "about:blank" AndAlso Not System.IO.File.Exists(msPreviewTemp & "\" & sFileName) AndAlso System.IO.File.Exists(msPreviewDoc) Then
                System.IO.File.Copy(msPreviewDoc, msPreviewTemp & "\" & sFileName)
            End If

        Catch ex As Exception

            Try

                mwbPreview.Source = New Uri("about:blank")
                mwbPreview.Visibility = Visibility.Hidden
                mwbPreview = Nothing
                Exit Sub

            Catch ex2 As Exception
            End Try

        End Try

        If String.IsNullOrEmpty(msPreviewDoc) Then
            mwbPreview.Source = New Uri("about:blank")
            mwbPreview.Visibility = Visibility.Hidden
            mwbPreview = Nothing
            Exit Sub
        End If

        Try
            ' Passes the temp copy to render, the original path for messages and the current URI
            ' so that a page already on show is not rebuilt.
            Dim uNewSource As Uri = GetPreviewDoc(msPreviewTemp & "\" & sFileName, msPreviewDoc, mwbPreview.Source)
            mwbPreview.Source = uNewSource
            ' A blank result hides the browser; any other URI makes it visible.
            If uNewSource.ToString = "about:blank" Then
                mwbPreview.Visibility = Visibility.Hidden
            Else
                mwbPreview.Visibility = Visibility.Visible
            End If
            mwbPreview = Nothing
            Exit Sub
        Catch ex As Exception
            Try
                mwbPreview.Source = New Uri("about:blank")
                mwbPreview.Visibility = Visibility.Hidden
                mwbPreview = Nothing
                Exit Sub
            Catch exx As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Returns the URI to load: the document's .html sibling for most types, the document itself
    ''' for HTML and some PDF cases, and about:blank (or Nothing if even that fails) on errors.
    ''' newDoc is the temp copy; originalDocLocation only appears in the not-found message.
    ''' </summary>
    Private Shared Function GetPreviewDoc(ByVal newDoc As String, ByVal originalDocLocation As String, ByVal CurrentUri As Uri) As Uri

        Try

            If String.IsNullOrEmpty(newDoc) Then
                ' An empty path shows a message box and then yields a blank page.
                MsgBox("Document String is null or empty")
                Return New Uri("about:blank")
            End If

        Catch ex As Exception
        End Try

        If newDoc = "about:blank" Then
            Try
                Return New Uri("about:blank")
            Catch exx As Exception
                Return Nothing
            End Try
        End If

        Dim bOK As Boolean = False
        Try
            ' A missing current URI is treated as about:blank so that the comparison below has a
            ' value to compare against.
            If CurrentUri Is Nothing Then CurrentUri = New Uri("about:blank")
            ' If the browser already shows this document's .html and it is still there, the
            ' current URI is returned unchanged so the page is not rebuilt.
            bOK = IO.File.Exists(newDoc & ".html") AndAlso (New Uri(newDoc & ".html").ToString = CurrentUri.ToString)
        Catch ex As Exception
        End Try
        If bOK Then
            Return CurrentUri
        End If

        Dim bExists As Boolean = False

        Try
            ' An existing .html that is not the page on show is reused as it stands, without being
            ' regenerated.
            bExists = IO.File.Exists(newDoc & ".html")
        Catch ex As Exception
        End Try

        If bExists Then
            GoTo ReturnPreviewFile
        End If

        bExists = False

        Try
            bExists = IO.File.Exists(newDoc)
        Catch ex As Exception
        End Try
        ' When the document itself is missing, a not-found page is written as its .html, so later
        ' calls find and reuse it.
        If Not bExists Then


            Dim sNewHTML As String

            Try
                sNewHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                sNewHTML &= vbCrLf & "<html>"
                sNewHTML &= vbCrLf & "  <head>"
                sNewHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                sNewHTML &= vbCrLf & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                sNewHTML &= vbCrLf & "  </head>"
                sNewHTML &= vbCrLf & ""
                sNewHTML &= vbCrLf & "  <body>"
                sNewHTML &= vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                sNewHTML &= vbCrLf & "<span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>File: " & New Uri(originalDocLocation).AbsoluteUri & " cannot be previewed.<br><br>The file could not be found."
                sNewHTML &= vbCrLf & "    </div>"
                sNewHTML &= vbCrLf & "  </body>"
                sNewHTML &= vbCrLf & "</html>"
                System.IO.File.WriteAllText(newDoc & ".html", sNewHTML, System.Text.Encoding.UTF8)

            Catch ex As Exception

                Try
                    Return New Uri("about:blank")
                Catch exx As Exception
                    Return Nothing
                End Try

            End Try

            GoTo ReturnPreviewFile

        End If

        Dim sType As String = ""

        Try
            ' Uppercased text after the last dot: "report.Pdf" gives "PDF"; with no dot,
            ' LastIndexOf returns -1 and the whole name becomes the type.
            sType = newDoc.Substring(newDoc.LastIndexOf(".") + 1).ToUpper
        Catch ex As Exception
        End Try

        Select Case sType
            Case "PDF"

                ' If the Uri constructor throws, Exit Try falls through to the blank page.
                If mbUseAdobe Then

                    Try
                        Return New Uri(newDoc)
                    Catch ex As Exception
                        Exit Try
                    End Try

                    Try
                        Return New Uri("about:blank")
                    Catch exx As Exception
                        Return Nothing
                    End Try

                Else

                    If RegCode.IsGhostscriptActive() Then

                        Dim sGSPath As String = RegCode.GhostScriptPath
                        ' With no stored path Ghostscript cannot run, so the PDF is passed to the
                        ' browser as it is.
                        If String.IsNullOrEmpty(sGSPath) Then Return New Uri(newDoc)

                        BusyOrNot.SetBusy()
                        Dim pdf As New TalveLor.PDFRendering
                        pdf.PDFFile = newDoc
                        ' A 32-character hex GUID keeps this render's image names apart from those
                        ' of earlier renders in the same folder.
                        Dim rUID As String = System.Guid.NewGuid().ToString().Replace("-", "")
                        ' Eleven pages are requested: ten are shown, and the eleventh only signals
                        ' that the document has more.
                        pdf.FirstPage = 1
                        pdf.LastPage = 11
                        ' An empty result or one equal to the input sends the PDF to the browser
                        ' directly; otherwise only the folder part of the result is used.
                        Dim sNewImageLocation As String = pdf.RenderImages(rUID)

                        ' Counter for page file names: the first pass makes 10001, and dropping
                        ' its leading digit gives "0001", so the file is rUID_0001.png.
                        Dim iPageNo As Integer = 10000

                        Dim sNewHTML As String

                        If Not String.IsNullOrEmpty(sNewImageLocation) Then

                            If sNewImageLocation = newDoc Then Return New Uri(newDoc)

                            sNewHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                            sNewHTML &= vbCrLf & "<html>"
                            sNewHTML &= vbCrLf & "  <head>"
                            sNewHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                            sNewHTML &= vbCrLf & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                            sNewHTML &= vbCrLf & "  </head>"
                            sNewHTML &= vbCrLf & ""
                            sNewHTML &= vbCrLf & "  <body>"

                            Try
                                ' Keeps the folder including its trailing backslash, so names can
                                ' be appended directly.
                                sNewImageLocation = sNewImageLocation.Substring(0, sNewImageLocation.LastIndexOf("\") + 1)
                            Catch ex As Exception
                                Return New Uri(newDoc)
                            End Try

                            Do

                                iPageNo += 1

                                Try

                                    ' At most ten page images are listed (0001 to 0010). On the
                                    ' eleventh step the warning image is saved and appended only
                                    ' when an eleventh page was rendered. A missing page file ends
                                    ' the loop.
                                    If iPageNo >= 10011 AndAlso IO.File.Exists(sNewImageLocation & rUID & "_" & iPageNo.ToString.Substring(1) & ".png") Then

                                        ' The warning image is written next to the pages, with
                                        ' rUID in its name, so that the page can reference it by
                                        ' file URI.
                                        Dim bImg As Drawing.Bitmap = ResCode.GetImage("HTMLWarningPreview", "MyImages")
                                        bImg.Save(sNewImageLocation & "HTMLWarningPreview" & rUID & ".png", System.Drawing.Imaging.ImageFormat.Png)
                                        sNewHTML &= vbCrLf & "    <div style=""position: relative; left: 0px; width: 100%; margin: 0px; overflow-y: visible;"">" & _
                                                  "<img id=""timg"" src=""" & New Uri(sNewImageLocation & "HTMLWarningPreview" & rUID & ".png").AbsoluteUri & """ " & _
                                                  "alt=""Page"" style=""width: 100%; height: auto;"">" & _
                                                  "</div>"
                                        Exit Do

                                    ElseIf IO.File.Exists(sNewImageLocation & rUID & "_" & iPageNo.ToString.Substring(1) & ".png") Then

                                        sNewHTML &= vbCrLf & "    <div style=""position: relative; left: 0px; width: 100%; margin: 0px; overflow-y: visible;"">" & _
                                                  "<img id=""timg"" src=""" & New Uri(sNewImageLocation & rUID & "_" & iPageNo.ToString.Substring(1) & ".png").AbsoluteUri & """ " & _
                                                  "alt=""Page"" style=""width: 100%; height: auto;"">" & _
                                                  "</div>"

                                    Else

                                        Exit Do

                                    End If

                                Catch ex As Exception
                                    Exit Do
                                End Try

                            Loop

                            ' Closing tags complete the page, which becomes the document's .html
                            ' and is returned through ReturnPreviewFile.
                            sNewHTML &= vbCrLf & "    </div>"
                            sNewHTML &= vbCrLf & "  </body>"
                            sNewHTML &= vbCrLf & "</html>"
                            System.IO.File.WriteAllText(newDoc & ".html", sNewHTML, System.Text.Encoding.UTF8)

                        Else

                            Return New Uri(newDoc)

                        End If

                        GoTo ReturnPreviewFile

                    Else

                        ' When Ghostscript is not active, the PDF goes to the browser directly, or
                        ' a blank page if its URI cannot be built.
                        Try
                            Return New Uri(newDoc)
                        Catch ex As Exception
                            Exit Try
                        End Try

                        Try
                            Return New Uri("about:blank")
                        Catch exx As Exception
                            Return Nothing
                        End Try

                    End If

                End If

            Case "TIF", "TIFF"

                BusyOrNot.SetBusy()
                Dim TIFFRendercode As New TiffReader.TiffReader
                Dim rUID As String = System.Guid.NewGuid().ToString().Replace("-", "")
                TIFFRendercode.FileName = newDoc
                Dim tiffImageLocation As String

                Try

                    ' The page images go into a folder named by rUID beside the temp copy;
                    ' CreateDirectory errors are ignored, and if building the path throws, a
                    ' folder from Globals.CreateATempFolder is used instead.
                    tiffImageLocation = newDoc.Substring(0, newDoc.LastIndexOf("\") + 1) & rUID

                    Try

                        IO.Directory.CreateDirectory(tiffImageLocation)

                    Catch ex As Exception

                    End Try

                Catch ex As Exception
                    tiffImageLocation = Globals.CreateATempFolder(False)
                End Try

                TIFFRendercode.RenderTo = tiffImageLocation
                ' Render writes the page images into RenderTo; the loop below expects them to be
                ' named Page001.png, Page002.png and so on.
                TIFFRendercode.Render()

                Dim sNewHTML As String

                sNewHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                sNewHTML &= vbCrLf & "<html>"
                sNewHTML &= vbCrLf & "  <head>"
                sNewHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                sNewHTML &= vbCrLf & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                sNewHTML &= vbCrLf & "  </head>"
                sNewHTML &= vbCrLf & ""
                sNewHTML &= vbCrLf & "  <body>"

                ' p starts at 1001 and Substring(1) drops the leading digit: three pages give
                ' Page001 to Page003, and zero pages leave the page without images.
                For p As Integer = 1001 To 1000 + TIFFRendercode.NumberOfPages

                    sNewHTML &= vbCrLf & "    <div style=""position: relative; left: 0px; width: 100%; margin: 0px; overflow-y: visible;"">" & _
                                "<img id=""timg"" src=""" & New Uri(tiffImageLocation & "\Page" & p.ToString.Substring(1) & ".png").AbsoluteUri & """ " & _
                                "alt=""Page"" style=""width: 100%; height: auto;"">" & _
                                "</div>"

                Next

                TIFFRendercode = Nothing

                sNewHTML &= vbCrLf & "    </div>"
                sNewHTML &= vbCrLf & "  </body>"
                sNewHTML &= vbCrLf & "</html>"
                System.IO.File.WriteAllText(newDoc & ".html", sNewHTML, System.Text.Encoding.UTF8)

            ' HTML files need no conversion and are loaded as they are.
            Case "HTM", "HTML"

                Try
                    Return New Uri(newDoc)
                Catch ex As Exception
                    Exit Try
                End Try

                Try
                    Return New Uri("about:blank")
                Catch exx As Exception
                    Return Nothing
                End Try

            Case "MSG"

                Try

                    ' The message body, with its header, is written as the .html; any error
                    ' loading or writing it yields a blank page.
                    Dim MSGRendercode As New MsgReader.MsgReader

                    MSGRendercode.IncludeHeader = True
                    MSGRendercode.NoLDAP(True)
                    MSGRendercode.LoadFile(newDoc)
                    IO.File.WriteAllText(newDoc & ".html", MSGRendercode.HTMLBody, System.Text.Encoding.UTF8)

                Catch ex As Exception

                    Try
                        Return New Uri("about:blank")
                    Catch exx As Exception
                        Return Nothing
                    End Try

                End Try

            ' For these types the converter writes the .html itself through OutputFile.
            Case "DOC", "DOCX", "RTF", "PPT", "PPTX", "XLS", "XLSX", "INI", "TXT"

                Try

                    Dim converter As New KHDTSearch.Converter
                    ' Markup placed around hits, with the %%PrevHit%%, %%ThisHit%% and %%NextHit%%
                    ' placeholders forming the links between them.
                    converter.BeforeHit = "<a HREF=#Hit%%PrevHit%%>&lt;&lt;</a><a NAME=Hit%%ThisHit%%><Font Color=red><b>"
                    converter.AfterHit = "</b></Font></a><a HREF=#Hit%%NextHit%%>&gt;&gt;</a>"
                    converter.InputFile = newDoc
                    converter.InputFields = ""
                    converter.Hits = ""
                    converter.AlphabetLocation = ""
                    converter.OutputToString = False
                    converter.OutputFile = newDoc & ".html"
                    converter.OutputFormat = KHDTSearch.Converter.OutputFormats.Html
                    ' The conversion is limited to 1 second and a MaxSize of 500000.
                    converter.TimeoutSeconds = 1
                    converter.MaxSize = 500000
                    converter.Execute()
                    Dim errmsg As String
                    ' On errors, unless the Errors text contains "13 ", the converter output is
                    ' overwritten with a too-large notice; with "13 " a blank page is returned.
                    If converter.ErrorCount > 0 Then
                        errmsg = converter.Errors
                        If errmsg.IndexOf("13 ") < 0 Then
                            Dim sNewHTML As String
                            sNewHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                            sNewHTML &= vbCrLf & "<html>"
                            sNewHTML &= vbCrLf & "  <head>"
                            sNewHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                            sNewHTML &= vbCrLf & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                            sNewHTML &= vbCrLf & "  </head>"
                            sNewHTML &= vbCrLf & ""
                            sNewHTML &= vbCrLf & "  <body>"
                            sNewHTML &= vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                            sNewHTML &= vbCrLf & "       <span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>This file cannot be previewed. It is too large."
                            sNewHTML &= vbCrLf & "    </div>"
                            sNewHTML &= vbCrLf & "  </body>"
                            sNewHTML &= vbCrLf & "</html>"
                            System.IO.File.WriteAllText(newDoc & ".html", sNewHTML, System.Text.Encoding.UTF8)
                        Else
                            Return New Uri("about:blank")
                        End If
                    End If
                    converter = Nothing

                Catch ex As Exception

                    Try
                        Return New Uri("about:blank")
                    Catch exx As Exception
                        Return Nothing
                    End Try

                End Try


            ' Image files are wrapped in a page that shows them at full width through their file
            ' URI.
            Case "JPG", "JPEG", "GIF", "BMP", "PNG", "G3N"

                Try

                    Dim sNewHTML As String

                    sNewHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                    sNewHTML &= vbCrLf & "<html>"
                    sNewHTML &= vbCrLf & "  <head>"
                    sNewHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                    sNewHTML &= vbCrLf & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                    sNewHTML &= vbCrLf & "  </head>"
                    sNewHTML &= vbCrLf & ""
                    sNewHTML &= vbCrLf & "  <body>"
                    sNewHTML &= vbCrLf & "    <div style=""position: relative; left: 0px; width: 100%; margin: 0px; overflow-y: visible;"">" & _
                        "<img id=""timg"" src=""" & New Uri(newDoc).AbsoluteUri & """ " & _
                        "alt=""Page"" style=""width: 100%; height: auto;"">" & _
                        "</div>"
                    sNewHTML &= vbCrLf & "    </div>"
                    sNewHTML &= vbCrLf & "  </body>"
                    sNewHTML &= vbCrLf & "</html>"
                    System.IO.File.WriteAllText(newDoc & ".html", sNewHTML, System.Text.Encoding.UTF8)

                Catch ex As Exception

                    Try
                        Return New Uri("about:blank")
                    Catch exx As Exception
                        Return Nothing
                    End Try

                End Try

            ' Any other type gets a notice naming the type, for example "ZIP" for a .zip file,
            ' written as the .html.
            Case Else

                Try

                    Dim sNewHTML As String

                    sNewHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                    sNewHTML &= vbCrLf & "<html>"
                    sNewHTML &= vbCrLf & "  <head>"
                    sNewHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                    sNewHTML &= vbCrLf & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                    sNewHTML &= vbCrLf & "  </head>"
                    sNewHTML &= vbCrLf & ""
                    sNewHTML &= vbCrLf & "  <body>"
                    sNewHTML &= vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                    sNewHTML &= vbCrLf & "<span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>File: " & New Uri(newDoc).AbsoluteUri & " cannot be previewed.<br><br>""" & sType & """ files are not supported by the Previewer."
                    sNewHTML &= vbCrLf & "    </div>"
                    sNewHTML &= vbCrLf & "  </body>"
                    sNewHTML &= vbCrLf & "</html>"
                    System.IO.File.WriteAllText(newDoc & ".html", sNewHTML, System.Text.Encoding.UTF8)

                Catch ex As Exception

                    Try
                        Return New Uri("about:blank")
                    Catch exx As Exception
                        Return Nothing
                    End Try

                End Try

        End Select

' Branches that produce a .html file arrive here, either by falling out of the Select or by GoTo,
' and return its file URI.
ReturnPreviewFile:

        Try
            Return New Uri(newDoc & ".html")
        Catch ex As Exception

            Try
                Return New Uri("about:blank")
            Catch exx As Exception
                Return Nothing
            End Try

        End Try

    End Function

#End Region

End Class
