' Lets the user choose a matter in the document manager window and starts a fresh document listing
' when the chosen matter changes. A matter can be chosen in four ways: pressing Enter in the case
' code box, picking from the matter list by keyboard or mouse, or using the advanced search
' dialog. Each path copies the matter's code, description and label text into the window state.
' Only when the code differs from msListedCaseCode does it clear the filters, flag the class and
' type lists for reload and call ListDocuments(0). That method stops any pending listing timer,
' clears the current results and starts a new DispatcherTimer.
Option Explicit On
Option Strict On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class DocMgrMain
    Inherits Window

    ''' <summary>
    ''' Set whenever a different matter is chosen; ListDocuments reads it to reset the sort buttons
    ''' and empty the class and type combo boxes, and it is left set afterwards.
    ''' </summary>
    Private mbReloadClassesAndTypes As Boolean
    ''' <summary>
    ''' These four filter strings are all reset to "" together on every matter change, so a new
    ''' matter never inherits the previous matter's type, class or search filters.
    ''' </summary>
    Private msTypeFilter As String
    Private msClassFilter As String
    Private msSearch As String
    Private msMainSearch As String

    ''' <summary>
    ''' True only while ListDocuments is setting the class and type ItemsSource to Nothing.
    ''' </summary>
    Private mbClearing As Boolean

    Private Sub txtCaseCode_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtCaseCode.KeyUp
        Select Case e.Key

            ' Enter takes the first row of the matter list, not the selected row, so typing a code
            ' that narrows the list to one match and pressing Enter picks that match.
            Case Input.Key.Enter, Input.Key.Return
                If lvMatters.Items.Count > 0 Then
                    KillMyTimers(True)
                    BackToFirstGrid()
                    Dim oSelectedEntry As KHWPFMatSearch.MatterListEntry = DirectCast(lvMatters.Items(0), KHWPFMatSearch.MatterListEntry)
                    txtCaseCode.Text = oSelectedEntry.Matter
                    msCaseCode = oSelectedEntry.Matter
                    msCaseDescription = oSelectedEntry.Description
                    lblCaseDescription.Text = (oSelectedEntry.Name + "/" + oSelectedEntry.Description)
                    ' Descriptions can span lines; for example "N/Line1" & vbCrLf & "Line2"
                    ' becomes "N/Line1 Line2" so the label stays on one line.
                    lblCaseDescription.Text = lblCaseDescription.Text.Replace(vbCrLf, " ")
                    spSelCase.Visibility = Windows.Visibility.Hidden
                    ' Choosing the matter that is already listed only refreshes the labels and
                    ' keeps the current filters and results; a new code triggers the full reset
                    ' and reload below.
                    If msListedCaseCode <> msCaseCode Then
                        msListedCaseCode = msCaseCode
                        If mbIManageActive Then
                            IManageHandler.ListIMDocs(msCurrentHandler, msCaseCode)
                        End If
                        mbReloadClassesAndTypes = True
                        msTypeFilter = ""
                        msClassFilter = ""
                        msSearch = ""
                        msMainSearch = ""
                        ResetAllFilterButtons()
                        ListDocuments(0)
                    End If
                End If

            ' Down moves focus into the matter list, selecting the first row if nothing is
            ' selected; NumPad2 is handled too for when NumLock is on.
            Case Input.Key.Down, Input.Key.NumPad2
                If lvMatters.Items.Count > 0 Then
                    KillMyTimers(True)
                    If lvMatters.SelectedItems.Count = 0 Then
                        lvMatters.SelectedIndex = 0
                    End If
                    lvMatters.Focus()
                    ' ContainerFromIndex returns Nothing for a row whose container has not been
                    ' generated, and the null-conditional call then skips the focus instead of
                    ' throwing.
                    TryCast(lvMatters.ItemContainerGenerator.ContainerFromIndex(0), ListViewItem)?.Focus()
                End If

            ' Up mirrors Down but starts from the last row, so the user can wrap to the bottom of
            ' the list.
            Case Input.Key.Up, Input.Key.NumPad8
                If lvMatters.Items.Count > 0 Then
                    KillMyTimers(True)
                    If lvMatters.SelectedItems.Count = 0 Then
                        lvMatters.SelectedIndex = lvMatters.Items.Count - 1
                    End If
                    lvMatters.Focus()
                    TryCast(lvMatters.ItemContainerGenerator.ContainerFromIndex(lvMatters.Items.Count - 1), ListViewItem)?.Focus()
                End If

            Case Input.Key.F4
                KillMyTimers(True)
                DoAdvancedMatterSearch()

            ' Escape discards the typed text and restores the code of the last chosen matter.
            Case Input.Key.Escape
                KillMyTimers(True)
                txtCaseCode.Text = msCaseCode

            ' Every other key lets ProcessMatter react to the edited text; if that sets
            ' ClosingDown, the timers are stopped and the window is closed, and any error from
            ' Close is ignored.
            Case Else
                ProcessMatter()
                If ClosingDown Then
                    Try
                        KillMyTimers(True)
                        Me.Close()
                    Catch ex As Exception
                    End Try

                End If


        End Select
    End Sub

    ''' <summary>
    ''' Enter, Return and Space choose the selected row; with no selection nothing happens, although
    ''' timers are still stopped first.
    ''' </summary>
    Private Sub lvMatters_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles lvMatters.KeyUp
        Dim oSelectedEntry As KHWPFMatSearch.MatterListEntry

        KillMyTimers(True)
        Select Case e.Key
            Case Input.Key.Enter, Input.Key.Return, Input.Key.Space
                If lvMatters.SelectedItems.Count = 0 Then
                    Return
                Else
                    BackToFirstGrid()
                    oSelectedEntry = DirectCast(lvMatters.SelectedItems(0), KHWPFMatSearch.MatterListEntry)
                    txtCaseCode.Text = oSelectedEntry.Matter
                    msCaseCode = oSelectedEntry.Matter
                    msCaseDescription = oSelectedEntry.Description
                    lblCaseDescription.Text = (oSelectedEntry.Name + "/" + oSelectedEntry.Description)
                    lblCaseDescription.Text = lblCaseDescription.Text.Replace(vbCrLf, " ")
                    spSelCase.Visibility = Windows.Visibility.Hidden
                    If msListedCaseCode <> msCaseCode Then
                        msListedCaseCode = msCaseCode
                        If mbIManageActive Then
                            IManageHandler.ListIMDocs(msCurrentHandler, msCaseCode)
                        End If
                        mbReloadClassesAndTypes = True
                        msTypeFilter = ""
                        msClassFilter = ""
                        msSearch = ""
                        msMainSearch = ""
                        ResetAllFilterButtons()
                        ListDocuments(0)
                    End If
                End If
        End Select


    End Sub

    ''' <summary>
    ''' Unlike the keyboard paths, a mouse click calls BackToFirstGrid only when the clicked matter
    ''' differs from the listed one.
    ''' </summary>
    Private Sub lvMatters_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvMatters.MouseUp
        Dim oSelectedEntry As KHWPFMatSearch.MatterListEntry
        KillMyTimers(True)
        If lvMatters.SelectedItems.Count = 0 Then
            Return
        Else
            oSelectedEntry = DirectCast(lvMatters.SelectedItems(0), KHWPFMatSearch.MatterListEntry)
            txtCaseCode.Text = oSelectedEntry.Matter
            msCaseCode = oSelectedEntry.Matter
            msCaseDescription = oSelectedEntry.Description
            lblCaseDescription.Text = (oSelectedEntry.Name + "/" + oSelectedEntry.Description)
            lblCaseDescription.Text = lblCaseDescription.Text.Replace(vbCrLf, " ")
            spSelCase.Visibility = Windows.Visibility.Hidden
            If msListedCaseCode <> msCaseCode Then
                BackToFirstGrid()
                msListedCaseCode = msCaseCode
                If mbIManageActive Then
                    IManageHandler.ListIMDocs(msCurrentHandler, msCaseCode)
                End If
                mbReloadClassesAndTypes = True
                msTypeFilter = ""
                msClassFilter = ""
                msSearch = ""
                msMainSearch = ""
                ResetAllFilterButtons()
                ListDocuments(0)
            End If
        End If
    End Sub

    Private Sub btnCaseSelect_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCaseSelect.Click
        KillMyTimers(True)
        DoAdvancedMatterSearch()
    End Sub

    ''' <summary>
    ''' Creating the search object, attaching a new data connection and showing the dialog each have
    ''' their own error message and return early, so a later stage never runs after an earlier one
    ''' fails.
    ''' </summary>
    Private Sub DoAdvancedMatterSearch()
        KillMyTimers(True)
        Dim bCancelled As Boolean
        Dim oMatSearch As KHWPFMatSearch.MatSearch
        Dim oSelectedMatter As KHWPFMatSearch.MatterListEntry = Nothing
        Try
            oMatSearch = New KHWPFMatSearch.MatSearch()
        Catch ex As Exception
            MsgBox("Error creating Matter Search: " & ex.ToString & vbCrLf & vbCrLf & ex.Message)
            Return
        End Try
        Try
            oMatSearch.oConn = New GalvoNix.KHData()
        Catch ex As Exception
            MsgBox("Error connecting Matter Search: " & ex.ToString & vbCrLf & vbCrLf & ex.Message)
            Return
        End Try
        Try
            ' bCancelled and oSelectedMatter are read after this call, so the dialog is relied on
            ' to set them.
            oMatSearch.AdvancedMatterSearch(msCurrentHandler, "", bCancelled, Nothing, oSelectedMatter, False, False)
        Catch ex As Exception
            MsgBox("Error showing Matter Search: " & ex.ToString & vbCrLf & vbCrLf & ex.Message)
            Return
        End Try
        ' The connection is closed before the chosen matter is used, so it stays open only while
        ' the dialog is shown.
        oMatSearch.oConn.CloseConnection()
        oMatSearch = Nothing

        If bCancelled Then
            Return
        Else
            BackToFirstGrid()
            txtCaseCode.Text = oSelectedMatter.Matter
            msCaseCode = oSelectedMatter.Matter
            msCaseDescription = oSelectedMatter.Description
            lblCaseDescription.Text = (oSelectedMatter.Name + "/" + oSelectedMatter.Description)
            lblCaseDescription.Text = lblCaseDescription.Text.Replace(vbCrLf, " ")
            spSelCase.Visibility = Windows.Visibility.Hidden
            If msListedCaseCode <> msCaseCode Then
                msListedCaseCode = msCaseCode
                If mbIManageActive Then
                    IManageHandler.ListIMDocs(msCurrentHandler, msCaseCode)
                End If
                mbReloadClassesAndTypes = True
                msTypeFilter = ""
                msClassFilter = ""
                msSearch = ""
                msMainSearch = ""
                ResetAllFilterButtons()
                ListDocuments(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the document view and starts mdtListDocuments with nDelay milliseconds as its
    ''' interval; lvDocs is not filled within this method.
    ''' </summary>
    Private Sub ListDocuments(ByVal nDelay As Integer)
        Mouse.SetCursor(Cursors.Wait)
        ' Any timer from an earlier call is stopped and dropped first, so quick successive matter
        ' changes leave only the newest timer running.
        If mdtListDocuments IsNot Nothing Then
            Try
                mdtListDocuments.Stop()
            Catch ex As Exception

            End Try
            Try
                mdtListDocuments = Nothing
            Catch ex As Exception

            End Try
        End If
        KillMyTimers(True)
        BackToFirstGrid()
        msTempFolder = CreateATempFolder(True)
        ' The combo sources are cleared only when a matter change flagged it, so plain re-listings
        ' keep the current class and type choices.
        If mbReloadClassesAndTypes Then
            ResetAllSortButtons()
            mbClearing = True
            cboClasses.ItemsSource = Nothing
            cboTypes.ItemsSource = Nothing
            mbClearing = False
        End If

        lvDocs.ItemsSource = Nothing

        Try
            ' ApplicationIdle priority means that even with nDelay 0 the tick waits until the
            ' dispatcher has no higher-priority work, such as rendering the cleared lists.
            mdtListDocuments = New DispatcherTimer(DispatcherPriority.ApplicationIdle)
            mdtListDocuments.Interval = TimeSpan.FromMilliseconds(nDelay)

            mdtListDocuments.Start()
        Catch ex As Exception
            ' If the timer cannot be created or started, the wait cursor set at the top is put
            ' back to the arrow.
            Mouse.SetCursor(Cursors.Arrow)
        End Try

    End Sub

End Class
