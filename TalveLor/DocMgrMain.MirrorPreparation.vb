' Prepares the selected brief for generation and builds a "mirror" folder for each of its
' documents. StartBriefGenerator loads the render and output settings from the application
' registry key into the option controls, and creates the brief folder and a shared temp folder. It
' then walks every section in lvBriefMaintenance, giving each document a MirrorPath and setting
' MirrorOriginal, MirrorUpToDate and MirrorRegenerate from the mirror folder's age, before it
' shows the preprocessing panel. CreateMirrorDoc rebuilds one mirror folder by choosing a
' converter from the file extension, working in a GUID-named scratch folder under the system temp
' path. Any failure goes to CreateMirrorFallback, which turns the file into HTML, or a notice
' page, and renders that through CreateMirrorWord. The long loop calls DoEvents to keep the window
' responsive and checks ClosingDown after each call, so closing the window stops the work.
Imports System.IO
Imports GalvoNix

Partial Public Class DocMgrMain
    Inherits System.Windows.Window


    ''' <summary>
    ''' Runs the first stage of brief generation for the brief selected in lvBriefs and ends on the
    ''' preprocessing panel, where lvGenPreprocessing lists the checked sections.
    ''' </summary>
    Private Sub StartBriefGenerator()

        ' With no brief selected there is nothing to generate, so the user is sent back to the
        ' first grid.
        If lvBriefs.SelectedIndex < 0 Then
            BackToFirstGrid()
            Exit Sub
        End If

        'SEt Render Settings
        Dim oBInfo As BriefInfo = TryCast(lvBriefs.SelectedItem, BriefInfo)
        ' TryCast returns Nothing when the selected item is not a BriefInfo, and that case takes
        ' the same way back.
        If oBInfo Is Nothing Then
            BackToFirstGrid()
            Exit Sub
        End If

        Dim _Registrykey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
        ' Registry values are read with string defaults and converted by CInt. A stored DPI other
        ' than 72, 150 or 300 selects the 150 button; for example, 96 ends up as 150.
        Dim iDPI As Integer = CInt(_Registrykey.GetValue("DPI", "150"))
        Select Case iDPI
            Case 72
                radPrintQuality72.IsChecked = True
            Case 150
                radPrintQuality150.IsChecked = True
            Case 300
                radPrintQuality300.IsChecked = True
            Case Else
                radPrintQuality150.IsChecked = True
        End Select
        ' Colour depth accepts 0 to 3. A missing value reads as "2", and any other number also
        ' selects depth 2.
        Dim iColourDepth As Integer = CInt(_Registrykey.GetValue("ColourDepth", "2"))
        Select Case iColourDepth
            Case 0
                radColourDepth0.IsChecked = True
            Case 1
                radColourDepth1.IsChecked = True
            Case 2
                radColourDepth2.IsChecked = True
            Case 3
                radColourDepth3.IsChecked = True
            Case Else
                radColourDepth2.IsChecked = True
        End Select
        ' Only a stored value of exactly 1 ticks the Outlook box. A missing value reads as "0" and
        ' leaves it unticked.
        Dim iUseOutlook As Integer = CInt(_Registrykey.GetValue("UseOutlookForMsg", "0"))
        Select Case iUseOutlook
            Case 1
                chkUseOutlook.IsChecked = True
            Case Else
                chkUseOutlook.IsChecked = False
        End Select

        'Display Loading Screen
        BGenLoadingCurrentDoc.Text = ""
        BGenLoadingCurrentSection.Content = ""

        ' Maximum 1 with Value 0 shows an empty bar until the section loop sets a real count.
        pbCheckDocuments.Minimum = 0
        pbCheckDocuments.Maximum = 1
        pbCheckDocuments.Value = 0

        BGenAddDocsToBrief.Visibility = Windows.Visibility.Hidden
        BGenReady.Visibility = Windows.Visibility.Hidden
        BGenCopyDocs.Visibility = Windows.Visibility.Hidden
        BGenProcessDocs.Visibility = Windows.Visibility.Hidden
        BGenRenderSettings.Visibility = Windows.Visibility.Hidden
        BGenOutputSettings.Visibility = Windows.Visibility.Hidden
        BGenPreprocessing.Visibility = Windows.Visibility.Hidden

        BGenLoading.Visibility = Windows.Visibility.Visible
        ' DoEvents lets the loading panel paint before the slow work starts. A close request can
        ' be handled during the pump, so ClosingDown is checked right after it.
        System.Windows.Forms.Application.DoEvents()
        If ClosingDown = True Then
            Try
                KillMyTimers(True)
            Catch ex As Exception

            End Try
            Exit Sub
        End If
        BusyOrNot.SetBusy()

        '3. Try to create Overall Brief Folder. Double-Check that Target Location is OK.
        msBriefPath = oBInfo.Location.Substring(0, oBInfo.Location.LastIndexOf("."))

        ' msBriefPath is the brief file's location with everything from its last dot removed, so
        ' "C:\Briefs\Case.brf" gives the folder "C:\Briefs\Case". Every mirror that falls back to
        ' the brief folder is placed here.
        Try
            If Directory.Exists(msBriefPath) = False Then
                Directory.CreateDirectory(msBriefPath)
            End If
        Catch ex As Exception
            ' Each early exit from here on calls BriefOpen(0, 0) before showing its message.
            BriefOpen(0, 0)
            MsgBox("Cannot create Brief Location folder: " & msBriefPath & vbCrLf & vbCrLf & "Please check that you have " &
             "sufficient access permissions to this location and that the location is accessible if it is on the " &
             "Network. Contact your IT department if you continue to experience problems" & vbCrLf & vbCrLf &
             "Error details: " & ex.ToString & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Cannot generate Brief")
            Exit Sub
        End Try

        ' The temp folder is created only while msTempFolder is empty, so later runs reuse it. It
        ' is handed to IManageHandler.GetIMDocument below.
        If String.IsNullOrEmpty(msTempFolder) = True Then
            Try
                msTempFolder = CreateATempFolder(True)
            Catch ex As Exception
                BriefOpen(0, 0)
                MsgBox("Cannot create Temp folder" & vbCrLf & vbCrLf & "Please check that you have " &
                 "sufficient access permissions to this location and that the location is accessible if it is on the " &
                 "Network. Contact your IT department if you continue to experience problems" & vbCrLf & vbCrLf &
                 "Error details: " & ex.ToString & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Cannot generate Brief")
                Exit Sub
            End Try
        End If

        Dim bIsRunning As Boolean



        'Check MS Word
        bIsRunning = False
        If bIsRunning = True Then
            BriefOpen(0, 0)
            MsgBox("You cannot run the Brief Generator while you are using Microsoft Word. Please close all your Word Documents and try again.", MsgBoxStyle.Exclamation, "Cannot generate Brief")
            Exit Sub
        End If

        'Check MS Excel
        bIsRunning = False
        If bIsRunning = True Then
            BriefOpen(0, 0)
            MsgBox("You cannot run the Brief Generator while you are using Microsoft Excel. Please close all your Excel Spreadsheets and try again.", MsgBoxStyle.Exclamation, "Cannot generate Brief")
            Exit Sub
        End If

        'Check MS Powerpoint
        bIsRunning = False
        If bIsRunning = True Then
            BriefOpen(0, 0)
            MsgBox("You cannot run the Brief Generator while you are using Microsoft Powerpoint. Please close all your Powerpoint Presentations and try again.", MsgBoxStyle.Exclamation, "Cannot generate Brief")
            Exit Sub
        End If

        'Check MS Outlook
        bIsRunning = False
        If bIsRunning = True Then
            BriefOpen(0, 0)
            MsgBox("You cannot run the Brief Generator while you are using Microsoft Outlook. Please close Outlook and try again.", MsgBoxStyle.Exclamation, "Cannot generate Brief")
            Exit Sub
        End If


        'Step 2: Show the Loading Screen while you set all the Defaults 
        '1. Display the Loading Screen
        BGenLoadingCurrentDoc.Text = ""
        BGenLoadingCurrentSection.Content = ""

        pbCheckDocuments.Minimum = 0
        pbCheckDocuments.Maximum = 1
        pbCheckDocuments.Value = 0

        BGenAddDocsToBrief.Visibility = Windows.Visibility.Hidden
        BGenReady.Visibility = Windows.Visibility.Hidden
        BGenCopyDocs.Visibility = Windows.Visibility.Hidden
        BGenProcessDocs.Visibility = Windows.Visibility.Hidden
        BGenRenderSettings.Visibility = Windows.Visibility.Hidden
        BGenOutputSettings.Visibility = Windows.Visibility.Hidden
        BGenPreprocessing.Visibility = Windows.Visibility.Hidden

        BGenLoading.Visibility = Windows.Visibility.Visible
        System.Windows.Forms.Application.DoEvents()
        If ClosingDown = True Then
            Try
                KillMyTimers(True)
            Catch ex As Exception

            End Try
            Exit Sub
        End If

        '2. Create the Mirror Path of every document. 
        Dim oBDInfo As BriefDocInfo

        ' Collects each section that is checked below; this list becomes the source of the
        ' preprocessing list view.
        Dim lBSIPreprocessList As New List(Of BriefSectionItem)


        For Each oBSItem As BriefSectionItem In lvBriefMaintenance.Items
            ' Items with SectionID 0 are skipped completely: they are not listed and their
            ' documents are not checked.
            If oBSItem.SectionID = 0 Then Continue For
            lBSIPreprocessList.Add(oBSItem)

            pbCheckDocuments.Value = 0
            ' The bar restarts for each section and counts that section's documents, so a section
            ' with three documents runs from 0 to 3.
            pbCheckDocuments.Maximum = oBSItem.SectionDocuments.Count

            BGenLoadingCurrentSection.Content = oBSItem.Section
            BGenLoadingCurrentDoc.Text = ""
            System.Windows.Forms.Application.DoEvents()
            If ClosingDown = True Then
                Try
                    KillMyTimers(True)
                Catch ex As Exception

                End Try
                Exit Sub
            End If

            For Each oBDInfo In oBSItem.SectionDocuments
                pbCheckDocuments.Value = pbCheckDocuments.Value + 1
                BGenLoadingCurrentDoc.Text = oBDInfo.DocumentName
                System.Windows.Forms.Application.DoEvents()
                If ClosingDown = True Then
                    Try
                        KillMyTimers(True)
                    Catch ex As Exception

                    End Try
                    Exit Sub
                End If

                Dim sIMGUID As String = oBDInfo.IMDocID

                'Note that M10 is different from Original since we need to do Preprocessing on PDF, TIF and MSG files
                'This is different for MATADOR files - there is a separate mirror and original path

                'Start by creating a MirrorPath Folder
                If String.IsNullOrEmpty(sIMGUID) = False Then 'M10 is IMGUID Folder always
                    ' Documents with an IMDocID always get their mirror in the brief folder. For
                    ' example, msBriefPath "C:\Briefs\Case" gives "C:\Briefs\Case\" plus the
                    ' path-safe IMDocID plus "_mirrorpath".
                    oBDInfo.MirrorPath = msBriefPath & "\" & MakeFilePathSafe(sIMGUID.Trim) & "_mirrorpath"
                Else 'M10 comes from original directory
                    ' This first value is used only for the _mirror.doc delete that follows. It is
                    ' replaced just below, unless that step throws.
                    oBDInfo.MirrorPath = oBDInfo.FileLocation & "_mirrorpath"

                    'Delete a file called _mirror.doc because it will conflict
                    Try
                        ' Replace swaps every "_mirrorpath" in the path, so
                        ' "D:\Docs\a.pdf_mirrorpath" is checked as "D:\Docs\a.pdf_mirror.doc".
                        ' Errors from the check or the delete are ignored.
                        If File.Exists(oBDInfo.MirrorPath.Replace("_mirrorpath", "_mirror.doc")) = True Then File.Delete(oBDInfo.MirrorPath.Replace("_mirrorpath", "_mirror.doc"))
                    Catch ex As Exception

                    End Try


                    'BUT, if original directory does not exist, then fall back to the Brief folder
                    Try
                        ' Rebuilds the path beside the original with only the file name made
                        ' path-safe, so "D:\Docs\a.pdf" gives "D:\Docs\" plus
                        ' MakeFilePathSafe("a.pdf") plus "_mirrorpath". If this throws, MirrorPath
                        ' keeps the value set above.
                        oBDInfo.MirrorPath = oBDInfo.FileLocation.Substring(0, oBDInfo.FileLocation.LastIndexOf("\") + 1) _
                            & MakeFilePathSafe(oBDInfo.FileLocation.Substring(oBDInfo.FileLocation.LastIndexOf("\") + 1)) & "_mirrorpath"
                        ' When the original's parent folder is missing, the same safe name is
                        ' placed in the brief folder instead.
                        If Directory.Exists(oBDInfo.MirrorPath.Substring(0, oBDInfo.MirrorPath.LastIndexOf("\"))) = False Then
                            oBDInfo.MirrorPath = msBriefPath & "\" & MakeFilePathSafe(oBDInfo.FileLocation.Substring(oBDInfo.FileLocation.LastIndexOf("\") + 1)) & "_mirrorpath"
                        End If

                    Catch ex As Exception

                    End Try
                End If


                'Delete a file called _mirror.doc because it will conflict
                Try
                    ' Repeats the conflict delete for the final MirrorPath, which can differ from
                    ' the one checked above. It is the only such delete for documents that have an
                    ' IMDocID.
                    If File.Exists(oBDInfo.MirrorPath.Replace("_mirrorpath", "_mirror.doc")) = True Then File.Delete(oBDInfo.MirrorPath.Replace("_mirrorpath", "_mirror.doc"))
                Catch ex As Exception

                End Try

                ' A mirror is regenerated when its folder is missing or older than the document.
                ' If anything here throws, the error is shown and this document's flags keep
                ' whatever values they already had.
                Try
                    If Directory.Exists(oBDInfo.MirrorPath) = False Then
                        If String.IsNullOrEmpty(sIMGUID) = False Then
                            oBDInfo.MirrorOriginal = IManageHandler.GetIMDocument(sIMGUID, msTempFolder)
                            oBDInfo.MirrorUpToDate = False
                            oBDInfo.MirrorRegenerate = True
                        Else
                            oBDInfo.MirrorOriginal = oBDInfo.FileLocation
                            oBDInfo.MirrorUpToDate = False
                            oBDInfo.MirrorRegenerate = True
                        End If
                    Else 'Folder path exists
                        ' Uses the folder's creation time. CreateMirrorDoc deletes and recreates
                        ' its target folder, so a rebuilt mirror gets a fresh time. A folder
                        ' created at 10:00 for a document dated 11:00 is flagged for regeneration.
                        If Directory.GetCreationTime(oBDInfo.MirrorPath) < oBDInfo.DocumentDateTime Then
                            'Need to re-save the Mirror Documents
                            If String.IsNullOrEmpty(sIMGUID) = False Then
                                oBDInfo.MirrorOriginal = IManageHandler.GetIMDocument(sIMGUID, msTempFolder)
                                oBDInfo.MirrorUpToDate = False
                                oBDInfo.MirrorRegenerate = True
                            Else
                                oBDInfo.MirrorOriginal = oBDInfo.FileLocation
                                oBDInfo.MirrorUpToDate = False
                                oBDInfo.MirrorRegenerate = True
                            End If
                        Else
                            ' An up-to-date mirror leaves MirrorOriginal as it was, because
                            ' nothing needs to be converted.
                            oBDInfo.MirrorUpToDate = True
                            oBDInfo.MirrorRegenerate = False
                        End If

                    End If
                Catch ex As Exception
                    MsgBox("Cannot check the mirror of document: " & oBDInfo.DocumentName & vbNewLine & ex.Message)
                End Try


            Next

        Next


        ' The list is bound only after every section has been checked, so the document objects it
        ' reaches already carry the mirror fields set above.
        lvGenPreprocessing.ItemsSource = lBSIPreprocessList
        BGenRenderSettings.Visibility = Windows.Visibility.Hidden
        BGenOutputSettings.Visibility = Windows.Visibility.Hidden
        BGenLoading.Visibility = Windows.Visibility.Hidden
        BGenPreprocessing.Visibility = Windows.Visibility.Visible
        BGenProcessDocs.Visibility = Windows.Visibility.Hidden
        BGenCopyDocs.Visibility = Windows.Visibility.Hidden
        BGenReady.Visibility = Windows.Visibility.Hidden
        BGenAddDocsToBrief.Visibility = Windows.Visibility.Hidden
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Rebuilds the mirror folder sMirror from the file sOriginal and returns whether a converter,
    ''' or the fallback, succeeded.
    ''' </summary>
    Private Function CreateMirrorDoc(ByVal sOriginal As String, ByVal sMirror As String) As Boolean

        Try
            ' The old folder is deleted with all its contents before being recreated, so no stale
            ' output survives and the creation time is reset. If this step fails, False is
            ' returned without trying the fallback.
            If Directory.Exists(sMirror) = True Then Directory.Delete(sMirror, True)
            If Directory.Exists(sMirror) = False Then Directory.CreateDirectory(sMirror)
        Catch ex As Exception
            Return False
        End Try


        Dim sExt As String = ""
        Try
            ' Takes the upper-cased text after the last dot, so "C:\x\Report.Docx" gives "DOCX". A
            ' name with no dot upper-cases the whole path and lands in Case Else; a Nothing path
            ' leaves sExt empty.
            sExt = sOriginal.Substring(sOriginal.LastIndexOf(".") + 1).ToUpper
        Catch ex As Exception
        End Try

        Dim sGUID As String = Guid.NewGuid.ToString

        ' The GUID without hyphens is 32 hex characters. It names the scratch folder and is passed
        ' to every converter and to the fallback, so they all share that folder.
        sGUID = sGUID.Replace("-", "")

        Dim sTempFolder As String = System.IO.Path.GetTempPath

        If Right(sTempFolder, 1) <> "\" Then sTempFolder = sTempFolder + "\"
        sTempFolder = sTempFolder + sGUID
        If Directory.Exists(sTempFolder) = False Then Directory.CreateDirectory(sTempFolder)


        Dim bGood As Boolean

        Select Case sExt
            Case "MSG"
                bGood = CreateMirrorMSG(sOriginal, sMirror, sGUID)
            Case "PDF"
                bGood = CreateMirrorPDF(sOriginal, sMirror, sGUID)
            Case "TIF", "TIFF"
                bGood = CreateMirrorTIF(sOriginal, sMirror, sGUID)
            Case "DOC", "DOCX", "RTF", "TXT", "HTM", "HTML"
                bGood = CreateMirrorWord(sOriginal, sMirror, sGUID, False)
            Case "XLS", "XLSX", "CSV"
                bGood = CreateMirrorExcel(sOriginal, sMirror, sGUID)
            Case "PPT", "PPTX"
                bGood = CreateMirrorPowerpoint(sOriginal, sMirror, sGUID)
            Case "JPG", "JPEG", "JPE", "JIF", "GIF", "BMP", "PNG"
                bGood = CreateMirrorIMG(sOriginal, sMirror, sGUID)
            Case Else
                bGood = False
        End Select
        ' Any False result, including an unlisted extension, goes to the fallback with the same
        ' GUID.
        If bGood = False Then
            bGood = CreateMirrorFallback(sOriginal, sMirror, sGUID)
        End If

        Try
            ' Removes the whole scratch folder, including a Fallback subfolder left by a failed
            ' fallback. Errors are ignored.
            If Directory.Exists(sTempFolder) = True Then Directory.Delete(sTempFolder, True)
        Catch ex As Exception

        End Try


        Return bGood

    End Function

    ''' <summary>
    ''' Makes a mirror for files that the typed converters could not handle by producing HTML and
    ''' passing it to CreateMirrorWord with its last argument True.
    ''' </summary>
    Private Function CreateMirrorFallback(ByVal sOriginal As String, ByVal sMirror As String, ByVal sGuid As String) As Boolean

        'if sGuid not given, make one to work in
        If String.IsNullOrEmpty(sGuid) = True Then sGuid = Guid.NewGuid.ToString.Replace("-", "")

        Dim sTempFolder As String = System.IO.Path.GetTempPath
        Dim sExt As String = ""
        If Right(sTempFolder, 1) <> "\" Then sTempFolder = sTempFolder + "\"
        sTempFolder = sTempFolder + sGuid

        'CONVERT DOCUMENT
        Dim sHTML As String

        ' The KHDTSearch converter writes its HTML to OutputString instead of to a file.
        If File.Exists(sOriginal) Then
            Dim oDConverter As New KHDTSearch.Converter
            oDConverter.InputFile = sOriginal
            oDConverter.OutputFormat = KHDTSearch.Converter.OutputFormats.Html
            oDConverter.OutputToString = True
            oDConverter.Execute()
            sHTML = oDConverter.OutputString
            oDConverter = Nothing

        Else
            'HTML Doc can be a file not found
            'Or Html Document can be file cannot be processed

            sHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
            sHTML = sHTML & vbCrLf & "<html>"
            sHTML = sHTML & vbCrLf & "  <head>"
            sHTML = sHTML & vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
            sHTML = sHTML & vbCrLf & "    <title>Evlavel Software &amp; Services for your Firm</title>"
            sHTML = sHTML & vbCrLf & "  </head>"
            sHTML = sHTML & vbCrLf & ""
            sHTML = sHTML & vbCrLf & "  <body>"
            sHTML = sHTML & vbCrLf & "    <div style=""position: absolute; width: 300px; border: solid; border-color: #404080; padding: 10px;"">"
            sHTML = sHTML & vbCrLf & "<span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>File: " & New Uri(sOriginal).AbsoluteUri & " cannot be found."
            sHTML = sHTML & vbCrLf & "    </div>"
            sHTML = sHTML & vbCrLf & "  </body>"
            sHTML = sHTML & vbCrLf & "</html>"

        End If

        ' An empty result means the file existed but gave no HTML, so this notice says "cannot be
        ' processed" rather than "cannot be found".
        If String.IsNullOrEmpty(sHTML) = True Then
            sHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
            sHTML = sHTML & vbCrLf & "<html>"
            sHTML = sHTML & vbCrLf & "  <head>"
            sHTML = sHTML & vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
            sHTML = sHTML & vbCrLf & "    <title>Evlavel Software &amp; Services for your Firm</title>"
            sHTML = sHTML & vbCrLf & "  </head>"
            sHTML = sHTML & vbCrLf & ""
            sHTML = sHTML & vbCrLf & "  <body>"
            sHTML = sHTML & vbCrLf & "    <div style=""position: absolute; width: 300px; border: solid; border-color: #404080; padding: 10px;"">"
            sHTML = sHTML & vbCrLf & "<span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>File: " & New Uri(sOriginal).AbsoluteUri & " cannot be processed and cannot be included in your Brief."
            sHTML = sHTML & vbCrLf & "    </div>"
            sHTML = sHTML & vbCrLf & "  </body>"
            sHTML = sHTML & vbCrLf & "</html>"
        End If


        ' The HTML is written to Mirr.html in a Fallback subfolder of the scratch folder, so it is
        ' kept apart from other files there.
        sTempFolder = sTempFolder + "\Fallback"
        If Directory.Exists(sTempFolder) = False Then Directory.CreateDirectory(sTempFolder)
        File.WriteAllText(sTempFolder + "\Mirr.html", sHTML, System.Text.Encoding.UTF8)


        'CONVERT DOCUMENTS
        Dim bGood As Boolean

        ' Only the first file with an HTML extension is rendered. Exit For stops the loop after it
        ' whether or not that succeeded, and other extensions are skipped.
        Dim sTmps As String() = Directory.GetFiles(sTempFolder)
        Dim sTmp As String
        For Each sTmp In sTmps

            sExt = ""
            Try
                sExt = sTmp.Substring(sTmp.LastIndexOf(".") + 1).ToUpper
                sTmp = sTmp.Substring(sTmp.LastIndexOf("\") + 1)
                Select Case sExt
                    Case "HTML"
                        bGood = CreateMirrorWord(sTempFolder + "\" + sTmp, sMirror, sGuid, True)
                        'No need to copy in the .html - no need for redirection//
                        If bGood = True Then

                            Try
                                ' sTempFolder now points at the Fallback subfolder, so only that
                                ' subfolder is removed here.
                                Directory.Delete(sTempFolder, True)
                            Catch ex As Exception

                            End Try
                            Return True

                        End If
                        Exit For
                End Select

            Catch ex As Exception

            End Try

        Next
        'We are not going to convert a document that did not previously convert - we want to retain original version w/o conversion


        Return False
    End Function


End Class
