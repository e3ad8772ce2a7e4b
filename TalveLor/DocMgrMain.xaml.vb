' The window takes a case code, looks up matching matters in the database, and lists the chosen
' matter's documents. It also restores and saves its window and checkbox settings in the registry.
' The constructor loads control prompts and a class list, and Window_Loaded restores saved
' settings, sets which grids show and then calls AfterLoad. AfterLoad and ProcessMatter both clear
' the same filter fields and call ListDocuments(0), but only when msListedCaseCode differs from
' the current case, so an unchanged case is not listed again. The mouse and button handlers each
' call KillMyTimers first, and closing raises ClosingDown, which is checked after DoEvents pumps
' messages.
Imports TalveLor.Globals
Imports System.Data.SqlClient
Imports TalveLor.DBCode
Imports TalveLor.ResCode
Imports TalveLor.RegCode
Imports TalveLor.IManageHandler
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Microsoft.Win32

Imports System.Windows.Automation
Imports System.Windows.Automation.Peers



Imports System.Runtime.InteropServices
Imports System.Windows.Interop
Imports System.ComponentModel

Partial Public Class DocMgrMain
    Inherits Window


    ''' <summary>
    ''' Set to True only by the close button before the window closes, so code that opened the
    ''' window can tell a cancel from other ways of closing.
    ''' </summary>
    Public Property Cancelled As Boolean
    Private Sub HandleCancel()

    End Sub
    Private Sub HandleAccepted()

    End Sub

    ''' <summary>
    ''' Runs once from Window_Loaded, after any CaseCode set beforehand has reached msCaseCode. On a
    ''' first load with no case code, both msCaseCode and msListedCaseCode are "", so nothing is
    ''' listed.
    ''' </summary>
    Private Sub AfterLoad()
        lblSubHeader.Content = msCurrentHandler & " - " & msCurrentHandlerName
        txtCaseCode.Focus()
        If msCaseCode <> "" Then
            txtCaseCode.Text = msCaseCode
        End If
        ' Filters are cleared before ListDocuments(0), so the old case's class, type and search
        ' filters do not narrow the new case's list.
        If msListedCaseCode <> msCaseCode Then
            msListedCaseCode = msCaseCode
            ' The handler's IManage documents are listed only when the caller has turned IManage
            ' on.
            If mbIManageActive = True Then
                ListIMDocs(msCurrentHandler, msCaseCode)
            End If
            mbReloadClassesAndTypes = True
            msTypeFilter = ""
            msClassFilter = ""
            msSearch = ""
            msMainSearch = ""
            ResetAllFilterButtons()
            ListDocuments(0)
        End If

    End Sub

    ''' <summary>
    ''' The handler properties feed the sub-header text and the ListIMDocs calls, so they must be
    ''' set before the window loads.
    ''' </summary>
    Public Property msSamIni As String
    Public Property msConsoleIni As String
    Public Property msCurrentHandler As String = ""
    Public Property msCurrentHandlerTeam As String = ""
    Public Property msCurrentHandlerName As String = ""
    Public Property msCurrentHandlerEmail As String = ""
    Public Property msDocumentNamingMethod As String = ""
    Public Property mbIManageActive As Boolean = False

    ''' <summary>
    ''' Rebuilt on each ProcessMatter call; its count (0, 1 or more) picks which of the three paths
    ''' ProcessMatter takes.
    ''' </summary>
    Private moMatterTypeList As List(Of KHWPFMatSearch.MatterListEntry) = New List(Of KHWPFMatSearch.MatterListEntry)
    Private msCaseCode As String = ""
    Private msCaseDescription As String = ""
    ''' <summary>
    ''' Holds the case code whose documents were last listed. It is compared with msCaseCode to skip
    ''' relisting, and ClearAll resets it to "" so the next match is always listed.
    ''' </summary>
    Private msListedCaseCode As String = ""
    Private colDocumentClasses As List(Of ClassSelection) = New List(Of ClassSelection)
    ''' <summary>
    ''' Filled once in the constructor and bound to lvKHClasses; each entry starts unselected.
    ''' </summary>
    Private colEvlavelClasses As List(Of ClassSelection) = New List(Of ClassSelection)
    Private colDocumentTypes As List(Of TypeSelection) = New List(Of TypeSelection)
    Private msTempFolder As String = ""
    Private msBriefTempFolder As String = ""
    Private Const SW_RESTORE As Integer = 9
    Private mnFooterFontsize As Integer = 7

    ''' <summary>
    ''' The constructor reads a control row for the three user-prompt labels and then loads the
    ''' class list. Each database step sits in its own Try, so a failed query leaves the designer's
    ''' label text or an empty class list rather than stopping the window.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        Dim oDataRow As DataRow
        Dim oDataSet As DataSet
        Dim oClass As ClassSelection
        Dim sSQL As String

        oDataSet = Nothing
        oDataRow = Nothing

        sSQL = GetSQLStatement("GetControl", {})
        Try
            oDataSet = GetDataSet(sSQL)
            ' If the control query returns no rows, Rows(0) throws, the error is caught, oDataRow
            ' stays Nothing, and the labels keep their designed text.
            oDataRow = oDataSet.Tables(0).Rows(0)
        Catch ex As Exception
        End Try
        Try
            If oDataRow IsNot Nothing Then
                ' Colons are stripped and the text trimmed, so a stored prompt of "Client Ref:"
                ' shows as "Client Ref".
                lblUserPrompt1.Content = oDataRow.Item("USERPROMPT1").ToString.Replace(":", "").Trim
                lblUserPrompt2.Content = oDataRow.Item("USERPROMPT2").ToString.Replace(":", "").Trim
                lblUserPrompt3.Content = oDataRow.Item("USERPROMPT3").ToString.Replace(":", "").Trim
                oDataRow = Nothing
            End If
        Catch ex As Exception
        End Try
        Try
            If oDataSet IsNot Nothing Then
                oDataSet.Dispose()
                oDataSet = Nothing
            End If
        Catch ex As Exception
        End Try

        sSQL = GetSQLStatement("GetEvlavelDocumentClasses", {})
        Try
            oDataSet = GetDataSet(sSQL)
        Catch ex As Exception
        End Try
        Try
            ' If GetDataSet failed, oDataSet is still Nothing, so this loop throws inside the Try
            ' and the class list is bound empty. oDataRow is reused here as the loop variable.
            For Each oDataRow In oDataSet.Tables(0).Rows
                oClass = New ClassSelection()
                ' Classes loaded here are flagged as Evlavel classes, not IManage classes.
                oClass.IMClass = 0
                oClass.EvlavelClass = 1
                oClass.IsSelected = False
                oClass.ClassCode = oDataRow.Item("CLASSCODE").ToString
                oClass.Description = oDataRow.Item("CLASSDESCRIPTION").ToString
                colEvlavelClasses.Add(oClass)
            Next
        Catch ex As Exception
        End Try
        Try
            If oDataSet IsNot Nothing Then
                oDataSet.Dispose()
                oDataSet = Nothing
            End If
        Catch ex As Exception
        End Try
        lvKHClasses.ItemsSource = colEvlavelClasses
    End Sub

    ''' <summary>
    ''' Stops and drops each of the four timers that is not Nothing, then calls Preview.KillTimers.
    ''' Each Stop and release has its own Try, so one failure does not leave the other timers
    ''' running. Window moves, resizes and minimises pass False so the preview stays. Closing,
    ''' matter processing and ClearAll pass True to blank the browser, hide it and clear the
    ''' document selection.
    ''' </summary>
    Private Sub KillMyTimers(ByVal bClearPreview As Boolean)
        'Make sure the timers are no longer active
        If mdtProcessSectionDoc IsNot Nothing Then
            Try
                mdtProcessSectionDoc.Stop()
            Catch ex As Exception
            End Try
            Try
                mdtProcessSectionDoc = Nothing
            Catch ex As Exception
            End Try
        End If
        If mdtProcessDocument IsNot Nothing Then
            Try
                mdtProcessDocument.Stop()
            Catch ex As Exception
            End Try
            Try
                mdtProcessDocument = Nothing
            Catch ex As Exception
            End Try
        End If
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
        If mdtChangeBriefDocDate IsNot Nothing Then
            Try
                mdtChangeBriefDocDate.Stop()
            Catch ex As Exception
            End Try
            Try
                mdtChangeBriefDocDate = Nothing
            Catch ex As Exception
            End Try
        End If
        ' Runs whether or not any of the four timers existed.
        Preview.KillTimers()
        If bClearPreview = True Then
            wbPreview.Source = New Uri("about:blank")
            wbPreview.Visibility = Visibility.Collapsed
            If lvDocs.SelectedIndex <> -1 Then
                lvDocs.SelectedIndex = -1
            End If
        End If
    End Sub
    Private Sub DocMgrMain_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        'Flag for app shutdown
        KillMyTimers(True)
        ' Set after the timers are stopped. Window_Loaded and ProcessMatter check this flag after
        ' DoEvents, in case the window began closing while messages were pumped.
        ClosingDown = True
    End Sub
    ''' <summary>
    ''' Registry values are plain "yes"/"no" strings written by SaveWindowState. Maximised defaults
    ''' to "no" and the three checkboxes default to "yes". The window is maximised only for an exact
    ''' "yes", while a checkbox is cleared only for an exact "no", so a missing or odd value leaves
    ''' it checked.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim oReg As RegistryKey

        oReg = GetAppRegistryKey()
        If oReg.GetValue("MainWindowMaximized", "no") = "yes" Then
            Me.WindowState = Windows.WindowState.Maximized
        End If

        If oReg.GetValue("UseAdobe", "yes") = "no" Then
            chkAdobe.IsChecked = False
        Else
            chkAdobe.IsChecked = True
        End If
        If oReg.GetValue("ShowPreview", "yes") = "no" Then
            chkShowPreview.IsChecked = False
        Else
            chkShowPreview.IsChecked = True
        End If
        If oReg.GetValue("StayInSection", "yes") = "no" Then
            chkStayInSection.IsChecked = False
        Else
            chkStayInSection.IsChecked = True
        End If

        ' Column widths come from the containers' ActualWidth, which is only meaningful once the
        ' window has loaded.
        lvPreProcess_col.Width = grdMainScreen.ActualWidth - 30
        lvBriefMaintenance_col.Width = lvBriefMaintenance.ActualWidth - 10

        moCurrentSection = Nothing
        moCurrentSectionItem = Nothing
        moCurrentSectionSelection = Nothing
        gBriefMaintenance.Visibility = Visibility.Collapsed
        ribBriefDragDrop.Visibility = Visibility.Hidden
        ribBriefTemplates.Visibility = Visibility.Hidden
        grdBriefSort.Visibility = Visibility.Collapsed
        grdBriefActions.Visibility = Visibility.Collapsed
        gBriefs.Visibility = Visibility.Collapsed
        ribBriefMaintenance.Visibility = Visibility.Hidden
        gBriefWizard.Visibility = Visibility.Collapsed
        gDocs.Visibility = Windows.Visibility.Visible
        grdDocSearch.Visibility = Windows.Visibility.Visible
        ribBrief.Visibility = Visibility.Visible
        gBriefGenerationWizard.Visibility = Visibility.Collapsed

        ' AfterLoad runs before the preview column is sized, so any first document listing starts
        ' with the layout still set from the designer.
        AfterLoad()

        If chkShowPreview.IsChecked = False Then
            ' A width of 0 hides the preview column. A star width of 1 lets it share the leftover
            ' grid space with the other star columns.
            grdMainScreen.ColumnDefinitions(1).Width = New GridLength(0)
        Else
            grdMainScreen.ColumnDefinitions(1).Width = New GridLength(1, GridUnitType.Star)
        End If
        ' Lets queued window messages run so the column change is laid out before the brief list
        ' column is measured again. The user can act during this call, which is why ClosingDown is
        ' checked next.
        System.Windows.Forms.Application.DoEvents()


        ' Recomputed because the preview column change can alter lvBriefMaintenance's width.
        lvBriefMaintenance_col.Width = lvBriefMaintenance.ActualWidth - 10
        If ClosingDown = True Then
            Try
                KillMyTimers(True)
                Me.Close()
            Catch ex As Exception

            End Try
        End If


    End Sub

    ''' <summary>
    ''' Double-click detection is done by hand. Ticks are 100 ns, so 2,000,000 ticks is 0.2 s. A
    ''' press at tick T followed by one at T+1,500,000 sets gbHeaderDoubleClicked, and
    ''' FormHeader_MouseUp then toggles maximise. A press at T+2,500,000 drags the window instead.
    ''' </summary>
    Private Sub FormHeader_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseDown

        KillMyTimers(False)
        gbHeaderDoubleClicked = False
        If e.LeftButton = Windows.Input.MouseButtonState.Pressed Then
            Dim nNowTicks As Long = Now.Ticks
            ' If the clock moved backwards, the stamp is reset and this press is ignored rather
            ' than measured against a bad interval.
            If nNowTicks < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = nNowTicks
                Exit Sub
            End If

            Dim bDoubleClick As Boolean
            If nNowTicks - mnLastHeaderLeftButtonDown < 2000000 Then
                bDoubleClick = True

            End If
            mnLastHeaderLeftButtonDown = nNowTicks
            If bDoubleClick = False Then
                Me.DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If


    End Sub
    ''' <summary>
    ''' Uses the same timing logic and shares mnLastHeaderLeftButtonDown and gbHeaderDoubleClicked
    ''' with the header and sub-header handlers. Quick presses spread across these elements
    ''' therefore count as one double click.
    ''' </summary>
    Private Sub lblHeader_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDown
        KillMyTimers(False)
        gbHeaderDoubleClicked = False
        If e.LeftButton = Windows.Input.MouseButtonState.Pressed Then
            Dim nNowTicks As Long = Now.Ticks
            If nNowTicks < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = nNowTicks
                Exit Sub
            End If

            Dim bDoubleClick As Boolean
            If nNowTicks - mnLastHeaderLeftButtonDown < 2000000 Then
                bDoubleClick = True

            End If
            mnLastHeaderLeftButtonDown = nNowTicks
            If bDoubleClick = False Then
                Me.DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggles between maximised and normal, then saves the state so the next Window_Loaded
    ''' restores it.
    ''' </summary>
    Private Sub lblSubHeader_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblSubHeader.MouseDoubleClick
        KillMyTimers(False)
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If
        SaveWindowState()
    End Sub

    Private Sub lblSubHeader_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblSubHeader.MouseDown
        KillMyTimers(False)
        gbHeaderDoubleClicked = False
        If e.LeftButton = Windows.Input.MouseButtonState.Pressed Then
            Dim nNowTicks As Long = Now.Ticks
            If nNowTicks < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = nNowTicks
                Exit Sub
            End If

            Dim bDoubleClick As Boolean
            If nNowTicks - mnLastHeaderLeftButtonDown < 2000000 Then
                bDoubleClick = True

            End If
            mnLastHeaderLeftButtonDown = nNowTicks
            If bDoubleClick = False Then
                Me.DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only drags; there is no double-click timing for this element.
    ''' </summary>
    Private Sub FormTopLeft_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormTopLeft.MouseDown
        KillMyTimers(False)
        If e.LeftButton = Windows.Input.MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the preceding MouseDown on the header flagged a double click; a plain click
    ''' or drag does nothing here.
    ''' </summary>
    Private Sub FormHeader_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseUp

        KillMyTimers(False)
        If gbHeaderDoubleClicked = True Then
            If Me.WindowState = Windows.WindowState.Maximized Then
                Me.WindowState = Windows.WindowState.Normal
            Else
                Me.WindowState = Windows.WindowState.Maximized
            End If
            SaveWindowState()
        End If
    End Sub
    ''' <summary>
    ''' Writes the same four keys that Window_Loaded reads. In this window it is called only after a
    ''' maximise toggle, which is when checkbox states are also saved.
    ''' </summary>
    Private Sub SaveWindowState()
        Dim oReg As RegistryKey = GetAppRegistryKey()
        If Me.WindowState = Windows.WindowState.Maximized Then
            oReg.SetValue("MainWindowMaximized", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            oReg.SetValue("MainWindowMaximized", "no", Microsoft.Win32.RegistryValueKind.String)
        End If
        If chkAdobe.IsChecked Then
            oReg.SetValue("UseAdobe", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            oReg.SetValue("UseAdobe", "no", Microsoft.Win32.RegistryValueKind.String)
        End If
        If chkShowPreview.IsChecked Then
            oReg.SetValue("ShowPreview", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            oReg.SetValue("ShowPreview", "no", Microsoft.Win32.RegistryValueKind.String)
        End If
        If chkStayInSection.IsChecked Then
            oReg.SetValue("StayInSection", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            oReg.SetValue("StayInSection", "no", Microsoft.Win32.RegistryValueKind.String)
        End If

    End Sub

    ''' <summary>
    ''' Cancelled is raised before Close so it is already set when the window's Closing handler and
    ''' any caller run.
    ''' </summary>
    Private Sub xButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles xButton.Click
        KillMyTimers(True)
        Cancelled = True
        HandleCancel()
        Me.Close()
    End Sub

    Private Sub SizeButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles SizeButton.Click
        KillMyTimers(False)
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If
        SaveWindowState()
    End Sub

    ''' <summary>
    ''' A minimised state is not saved, so the registry keeps the last maximised or normal setting.
    ''' </summary>
    Private Sub MinButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MinButton.Click
        KillMyTimers(False)
        Me.WindowState = Windows.WindowState.Minimized
    End Sub

