' Opens the brief selected in lvBriefs as a Word or PDF file, returns the window to the document
' list, and refreshes or shows the preview when the Adobe or show-preview checkboxes lose the
' mouse. Each brief-open handler reads the selected BriefInfo, builds a file path, checks that the
' file exists, and then starts it through the shell. Whenever creating or starting the process
' fails, it falls back to opening Explorer on the file's folder. BackToFirstGrid clears the three
' current-section fields and swaps which grids and ribbons are visible. The preview handlers share
' SaveWindowState, KillMyTimers, ClosingDown and the second column of grdMainScreen, which holds
' the preview.
Imports System.Windows
Imports System.Windows.Controls


Partial Public Class DocMgrMain
    Inherits System.Windows.Window

    ''' <summary>
    ''' The list view of the section currently being worked on; BackToFirstGrid sets it to Nothing
    ''' together with the item and selection below when going back to the document list.
    ''' </summary>
    Private moCurrentSection As ListView
    Private moCurrentSectionItem As BriefSectionItem
    Private moCurrentSectionSelection As System.Collections.IList


    ''' <summary>
    ''' Opens the Word copy of the selected brief, which sits beside its stored location with a .doc
    ''' extension; a missing file only gets a message, while any later failure opens the containing
    ''' folder instead.
    ''' </summary>
    Private Sub btnBriefOpenDoc_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBriefOpenDoc.Click
        Dim oBriefInfo As BriefInfo
        Dim oProcess2 As System.Diagnostics.Process
        Dim oProcessInfo2 As System.Diagnostics.ProcessStartInfo
        Dim sLocationDoc As String
        Try
            ' With no selection this is Nothing, so reading Location below throws and the Catch
            ' shows the same message as a missing file.
            oBriefInfo = lvBriefs.SelectedItem
            ' Swaps the extension after the last dot, e.g. "C:\Briefs\Case1.pdf" becomes
            ' "C:\Briefs\Case1.doc"; a location with no dot gives LastIndexOf -1, Substring
            ' throws, and the Catch reports it.
            sLocationDoc = oBriefInfo.Location.Substring(0, oBriefInfo.Location.LastIndexOf(".")) + ".doc"
            If Not (System.IO.File.Exists(sLocationDoc)) Then
                MsgBox("Are you sure this Brief has been Generated yet?", MsgBoxStyle.Information, "Cannot open Brief")
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox("Are you sure this Brief has been Generated yet?", MsgBoxStyle.Information, "Cannot open Brief")
            Exit Sub
        End Try
        Try
            oProcess2 = New System.Diagnostics.Process()
        Catch ex As Exception
            Try
                ' Cuts at the last backslash, so "C:\Briefs\Case1.doc" becomes "C:\Briefs" for
                ' Explorer; with no backslash Substring throws, the error is ignored and nothing
                ' opens.
                sLocationDoc = sLocationDoc.Substring(0, sLocationDoc.LastIndexOf("\"))
                System.Diagnostics.Process.Start("explorer.exe", sLocationDoc)
            Catch ex2 As Exception
                'ignore and keep swimming
            End Try
            Exit Sub
        End Try
        ' Cleared first so the Nothing test below reads a defined value whichever path reached it.
        oProcessInfo2 = Nothing
        Try
            oProcessInfo2 = New System.Diagnostics.ProcessStartInfo(sLocationDoc)
        Catch ex As Exception
            oProcess2 = Nothing
            Try
                sLocationDoc = sLocationDoc.Substring(0, sLocationDoc.LastIndexOf("\"))
                System.Diagnostics.Process.Start("explorer.exe", sLocationDoc)
            Catch ex2 As Exception
                'ignore and keep swimming
            End Try
            Exit Sub
        End Try
        ' Or, not OrElse, so both sides are evaluated; if either object is missing the folder is
        ' opened instead of the file.
        If oProcessInfo2 Is Nothing Or oProcess2 Is Nothing Then
            oProcess2 = Nothing
            oProcessInfo2 = Nothing
            Try
                sLocationDoc = sLocationDoc.Substring(0, sLocationDoc.LastIndexOf("\"))
                System.Diagnostics.Process.Start("explorer.exe", sLocationDoc)
            Catch ex2 As Exception
                'ignore and keep swimming
            End Try
        Else
            Try
                ' With shell execute, Windows launches the program registered for the file's
                ' extension, and the empty verb selects that extension's default action.
                oProcessInfo2.UseShellExecute = True
                oProcessInfo2.Verb = ""
                oProcessInfo2.WindowStyle = ProcessWindowStyle.Normal
                oProcess2.StartInfo = oProcessInfo2
                ' If the extension has no associated program or the file is locked, Start throws
                ' and the Catch opens the folder instead.
                oProcess2.Start()
            Catch ex As Exception
                oProcess2 = Nothing
                oProcessInfo2 = Nothing
                Try
                    sLocationDoc = sLocationDoc.Substring(0, sLocationDoc.LastIndexOf("\"))
                    System.Diagnostics.Process.Start("explorer.exe", sLocationDoc)
                Catch ex2 As Exception
                    'ignore and keep swimming
                End Try
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Same steps as the Word handler, but it opens the stored location itself with no extension
    ''' change, so the existence check is made on the path exactly as it is held.
    ''' </summary>
    Private Sub btnBriefOpenPDF_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBriefOpenPDF.Click
        Dim oBriefInfo As BriefInfo
        Dim oProcess2 As System.Diagnostics.Process
        Dim oProcessInfo2 As System.Diagnostics.ProcessStartInfo
        Dim sLocation As String
        Try
            oBriefInfo = lvBriefs.SelectedItem
            sLocation = oBriefInfo.Location
            If Not (System.IO.File.Exists(sLocation)) Then
                MsgBox("Are you sure this Brief has been Generated yet?", MsgBoxStyle.Information, "Cannot open Brief")
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox("Are you sure this Brief has been Generated yet?", MsgBoxStyle.Information, "Cannot open Brief")
            Exit Sub
        End Try
        Try
            oProcess2 = New System.Diagnostics.Process()
        Catch ex As Exception
            Try
                sLocation = sLocation.Substring(0, sLocation.LastIndexOf("\"))
                System.Diagnostics.Process.Start("explorer.exe", sLocation)
            Catch ex2 As Exception
                'ignore and keep swimming
            End Try
            Exit Sub
        End Try
        oProcessInfo2 = Nothing
        Try
            oProcessInfo2 = New System.Diagnostics.ProcessStartInfo(sLocation)
        Catch ex As Exception
            oProcess2 = Nothing
            Try
                sLocation = sLocation.Substring(0, sLocation.LastIndexOf("\"))
                System.Diagnostics.Process.Start("explorer.exe", sLocation)
            Catch ex2 As Exception
                'ignore and keep swimming
            End Try
            Exit Sub
        End Try
        If oProcessInfo2 Is Nothing Or oProcess2 Is Nothing Then
            oProcess2 = Nothing
            oProcessInfo2 = Nothing
            Try
                sLocation = sLocation.Substring(0, sLocation.LastIndexOf("\"))
                System.Diagnostics.Process.Start("explorer.exe", sLocation)
            Catch ex2 As Exception
                'ignore and keep swimming
            End Try
        Else
            Try
                oProcessInfo2.UseShellExecute = True
                oProcessInfo2.Verb = ""
                oProcessInfo2.WindowStyle = ProcessWindowStyle.Normal
                oProcess2.StartInfo = oProcessInfo2
                oProcess2.Start()
            Catch ex As Exception
                oProcess2 = Nothing
                oProcessInfo2 = Nothing
                Try
                    sLocation = sLocation.Substring(0, sLocation.LastIndexOf("\"))
                    System.Diagnostics.Process.Start("explorer.exe", sLocation)
                Catch ex2 As Exception
                    'ignore and keep swimming
                End Try
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens the button's context menu on an ordinary click, so its choices appear without a
    ''' right-click.
    ''' </summary>
    Private Sub btnBriefOpen2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBriefOpen2.Click
        btnBriefOpen2.ContextMenu.IsOpen = True

    End Sub

    ''' <summary>
    ''' Same flow as btnBriefOpenDoc_Click, run from btnBriefOpenDoc2: the .doc sibling path, the
    ''' existence check, then the shell start or the folder fallback.
    ''' </summary>
    Private Sub btnBriefOpenDoc2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBriefOpenDoc2.Click
        Dim oBriefInfo As BriefInfo
        Dim oProcess2 As System.Diagnostics.Process
        Dim oProcessInfo2 As System.Diagnostics.ProcessStartInfo
        Dim sLocationDoc As String
        Try
            oBriefInfo = lvBriefs.SelectedItem
            sLocationDoc = oBriefInfo.Location.Substring(0, oBriefInfo.Location.LastIndexOf(".")) + ".doc"
            If Not (System.IO.File.Exists(sLocationDoc)) Then
                MsgBox("Are you sure this Brief has been Generated yet?", MsgBoxStyle.Information, "Cannot open Brief")
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox("Are you sure this Brief has been Generated yet?", MsgBoxStyle.Information, "Cannot open Brief")
            Exit Sub
        End Try
        Try
            oProcess2 = New System.Diagnostics.Process()
        Catch ex As Exception
            Try
                sLocationDoc = sLocationDoc.Substring(0, sLocationDoc.LastIndexOf("\"))
                System.Diagnostics.Process.Start("explorer.exe", sLocationDoc)
            Catch ex2 As Exception
                'ignore and keep swimming
            End Try
            Exit Sub
        End Try
        oProcessInfo2 = Nothing
        Try
            oProcessInfo2 = New System.Diagnostics.ProcessStartInfo(sLocationDoc)
        Catch ex As Exception
            oProcess2 = Nothing
            Try
                sLocationDoc = sLocationDoc.Substring(0, sLocationDoc.LastIndexOf("\"))
                System.Diagnostics.Process.Start("explorer.exe", sLocationDoc)
            Catch ex2 As Exception
                'ignore and keep swimming
            End Try
            Exit Sub
        End Try
        If oProcessInfo2 Is Nothing Or oProcess2 Is Nothing Then
            oProcess2 = Nothing
            oProcessInfo2 = Nothing
            Try
                sLocationDoc = sLocationDoc.Substring(0, sLocationDoc.LastIndexOf("\"))
                System.Diagnostics.Process.Start("explorer.exe", sLocationDoc)
            Catch ex2 As Exception
                'ignore and keep swimming
            End Try
        Else
            Try
                oProcessInfo2.UseShellExecute = True
                oProcessInfo2.Verb = ""
                oProcessInfo2.WindowStyle = ProcessWindowStyle.Normal
                oProcess2.StartInfo = oProcessInfo2
                oProcess2.Start()
            Catch ex As Exception
                oProcess2 = Nothing
                oProcessInfo2 = Nothing
                Try
                    sLocationDoc = sLocationDoc.Substring(0, sLocationDoc.LastIndexOf("\"))
                    System.Diagnostics.Process.Start("explorer.exe", sLocationDoc)
                Catch ex2 As Exception
                    'ignore and keep swimming
                End Try
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Same flow as btnBriefOpenPDF_Click, run from btnBriefOpenPDF2, using the stored location
    ''' unchanged.
    ''' </summary>
    Private Sub btnBriefOpenPDF2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBriefOpenPDF2.Click
        Dim oBriefInfo As BriefInfo
        Dim oProcess2 As System.Diagnostics.Process
        Dim oProcessInfo2 As System.Diagnostics.ProcessStartInfo
        Dim sLocation As String
        Try
            oBriefInfo = lvBriefs.SelectedItem
            sLocation = oBriefInfo.Location
            If Not (System.IO.File.Exists(sLocation)) Then
                MsgBox("Are you sure this Brief has been Generated yet?", MsgBoxStyle.Information, "Cannot open Brief")
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox("Are you sure this Brief has been Generated yet?", MsgBoxStyle.Information, "Cannot open Brief")
            Exit Sub
        End Try
        Try
            oProcess2 = New System.Diagnostics.Process()
        Catch ex As Exception
            Try
                sLocation = sLocation.Substring(0, sLocation.LastIndexOf("\"))
                System.Diagnostics.Process.Start("explorer.exe", sLocation)
            Catch ex2 As Exception
                'ignore and keep swimming
            End Try
            Exit Sub
        End Try
        oProcessInfo2 = Nothing
        Try
            oProcessInfo2 = New System.Diagnostics.ProcessStartInfo(sLocation)
        Catch ex As Exception
            oProcess2 = Nothing
            Try
                sLocation = sLocation.Substring(0, sLocation.LastIndexOf("\"))
                System.Diagnostics.Process.Start("explorer.exe", sLocation)
            Catch ex2 As Exception
                'ignore and keep swimming
            End Try
            Exit Sub
        End Try
        If oProcessInfo2 Is Nothing Or oProcess2 Is Nothing Then
            oProcess2 = Nothing
            oProcessInfo2 = Nothing
            Try
                sLocation = sLocation.Substring(0, sLocation.LastIndexOf("\"))
                System.Diagnostics.Process.Start("explorer.exe", sLocation)
            Catch ex2 As Exception
                'ignore and keep swimming
            End Try
        Else
            Try
                oProcessInfo2.UseShellExecute = True
                oProcessInfo2.Verb = ""
                oProcessInfo2.WindowStyle = ProcessWindowStyle.Normal
                oProcess2.StartInfo = oProcessInfo2
                oProcess2.Start()
            Catch ex As Exception
                oProcess2 = Nothing
                oProcessInfo2 = Nothing
                Try
                    sLocation = sLocation.Substring(0, sLocation.LastIndexOf("\"))
                    System.Diagnostics.Process.Start("explorer.exe", sLocation)
                Catch ex2 As Exception
                    'ignore and keep swimming
                End Try
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Returns the window to the document list, hiding every brief grid and ribbon and resetting
    ''' the preview, and stops the timers if the window is closing.
    ''' </summary>
    Private Sub BackToFirstGrid()
        'reset current section pointer as we are going back home
        moCurrentSection = Nothing
        moCurrentSectionItem = Nothing
        moCurrentSectionSelection = Nothing
        ' Grids use Hidden, which keeps their layout space, while the ribbon groups use Collapsed,
        ' which removes them from the layout.
        gBriefMaintenance.Visibility = Windows.Visibility.Hidden
        ribBriefDragDrop.Visibility = Windows.Visibility.Collapsed
        ribBriefTemplates.Visibility = Windows.Visibility.Collapsed
        grdBriefSort.Visibility = Windows.Visibility.Hidden
        grdBriefActions.Visibility = Windows.Visibility.Hidden
        gBriefWizard.Visibility = Windows.Visibility.Hidden
        gBriefs.Visibility = Windows.Visibility.Hidden
        ribBriefMaintenance.Visibility = Windows.Visibility.Collapsed
        gDocs.Visibility = Windows.Visibility.Visible
        grdDocSearch.Visibility = Windows.Visibility.Visible
        ribBrief.Visibility = Windows.Visibility.Visible
        'clear multimedia so document is not still fuzzy or open.
        wbPreview.Source = New Uri("about:blank")
        wbPreview.Visibility = Windows.Visibility.Hidden
        ' The preview column is 0 wide when previews are switched off and otherwise takes a star
        ' share of the remaining width; an unset (Nothing) IsChecked does not equal False, so it
        ' takes the star branch.
        If chkShowPreview.IsChecked = False Then
            grdMainScreen.ColumnDefinitions(1).Width() = New GridLength(0)
        Else
            grdMainScreen.ColumnDefinitions(1).Width() = New GridLength(1, GridUnitType.Star)
        End If
        ribPreview.Visibility = Windows.Visibility.Visible
        gBriefGenerationWizard.Visibility = Windows.Visibility.Hidden
        ' Pumps pending window messages before the width is read below, so the layout change has a
        ' chance to be applied first.
        System.Windows.Forms.Application.DoEvents()
        ' While shutting down, timers are stopped and any error is swallowed so closing goes on;
        ' otherwise the maintenance column is resized.
        If ClosingDown Then
            Try
                KillMyTimers(True)
            Catch ex As Exception

            End Try
        Else
            ' Keeps the single column 10 units narrower than the list, e.g. a 400-wide list gives
            ' a 390-wide column.
            lvBriefMaintenance_col.Width = lvBriefMaintenance.ActualWidth - 10
        End If
    End Sub
    ''' <summary>
    ''' A double-click opens a document only while the document grid is showing, so clicks that
    ''' arrive while the brief grids are up do nothing.
    ''' </summary>
    Private Sub DocDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If gDocs.Visibility = Windows.Visibility.Visible Then
            DocumentOpen()
        End If
    End Sub
    ''' <summary>
    ''' Keeps both single-column lists filling their space, e.g. an 800-wide main grid gives a
    ''' 770-wide pre-process column.
    ''' </summary>
    Private Sub DocMgrMain_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs)
        lvPreProcess_col.Width = grdMainScreen.ActualWidth - 30
        lvBriefMaintenance_col.Width = lvBriefMaintenance.ActualWidth - 10
    End Sub

    ''' <summary>
    ''' Rebuilds the preview when the Adobe choice may have changed, but only while the document
    ''' grid is visible and the selected item is a PDF.
    ''' </summary>
    Private Sub chkAdobe_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles chkAdobe.MouseLeave
        If gDocs.Visibility = Windows.Visibility.Visible Then
            Dim iListIndex As Integer
            If lvDocs.SelectedIndex < 0 Then
                Exit Sub
            End If
            Dim lviTemp As DocumentListItem = CType(lvDocs.SelectedItem, DocumentListItem)
            ' The PDF marker is held as a Visibility value, so anything other than Visible means
            ' the selection is not a PDF and the preview is left alone.
            If lviTemp.bTypePDF <> Windows.Visibility.Visible Then
                Exit Sub
            End If
            iListIndex = lvDocs.SelectedIndex 'because the folder creation fires an index changed event and resets grid
            ' Timers are stopped and window state is saved before a fresh temp folder is made for
            ' the preview output.
            KillMyTimers(True)
            SaveWindowState()
            msTempFolder = CreateATempFolder(True)
            lvDocs.SelectedIndex = iListIndex 'restore the current index selection
            ' The preview is rebuilt only for exactly one selected item; any other count clears
            ' and hides the browser.
            If lvDocs.SelectedItems.Count <> 1 Then
                wbPreview.Source = New Uri("about:blank")
                wbPreview.Visibility = Windows.Visibility.Hidden
                Exit Sub
            Else
                lviTemp = CType(lvDocs.SelectedItem, DocumentListItem)
                Dim sFileName As String
                Dim sDocId As String
                Try
                    ' If the path cannot be read, the preview is cleared and hidden rather than
                    ' left showing a stale document.
                    sFileName = lviTemp.FilePath
                Catch ex As Exception
                    wbPreview.Source = New Uri("about:blank")
                    wbPreview.Visibility = Windows.Visibility.Hidden
                    Exit Sub
                End Try
                ' A document ID is passed only when mbIManageActive is set; otherwise the empty
                ' string tells SubmitPreview there is none.
                If mbIManageActive Then
                    Try
                        sDocId = lviTemp.IMDocID
                    Catch ex As Exception
                        wbPreview.Source = New Uri("about:blank")
                        wbPreview.Visibility = Windows.Visibility.Hidden
                        Exit Sub
                    End Try
                Else
                    sDocId = ""
                End If
                Try
                    ' An unset IsChecked falls to the Else branch, so the Adobe flag is True only
                    ' for an explicit tick.
                    If chkAdobe.IsChecked Then
                        Preview.mbUseAdobe = True
                    Else
                        Preview.mbUseAdobe = False
                    End If
                    ' The file, document ID, temp folder and browser control all go to
                    ' SubmitPreview, which renders into wbPreview; any failure is shown with its
                    ' full text.
                    Preview.SubmitPreview(sFileName, sDocId, msTempFolder, wbPreview)
                Catch ex As Exception
                    MsgBox("Error submitting Preview: " + ex.ToString + " - " + ex.Message)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the checkbox and the preview column disagree, e.g. ticked with a 0-wide
    ''' column, or unticked with a non-zero width; if they already match, nothing is saved or
    ''' resized.
    ''' </summary>
    Private Sub chkShowPreview_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles chkShowPreview.MouseLeave
        If chkShowPreview.IsChecked = True Then
            If Not (grdMainScreen.ColumnDefinitions(1).Width.Value = 0) Then
                Exit Sub
            End If
        Else
            If grdMainScreen.ColumnDefinitions(1).Width.Value = 0 Then
                Exit Sub
            End If
        End If
        ' Window state is saved before the column width changes.
        SaveWindowState()
        If chkShowPreview.IsChecked = True Then
            ' Ticked gives the preview column a star share of the width; unticked collapses it to
            ' 0.
            grdMainScreen.ColumnDefinitions(1).Width() = New GridLength(1, GridUnitType.Star)
        Else
            grdMainScreen.ColumnDefinitions(1).Width() = New GridLength(0)
        End If
        ' Same ending as BackToFirstGrid: pump messages, then either stop timers while closing
        ' down or refit the maintenance column to its list.
        System.Windows.Forms.Application.DoEvents()
        If ClosingDown Then
            Try
                KillMyTimers(True)
            Catch ex As Exception

            End Try
        Else
            lvBriefMaintenance_col.Width = lvBriefMaintenance.ActualWidth - 10
        End If

    End Sub

End Class
