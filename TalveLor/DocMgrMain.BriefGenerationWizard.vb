' Implements the steps of the brief generation wizard inside the main window: preprocessing,
' render settings, document processing and output settings, each shown as a panel whose Visibility
' is switched by the Next, Previous and Cancel handlers. All steps share one list of
' BriefSectionItem kept as the ItemsSource of lvGenPreprocessing. Before each section is used, its
' documents are assigned to the shared BriefDocSorting.colDocuments and sorted. Render and output
' choices go to the application registry key so later steps and later runs can read them back.
' Long loops pump the message queue and stop when ClosingDown becomes set.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports MsgReader
Imports System.Windows.Threading
Imports System.IO
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Runtime.InteropServices
Imports KHWPFMaterialsSearch
Imports System.Windows.Forms
Imports System.Drawing.Imaging

Partial Public Class DocMgrMain
    Inherits System.Windows.Window

    ''' <summary>
    ''' Renders each page of sOriginal into a per-GUID temp folder, then copies the page files into
    ''' sMirror. sMirror gets a trailing "\" when missing, because file names are appended to it directly. Returns
    ''' False if the page files cannot be listed or any copy fails.
    ''' </summary>
    Private Function CreateMirrorTIF(ByVal sOriginal As String, ByVal sMirror As String, ByVal sGuid As String) As Boolean
        ' A missing GUID gets a fresh one without dashes, so each call renders into its own
        ' folder, for example %TEMP%\<32 hex digits>\TIFRendering.
        If String.IsNullOrEmpty(sGuid) Then
            sGuid = Guid.NewGuid().ToString().Replace("-", "")
        End If
        ' The separator matters because file names are appended directly later: "C:\M" plus
        ' "page1.tif" would otherwise give "C:\Mpage1.tif".
        If Right(sMirror, 1) <> "\" Then sMirror += "\"
        Dim sTemp As String = Path.GetTempPath()
        If Right(sTemp, 1) <> "\" Then sTemp += "\"
        sTemp += sGuid

        Dim sTifRender As String = sTemp & "\TIFRendering"

        If Not (Directory.Exists(sTifRender)) Then
            Directory.CreateDirectory(sTifRender)
        End If

        BusyOrNot.SetBusy()

        Dim oTiff As New TiffReader.TiffReader
        oTiff.FileName = sOriginal
        oTiff.RenderTo = sTifRender

        ' Render writes the page files into sTifRender and is not wrapped in a Try, so any
        ' exception it raises reaches the caller and no False is returned.
        oTiff.Render()
        oTiff = Nothing

        Dim asFiles() As String
        Try
            ' If the folder cannot be listed, the render folder is removed, failures while
            ' removing it are ignored, and sMirror is left untouched.
            asFiles = Directory.GetFiles(sTifRender)
        Catch ex As Exception
            Try
                Directory.Delete(sTifRender, True)
            Catch ex1 As Exception

            End Try
            Return False
        End Try

        Dim bAllCopied As Boolean = True

        Dim sFile As String
        For Each sFile In asFiles

            ' After the first failed copy, later files are skipped but the loop still runs to the
            ' end. File.Copy without overwrite throws when the target exists, so a page name
            ' already present in sMirror counts as a failure.
            If bAllCopied Then
                Try
                    ' The text after the last backslash is the bare file name, placed under
                    ' sMirror.
                    File.Copy(sFile, sMirror & sFile.Substring(sFile.LastIndexOf("\") + 1))
                Catch ex As Exception
                    bAllCopied = False
                End Try
            End If
        Next

        Try
            ' The render folder is removed whether or not the copies succeeded, and any error
            ' while removing it is ignored.
            Directory.Delete(sTifRender, True)
        Catch ex As Exception

        End Try

        If bAllCopied = False Then
            Try
                ' The trailing backslash added earlier is dropped so the mirror folder itself is
                ' deleted recursively, together with everything else in it, when any copy failed.
                Directory.Delete(sMirror.Substring(0, sMirror.Length - 1), True)
            Catch ex As Exception

            End Try
        End If

        Return bAllCopied

    End Function

    Private Sub btnBGenPrepCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBGenPrepCancel.Click
        ' This Cancel and the other Cancel buttons in the wizard all leave it through BriefOpen(0,
        ' 0).
        BriefOpen(0, 0)
    End Sub

    Private Sub btnBGenPrepNext_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBGenPrepNext.Click
        Dim bEnableRenderSettings As Boolean = False
        Dim bEnableOutlook As Boolean = False

        ' The cast expects the list view to hold the List(Of BriefSectionItem) that is passed from
        ' step to step.
        Dim ltBSI As List(Of BriefSectionItem) = CType(lvGenPreprocessing.ItemsSource, List(Of BriefSectionItem))

        For Each oSection As BriefSectionItem In ltBSI
            ' QuickSortOriginal works on the shared colDocuments field, so the section's documents
            ' must be assigned before each sort. An empty section gives the range (0, -1).
            BriefDocSorting.colDocuments = oSection.SectionDocuments
            BriefDocSorting.QuickSortOriginal(0, BriefDocSorting.colDocuments.Count - 1)

            For Each oDoc As BriefDocInfo In oSection.SectionDocuments
                If oDoc.MirrorRegenerate Then
                    ' Only documents flagged for regeneration that have no source yet get one:
                    ' iManage documents are fetched into msTempFolder, others use FileLocation.
                    ' Either way the mirror is marked stale.
                    If String.IsNullOrEmpty(oDoc.MirrorOriginal) Then
                        If Not String.IsNullOrEmpty(oDoc.IMDocID) Then
                            oDoc.MirrorOriginal = IManageHandler.GetIMDocument(oDoc.IMDocID, msTempFolder)
                            oDoc.MirrorUpToDate = False
                        Else
                            oDoc.MirrorOriginal = oDoc.FileLocation
                            oDoc.MirrorUpToDate = False
                        End If
                    End If
                    ' The comparison is exact and case-sensitive. Image and PDF types enable the
                    ' render settings, and "MSG" enables the Outlook option.
                    Select Case oDoc.DocumentType
                        Case "BMP", "GIF", "G3N", "JPG", "JPEG", "JPE", "PNG", "TIF", "TIFF", "PDF"
                            bEnableRenderSettings = True
                        Case "MSG"
                            bEnableOutlook = True
                    End Select
                End If
            Next
        Next

        ' Setting ItemsSource to Nothing and back makes the list view read the same list again,
        ' because List(Of T) raises no change notifications.
        lvGenPreprocessing.ItemsSource = Nothing
        lvGenPreprocessing.ItemsSource = ltBSI

        'Hack alert
        bEnableRenderSettings = True

        ' Because the flag is forced True just above, the quality and colour radios are always
        ' enabled at this step.
        radPrintQuality72.IsEnabled = bEnableRenderSettings
        radPrintQuality150.IsEnabled = bEnableRenderSettings
        radPrintQuality300.IsEnabled = bEnableRenderSettings
        radColourDepth0.IsEnabled = bEnableRenderSettings
        radColourDepth1.IsEnabled = bEnableRenderSettings
        radColourDepth2.IsEnabled = bEnableRenderSettings
        radColourDepth3.IsEnabled = bEnableRenderSettings
        If bEnableRenderSettings Then
            bdrPrintQuality.ToolTip = ""
            bdrColourDepth.ToolTip = ""
        Else
            bdrPrintQuality.ToolTip = "Your selection does not contain any documents to which this would pertain. You do not need to change this setting."
            bdrColourDepth.ToolTip = "Your selection does not contain any documents to which this would pertain. You do not need to change this setting."
        End If

        ' The Outlook checkbox is usable only when at least one regenerating document is an MSG.
        chkUseOutlook.IsEnabled = bEnableOutlook
        If bEnableOutlook Then
            gUseOutlook.ToolTip = "Tick this to let the system use Outlook to convert Emails for inclusion in the Brief. Recommended setting is OFF. Use only if the recommended setting doesn't work."
        Else
            gUseOutlook.ToolTip = "Your selection does not contain Emails. You do not need to change this setting."
        End If

        ' Only the render settings panel is left visible.
        BGenLoading.Visibility = Windows.Visibility.Hidden
        BGenProcessDocs.Visibility = Windows.Visibility.Hidden
        BGenPreprocessing.Visibility = Windows.Visibility.Hidden
        BGenRenderSettings.Visibility = Windows.Visibility.Visible
        BGenOutputSettings.Visibility = Windows.Visibility.Hidden
        BGenCopyDocs.Visibility = Windows.Visibility.Hidden
        BGenReady.Visibility = Windows.Visibility.Hidden
        BGenAddDocsToBrief.Visibility = Windows.Visibility.Hidden

        ' When neither settings group applies, the step is skipped. If a close was requested while
        ' GenRendNext ran, timers are stopped and the window closes.
        If Not bEnableRenderSettings And Not bEnableOutlook Then
            'Go straight through to next stage
            GenRendNext()

            If ClosingDown Then
                Try
                    KillMyTimers(True)
                    Me.Close()
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    Private Sub btnBGenRendCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBGenRendCancel.Click
        BriefOpen(0, 0)
    End Sub

    Private Sub btnBGenRendPrevious_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBGenRendPrevious.Click
        Dim ltBSI As List(Of BriefSectionItem) = CType(lvGenPreprocessing.ItemsSource, List(Of BriefSectionItem))

        For Each oSection As BriefSectionItem In ltBSI
            BriefDocSorting.colDocuments = oSection.SectionDocuments
            BriefDocSorting.QuickSortOriginal(0, BriefDocSorting.colDocuments.Count - 1)
        Next

        BGenLoading.Visibility = Windows.Visibility.Hidden
        BGenProcessDocs.Visibility = Windows.Visibility.Hidden
        BGenPreprocessing.Visibility = Windows.Visibility.Visible
        BGenRenderSettings.Visibility = Windows.Visibility.Hidden
        BGenOutputSettings.Visibility = Windows.Visibility.Hidden
        BGenCopyDocs.Visibility = Windows.Visibility.Hidden
        BGenReady.Visibility = Windows.Visibility.Hidden
        BGenAddDocsToBrief.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub btnBGenRendNext_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBGenRendNext.Click
        GenRendNext()

        If ClosingDown Then
            KillMyTimers(True)
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Saves the render choices, regenerates flagged mirrors section by section with two progress
    ''' bars, then loads the saved output settings into the output panel and shows it.
    ''' </summary>
    Private Sub GenRendNext()
        Dim oRegKey As RegistryKey = RegCode.GetAppRegistryKey

        ' IsChecked is a nullable Boolean, so "= True" treats Nothing as unchecked. With no radio
        ' checked, "150" is stored. Values are saved as strings.
        If radPrintQuality72.IsChecked = True Then
            oRegKey.SetValue("DPI", "72", RegistryValueKind.String)
        ElseIf radPrintQuality150.IsChecked = True Then
            oRegKey.SetValue("DPI", "150", RegistryValueKind.String)
        ElseIf radPrintQuality300.IsChecked = True Then
            oRegKey.SetValue("DPI", "300", RegistryValueKind.String)
        Else
            oRegKey.SetValue("DPI", "150", RegistryValueKind.String)
        End If


        ' With no colour depth radio checked, "2" is stored.
        If radColourDepth0.IsChecked = True Then
            oRegKey.SetValue("ColourDepth", "0", RegistryValueKind.String)
        ElseIf radColourDepth1.IsChecked = True Then
            oRegKey.SetValue("ColourDepth", "1", RegistryValueKind.String)
        ElseIf radColourDepth2.IsChecked = True Then
            oRegKey.SetValue("ColourDepth", "2", RegistryValueKind.String)
        ElseIf radColourDepth3.IsChecked = True Then
            oRegKey.SetValue("ColourDepth", "3", RegistryValueKind.String)
        Else
            oRegKey.SetValue("ColourDepth", "2", RegistryValueKind.String)
        End If


        ' The Outlook choice is stored as "1" or "0".
        If chkUseOutlook.IsChecked = True Then
            oRegKey.SetValue("UseOutlookForMsg", "1", RegistryValueKind.String)
        Else
            oRegKey.SetValue("UseOutlookForMsg", "0", RegistryValueKind.String)
        End If

        BGenLoading.Visibility = Windows.Visibility.Hidden
        BGenProcessDocs.Visibility = Windows.Visibility.Visible
        BGenPreprocessing.Visibility = Windows.Visibility.Hidden
        BGenRenderSettings.Visibility = Windows.Visibility.Hidden
        BGenOutputSettings.Visibility = Windows.Visibility.Hidden
        BGenCopyDocs.Visibility = Windows.Visibility.Hidden
        BGenReady.Visibility = Windows.Visibility.Hidden
        BGenAddDocsToBrief.Visibility = Windows.Visibility.Hidden

        pbProcessDocsSection.Value = 0
        pbProcessDocsSection.Minimum = 0
        ' The section bar counts one step per list view item, and the document bar is reset for
        ' each section below.
        pbProcessDocsSection.Maximum = lvGenPreprocessing.Items.Count
        pbProcessDocsCheckDocuments.Value = 0
        pbProcessDocsCheckDocuments.Minimum = 0
        pbProcessDocsCheckDocuments.Maximum = 1
        ' DoEvents lets the progress bars repaint and lets a close request set ClosingDown, which
        ' is why ClosingDown is checked after every pump.
        System.Windows.Forms.Application.DoEvents()

        If ClosingDown Then
            KillMyTimers(True)
            Return
        End If

        Dim ltBSI As List(Of BriefSectionItem) = CType(lvGenPreprocessing.ItemsSource, List(Of BriefSectionItem))

        Dim nPrintOrder As Integer = 0
        Dim nOutputFooterOffset As Integer = 0
        Dim nOutputPageNumbering As Integer = 2
        Dim bIncludeTotals As Boolean = True
        Dim bFontBold As Boolean = False
        Dim bNoFooter As Boolean = False
        Dim bLeftAlignTOC As Boolean = False

        For Each oSectionItem As BriefSectionItem In ltBSI
            BriefDocSorting.colDocuments = oSectionItem.SectionDocuments
            ' Each section is sorted before processing so its mirrors are created in the original
            ' document order.
            BriefDocSorting.QuickSortOriginal(0, BriefDocSorting.colDocuments.Count - 1)

            BGenProcessDocsCurrentSection.Content = oSectionItem.Section
            BGenProcessDocsCurrentDoc.Text = ""
            pbProcessDocsSection.Value = pbProcessDocsSection.Value + 1
            pbProcessDocsCheckDocuments.Value = 0
            pbProcessDocsCheckDocuments.Maximum = oSectionItem.SectionDocuments.Count
            System.Windows.Forms.Application.DoEvents()
            If ClosingDown Then
                Try
                    KillMyTimers(True)
                    Exit Sub
                Catch ex As Exception
                    Exit Sub
                End Try
            End If

            For Each oItem As BriefDocInfo In oSectionItem.SectionDocuments
                BGenProcessDocsCurrentDoc.Text = oItem.DocumentName
                pbProcessDocsCheckDocuments.Value = pbProcessDocsCheckDocuments.Value + 1
                System.Windows.Forms.Application.DoEvents()
                If ClosingDown Then
                    Try
                        KillMyTimers(True)
                        Exit Sub
                    Catch ex As Exception
                        Exit Sub
                    End Try
                End If

                ' If CreateMirrorDoc returns False, MirrorRegenerate stays True, so the document
                ' is tried again on the next pass.
                If oItem.MirrorRegenerate Then
                    If CreateMirrorDoc(oItem.MirrorOriginal, oItem.MirrorPath) Then
                        oItem.MirrorRegenerate = False
                        oItem.MirrorUpToDate = True
                    End If
                    If ClosingDown Then
                        Try
                            KillMyTimers(True)
                            Exit Sub
                        Catch ex As Exception
                            Exit Sub
                        End Try
                    End If
                End If
            Next
        Next

        lvGenPreprocessing.ItemsSource = Nothing
        lvGenPreprocessing.ItemsSource = ltBSI

        ' Each setting is read in its own Try so a bad stored value only loses that setting. For
        ' example, "abc" makes CInt throw and nPrintOrder stays 0.
        Try
            nPrintOrder = CInt(oRegKey.GetValue("OutputPrintOrder", "0").ToString)
        Catch ex As Exception

        End Try

        Try
            nOutputFooterOffset = CInt(oRegKey.GetValue("OutputFooterOffset", "0").ToString)
        Catch ex As Exception

        End Try

        Try
            nOutputPageNumbering = CInt(oRegKey.GetValue("OutputPageNumbering", "2").ToString)
        Catch ex As Exception

        End Try

        Try
            ' Flags are compared as exact strings: a stored "false" in lower case does not match,
            ' and the default is kept.
            If oRegKey.GetValue("OutputIncludeTotals", "True").ToString = "False" Then
                bIncludeTotals = False
            End If
        Catch ex As Exception

        End Try

        Try
            If oRegKey.GetValue("OutputFontBold", "False").ToString = "True" Then
                bFontBold = True
            End If
        Catch ex As Exception

        End Try

        Try
            If oRegKey.GetValue("OutputNoFooter", "False").ToString = "True" Then
                bNoFooter = True
            End If
        Catch ex As Exception

        End Try

        Try
            If oRegKey.GetValue("LeftAlignTOC", "False").ToString = "True" Then
                bLeftAlignTOC = True
            End If
        Catch ex As Exception

        End Try

        Try
            ' The font size is kept in mnFooterFontsize, and the combo item whose content equals
            ' its text (7 gives "7") is selected. If nothing matches, the selection is left as it
            ' was.
            mnFooterFontsize = CInt(oRegKey.GetValue("OutputFooterFontsize", "7").ToString)
            For Each oItem As System.Windows.Controls.ComboBoxItem In cboOutputFooterFont.Items
                If oItem.Content = mnFooterFontsize.ToString Then
                    cboOutputFooterFont.SelectedItem = oItem
                End If
            Next
        Catch ex As Exception
        End Try

        cboOutputOrder.SelectedIndex = nPrintOrder
        cboOutputFooterOffset.SelectedIndex = nOutputFooterOffset
        cboOutputPageNumbering.SelectedIndex = nOutputPageNumbering
        chkOutputPageTotals.IsChecked = bIncludeTotals
        chkOutputFooterBold.IsChecked = bFontBold
        chkOutputNoFooter.IsChecked = bNoFooter
        chkOutputLeftAlignTOC.IsChecked = bLeftAlignTOC
        ' Only the processing panel is hidden here, because the other panels were already hidden
        ' at the start of this method.
        BGenProcessDocs.Visibility = Windows.Visibility.Hidden
        BGenOutputSettings.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Terminates Word, Excel, PowerPoint and Outlook processes using the same loop for each name.
    ''' Process names are given without ".exe", as GetProcessesByName expects. Kill is not wrapped
    ''' in a Try, so an exception stops the remaining kills.
    ''' </summary>
    Private Sub KillAllOfficeProcesses()
        Dim pThisProcess = Process.GetCurrentProcess
        Dim pProcesses() As Process
        pProcesses = Process.GetProcessesByName("winword")

        ' Loop through each of the returned processes,
        ' killing each of them
        ' Using the SessionId test, we limit this
        ' to only be able to kill processes which the user
        ' owns, so other users' processes are not closed

        For Each p As Process In pProcesses
            If p.SessionId = pThisProcess.SessionId Then

                p.Kill()
            End If
        Next

        pProcesses = Process.GetProcessesByName("excel")

        For Each p As Process In pProcesses
            If p.SessionId = pThisProcess.SessionId Then

                p.Kill()
            End If
        Next

        pProcesses = Process.GetProcessesByName("powerpnt")

        For Each p As Process In pProcesses
            If p.SessionId = pThisProcess.SessionId Then

                p.Kill()
            End If
        Next

        pProcesses = Process.GetProcessesByName("outlook")

        For Each p As Process In pProcesses
            If p.SessionId = pThisProcess.SessionId Then

                p.Kill()
            End If
        Next
    End Sub

    Private Sub btnBGenOutpCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBGenOutpCancel.Click
        BriefOpen(0, 0)
    End Sub

    Private Sub btnBGenOutpPrevious_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBGenOutpPrevious.Click
        ' Going back sorts every section again, as the forward steps do, before showing the render
        ' settings panel again.
        Dim ltBSI As List(Of BriefSectionItem) = CType(lvGenPreprocessing.ItemsSource, List(Of BriefSectionItem))

        For Each oSection As BriefSectionItem In ltBSI
            BriefDocSorting.colDocuments = oSection.SectionDocuments
            BriefDocSorting.QuickSortOriginal(0, BriefDocSorting.colDocuments.Count - 1)
        Next

        BGenLoading.Visibility = Windows.Visibility.Hidden
        BGenProcessDocs.Visibility = Windows.Visibility.Hidden
        BGenPreprocessing.Visibility = Windows.Visibility.Hidden
        BGenRenderSettings.Visibility = Windows.Visibility.Visible
        BGenOutputSettings.Visibility = Windows.Visibility.Hidden
        BGenCopyDocs.Visibility = Windows.Visibility.Hidden
        BGenReady.Visibility = Windows.Visibility.Hidden
        BGenAddDocsToBrief.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub btnBGenOutpNext_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBGenOutpNext.Click
        ' Next on the output panel hands the rest of the wizard to CopyBriefLocal.
        CopyBriefLocal()
    End Sub

    ''' <summary>
    ''' The "B" button sets or clears the bold footer; the hidden chkOutputFooterBold keeps the
    ''' choice for the registry, and the button shows it.
    ''' </summary>
    Private Sub btnOutputFontBoldStyle_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' IsChecked is a nullable Boolean, and Not applied to Nothing gives Nothing, so an
        ' indeterminate state stays indeterminate.
        chkOutputFooterBold.IsChecked = Not chkOutputFooterBold.IsChecked
    End Sub


End Class
