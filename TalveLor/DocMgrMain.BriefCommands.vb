Imports System.Drawing.Printing
Imports System.Windows
Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports System.Xml.Schema
Imports KHWPFMatSearch
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup

Partial Public Class DocMgrMain
    Inherits Window

#Region "Brief Actions - Maintain Header Information"
    ''' <summary>
    ''' New document name for the Brief
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ExitingBriefDocumentName(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Runs when the name editor loses focus. It hides the edit box and shows the label again,
        ' then saves the name held by the bound BriefDocInfo rather than the text box's text.
        ' KeyupBriefDocumentName keeps that DocumentName up to date on Enter.
        Dim oBriefDoc As BriefDocInfo
        Dim oChild As UIElement
        Dim oEdit As System.Windows.Controls.TextBox = Nothing
        Dim oDisplay As System.Windows.Controls.TextBlock = Nothing
        Dim sSQL As String
        Dim sValue As String

        ' sender is typed Object, so DataContext is resolved late-bound. Any other kind of
        ' DataContext gives Nothing here and the handler does nothing. The CType casts below then
        ' need sender to be a TextBox whose Parent is a Grid, or an InvalidCastException is
        ' thrown.
        oBriefDoc = TryCast(sender.DataContext, BriefDocInfo)
        If oBriefDoc Is Nothing Then Exit Sub

        'As we don't know 'inspect' the interface to find all the controls
        For Each oChild In CType(CType(sender, System.Windows.Controls.TextBox).Parent, System.Windows.Controls.Grid).Children
            ' Each child is tried both as a TextBox and as a TextBlock. A candidate with the wrong
            ' name is cleared so a later child can be tried, and a matching one is kept by the Is
            ' Nothing guard. For example, with children [TextBlock "lblOther", TextBox
            ' "txtEditBriefDocumentName", TextBlock "lblBriefDocumentName"], the first TextBlock
            ' is taken and dropped, the TextBox is kept, and the third child becomes the label.
            If oEdit Is Nothing Then oEdit = TryCast(oChild, System.Windows.Controls.TextBox)
            If oDisplay Is Nothing Then oDisplay = TryCast(oChild, System.Windows.Controls.TextBlock)

            If Not oEdit Is Nothing Then
                If oEdit.Name <> "txtEditBriefDocumentName" Then oEdit = Nothing
            End If
            If Not oDisplay Is Nothing Then
                If oDisplay.Name <> "lblBriefDocumentName" Then oDisplay = Nothing
            End If
        Next

        ' you must have both display and edit controls for this to work
        If oEdit Is Nothing Then Exit Sub
        ' Both named controls must be found before the display is switched or anything is saved.
        If oDisplay Is Nothing Then Exit Sub

        'switch display modes
        oEdit.Visibility = Visibility.Hidden
        oDisplay.Visibility = Visibility.Visible

        sValue = oBriefDoc.DocumentName

        ' A blank title is not allowed, you can have 'no name' tho'
        If String.IsNullOrEmpty(sValue) Then sValue = ""
        ' The null check comes first so that Trim is never called on Nothing. Any all-blank name,
        ' such as "   ", is stored and shown as "(no name)".
        If sValue.Trim = "" Then sValue = "(no name)"

        ' The named statement is filled with the record id and the name, in that order. The result
        ' of ExecuteQuery is not checked here.
        sSQL = ResCode.GetSQLStatement("UpdateBriefDocumentName", _
                                       New String() {oBriefDoc.recordid.ToString, _
                                       sValue})
        DBCode.ExecuteQuery(sSQL)

    End Sub

    ''' <summary>
    ''' New document name for the Brief
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub KeyupBriefDocumentName(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' Saves the typed name only when Enter is released. Escape reloads the view through
        ' BriefOpen, and every other key returns at once.
        Dim oBriefDoc As BriefDocInfo
        Dim oChild As UIElement
        Dim oEdit As System.Windows.Controls.TextBox = Nothing
        Dim oDisplay As System.Windows.Controls.TextBlock = Nothing
        Dim sSQL As String
        Dim sValue As String

        oBriefDoc = TryCast(sender.DataContext, BriefDocInfo)
        If oBriefDoc Is Nothing Then Exit Sub

        'Trap the keystrokes here

        Select Case e.Key
            ' Nothing is written on Escape. The typed text is dropped when BriefOpen redraws the
            ' section for this document.
            Case Key.Escape
                ' Revert to current title
                BriefOpen(oBriefDoc.SectionID, oBriefDoc.recordid)
                Exit Sub
            ' Enter has an empty body, so execution leaves the Select and goes on to the save
            ' below. It is the only key that does.
            Case Key.Enter
            ' These keys exit exactly as Case Else does, so removing this list would not change
            ' behaviour.
            Case Key.CapsLock,
                Key.FinalMode,
                Key.HanjaMode,
                Key.KanaMode,
                Key.JunjaMode,
                 Key.Pause
                ' Ignore these keys
                Exit Sub
            Case Else
                ' return without doing anything
                Exit Sub
        End Select

        'As we don't know 'inspect' the interface to find all the controls
        For Each oChild In CType(CType(sender, System.Windows.Controls.TextBox).Parent, System.Windows.Controls.Grid).Children
            If oEdit Is Nothing Then oEdit = TryCast(oChild, System.Windows.Controls.TextBox)
            If oDisplay Is Nothing Then oDisplay = TryCast(oChild, System.Windows.Controls.TextBlock)

            If Not oEdit Is Nothing Then
                If oEdit.Name <> "txtEditBriefDocumentName" Then oEdit = Nothing
            End If
            If Not oDisplay Is Nothing Then
                If oDisplay.Name <> "lblBriefDocumentName" Then oDisplay = Nothing
            End If
        Next

        ' you must have both display and edit controls for this to work
        If oEdit Is Nothing Then Exit Sub
        If oDisplay Is Nothing Then Exit Sub

        ' Unlike the focus-exit handler, the name is read from the edit box, because the user has
        ' just typed it.
        sValue = oEdit.Text

        ' A blank title is not allowed, you can have 'no name' tho'
        If String.IsNullOrEmpty(sValue) Then sValue = ""
        If sValue.Trim = "" Then sValue = "(no name)"

        ' Writing the name into the bound object as well as the label means a later
        ' ExitingBriefDocumentName saves this same value again instead of an older one.
        oBriefDoc.DocumentName = sValue
        oDisplay.Text = sValue

        'switch display modes
        oEdit.Visibility = Visibility.Hidden
        oDisplay.Visibility = Visibility.Visible

        ' Uses the same statement and parameter order as ExitingBriefDocumentName.
        sSQL = ResCode.GetSQLStatement("UpdateBriefDocumentName", _
                                       New String() {oBriefDoc.recordid.ToString, _
                                       sValue})
        DBCode.ExecuteQuery(sSQL)

    End Sub

    ''' <summary>
    ''' Opens the document date menu of the selected Brief document
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mdtChangeBriefDocDate_Tick(sender As Object, e As EventArgs) Handles mdtChangeBriefDocDate.Tick
        ' While either Alt key is down, the tick returns before KillMyTimers is called. The timers
        ' are left running, and the menu is not opened on this tick.
        If Keyboard.IsKeyDown(Key.LeftAlt) Then Exit Sub
        If Keyboard.IsKeyDown(Key.RightAlt) Then Exit Sub

        Dim oCalendar As System.Windows.Controls.Calendar
        Dim oContextMenu As System.Windows.Controls.ContextMenu
        Dim oMenuItem As System.Windows.Controls.MenuItem
        Dim oGrid As System.Windows.Controls.Grid
        Dim oStack As System.Windows.Controls.StackPanel
        Dim oDocInfo As BriefDocInfo
        Dim oBrief As BriefInfo
        ' Timers are stopped before the finalised check, so a finalised brief still ends the timer
        ' cycle without opening the menu.
        KillMyTimers(True)
        ' Assumes a brief is selected. With no selection, oBrief is Nothing and reading Finalised
        ' throws.
        oBrief = CType(lvBriefs.SelectedItem, BriefInfo)
        If oBrief.Finalised = 1 Then Exit Sub

        ' Walks a fixed layout: the first menu item's header is a Grid, whose first child is a
        ' StackPanel, whose first child is the Calendar. DocumentDateOk walks the same layout
        ' upward from its button, so the menu markup and both walks must change together.
        oContextMenu = moBriefDocumentDate.ContextMenu
        oMenuItem = CType(oContextMenu.Items(0), System.Windows.Controls.MenuItem)
        oGrid = CType(oMenuItem.Header, System.Windows.Controls.Grid)
        oStack = CType(oGrid.Children(0), System.Windows.Controls.StackPanel)
        oCalendar = CType(oStack.Children(0), System.Windows.Controls.Calendar)

        'set a default datevalue
        oDocInfo = CType(moBriefDocumentDate.DataContext, BriefDocInfo)
        ' Preselects the document's current date. DisplayDate is set as well so the calendar opens
        ' on that month rather than the current one.
        oCalendar.SelectedDate = oDocInfo.DocumentDateTime
        oCalendar.DisplayDate = oCalendar.SelectedDate

        moBriefDocumentDate.ContextMenu.IsOpen = True
     End Sub

    Private Sub DocumentDateChanged(sender As Object, e As SelectionChangedEventArgs)

    End Sub

    Private Sub DocumentDateLostFocus(sender As Object, e As RoutedEventArgs)
        Dim oFocus As Object
        Dim oDayButton As System.Windows.Controls.Primitives.CalendarDayButton

        oFocus = Keyboard.FocusedElement

        oDayButton = TryCast(oFocus, System.Windows.Controls.Primitives.CalendarDayButton)
        If Not oDayButton Is Nothing Then
            ' If we have selected a date then so be it
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Any exception, for example when no ContextMenu is attached, is ignored. Cancel then simply
    ''' does nothing.
    ''' </summary>
    Private Sub DocumentDateCancel(sender As Object, e As RoutedEventArgs)
        Try
            moBriefDocumentDate.ContextMenu.IsOpen = False
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies the calendar's date into the bound document, saves it, refreshes the shown text and
    ''' closes the menu. Each lookup failure ends in a silent exit.
    ''' </summary>
    Private Sub DocumentDateOk(sender As Object, e As RoutedEventArgs)
        Dim oBriefDoc As BriefDocInfo = Nothing
        Dim oCalendar As System.Windows.Controls.Calendar = Nothing
        Dim sSQL As String
        Dim oButton As System.Windows.Controls.Button = Nothing

        Try
            ' TryCast does not throw; a sender that is not a Button gives Nothing. The Parent
            ' access on the next step then throws, is caught, and leaves oCalendar as Nothing,
            ' which ends the handler.
            oButton = TryCast(sender, System.Windows.Controls.Button)
        Catch ex As Exception

        End Try

        Try
            ' Goes from the button to its parent Grid, then to the Grid's parent StackPanel, and
            ' takes that panel's first child as the Calendar. This mirrors the layout walked in
            ' mdtChangeBriefDocDate_Tick.
            oCalendar = CType(DirectCast(oButton.Parent, System.Windows.Controls.Grid).Parent, System.Windows.Controls.StackPanel).Children(0)
        Catch ex As Exception

        End Try

        If oCalendar Is Nothing Then Exit Sub

        Try
            oBriefDoc = CType(moBriefDocumentDate.DataContext, BriefDocInfo)
        Catch ex As Exception

        End Try
        If oBriefDoc Is Nothing Then Exit Sub

        oBriefDoc.DocumentDateTime = oCalendar.SelectedDate
        ' Two formats are kept. The shown text is a two-digit day, abbreviated month name and
        ' four-digit year; the month name follows the current culture. The saved value is eight
        ' digits, year then month then day, which sort in date order as text.
        oBriefDoc.DocumentDate = Format(oCalendar.SelectedDate, "dd MMM yyyy")
        sSQL = ResCode.GetSQLStatement("UpdateBriefDocumentDate", _
                               New String() {oBriefDoc.recordid.ToString, _
                                             Format(oBriefDoc.DocumentDateTime, "yyyyMMdd")})
        DBCode.ExecuteQuery(sSQL)
        moBriefDocumentDate.Text = oBriefDoc.DocumentDate

        moBriefDocumentDate.ContextMenu.IsOpen = False

    End Sub

    ''' <summary>
    ''' Performs the same save as DocumentDateOk when the pointer enters the OK button instead of on
    ''' a click.
    ''' </summary>
    Private Sub DocumentDateOkMouseEnter(sender As Object, e As MouseEventArgs)
        Dim oBriefDoc As BriefDocInfo
        Dim oCalendar As System.Windows.Controls.Calendar
        Dim sSQL As String
        Dim oButton As System.Windows.Controls.Button = Nothing

        ' While keyboard focus is on a MenuItem, entering the button saves nothing and leaves the
        ' menu open.
        If TryCast(Keyboard.FocusedElement, System.Windows.Controls.MenuItem) IsNot Nothing Then Exit Sub

        oBriefDoc = Nothing

        oCalendar = Nothing
        Try
            oButton = TryCast(sender, System.Windows.Controls.Button)
        Catch ex As Exception

        End Try

        Try
            oCalendar = CType(DirectCast(oButton.Parent, System.Windows.Controls.Grid).Parent, System.Windows.Controls.StackPanel).Children(0)
        Catch ex As Exception

        End Try

        If oCalendar Is Nothing Then Exit Sub

        Try
            oBriefDoc = CType(moBriefDocumentDate.DataContext, BriefDocInfo)
        Catch ex As Exception

        End Try
        If oBriefDoc Is Nothing Then Exit Sub

        oBriefDoc.DocumentDateTime = oCalendar.SelectedDate
        oBriefDoc.DocumentDate = Format(oCalendar.SelectedDate, "dd MMM yyyy")
        sSQL = ResCode.GetSQLStatement("UpdateBriefDocumentDate", _
                               New String() {oBriefDoc.recordid.ToString, _
                                             Format(oBriefDoc.DocumentDateTime, "yyyyMMdd")})
        DBCode.ExecuteQuery(sSQL)
        moBriefDocumentDate.Text = oBriefDoc.DocumentDate

        moBriefDocumentDate.ContextMenu.IsOpen = False
    End Sub

    ''' <summary>
    ''' Needs a selected brief. The modal CreateBriefTemplate dialog gets the brief's id, title and
    ''' the current handler name before it is shown.
    ''' </summary>
    Private Sub btnSaveAsTemplate_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveAsTemplate.Click
        Dim oTemplate As CreateBriefTemplate
        Dim oBrief As BriefInfo
        If lvBriefs.SelectedIndex < 0 Then Exit Sub
        oTemplate = New CreateBriefTemplate
        oBrief = CType(lvBriefs.SelectedItem, BriefInfo)

        oTemplate.OriginalBriefID = oBrief.ID
        oTemplate.OriginalBriefTitle = oBrief.TITLE
        oTemplate.msCurrentHandlerName = msCurrentHandlerName
        oTemplate.ShowDialog()
        oTemplate = Nothing

    End Sub

    ''' <summary>
    ''' Shown modally, so this handler waits until the maintenance window closes.
    ''' </summary>
    Private Sub btnMaintainTemplates_Click(sender As Object, e As RoutedEventArgs) Handles btnMaintainTemplates.Click
        Dim oMaintainTemplate As New BriefTemplateMaintenance
        oMaintainTemplate.ShowDialog()

        oMaintainTemplate = Nothing
    End Sub

    ''' <summary>
    ''' First dims every action button to 0.33 opacity and disables it, then turns buttons back on
    ''' to match the selection. With no selection everything stays dimmed and only the disabled lock
    ''' button is visible.
    ''' </summary>
    Private Sub lvBriefs_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvBriefs.SelectionChanged
        Dim oBrief As BriefInfo

        imgBriefSettings.Opacity = 0.33
        btnBriefSettings.IsEnabled = False
        imgBriefDelete.Opacity = 0.33
        btnBriefDelete.IsEnabled = False

        btnBriefLock2.Visibility = Windows.Visibility.Visible

        imgBriefLock2.Opacity = 0.33
        btnBriefLock2.IsEnabled = False

        btnBriefUnlock2.Visibility = Windows.Visibility.Hidden

        lvBriefs_DeleteBrief.IsEnabled = False

        imgBriefGenerate2.Opacity = 0.33
        btnBriefGenerate2.IsEnabled = False
        imgBriefOpen2.Opacity = 0.33
        btnBriefOpen2.IsEnabled = False

        If lvBriefs.SelectedIndex < 0 Then Exit Sub

        oBrief = CType(lvBriefs.SelectedItem, BriefInfo)
        ' Finalised is read as a Boolean here, so any nonzero value counts as finalised. A
        ' finalised brief shows the unlock button, and generate and open stay disabled.
        If oBrief.Finalised Then
            btnBriefLock2.Visibility = Windows.Visibility.Hidden
            btnBriefUnlock2.Visibility = Windows.Visibility.Visible
        Else
            imgBriefLock2.Opacity = 1
            btnBriefLock2.IsEnabled = True
            btnBriefLock2.Visibility = Windows.Visibility.Visible

            imgBriefGenerate2.Opacity = 1
            btnBriefGenerate2.IsEnabled = True
            imgBriefOpen2.Opacity = 1
            btnBriefOpen2.IsEnabled = True
        End If

        ' Settings and delete are enabled for any selected brief, finalised or not.
        lvBriefs_DeleteBrief.IsEnabled = True
        btnBriefSettings.IsEnabled = True
        imgBriefSettings.Opacity = 1
        btnBriefDelete.IsEnabled = True
        imgBriefDelete.Opacity = 1
    End Sub

    Private Sub btnBriefDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnBriefDelete.Click
        DeleteBrief()
    End Sub

    Private Sub lvBriefs_DeleteBrief_Click(sender As Object, e As RoutedEventArgs) Handles lvBriefs_DeleteBrief.Click
        DeleteBrief()
    End Sub

    ''' <summary>
    ''' Shared by the toolbar button and the list's context menu. DefaultButton2 makes No the
    ''' default answer. The view returns to the first grid only when the delete statement reports
    ''' success.
    ''' </summary>
    Private Sub DeleteBrief()
        Dim oBrief As BriefInfo
        Dim sSQL As String
        If lvBriefs.SelectedIndex < 0 Then Exit Sub

        If MsgBox("Are you sure you want to delete this Brief?", MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo + MsgBoxStyle.Question, "About to delete Brief") = MsgBoxResult.No Then Exit Sub

        oBrief = CType(lvBriefs.SelectedItem, BriefInfo)
        sSQL = ResCode.GetSQLStatement("DeleteBrief", _
                               New String() {oBrief.ID.ToString})
        If DBCode.ExecuteQuery(sSQL) Then
            BackToFirstGrid()
        End If
    End Sub

    ''' <summary>
    ''' Uses the selected brief without a selection check. After the section is added, BriefOpen(0,
    ''' 0) redraws the brief's sections.
    ''' </summary>
    Private Sub btnBriefAddSection_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBriefAddSection.Click
        Dim oBrief As BriefInfo
        Dim sSQL As String

        oBrief = CType(lvBriefs.SelectedItem, BriefInfo)
        If oBrief.Finalised Then
            MsgBox("This Brief has been Finalised. You cannot change it at this time")
            Exit Sub
        End If

        sSQL = ResCode.GetSQLStatement("AddASection", _
                               New String() {oBrief.ID.ToString})
        If DBCode.ExecuteQuery(sSQL) Then
            BriefOpen(0, 0)
        End If
    End Sub

    ''' <summary>
    ''' The section must be selected in the maintenance list, but the finalised check uses the brief
    ''' selected in lvBriefs.
    ''' </summary>
    Private Sub DeleteSelectedSection(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim oSection As BriefSectionItem
        Dim sSQL As String

        If lvBriefMaintenance.SelectedIndex < 0 Then Exit Sub
        Dim oBrief As BriefInfo = CType(lvBriefs.SelectedItem, BriefInfo)
        If oBrief.Finalised Then
            MsgBox("This Brief has been Finalised. You cannot change it at this time")
            Exit Sub
        End If

        If MsgBox("Are you sure you want to delete this Section?", MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo + MsgBoxStyle.Question, "About to delete Section") = MsgBoxResult.No Then Exit Sub

        oSection = TryCast(lvBriefMaintenance.SelectedItem, BriefSectionItem)

        ' A selected item that is not a BriefSectionItem gives Nothing from TryCast and is
        ' ignored.
        If oSection Is Nothing Then Exit Sub

        sSQL = ResCode.GetSQLStatement("DeleteSection", _
                               New String() {oSection.SectionID.ToString})
        If DBCode.ExecuteQuery(sSQL) Then
            BriefOpen(0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Finalises or re-opens the selected brief after confirming with the user. nFrom picks the
    ''' refresh: 1 relists the briefs and any other value reopens the brief view. Lock and unlock
    ''' buttons share this method because one database statement flips the flag either way.
    ''' </summary>
    Private Sub ToggleBriefLock(ByVal nFrom As Integer)
        Dim oBrief As BriefInfo
        Dim sSQL As String

        Try
            oBrief = CType(lvBriefs.SelectedItem, BriefInfo)
        Catch ex As Exception
            Exit Sub
        End Try

        If oBrief.Finalised Then
            If MsgBox("This brief was flagged as Finalised." & vbCrLf & vbCrLf & _
                      "If you re-open this brief you may be able to re-generate it and this will overwrite the existing Brief document." & vbCrLf & vbCrLf & _
                      "Are you sure you want to re-open this Brief?" _
                      , MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo + MsgBoxStyle.Question, "About to re-open a Finalised Brief") = MsgBoxResult.No Then
                Exit Sub
            End If
        Else
            'let's outlaw finalising a brief that has not yet been generated
            Dim sBase As String = oBrief.Location
            ' With Location "C:\Briefs\Brief1.docx", sFile becomes "Brief1.docx" and then
            ' "Brief1.*", and sBase becomes "C:\Briefs". Any file with that base name and any
            ' extension therefore counts as generated. A Location with no backslash or no dot
            ' makes Substring throw.
            Dim sFile As String = sBase.Substring(sBase.LastIndexOf("\") + 1)
            sFile = sFile.Substring(0, sFile.LastIndexOf(".")) & ".*"
            sBase = sBase.Substring(0, sBase.LastIndexOf("\"))
            Dim aFiles() As String = IO.Directory.GetFiles(sBase, sFile)
            If aFiles.Count = 0 Then
                MsgBox("This Brief has not been generated yet." & vbCrLf & vbCrLf & _
                       "Please Generate your Brief before Finalising it", MsgBoxStyle.Exclamation, "Cannot finalise this Brief")
                Exit Sub
            End If

            If MsgBox("If you finalise this brief it can no longer be modified and you cannot (re)generate the Brief document." & vbCrLf & vbCrLf & _
                      "Are you sure you want to finalise this Brief?" _
                      , MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo + MsgBoxStyle.Question, "About to Finalise Brief") = MsgBoxResult.No Then
                Exit Sub
            End If
        End If

        ' Only the brief id is passed; the statement itself flips the stored state.
        sSQL = ResCode.GetSQLStatement("ToggleBriefLock", _
                               New String() {oBrief.ID.ToString})

        If DBCode.ExecuteQuery(sSQL) Then
            ' Flips the local flag between 0 and 1 to match the database without reloading the
            ' brief, which assumes it is stored as 0 or 1.
            oBrief.Finalised = 1 - oBrief.Finalised
            If nFrom = 1 Then
                ListBriefs()
            Else
                BriefOpen(0, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The buttons without the 2 suffix pass 2 and refresh through BriefOpen. Their "2"
    ''' counterparts pass 1 and refresh the brief list.
    ''' </summary>
    Private Sub btnBriefLock_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBriefLock.Click
        ToggleBriefLock(2)
    End Sub

    Private Sub btnBriefLock2_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBriefLock2.Click
        ToggleBriefLock(1)
    End Sub

    Private Sub btnBriefUnlock_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBriefUnlock.Click
        ToggleBriefLock(2)
    End Sub

    Private Sub btnBriefUnlock2_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBriefUnlock2.Click
        ToggleBriefLock(1)
    End Sub

    ''' <summary>
    ''' Hides every list, grid and ribbon, clears and hides the preview, then shows the generation
    ''' wizard and runs StartBriefGenerator. If Globals.ClosingDown is set once the generator
    ''' returns, the timers are stopped and the window closes.
    ''' </summary>
    Private Sub btnBriefGenerate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBriefGenerate.Click
        gBriefMaintenance.Visibility = System.Windows.Visibility.Hidden
        ribBriefDragDrop.Visibility = System.Windows.Visibility.Collapsed
        ribBriefTemplates.Visibility = System.Windows.Visibility.Collapsed

        grdBriefSort.Visibility = System.Windows.Visibility.Hidden
        grdBriefActions.Visibility = System.Windows.Visibility.Hidden

        gBriefWizard.Visibility = System.Windows.Visibility.Hidden
        gBriefs.Visibility = System.Windows.Visibility.Hidden
        ribBriefMaintenance.Visibility = System.Windows.Visibility.Collapsed

        gDocs.Visibility = System.Windows.Visibility.Hidden
        grdDocSearch.Visibility = System.Windows.Visibility.Hidden
        ribBrief.Visibility = System.Windows.Visibility.Collapsed

        ' The preview is pointed at a blank page before it is hidden, so the previous document no
        ' longer shows in it.
        wbPreview.Source = New Uri("about:blank")
        wbPreview.Visibility = System.Windows.Visibility.Hidden
        ' A zero width for the second main column stops the hidden preview column from taking any
        ' space.
        Me.grdMainScreen.ColumnDefinitions(1).Width = New GridLength(0)
        ribPreview.Visibility = System.Windows.Visibility.Collapsed

        gBriefGenerationWizard.Visibility = System.Windows.Visibility.Visible
        StartBriefGenerator()
        If Globals.ClosingDown Then
            Try
                ' The inner Try means Me.Close is still attempted even if KillMyTimers throws.
                Try
                    KillMyTimers(True)
                Catch ex As Exception
                End Try
                Me.Close()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Calls BriefOpen(0, 0) for the selected brief first, then runs the same generation path as
    ''' the maintenance view's button.
    ''' </summary>
    Private Sub btnBriefGenerate2_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBriefGenerate2.Click
        BriefOpen(0, 0)
        btnBriefGenerate_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Right-clicked the "Move To" bit of the screen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MoveToSectionClicked(sender As Object, e As RoutedEventArgs)
        ' Moves the documents selected in moCurrentSection to the section picked in the sender
        ' ListView. They are sent as one XML string: a docs root with tosection and briefid
        ' attributes, and one doc element per document, for example <docs tosection="7"
        ' briefid="3"><doc recordid="12" .../></docs>.
        Dim sSQL As String
        Dim oDoc As BriefDocInfo
        Dim oSection As BriefSectionItem
        Dim oXMLDoc As XmlDocument
        Dim oXMLDocs, oXMLDoc2 As XmlElement
        Dim oXMLAttr As XmlAttribute
        Dim nCurrentSectionID As Integer

        ' moCurrentSection is the source list of documents. Without it there is nothing to move.
        If moCurrentSection Is Nothing Then Exit Sub

        ' Finalised Briefs cannot be changed
        Dim oBrief As BriefInfo
        oBrief = CType(lvBriefs.SelectedItem, BriefInfo)
        If oBrief.Finalised Then
            MsgBox("This Brief has been Finalised. You cannot change it at this time")
            Exit Sub
        End If

        oSection = Nothing
        oDoc = Nothing
        Try
            ' The sender ListView's selected item is the target section; a failed cast leaves
            ' oSection as Nothing.
            oSection = CType(CType(sender, System.Windows.Controls.ListView).SelectedItem, BriefSectionItem)
        Catch ex As Exception
        End Try

        If oSection Is Nothing Then Exit Sub

        oXMLDoc = New System.Xml.XmlDocument
        oXMLDocs = oXMLDoc.CreateElement("docs")
        oXMLDoc.AppendChild(oXMLDocs)

        oXMLAttr = oXMLDoc.CreateAttribute("tosection")
        oXMLAttr.Value = oSection.SectionID.ToString
        oXMLDocs.Attributes.Append(oXMLAttr)

        oXMLAttr = oXMLDoc.CreateAttribute("briefid")
        oXMLAttr.Value = oSection.BriefID.ToString
        oXMLDocs.Attributes.Append(oXMLAttr)

        Try
            ' Each selected item is cast to BriefDocInfo. An exception part way through leaves the
            ' elements added so far, and those are still sent.
            For Each oDoc In moCurrentSection.SelectedItems
                ' Ends holding the section of the last document listed. With no selected documents
                ' it stays 0, so staying in the section reopens with BriefOpen(0, 0).
                nCurrentSectionID = oDoc.SectionID
                oXMLDoc2 = oXMLDoc.CreateElement("doc")
                oXMLDocs.AppendChild(oXMLDoc2)

                oXMLAttr = oXMLDoc.CreateAttribute("recordid")
                oXMLAttr.Value = oDoc.recordid.ToString
                oXMLDoc2.Attributes.Append(oXMLAttr)

                oXMLAttr = oXMLDoc.CreateAttribute("DocumentName")
                oXMLAttr.Value = oDoc.DocumentName
                oXMLDoc2.Attributes.Append(oXMLAttr)

                oXMLAttr = oXMLDoc.CreateAttribute("IMDocID")
                oXMLAttr.Value = oDoc.IMDocID
                oXMLDoc2.Attributes.Append(oXMLAttr)

                oXMLAttr = oXMLDoc.CreateAttribute("TrackReference")
                oXMLAttr.Value = oDoc.TrackReference.ToString
                oXMLDoc2.Attributes.Append(oXMLAttr)

                oXMLAttr = oXMLDoc.CreateAttribute("DocumentDate")
                ' Uses the same yyyyMMdd form that UpdateBriefDocumentDate stores.
                oXMLAttr.Value = Format(oDoc.DocumentDateTime, "yyyyMMdd")
                oXMLDoc2.Attributes.Append(oXMLAttr)

                oXMLAttr = oXMLDoc.CreateAttribute("FileLocation")
                oXMLAttr.Value = oDoc.FileLocation
                oXMLDoc2.Attributes.Append(oXMLAttr)

                oXMLAttr = oXMLDoc.CreateAttribute("DocumentType")
                oXMLAttr.Value = oDoc.DocumentType
                oXMLDoc2.Attributes.Append(oXMLAttr)
                oXMLAttr = oXMLDoc.CreateAttribute("DocumentClass")
                oXMLAttr.Value = oDoc.DocumentClass
                oXMLDoc2.Attributes.Append(oXMLAttr)
            Next
        Catch ex As Exception
        End Try

        ' InnerXml of the document is the whole docs element as text, passed as the statement's
        ' single parameter.
        sSQL = ResCode.GetSQLStatement("MoveBriefDocuments", _
                                       New String() {oXMLDoc.InnerXml})
        If DBCode.ExecuteQuery(sSQL) Then
            ' IsChecked is a nullable Boolean; an unset value counts as False, so the view follows
            ' the moved documents to their new section.
            If chkStayInSection.IsChecked Then
                BriefOpen(nCurrentSectionID, 0)
            Else
                BriefOpen(oSection.SectionID, 0)
            End If
        End If

        ' The source selection is cleared whatever the query returned, so the next move needs a
        ' fresh selection.
        moCurrentSection = Nothing
        moCurrentSectionItem = Nothing
        moCurrentSectionSelection = Nothing

    End Sub


    ''' <summary>
    ''' Opens the brief editor modally. Unless it was cancelled, the view returns to the first grid
    ''' and the brief list is reloaded to show the edits.
    ''' </summary>
    Private Sub btnBriefSettings_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBriefSettings.Click
        Dim oBrf As BriefInfo
        Dim wEditBriefInfo As EditBriefInfo

        If lvBriefs.SelectedIndex < 0 Then Exit Sub

        oBrf = TryCast(lvBriefs.SelectedItem, BriefInfo)
        If oBrf Is Nothing Then
            ' Whoopsy, something's gone wrong
            BackToFirstGrid()
            Exit Sub
        End If

        wEditBriefInfo = New EditBriefInfo
        wEditBriefInfo.oBrf = oBrf
        wEditBriefInfo.ShowDialog()

        If Not wEditBriefInfo.Cancelled Then
            wEditBriefInfo = Nothing
            BackToFirstGrid()
            ListBriefs()
        Else
            wEditBriefInfo = Nothing
        End If
    End Sub

#End Region

    ''' <summary>
    ''' A left click opens the button's context menu, which otherwise appears only on right click.
    ''' </summary>
    Private Sub btnBriefOpen_Click(sender As Object, e As RoutedEventArgs) Handles btnBriefOpen.Click
        btnBriefOpen.ContextMenu.IsOpen = True
    End Sub

End Class
