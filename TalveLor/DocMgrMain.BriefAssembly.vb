Option Explicit On

Imports System.IO
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports GalvoNix
Imports Microsoft.Office.Interop
Imports System.Threading
Imports System.Windows.Forms


Partial Public Class DocMgrMain
    Inherits System.Windows.Window

    Private Sub CopyBriefLocal()

        ' Initialize progress bars
        pbCopyDocsSection.Value = 0
        pbCopyDocsSection.Maximum = 1
        pbCopyDocsSection.Minimum = 0
        pbCopyDocsDocuments.Value = 0
        pbCopyDocsDocuments.Maximum = 1
        pbCopyDocsDocuments.Minimum = 0
        BGenOutputSettings.Visibility = Windows.Visibility.Collapsed
        BGenCopyDocs.Visibility = Windows.Visibility.Visible
        ' Closing can be requested while messages are pumped, so ClosingDown is checked after each
        ' DoEvents and the window is closed at once.
        System.Windows.Forms.Application.DoEvents()
        Try
            If ClosingDown = True Then
                KillMyTimers(True)
                Me.Close()
                Return
            End If
        Catch ex As Exception
        End Try

        BusyOrNot.SetBusy()

        ' ***************************
        ' STEP 1 : Copy all docuemnts to local storage
        ' ***************************
        ' We do this in order to prevent a situation where we need to pull down a history doc multiple times
        ' from the database (and that may be stored in a remote location) in order to add it to the brief
        ' in the various sections.

        ' This will delete any existing Local copy of the Brief documents that exist from a prior copy
        ' And then it will copy all of the brief documents to the Local storage, renaming them 1,2,3 etc
        ' to track their order within the brief

        ' NOTE: It only copies brief documents that we will actually be pre-processing and including in the
        ' brief.  That means that if a full copy of a history doc is also in the brief, it will be
        ' skipped and the we will grab the latest copy of the full history for inclusion in the brief.
        Dim oItem As BriefSectionItem
        Dim colSect As List(Of BriefSectionItem) = lvGenPreprocessing.ItemsSource
        Dim oBDoc As BriefDocInfo
        Dim sTargetFolder As String

        ' Cycle through the grid to get a sense of how many section subfolders and how many documents we need
        ' to copy for the progress bar
        For Each oItem In colSect
            For Each oBDoc In oItem.SectionDocuments
                ' Delete and recreate the mirror for our current brief sections ... either because we have changed something
                ' or we dont know if it has changed or not
                If oBDoc.MirrorUpToDate = False Or oBDoc.MirrorRegenerate = True Then
                    ' This block of code will cause us to start again with the mirror for this document
                    Try
                        If Directory.Exists(oBDoc.MirrorPath) = True Then
                            Directory.Delete(oBDoc.MirrorPath)
                        End If
                    Catch ex As Exception
                    End Try
                    ' The settings panel is shown again before the message, so the user is left on
                    ' the screen where pre-processing can be redone.
                    BGenOutputSettings.Visibility = Windows.Visibility.Visible
                    BGenCopyDocs.Visibility = Windows.Visibility.Collapsed
                    System.Windows.Forms.Application.DoEvents()
                    Try
                        If ClosingDown = True Then
                            KillMyTimers(True)
                            Me.Close()
                            Return
                        End If
                    Catch ex As Exception
                    End Try
                    MsgBox("Cannot generate brief. Please make sure that all your documents have been pre-processed.", MsgBoxStyle.Exclamation, "Cannot generate brief")
                    Try
                        If ClosingDown = True Then
                            KillMyTimers(True)
                            Me.Close()
                        End If
                        ' Return runs whether or not the window is closing, so generation never
                        ' continues past this message.
                        Return
                    Catch ex As Exception
                        Return
                    End Try
                End If
                ' If we only have the original doc, then we have to have pre-processed it or we cannot print it
                Dim boolDirExists As Boolean = False
                Try
                    boolDirExists = Directory.Exists(oBDoc.MirrorPath)
                Catch ex As Exception
                End Try
                If boolDirExists = False Then
                    BGenOutputSettings.Visibility = Windows.Visibility.Visible
                    BGenCopyDocs.Visibility = Windows.Visibility.Collapsed
                    System.Windows.Forms.Application.DoEvents()
                    Try
                        If ClosingDown = True Then
                            KillMyTimers(True)
                            Me.Close()
                            Return
                        End If
                    Catch ex As Exception
                    End Try
                    MsgBox("Cannot generate brief. Please make sure that all your documents have been pre-processed.", MsgBoxStyle.Exclamation, "Cannot generate brief")
                    Try
                        If ClosingDown = True Then
                            KillMyTimers(True)
                            Me.Close()
                        End If
                        Return
                    Catch ex As Exception
                        Return
                    End Try
                End If
            Next
        Next

        ' Save user preferences if necessary
        Dim objRegKey As RegistryKey = GetAppRegistryKey()
        ' Settings are stored as the combo index in string form, so reordering a combo's items
        ' changes what stored values mean. When nothing is selected, the defaults are order 0,
        ' footer offset 0 and page numbering 2.
        If cboOutputOrder.SelectedIndex < 0 Then
            objRegKey.SetValue("OutputPrintOrder", "0", RegistryValueKind.String)
        Else
            objRegKey.SetValue("OutputPrintOrder", cboOutputOrder.SelectedIndex.ToString, RegistryValueKind.String)
        End If
        If cboOutputFooterOffset.SelectedIndex < 0 Then
            objRegKey.SetValue("OutputFooterOffset", "0", RegistryValueKind.String)
        Else
            objRegKey.SetValue("OutputFooterOffset", cboOutputFooterOffset.SelectedIndex.ToString, RegistryValueKind.String)
        End If
        If cboOutputPageNumbering.SelectedIndex < 0 Then
            objRegKey.SetValue("OutputPageNumbering", "2", RegistryValueKind.String)
        Else
            objRegKey.SetValue("OutputPageNumbering", cboOutputPageNumbering.SelectedIndex.ToString, RegistryValueKind.String)
        End If
        If chkOutputPageTotals.IsChecked = True Then
            objRegKey.SetValue("OutputIncludeTotals", "True", RegistryValueKind.String)
        Else
            objRegKey.SetValue("OutputIncludeTotals", "False", RegistryValueKind.String)
        End If
        If chkOutputFooterBold.IsChecked = True Then
            objRegKey.SetValue("OutputFontBold", "True", RegistryValueKind.String)
        Else
            objRegKey.SetValue("OutputFontBold", "False", RegistryValueKind.String)
        End If
        If chkOutputNoFooter.IsChecked = True Then
            objRegKey.SetValue("OutputNoFooter", "True", RegistryValueKind.String)
        Else
            objRegKey.SetValue("OutputNoFooter", "False", RegistryValueKind.String)
        End If
        If chkOutputLeftAlignTOC.IsChecked = True Then
            objRegKey.SetValue("LeftAlignTOC", "True", RegistryValueKind.String)
        Else
            objRegKey.SetValue("LeftAlignTOC", "False", RegistryValueKind.String)
        End If
        Try
            ' SelectedItem.content is late-bound. With no selection, or text that CInt rejects,
            ' the catch writes 7 to both the registry and mnFooterFontsize, replacing a value just
            ' saved.
            objRegKey.SetValue("OutputFooterFontsize", cboOutputFooterFont.SelectedItem.content, RegistryValueKind.String)
            mnFooterFontsize = CInt(cboOutputFooterFont.SelectedItem.content)
        Catch ex As Exception
            objRegKey.SetValue("OutputFooterFontsize", "7", RegistryValueKind.String)
            mnFooterFontsize = 7
        End Try

        ' Initialize progress bars
        pbCopyDocsSection.Value = 0
        pbCopyDocsSection.Maximum = 1
        pbCopyDocsSection.Minimum = 0
        pbCopyDocsDocuments.Value = 0
        pbCopyDocsDocuments.Maximum = 1
        pbCopyDocsDocuments.Minimum = 0
        BGenOutputSettings.Visibility = Windows.Visibility.Collapsed
        BGenCopyDocs.Visibility = Windows.Visibility.Visible
        System.Windows.Forms.Application.DoEvents()
        Try
            If ClosingDown = True Then
                KillMyTimers(True)
                Me.Close()
                Return
            End If
        Catch ex As Exception
        End Try

        ' Get a Local Folder for our temp brief stuff
        msBriefTempFolder = CreateATempFolder(False)
        If Right(msBriefTempFolder, 1) <> "\" Then
            msBriefTempFolder = msBriefTempFolder & "\"
        End If

        ' Set up the progress bar
        pbCopyDocsSection.Maximum = colSect.Count
        Dim sDocPath As String

        ' Start cycling through the documents and copy them to Local storage in the brief section subfolders.  Also
        ' prior to copying a particular document, run it through final preprocessing steps.
        For Each oItem In colSect
            ' Set constant so we know it is not not processed before
            oItem.TotalSectionPages = 0
            pbCopyDocsSection.Value = pbCopyDocsSection.Value + 1
            pbCopyDocsDocuments.Value = 0
            pbCopyDocsDocuments.Maximum = oItem.SectionDocuments.Count

            ' Set up local subfolder for this Brief Section
            sTargetFolder = msBriefTempFolder & MakeFilePathSafe(oItem.Section)
            ' If the folder cannot be created, the loop still goes on. Copies into it then fail
            ' inside the per-document catch.
            If Directory.Exists(sTargetFolder) = False Then
                Try
                    Directory.CreateDirectory(sTargetFolder)
                Catch ex As Exception
                    MsgBox("Cannot create local folder for Brief Section: " & oItem.Section, MsgBoxStyle.Exclamation, "Cannot create Brief")
                End Try
            End If
            If Right(sTargetFolder, 1) <> "\" Then
                sTargetFolder = sTargetFolder & "\"
            End If

            ' cycle through the documents in this section and copy them to the appropriate brief folder
            BGenCopyDocsCurrentDoc.Text = ""
            BGenCopyDocsCurrentSection.Content = oItem.Section
            System.Windows.Forms.Application.DoEvents()
            Try
                If ClosingDown = True Then
                    KillMyTimers(True)
                    Me.Close()
                    Return
                End If
            Catch ex As Exception
            End Try

            ' Cycle through the documents
            For Each oBDoc In oItem.SectionDocuments
                ' Set constant so we know it is not not processed before
                oBDoc.TotalDocPages = 0

                ' Update screen
                BGenCopyDocsCurrentDoc.Text = oBDoc.DocumentName
                pbCopyDocsDocuments.Value = pbCopyDocsDocuments.Value + 1
                System.Windows.Forms.Application.DoEvents()
                Try
                    If ClosingDown = True Then
                        KillMyTimers(True)
                        Me.Close()
                        Return
                    End If
                Catch ex As Exception
                End Try

                ' Execute a local copy of the last mirror made
                Try
                    ' The local folder is named after the last segment of MirrorPath. For example,
                    ' a MirrorPath ending "\12" gives sTargetFolder & "12". Any exception in this
                    ' block is shown and skips the rest of this document's files, keeping the
                    ' counts made so far.
                    oBDoc.LocalCopy = sTargetFolder & oBDoc.MirrorPath.Substring(oBDoc.MirrorPath.LastIndexOf("\") + 1)
                    ' Cannot just leave it ... otherwise there could be random stuff in this folder
                    If Directory.Exists(oBDoc.LocalCopy) = True Then
                        ' Directory.Delete without the recursive flag only removes an empty
                        ' folder. A folder with files in it throws, and the catch below then skips
                        ' the whole copy for this document.
                        Directory.Delete(oBDoc.LocalCopy)
                    End If
                    Directory.CreateDirectory(oBDoc.LocalCopy)

                    ' Perform a file copy to make the BriefDoc Local (just in case it was coming from a network location)
                    For Each sDocPath In Directory.GetFiles(oBDoc.MirrorPath)
                        oItem.TotalSectionPages = oItem.TotalSectionPages + 1
                        oBDoc.TotalDocPages = oBDoc.TotalDocPages + 1
                        ' sDocPath.Substring keeps the leading backslash, so LocalCopy needs no
                        ' trailing one; for example "C:\T\Sec\12" plus "\p1.tif" gives
                        ' "C:\T\Sec\12\p1.tif". The page totals are file counts: each file in a
                        ' mirror folder counts as one page.
                        File.Copy(sDocPath, oBDoc.LocalCopy & sDocPath.Substring(sDocPath.LastIndexOf("\")))
                    Next
                Catch ex As Exception
                    MsgBox("Cannot copy document: " & oBDoc.DocumentName & " for Brief Section: " & oItem.Section & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Cannot create Brief")
                End Try

            Next

        Next

        ' Now Run through and sort the results base on user preferences
        For Each oItem In colSect
            ' The sort works on whatever colDocuments holds, so it must be assigned before each
            ' call. The bounds are inclusive, so an empty section passes (0, -1). Any index other
            ' than 0, 1 or 2 leaves the order as it is.
            BriefDocSorting.colDocuments = oItem.SectionDocuments
            Select Case cboOutputOrder.SelectedIndex
                Case 0
                    BriefDocSorting.QuickSortOriginal(0, BriefDocSorting.colDocuments.Count - 1)
                Case 1
                    BriefDocSorting.QuickSortDateUp(0, BriefDocSorting.colDocuments.Count - 1)
                Case 2
                    BriefDocSorting.QuickSortDocUp(0, BriefDocSorting.colDocuments.Count - 1)
            End Select
        Next

        ' move to the output screen
        cboReadyToGo.SelectedIndex = 3
        Try
            cboReadyToGo.SelectedIndex = objRegKey.GetValue("PreferredOutput", "3")
        Catch ex As Exception
        End Try
        BGenCopyDocs.Visibility = Windows.Visibility.Collapsed
        BGenReady.Visibility = Windows.Visibility.Visible

    End Sub

    ' Just returns to the main brief screen
    Private Sub btnBGenReadyCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBGenReadyCancel.Click

        BriefOpen(0, 0)

    End Sub

    ' Moves back to the output settings screen
    Private Sub btnBGenReadyPrevious_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBGenReadyPrevious.Click

        ' First, revert order to default before proceeding to last screen
        Dim colSect As List(Of BriefSectionItem) = lvGenPreprocessing.ItemsSource
        Dim oItem As BriefSectionItem
        For Each oItem In colSect
            BriefDocSorting.colDocuments = oItem.SectionDocuments
            BriefDocSorting.QuickSortOriginal(0, BriefDocSorting.colDocuments.Count - 1)
        Next

        ' resort the grid
        lvGenPreprocessing.ItemsSource = Nothing
        lvGenPreprocessing.ItemsSource = colSect

        ' switch the screen
        BGenReady.Visibility = Windows.Visibility.Collapsed
        BGenOutputSettings.Visibility = Windows.Visibility.Visible

    End Sub

    ' User chooses to finish brief generation, preprocessing each doc, printing to PDF and saving the output
    ' to a network location
    Private Sub btnBGenReadyFinish_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBGenReadyFinish.Click

        ' Determine page files from which we will print (record in document records)
        If AddDocsIntoBrief() = False Then
            BriefOpen(0, 0)
            Return
        End If

        Dim oBrief As BriefInfo = lvBriefs.SelectedItem
        Dim bExist As Boolean
        Dim sBriefPath As String
        BGenAddDocsProgress.Text = "Copying Brief to Network Location"
        System.Windows.Forms.Application.DoEvents()
        If ClosingDown = True Then
            Try
                KillMyTimers(True)
            Catch ex As Exception
            End Try
            Return
        End If

        ' Now copy to the location on the server
        Dim sOriginalBrief As String
        bExist = False
        Try
            ' delete brief pdf 
            sBriefPath = oBrief.Location
            bExist = File.Exists(sBriefPath)
            If bExist = True Then
                File.Delete(sBriefPath)
            End If
            ' delete brief doc
            bExist = File.Exists(sBriefPath.Substring(0, sBriefPath.LastIndexOf(".")) & ".doc")
            If bExist = True Then
                File.Delete(sBriefPath.Substring(0, sBriefPath.LastIndexOf(".")) & ".doc")
            End If

            ' copy brief
            If cboReadyToGo.SelectedIndex = 1 Or cboReadyToGo.SelectedIndex = 3 Then
                ' copy brief doc
                sOriginalBrief = msBriefTempFolder & "Brief.doc"
                bExist = File.Exists(sOriginalBrief)
                If bExist = False Then
                    ' The earlier network copies are already deleted by this point, so returning
                    ' here leaves no brief at the location.
                    MsgBox("Cannot find Temporary Brief document at: " & sOriginalBrief & vbCrLf & vbCrLf & "Brief was not stored.", MsgBoxStyle.Exclamation, "Brief was not stored")
                    Return
                End If
                File.Copy(sOriginalBrief, sBriefPath.Substring(0, sBriefPath.LastIndexOf(".")) & ".doc")
            End If

            If cboReadyToGo.SelectedIndex = 2 Or cboReadyToGo.SelectedIndex = 3 Then
                ' Copy Brief PDF
                sOriginalBrief = msBriefTempFolder & "Brief.pdf"
                bExist = File.Exists(sOriginalBrief)
                If bExist = False Then
                    MsgBox("Cannot find Temporary Brief document at: " & sOriginalBrief & vbCrLf & vbCrLf & "Brief was not stored.", MsgBoxStyle.Exclamation, "Brief was not stored")
                    Return
                End If
                ' File.Copy does not overwrite; the delete above is what keeps this target free.
                File.Copy(sOriginalBrief, sBriefPath)
            End If

            ' Finished ... alert and go back to latest brief
            MsgBox("Brief was generated successfully!", MsgBoxStyle.Information, "Generation complete.")
            BriefOpen(0, 0)

        Catch ex As Exception
            ' Any failure in the copy steps shows the full exception, then opens the local temp
            ' folder so the user can copy the brief by hand.
            MsgBox("Error copying Brief to network location:" & vbCrLf & vbCrLf & ex.ToString & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Brief was not created successfully!")
            MsgBox("A local copy of the brief was stored on your PC. The system will now open the folder so you can manually copy the brief to the desired location.", MsgBoxStyle.Information, "Local copy available")
            System.Diagnostics.Process.Start("explorer.exe", msBriefTempFolder)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the brief in Word from the page images that CopyBriefLocal left in each document's
    ''' LocalCopy folder: a contents page listing the sections, then every section's documents with
    ''' one picture per page image, each document bookmarked, and the footer the output settings ask
    ''' for. Brief.doc (Word 97-2003) and Brief.pdf are written to msBriefTempFolder and True is
    ''' returned. When a step fails the user is told why, Word is closed and False is returned; False
    ''' is also returned when the window starts closing.
    ''' </summary>
    Private Function AddDocsIntoBrief() As Boolean

        Dim colSect As List(Of BriefSectionItem) = lvGenPreprocessing.ItemsSource
        Dim oItem As BriefSectionItem
        Dim oBDoc As BriefDocInfo

        ' Read back the output settings CopyBriefLocal saved. If the key cannot be read, the values
        ' not yet read keep these defaults, which are the ones GenRendNext uses.
        Dim nFooterOffset As Integer = 0
        Dim nPageNumbering As Integer = 2
        Dim bIncludeTotals As Boolean = True
        Dim bFontBold As Boolean = False
        Dim bNoFooter As Boolean = False
        Dim bLeftAlignTOC As Boolean = False
        Try
            Dim oRegKey As RegistryKey = RegCode.GetAppRegistryKey()
            nFooterOffset = CInt(oRegKey.GetValue("OutputFooterOffset", "0").ToString)
            nPageNumbering = CInt(oRegKey.GetValue("OutputPageNumbering", "2").ToString)
            bIncludeTotals = (oRegKey.GetValue("OutputIncludeTotals", "True").ToString <> "False")
            bFontBold = (oRegKey.GetValue("OutputFontBold", "False").ToString = "True")
            bNoFooter = (oRegKey.GetValue("OutputNoFooter", "False").ToString = "True")
            bLeftAlignTOC = (oRegKey.GetValue("LeftAlignTOC", "False").ToString = "True")
        Catch ex As Exception
        End Try
        ' Page numbers appear only in the footer, so with no footer the contents page shows none either.
        Dim bNumbered As Boolean = (bNoFooter = False And nPageNumbering > 0)

        ' Page geometry in points for A4 portrait (595 x 842). A wide footer offset puts the footer
        ' twice as far from the bottom edge, and the bottom margin keeps room for the footer line so
        ' each page picture, sized to the area between the margins, stays on its own page.
        Dim nMargin As Single = 36
        Dim nFooterDistance As Single = If(nFooterOffset = 1, 72, 36)
        Dim nBottomMargin As Single = If(bNumbered, nFooterDistance + 24, nMargin)
        Dim nAreaWidth As Single = 595 - 2 * nMargin
        Dim nAreaHeight As Single = 842 - nMargin - nBottomMargin - 12

        BGenReady.Visibility = Windows.Visibility.Collapsed
        BGenAddDocsToBrief.Visibility = Windows.Visibility.Visible
        BGenAddDocsProgress.Text = "Preparing Brief"
        BGenAddDocsCurrentSection.Content = ""
        BGenAddDocsCurrentDoc.Text = ""
        pbAddDocsSection.Minimum = 0
        pbAddDocsSection.Maximum = colSect.Count
        pbAddDocsSection.Value = 0
        pbAddDocsDocuments.Minimum = 0
        pbAddDocsDocuments.Maximum = 1
        pbAddDocsDocuments.Value = 0
        BusyOrNot.SetBusy()
        System.Windows.Forms.Application.DoEvents()
        If ClosingDown = True Then
            KillMyTimers(True)
            Me.Close()
            Return False
        End If

        ' ***************************
        ' STEP 1 : List the page images and work out the page numbers
        ' ***************************
        ' This is done before Word starts so that the contents page can show the page ranges. Pages
        ' are numbered from the first document page: the contents page is a Word section of its own
        ' and carries no number, so its length never shifts the numbers.
        Dim dicPages As New Dictionary(Of BriefDocInfo, List(Of String))
        Dim lPages As List(Of String)
        Dim sFile As String
        Dim nBriefPages As Integer = 0
        Dim nFrom, nTo As Integer
        For Each oItem In colSect
            oItem.FirstSectionPage = nBriefPages + 1
            oItem.TotalSectionPages = 0
            For Each oBDoc In oItem.SectionDocuments
                ' LocalCopy is a folder with one image file per page. Only image files are taken, so
                ' a stray file such as a thumbnail cache never becomes a page.
                lPages = New List(Of String)
                Try
                    For Each sFile In Directory.GetFiles(oBDoc.LocalCopy)
                        Select Case Path.GetExtension(sFile).ToUpper
                            Case ".PNG", ".JPG", ".JPEG", ".JPE", ".JIF", ".GIF", ".BMP", ".TIF", ".TIFF"
                                lPages.Add(sFile)
                        End Select
                    Next
                Catch ex As Exception
                End Try
                ' CopyBriefLocal swallows failed copies, so a document can arrive here without pages.
                ' A brief silently missing a document is worse than no brief.
                If lPages.Count = 0 Then
                    MsgBox("Cannot generate brief. No pages were found for document '" & oBDoc.DocumentName & "' in section '" & oItem.Section & "'. Please pre-process the brief again.", MsgBoxStyle.Exclamation, "Cannot generate brief")
                    Return False
                End If
                ' Shorter names first keeps unpadded page names in order (p2 before p10); names of the
                ' same length, such as Page_0001.png, sort by name.
                lPages.Sort(Function(s1 As String, s2 As String) If(s1.Length = s2.Length, String.Compare(s1, s2, StringComparison.OrdinalIgnoreCase), s1.Length.CompareTo(s2.Length)))
                dicPages(oBDoc) = lPages
                oBDoc.TotalDocPages = lPages.Count
                oBDoc.BriefPageNumber = nBriefPages + 1
                ' The contents numbers follow the footers: section-relative when each section restarts.
                oBDoc.BriefTOCPageNumber = If(nPageNumbering = 1, oItem.TotalSectionPages + 1, oBDoc.BriefPageNumber)
                oItem.TotalSectionPages = oItem.TotalSectionPages + lPages.Count
                nBriefPages = nBriefPages + lPages.Count
            Next
            ' The contents line is the section title with its page range, when pages are numbered.
            oItem.SectionTOC = oItem.Section
            If bNumbered = True And oItem.TotalSectionPages > 0 Then
                nFrom = If(nPageNumbering = 1, 1, oItem.FirstSectionPage)
                nTo = nFrom + oItem.TotalSectionPages - 1
                oItem.SectionTOC = oItem.Section & "   (" & If(nFrom = nTo, "page " & nFrom, "pages " & nFrom & " - " & nTo) & ")"
            End If
        Next

        ' ***************************
        ' STEP 2 : Start Word on a new Brief.doc and write the contents page
        ' ***************************
        ' ReopenBriefDocument opens Brief.doc when it exists, so the file of an earlier attempt is
        ' removed first and a new one is made. From here on, failures are collected in sFailure so
        ' that Word is always closed before the user is told.
        Dim sFailure As String = ""
        Dim bClosing As Boolean = False
        Dim sPdf As String = msBriefTempFolder & "Brief.pdf"
        Dim oSel As Word.Selection
        Try
            File.Delete(msBriefTempFolder & "Brief.doc")
            File.Delete(sPdf)
        Catch ex As Exception
        End Try
        BGenAddDocsProgress.Text = "Adding Table of Contents"
        System.Windows.Forms.Application.DoEvents()
        If ClosingDown = True Then
            KillMyTimers(True)
            Me.Close()
            Return False
        End If
        If ReopenBriefDocument() = False Then
            sFailure = "Word could not be started, or Brief.doc could not be created in " & msBriefTempFolder & "."
        Else
            Try
                moBriefTempDoc.PageSetup.PaperSize = Word.WdPaperSize.wdPaperA4
                moBriefTempDoc.PageSetup.Orientation = Word.WdOrientation.wdOrientPortrait
                moBriefTempDoc.PageSetup.TopMargin = nMargin
                moBriefTempDoc.PageSetup.LeftMargin = nMargin
                moBriefTempDoc.PageSetup.RightMargin = nMargin
                moBriefTempDoc.PageSetup.BottomMargin = nBottomMargin
                moBriefTempDoc.PageSetup.FooterDistance = nFooterDistance
                oSel = moBriefApp.Selection
                ' The contents page is bookmarked as well: after a failed step, a reopened brief
                ' without this bookmark is a new empty document, not the saved Brief.doc.
                moBriefTempDoc.Bookmarks.Add("BriefContents", oSel.Range)
                oSel.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphCenter
                oSel.ParagraphFormat.SpaceBefore = 0
                oSel.ParagraphFormat.SpaceAfter = 6
                oSel.Font.Bold = True
                oSel.Font.Size = 14
                oSel.TypeText("Contents")
                oSel.TypeParagraph()
                oSel.TypeParagraph()
                oSel.Font.Bold = False
                oSel.Font.Size = 11
                If bLeftAlignTOC = True Then
                    oSel.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft
                End If
                For Each oItem In colSect
                    oSel.TypeText(oItem.SectionTOC)
                    oSel.TypeParagraph()
                Next
                ' Brief.doc is saved at every step, so ReopenBriefDocument can go back to it.
                moBriefTempDoc.Save()
            Catch ex As Exception
                sFailure = "Word could not write the contents page:" & vbCrLf & vbCrLf & ex.Message
            End Try
        End If

        ' ***************************
        ' STEP 3 : Add the documents, one picture per page
        ' ***************************
        Dim nDocsDone As Integer = 0
        Dim nTry, nPage As Integer
        Dim bFirstInSection As Boolean
        Dim oFooter As Word.HeaderFooter
        Dim oRange As Word.Range
        Dim oShape As Word.InlineShape
        Dim nWidth, nHeight, nScale As Single
        If sFailure = "" Then
            BGenAddDocsProgress.Text = "Adding Documents to Brief"
            For Each oItem In colSect
                BGenAddDocsCurrentSection.Content = oItem.Section
                BGenAddDocsCurrentDoc.Text = ""
                pbAddDocsSection.Value = pbAddDocsSection.Value + 1
                pbAddDocsDocuments.Value = 0
                pbAddDocsDocuments.Maximum = oItem.SectionDocuments.Count
                System.Windows.Forms.Application.DoEvents()
                If ClosingDown = True Then
                    bClosing = True
                    Exit For
                End If

                bFirstInSection = True
                For Each oBDoc In oItem.SectionDocuments
                    BGenAddDocsCurrentDoc.Text = oBDoc.DocumentName
                    pbAddDocsDocuments.Value = pbAddDocsDocuments.Value + 1
                    System.Windows.Forms.Application.DoEvents()
                    If ClosingDown = True Then
                        bClosing = True
                        Exit For
                    End If

                    ' Word can fail part way through a long brief. A failed document is tried once
                    ' more in a fresh Word on the Brief.doc saved after the previous document, which
                    ' drops whatever the failed try had added.
                    For nTry = 1 To 2
                        Try
                            oSel = moBriefApp.Selection
                            oSel.EndKey(Word.WdUnits.wdStory)
                            If bFirstInSection = True Then
                                ' Each brief section is a Word section, so its footer and numbering
                                ' can differ from the others.
                                oSel.InsertBreak(Word.WdBreakType.wdSectionBreakNextPage)
                                If bNumbered = True Then
                                    oFooter = moBriefTempDoc.Sections.Last.Footers(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
                                    ' A new Word section copies the numbering of the one before it, so
                                    ' the restart is set on every section. Numbering starts at 1 after
                                    ' the contents page and, with section numbering, in every section.
                                    oFooter.PageNumbers.RestartNumberingAtSection = (nPageNumbering = 1 Or nDocsDone = 0)
                                    oFooter.PageNumbers.StartingNumber = 1
                                    ' With cumulative numbering only the first document section gets a
                                    ' footer of its own; the sections after it stay linked to it.
                                    If nPageNumbering = 1 Or nDocsDone = 0 Then
                                        oFooter.LinkToPrevious = False
                                        ' Built from the end: the total, then the PAGE field before it,
                                        ' then "Page " before both. The totals are known from STEP 1, and
                                        ' a NUMPAGES field would count the contents page too.
                                        oRange = oFooter.Range
                                        If bIncludeTotals = True Then
                                            oRange.Text = " of " & If(nPageNumbering = 1, oItem.TotalSectionPages, nBriefPages)
                                        Else
                                            oRange.Text = ""
                                        End If
                                        oRange.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                                        oRange.Fields.Add(oRange, Word.WdFieldType.wdFieldPage)
                                        oFooter.Range.InsertBefore("Page ")
                                        oFooter.Range.Font.Size = mnFooterFontsize
                                        oFooter.Range.Font.Bold = bFontBold
                                        oFooter.Range.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphCenter
                                    End If
                                End If
                            Else
                                oSel.InsertBreak(Word.WdBreakType.wdPageBreak)
                            End If
                            ' No space around the paragraph and single line spacing, so a picture
                            ' sized to the page area does not spill onto the next page.
                            oSel.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphCenter
                            oSel.ParagraphFormat.SpaceBefore = 0
                            oSel.ParagraphFormat.SpaceAfter = 0
                            oSel.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle
                            oBDoc.BriefBookmark = "BriefDoc_" & (nDocsDone + 1).ToString
                            nPage = 0
                            For Each sFile In dicPages(oBDoc)
                                If nPage > 0 Then oSel.InsertBreak(Word.WdBreakType.wdPageBreak)
                                oShape = oSel.InlineShapes.AddPicture(sFile)
                                ' Page images come at their rendered size, so each is scaled, keeping
                                ' its proportions, to fill the area between the margins.
                                nWidth = oShape.Width
                                nHeight = oShape.Height
                                nScale = Math.Min(nAreaWidth / nWidth, nAreaHeight / nHeight)
                                oShape.Width = nWidth * nScale
                                oShape.Height = nHeight * nScale
                                ' The bookmark covers the document's first page picture.
                                If nPage = 0 Then moBriefTempDoc.Bookmarks.Add(oBDoc.BriefBookmark, oShape.Range)
                                nPage = nPage + 1
                            Next
                            moBriefTempDoc.Save()
                            sFailure = ""
                            Exit For
                        Catch ex As Exception
                            sFailure = "Word could not add document '" & oBDoc.DocumentName & "' of section '" & oItem.Section & "' to the brief:" & vbCrLf & vbCrLf & ex.Message
                            ' ReopenBriefDocument makes a new empty document when Brief.doc cannot be
                            ' opened. Retrying in that would lose the pages added so far, so the
                            ' reopened brief must hold the contents bookmark and one per document done.
                            If nTry = 2 OrElse ReopenBriefDocument() = False OrElse moBriefTempDoc.Bookmarks.Count <> nDocsDone + 1 Then
                                Exit For
                            End If
                        End Try
                    Next
                    If sFailure <> "" Then Exit For
                    nDocsDone = nDocsDone + 1
                    bFirstInSection = False
                Next
                If sFailure <> "" Or bClosing = True Then Exit For
            Next
        End If

        ' ***************************
        ' STEP 4 : Save Brief.doc and export Brief.pdf
        ' ***************************
        If sFailure = "" And bClosing = False Then
            BGenAddDocsProgress.Text = "Saving Brief"
            BGenAddDocsCurrentSection.Content = ""
            BGenAddDocsCurrentDoc.Text = ""
            System.Windows.Forms.Application.DoEvents()
            Try
                ' Word 97-2003 format, as ReopenBriefDocument makes it, to match the "Brief.doc" name
                ' that btnBGenReadyFinish_Click copies.
                moBriefTempDoc.SaveAs(msBriefTempFolder & "Brief.doc", Word.WdSaveFormat.wdFormatDocument)
                BGenAddDocsProgress.Text = "Creating PDF of Brief"
                System.Windows.Forms.Application.DoEvents()
                moBriefTempDoc.ExportAsFixedFormat(sPdf, Word.WdExportFormat.wdExportFormatPDF)
                ' As in CreateMirrorWord, the file can appear after the export returns, so it is
                ' waited for, for up to a minute.
                Dim dStart As Date = Date.Now
                Do While File.Exists(sPdf) = False And ClosingDown = False And DateDiff(DateInterval.Second, dStart, Date.Now) < 60
                    Thread.Sleep(250)
                    System.Windows.Forms.Application.DoEvents()
                Loop
                bClosing = ClosingDown
                If File.Exists(sPdf) = False Then sFailure = "Word did not write " & sPdf & "."
            Catch ex As Exception
                sFailure = "Word could not save the brief in " & msBriefTempFolder & ":" & vbCrLf & vbCrLf & ex.Message
            End Try
        End If

        ' Word is closed whatever happened, without saving: what is wanted is saved already. Any Word
        ' still running, or hung after a failed step, is then ended.
        Try
            If moBriefTempDoc IsNot Nothing Then
                moBriefTempDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(moBriefTempDoc)
            End If
        Catch ex As Exception
        End Try
        moBriefTempDoc = Nothing
        Try
            If moBriefApp IsNot Nothing Then
                moBriefApp.Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(moBriefApp)
            End If
        Catch ex As Exception
        End Try
        moBriefApp = Nothing
        Try
            KillAllOfficeProcesses()
        Catch ex As Exception
        End Try

        If bClosing = True Then
            KillMyTimers(True)
            Me.Close()
            Return False
        End If
        If sFailure <> "" Then
            MsgBox("Cannot generate brief. " & sFailure, MsgBoxStyle.Exclamation, "Cannot generate brief")
            Return False
        End If
        Return True

    End Function

    ' Regenerates Word App for a scenario in which we need to revert due to processing error
    Private Function ReopenBriefDocument() As Boolean

        If moBriefTempDoc IsNot Nothing Then
            Try
                moBriefTempDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges, System.Reflection.Missing.Value, System.Reflection.Missing.Value)
                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(moBriefTempDoc)
                Catch ex As Exception
                End Try
                moBriefTempDoc = Nothing
            Catch ex As Exception
                moBriefTempDoc = Nothing
            End Try
        End If
        If moBriefApp IsNot Nothing Then
            Try
                moBriefApp.Quit(Word.WdSaveOptions.wdDoNotSaveChanges, System.Reflection.Missing.Value, System.Reflection.Missing.Value)
                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(moBriefApp)
                Catch ex As Exception
                End Try
                moBriefApp = Nothing
            Catch ex As Exception
                moBriefApp = Nothing
            End Try
        End If
        KillAllOfficeProcesses()
        Try
            ' If Word cannot start, moBriefApp stays Nothing, both calls below throw into their
            ' catches, and the function returns False.
            moBriefApp = New Word.Application
        Catch ex As Exception
        End Try
        Try
            moBriefTempDoc = moBriefApp.Documents.Open(msBriefTempFolder & "Brief.doc")
        Catch ex As Exception
        End Try
        If moBriefTempDoc Is Nothing Then
            Try
                moBriefTempDoc = moBriefApp.Documents.Add()
                ' Saved as a Word 97-2003 document to match the "Brief.doc" name that the finish
                ' step copies.
                moBriefTempDoc.SaveAs(msBriefTempFolder & "Brief.doc", Word.WdSaveFormat.wdFormatDocument)
            Catch ex As Exception
                moBriefTempDoc = Nothing
            End Try
        End If

        Return moBriefTempDoc IsNot Nothing

    End Function

    ''' <summary>
    ''' Waits for processes named sProcessName that were not in oOfc, the list taken before start.
    ''' Only processes in oThis's session are watched. They are polled every 50 ms while the UI is
    ''' pumped, and any still running after more than 2 seconds are killed.
    ''' </summary>
    Public Sub WaitForEndOf(ByVal oOfc As List(Of System.Diagnostics.Process), ByVal oThis As System.Diagnostics.Process, ByVal sProcessName As String)

        Try
            ' Make sure we dont hang forever
            Dim dDWStart As Date = Date.Now
            Dim bDnWaiting As Boolean = False
            Dim oHoldProcesses() As System.Diagnostics.Process
            Dim oCheckProcess As System.Diagnostics.Process
            Dim bFound As Boolean
            Dim oOrigProcess As System.Diagnostics.Process
            ' The loop ends only after a full pass finds no new process still waiting. Any
            ' exception also ends the wait without notice.
            Do While bDnWaiting = False
                bDnWaiting = True
                oHoldProcesses = System.Diagnostics.Process.GetProcessesByName(sProcessName)
                For Each oCheckProcess In oHoldProcesses
                    ' Check to make sure process was not there pre-start
                    bFound = False
                    ' Processes in other sessions are never waited on or killed.
                    If oCheckProcess.SessionId = oThis.SessionId Then
                        For Each oOrigProcess In oOfc
                            If oOrigProcess.Id = oCheckProcess.Id Then bFound = True
                        Next
                        If bFound = False Then
                            ' process was not in the original list, so wait for it to end
                            If DateDiff(DateInterval.Second, dDWStart, Date.Now) > 2 Then
                                ' kill process which had run for 2 seconds over Word completing
                                oCheckProcess.Kill()
                            Else
                                bDnWaiting = False
                                System.Windows.Forms.Application.DoEvents()
                                Threading.Thread.Sleep(50)
                            End If
                        End If
                    End If
                Next
            Loop
        Catch ex As Exception
        End Try

    End Sub

    ' This section is throw back functionality from when we generated briefs locally to be posted to the system
    Private Sub cboReadyToGo_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboReadyToGo.SelectionChanged
        ' Index 0 is rejected and replaced with 3, which raises this handler again with a harmless
        ' value.
        If cboReadyToGo.SelectedIndex = 0 Then
            MsgBox("This option is not currently supported", MsgBoxStyle.Information, "Cannot create Brief Folder")
            cboReadyToGo.SelectedIndex = 3
        End If

    End Sub

End Class
