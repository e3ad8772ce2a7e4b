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

        ' determine how many documents ALL sections combined contain so we can more accurately estimate
        ' how many pages there will be.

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
                    ' block skips the rest of this document's files, keeping the counts made so
                    ' far.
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

    ' Regenerates Word App for a scenario in which we need to revert due to processing error
    Private Function ReopenBriefDocument() As Boolean

        If moBriefTempDoc Is Nothing = False Then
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
        If moBriefApp Is Nothing = False Then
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
        If moBriefTempDoc Is Nothing = True Then
            Try
                moBriefTempDoc = moBriefApp.Documents.Add()
                ' Saved as a Word 97-2003 document to match the "Brief.doc" name that the finish
                ' step copies.
                moBriefTempDoc.SaveAs(msBriefTempFolder & "Brief.doc", Word.WdSaveFormat.wdFormatDocument)
            Catch ex As Exception
                moBriefTempDoc = Nothing
            End Try
        End If

        Return (moBriefTempDoc Is Nothing = False)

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