#Region "MainScreen"
    Private Sub lblHeader_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDoubleClick
        KillMyTimers(False)
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If
        SaveWindowState()
    End Sub
    ''' <summary>
    ''' The setter turns Nothing into "". Setting this property only stores the code; it is shown
    ''' and listed when AfterLoad runs.
    ''' </summary>
    Public Property CaseCode As String
        Get
            Return msCaseCode
        End Get
        Set(value As String)
            msCaseCode = ""
            Try
                msCaseCode = value
                If String.IsNullOrEmpty(msCaseCode) Then msCaseCode = ""
            Catch ex As Exception
                msCaseCode = ""
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Looks up matters for the typed text with the MatterTyping query. No match clears the screen,
    ''' one match becomes the current case and is listed, and several matches are shown in lvMatters
    ''' for the user to choose from. An empty text box skips the query, so the count stays 0 and
    ''' ClearAll runs.
    ''' </summary>
    Private Sub ProcessMatter()
        KillMyTimers(True)
        BackToFirstGrid()
        Dim sSQL As String
        Dim oDataRow As DataRow
        Dim oDataSet As DataSet
        Dim oMatter As KHWPFMatSearch.MatterListEntry

        sSQL = ""
        oDataSet = Nothing
        oDataRow = Nothing
        oMatter = Nothing

        lblCaseDescription.Text = ""
        ' The statement is built even for empty text, but it is only run when the text is not
        ' empty.
        sSQL = GetSQLStatement("MatterTyping", {txtCaseCode.Text})
        If lvMatters.ItemsSource IsNot Nothing Then
            lvMatters.ItemsSource = Nothing
        End If
        moMatterTypeList = New List(Of KHWPFMatSearch.MatterListEntry)


        'Check if it's a match of something
        If txtCaseCode.Text <> "" Then
            Try
                oDataSet = GetDataSet(sSQL)
                If oDataSet IsNot Nothing Then
                    For Each oDataRow In oDataSet.Tables(0).Rows
                        oMatter = New KHWPFMatSearch.MatterListEntry()
                        ' ToString gives "" for a DBNull column, so a matter with an empty
                        ' column is still listed.
                        oMatter.Description = oDataRow.Item("MatterDescription").ToString
                        oMatter.Address = oDataRow.Item("ClientAddress").ToString
                        oMatter.ClientCode = oDataRow.Item("ClientCode").ToString
                        oMatter.Dept = oDataRow.Item("DepartmentCode").ToString
                        oMatter.DeptDescription = oDataRow.Item("Department").ToString
                        oMatter.FE = oDataRow.Item("FeeEarnerCode").ToString
                        oMatter.FEDescription = oDataRow.Item("FeeEarner").ToString
                        oMatter.Matter = oDataRow.Item("MatterCode").ToString
                        oMatter.Name = oDataRow.Item("ClientName").ToString
                        oMatter.OldRef = oDataRow.Item("OldRef").ToString
                        oMatter.Team = oDataRow.Item("FeeEarnerTeam").ToString
                        oMatter.TeamDescription = oDataRow.Item("TeamName").ToString
                        oMatter.User1 = oDataRow.Item("User1").ToString
                        oMatter.User2 = oDataRow.Item("User2").ToString
                        oMatter.User3 = oDataRow.Item("User3").ToString

                        moMatterTypeList.Add(oMatter)
                    Next
                End If
            Catch ex As Exception
            End Try
        End If
        If moMatterTypeList.Count = 0 Then
            ClearAll()
        ElseIf moMatterTypeList.Count = 1 Then
            lblCaseDescription.Text = moMatterTypeList(0).Name & "/" & moMatterTypeList(0).Description
            ' Line breaks are flattened so the label stays on one line. For example, "Smith Ltd"
            ' and "Lease\r\nRenewal" show as "Smith Ltd/Lease Renewal".
            lblCaseDescription.Text = lblCaseDescription.Text.Replace(vbCrLf, " ")
            msCaseCode = moMatterTypeList(0).Matter
            msCaseDescription = moMatterTypeList(0).Description
            spSelCase.Visibility = Visibility.Collapsed
            System.Windows.Forms.Application.DoEvents()
            ' If the window began closing during DoEvents, only the timers are stopped and nothing
            ' is listed.
            If ClosingDown = True Then
                Try
                    KillMyTimers(True)
                Catch ex As Exception
                End Try
            Else
                ' The box is overwritten with the matched row's MatterCode whenever the typed text
                ' differs from it.
                If txtCaseCode.Text <> moMatterTypeList(0).Matter Then
                    txtCaseCode.Text = moMatterTypeList(0).Matter
                End If
                ' Uses the same relist guard as AfterLoad. ListIMDocs errors are caught here so
                ' the local document list is still built.
                If msListedCaseCode <> msCaseCode Then
                    msListedCaseCode = msCaseCode
                    If mbIManageActive = True Then
                        Try
                            ListIMDocs(msCurrentHandler, msCaseCode)
                        Catch ex As Exception
                        End Try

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

        Else
            lvMatters.ItemsSource = moMatterTypeList
            spSelCase.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Creates a fresh temp folder, resets sorting and filtering, and unbinds the class, type and
    ''' document lists. mbClearing stays True while the sources are removed. msListedCaseCode is
    ''' cleared so the next matched case is listed even if its code equals the previous one.
    ''' </summary>
    Private Sub ClearAll()
        KillMyTimers(True)
        BackToFirstGrid()
        msTempFolder = CreateATempFolder(True)
        lblCaseDescription.Text = ""
        spSelCase.Visibility = Visibility.Collapsed
        ResetAllSortButtons()
        ResetAllFilterButtons()
        mbClearing = True
        cboClasses.ItemsSource = Nothing
        cboTypes.ItemsSource = Nothing
        lvDocs.ItemsSource = Nothing

        msTypeFilter = ""
        msClassFilter = ""
        msSearch = ""
        msMainSearch = ""
        msCaseCode = ""
        msCaseDescription = ""
        msListedCaseCode = ""
        mbClearing = False
    End Sub
#End Region


End Class
