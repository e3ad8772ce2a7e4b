' Provides a borderless WPF window that lists brief templates from the database and lets the user
' delete one, along with two small helpers. The custom header supports dragging, double-click
' maximize and restore, and minimize and close buttons. Every maximize or restore is written to
' the application registry key, and Window_Loaded reads it back before AfterLoad fills the list.
' BusyOrNot shows a wait cursor until the dispatcher goes idle, and ClassSelection is a plain
' bindable record of class codes with a selection flag.
Imports System.Windows.Input

Public Class BriefTemplateMaintenance

    ''' <summary>
    ''' Tick count of the last left press on either the header or its label. Both handlers share it,
    ''' so two quick presses split between them still count as one double click.
    ''' </summary>
    Private mnLastHeaderLeftButtonDown As Long
    ''' <summary>
    ''' Set by a MouseDown that was the second of a quick pair, and read by FormHeader_MouseUp to
    ''' decide whether to toggle maximize. It is cleared on every MouseDown.
    ''' </summary>
    Private gbHeaderDoubleClicked As Boolean

    Private _Cancelled As Boolean

    ''' <summary>
    ''' True only when the window was closed through the close button. Deleting a template closes
    ''' the window without setting it.
    ''' </summary>
    Public Property Cancelled() As Boolean
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Private Sub FormHeader_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseDown
        Dim lnNow As Long
        Dim lbDoubleClick As Boolean

        ' Clear the flag first so a stale double click from an earlier press cannot toggle the
        ' window on this press's mouse-up.
        gbHeaderDoubleClicked = False
        If e.LeftButton = MouseButtonState.Pressed Then
            lnNow = Now.Ticks

            ' If the clock went backwards, store the new time and do nothing else, so the
            ' subtraction below never sees a negative gap.
            If lnNow < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = lnNow
                Exit Sub
            End If

            ' 200 ms is 2,000,000 ticks. For example, presses at tick 50,000,000 and then
            ' 51,500,000 are 1,500,000 apart, which counts as a double click, so the window does
            ' not drag.
            If lnNow - mnLastHeaderLeftButtonDown < (200 * TimeSpan.TicksPerMillisecond) Then
                lbDoubleClick = True
            End If

            mnLastHeaderLeftButtonDown = lnNow
            If lbDoubleClick = False Then
                ' A single press starts a window drag, which stands in for the missing system
                ' title bar.
                Me.DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If
    End Sub

    Private Sub lblHeader_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDown
        Dim lnNow As Long
        Dim lbDoubleClick As Boolean

        gbHeaderDoubleClicked = False
        If e.LeftButton = MouseButtonState.Pressed Then
            lnNow = Now.Ticks

            ' Same timing logic as the header handler, sharing the same last-press field.
            If lnNow < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = lnNow
                Exit Sub
            End If

            If lnNow - mnLastHeaderLeftButtonDown < (200 * TimeSpan.TicksPerMillisecond) Then
                lbDoubleClick = True
            End If

            mnLastHeaderLeftButtonDown = lnNow
            If lbDoubleClick = False Then
                Me.DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If
    End Sub

    Private Sub FormTopLeft_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormTopLeft.MouseDown

        If e.LeftButton = MouseButtonState.Pressed Then
            Me.DragMove()
        End If

    End Sub

    Private Sub FormHeader_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseUp

        ' Only toggles after a press that MouseDown marked as the second of a quick pair.
        If gbHeaderDoubleClicked = False Then Exit Sub

        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If

        SaveWindowState()

    End Sub

    ''' <summary>
    ''' Stores the current maximized state as the string "yes" or "no" so that Window_Loaded can
    ''' restore it on the next open.
    ''' </summary>
    Private Sub SaveWindowState()
        Dim loApp As Microsoft.Win32.RegistryKey

        loApp = RegCode.GetAppRegistryKey()
        If Me.WindowState = Windows.WindowState.Maximized Then
            loApp.SetValue("BTMWindowMaximized", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            loApp.SetValue("BTMWindowMaximized", "no", Microsoft.Win32.RegistryValueKind.String)
        End If

    End Sub

    Private Sub xButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles xButton.Click
        Me.Cancelled = True
        HandleCancel()
        Me.Close()
    End Sub

    Private Sub SizeButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles SizeButton.Click
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If

        SaveWindowState()

    End Sub

    Private Sub MinButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles MinButton.Click
        Me.WindowState = Windows.WindowState.Minimized
    End Sub

    Private Sub lblHeader_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDoubleClick

        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If

        SaveWindowState()

    End Sub

    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim loApp As Microsoft.Win32.RegistryKey

        loApp = RegCode.GetAppRegistryKey()
        ' A missing value defaults to "no", so the window opens in normal size until a maximize
        ' has been saved.
        If loApp.GetValue("BTMWindowMaximized", "no") = "yes" Then
            Me.WindowState = Windows.WindowState.Maximized
        End If

        ' Runs after the maximized state is applied, so the ActualWidth used for column sizing
        ' reflects the restored window size.
        AfterLoad()
    End Sub

    Private Sub HandleCancel()

    End Sub

    Private Sub HandleAccepted()

    End Sub

    Private Sub AfterLoad()
        ' The title column and its header are kept 8 units narrower than the list so that they
        ' fill its width.
        lv_BriefTemplates_Title.Width = lvBriefTemplates.ActualWidth - 8
        lv_BriefTemplates_TitleHeader.Width = lvBriefTemplates.ActualWidth - 8

        Dim lsSQL As String

        Dim loItem As BriefTemplateItem
        Dim loBriefTemplates As List(Of BriefTemplateItem)
        Dim lrRow As DataRow
        Dim loData As DataSet

        lsSQL = ResCode.GetSQLStatement("ListAllBriefTemplates")
        loBriefTemplates = New List(Of BriefTemplateItem)

        ' The list is cleared before querying, so an empty or missing result leaves it blank and
        ' the early exits below need no further cleanup.
        lvBriefTemplates.ItemsSource = Nothing

        loData = DBCode.GetDataSet(lsSQL)
        If loData IsNot Nothing Then

            If loData.Tables.Count = 0 Then
                loData.Dispose()
                loData = Nothing
                Exit Sub
            End If
            If loData.Tables(0).Rows.Count = 0 Then
                loData.Dispose()
                loData = Nothing
                Exit Sub
            End If
            For Each lrRow In loData.Tables(0).Rows
                loItem = New BriefTemplateItem
                ' Each row must provide the ID, Title, Author and Description columns. Values are
                ' assigned directly to the item's properties.
                loItem.ID = lrRow("ID")
                loItem.Title = lrRow("Title")
                loItem.Author = lrRow("Author")
                loItem.Description = lrRow("Description")
                loBriefTemplates.Add(loItem)
            Next

            lvBriefTemplates.ItemsSource = loBriefTemplates

        End If
    End Sub

    Private Sub BriefTemplateMaintenance_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' Resizes the title column only while the window is wider than 650. Below that, the column
        ' keeps its last width.
        If Me.Width > 650 Then
            lv_BriefTemplates_Title.Width = lvBriefTemplates.ActualWidth - 8
            lv_BriefTemplates_TitleHeader.Width = lvBriefTemplates.ActualWidth - 8
        End If
    End Sub

    Private Sub lvBriefTemplates_ContextMenuOpening(sender As Object, e As System.Windows.Controls.ContextMenuEventArgs) Handles lvBriefTemplates.ContextMenuOpening
        ' Disables Delete in the context menu when no row is selected. The click handler also
        ' checks the selection on its own.
        If lvBriefTemplates.SelectedIndex < 0 Then
            lvBriefTemplates_Delete.IsEnabled = False
            Exit Sub
        End If

        lvBriefTemplates_Delete.IsEnabled = True
    End Sub

    Private Sub lvBriefTemplates_Delete_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles lvBriefTemplates_Delete.Click
        Dim loItem As BriefTemplateItem
        Dim lsMsg As String
        Dim lsSQL As String

        If lvBriefTemplates.SelectedIndex < 0 Then Exit Sub

        lsMsg = "Are you sure you want to delete this Brief Template?" & vbNewLine & vbNewLine & _
                "To re-create this template after deleting it, open any Brief that was based on this Template and save it as a Template. To modify this template, modify a Brief that was based on this Template and save it as a Template. If you use the same Title, the new Template will overwrite the old one."
        ' DefaultButton2 makes No the default answer, so pressing Enter does not delete.
        If MsgBox(lsMsg, MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "About to delete Brief Template") = MsgBoxResult.No Then Exit Sub

        loItem = lvBriefTemplates.SelectedItem
        ' The SQL text comes from a named resource, with the template's ID passed as text for the
        ' statement to use.
        lsSQL = ResCode.GetSQLStatement("DeleteBriefTemplate", loItem.ID.ToString)
        DBCode.ExecuteQuery(lsSQL)

        ' The window closes after deleting instead of reloading the list.
        Me.Close()
    End Sub
End Class

Public Class BusyOrNot
    ''' <summary>
    ''' Shared across all callers, so repeated SetBusy calls while busy do nothing until the idle
    ''' timer resets it.
    ''' </summary>
    Private Shared bBusy As Boolean

    Public Shared Sub SetBusy()
        If bBusy = True Then Exit Sub

        bBusy = True
        Mouse.SetCursor(Cursors.Wait)

        ' A zero-interval timer at ApplicationIdle priority fires once the dispatcher has finished
        ' its queued work. Creating it with a callback starts it, and the dispatcher holds it
        ' while it runs, so dropping the local reference does not stop it.
        Dim dt As System.Windows.Threading.DispatcherTimer = _
        New System.Windows.Threading.DispatcherTimer(TimeSpan.FromTicks(0), System.Windows.Threading.DispatcherPriority.ApplicationIdle, AddressOf BusyOrNot.HandleDT, System.Windows.Threading.Dispatcher.CurrentDispatcher)
        dt = Nothing
    End Sub

    Private Shared Sub HandleDT(sender As Object, e As System.EventArgs)
        Dim dt As System.Windows.Threading.DispatcherTimer = TryCast(sender, System.Windows.Threading.DispatcherTimer)
        Try
            If dt IsNot Nothing Then
                ' Resets the busy flag and stops the timer so that the callback runs only once per
                ' SetBusy, then restores the arrow cursor.
                BusyOrNot.bBusy = False
                dt.Stop()
                Mouse.SetCursor(Cursors.Arrow)
            End If

        Catch ex As Exception

        End Try
    End Sub
End Class

Public Class ClassSelection
    ''' <summary>
    ''' Selection flag for a class row, alongside two integer class numbers and a code and
    ''' description.
    ''' </summary>
    Public Property IsSelected As Boolean

    Public Property EvlavelClass As Integer

    Public Property IMClass As Integer

    Public Property ClassCode As String
    Public Property Description As String

End Class
