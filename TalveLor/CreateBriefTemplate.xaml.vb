Option Explicit On

Imports TalveLor.DBCode
Imports TalveLor.ResCode
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Input


Public Class CreateBriefTemplate
    ' Private to this form only
    Dim mnLastHeaderLeftButtonDown As Long    ' Ticks of the last left press on the header.
    Dim gbHeaderDoubleClicked As Boolean    ' Set to remember that the current left button down was the 2nd click of a double click.

    Public Property Cancelled As Boolean
    Public Property OriginalBriefID As Integer
    Public Property OriginalBriefTitle As String
    Public Property msCurrentHandlerName As String


    Private Sub FormHeader_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseDown

        ' This procedure moves this window when it is maximized and the user b includes header panel just under menu strip
        ' Set falg to its start state - just a left click on the header. This will be changed below in certain circumstances.
        gbHeaderDoubleClicked = False

        If e.LeftButton = MouseButtonState.Pressed Then
            Dim lnThisClick As Long
            Dim lnTicksSinceLastPress As Long
            Dim lbDoubleClickFound As Boolean

            lnThisClick = Now.Ticks

            If lnThisClick < mnLastHeaderLeftButtonDown Then
                ' The value wrapped, so just reset and treat as single click
                mnLastHeaderLeftButtonDown = lnThisClick
                Exit Sub
            End If

            lnTicksSinceLastPress = lnThisClick - mnLastHeaderLeftButtonDown
            '  10000000 ticks in a second
            '   2000000 ticks in 0.2 seconds
            '    100000 ticks in 0.01 seconds
            '
            If lnTicksSinceLastPress < 2000000 Then  ' ie Double click happened in less than 0.2 second
                lbDoubleClickFound = True
            End If
            mnLastHeaderLeftButtonDown = lnThisClick

            If lbDoubleClickFound = False Then

                '   Do what was done with this procedure in VB6
                DragMove()

            Else
                ' If this was 2nd click of a maximise double click, set flag so that the up event does the complete maximise.
                gbHeaderDoubleClicked = True

            End If

        End If

    End Sub

    Private Sub lblHeader_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDown

        ' This procedure moves this window when it is maximized and the user b includes header panel just under menu strip
        ' Set falg to its start state - just a left click on the header. This will be changed below in certain circumstances.
        gbHeaderDoubleClicked = False

        If e.LeftButton = MouseButtonState.Pressed Then
            Dim lnThisClick As Long
            Dim lnTicksSinceLastPress As Long
            Dim lbDoubleClickFound As Boolean

            lnThisClick = Now.Ticks

            If lnThisClick < mnLastHeaderLeftButtonDown Then
                ' The value wrapped, so just reset and treat as single click
                mnLastHeaderLeftButtonDown = lnThisClick
                Exit Sub
            End If

            lnTicksSinceLastPress = lnThisClick - mnLastHeaderLeftButtonDown
            '  10000000 ticks in a second
            '   2000000 ticks in 0.2 seconds
            '    100000 ticks in 0.01 seconds
            '
            If lnTicksSinceLastPress < 2000000 Then  ' ie Double click happened in less than 0.2 second
                lbDoubleClickFound = True
            End If
            mnLastHeaderLeftButtonDown = lnThisClick

            If lbDoubleClickFound = False Then

                '   Do what was done with this procedure in VB6
                Me.DragMove()

            Else
                ' If this was 2nd click of a maximise double click, set flag so that the up event does the complete maximise.
                gbHeaderDoubleClicked = True

            End If

        End If

    End Sub

    Private Sub FormTopLeft_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormTopLeft.MouseDown

        ' This procedure moves this window when it is maximized and the user b includes header panel just under menu strip
        ' But only click down is needed, no need for a double click.
        If e.LeftButton = MouseButtonState.Pressed Then
            Me.DragMove()
        End If

    End Sub

    Private Sub FormHeader_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseUp

        ' If gbHeaderDoubleClicked is True here, then the FormHeader_MouseDown identified a double click, so just respond,
        ' otherwise will just handle the down click and let the drag move be done by the OS as is automatic.
        If gbHeaderDoubleClicked = True Then
            If Me.WindowState = WindowState.Maximized Then
                Me.WindowState = WindowState.Normal
            Else
                Me.WindowState = WindowState.Maximized
            End If
            SaveWindowState()

        End If

    End Sub

    Private Sub SaveWindowState()

        Dim loRegKey As RegistryKey = RegCode.GetAppRegistryKey()

        If Me.WindowState = WindowState.Maximized Then
            loRegKey.SetValue("CreateBriefWindowMaximized", "yes", RegistryValueKind.String)
        Else
            loRegKey.SetValue("CreateBriefWindowMaximized", "no", RegistryValueKind.String)
        End If

    End Sub

    Private Sub xButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles xButton.Click
        Me.Cancelled = True
        Me.HandleCancel()
        Me.Close()
    End Sub

    Private Sub SizeButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles SizeButton.Click
        If Me.WindowState = WindowState.Maximized Then
            Me.WindowState = WindowState.Normal
        Else
            Me.WindowState = WindowState.Maximized
        End If
        SaveWindowState()
    End Sub

    Private Sub MinButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles MinButton.Click
        Me.WindowState = WindowState.Minimized
    End Sub

    Private Sub lblHeader_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDoubleClick
        If Me.WindowState = WindowState.Maximized Then
            Me.WindowState = WindowState.Normal
        Else
            Me.WindowState = WindowState.Maximized
        End If
        SaveWindowState()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim loRegKey As RegistryKey = RegCode.GetAppRegistryKey()
        If loRegKey.GetValue("CreateBriefWindowMaximized", "no") = "yes" Then
            Me.WindowState = WindowState.Maximized
        End If

        AfterLoad()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Me.HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Cancelled = True
        Me.HandleCancel()
        Me.Close()
    End Sub

    Private Sub HandleCancel()

    End Sub

    Private Sub HandleAccepted()
        Dim loRow As DataRow
        Dim loDataSet As DataSet
        Dim lsSQL As String
        Dim lsSQLStub As String
        Dim lnCount As Integer
        Dim asParams() As String

        lsSQLStub = "CheckBriefTemplate"

        ReDim asParams(0)
        asParams(0) = txtBriefTitle.Text

        lsSQL = GetSQLStatement(lsSQLStub, asParams)

        loDataSet = Nothing
        loRow = Nothing
        Try
            loDataSet = GetDataSet(lsSQL)

            If loDataSet.Tables.Count = 0 Then
                loDataSet = Nothing
                GC.Collect()
                Exit Sub
            End If
            If loDataSet.Tables(0).Rows.Count = 0 Then
                Try
                    loDataSet.Dispose()
                Catch ex As Exception
                End Try
                loDataSet = Nothing
                GC.Collect()
                Exit Sub
            End If

            loRow = loDataSet.Tables(0).Rows(0)
            lnCount = CInt(loRow("TOTAL").ToString)

            loRow = Nothing

            Try
                loDataSet.Dispose()
            Catch ex As Exception
            End Try
            loDataSet = Nothing
            GC.Collect()
        Catch ex As Exception
            If loRow IsNot Nothing Then
                loRow = Nothing
            End If
            If loDataSet IsNot Nothing Then
                Try
                    loDataSet.Dispose()
                Catch ex2 As Exception
                End Try
            End If
            GC.Collect()
            MsgBox("Error checking Brief Template: " & If(msLastError <> "", msLastError, ex.Message), MsgBoxStyle.Exclamation, "Failure saving Brief Template")
            Exit Sub
        End Try

        If lnCount > 0 Then

            If MsgBox("There is already a Brief Template in the system with this title, and it will be overwritten with the Template you are creating." & vbNewLine & vbNewLine & "Do you wish to proceed?", vbQuestion + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "About to overwrite existing Brief Template") = vbNo Then
                Exit Sub
            End If

        End If

        If txtBriefTitle.Text.Length > 200 Then
            MsgBox("Brief Title is too long. Please shorten your Brief Title.", MsgBoxStyle.Exclamation, "Cannot save this Brief Template")
            Exit Sub
        End If

        If txtBriefAuthor.Text.Length > 100 Then
            MsgBox("Brief Author is too long. Please shorten your Brief Author.", MsgBoxStyle.Exclamation, "Cannot save this Brief Template")
            Exit Sub
        End If

        If txtBriefDescription.Text.Length > 2000 Then
            MsgBox("Brief Description is too long. Please shorten your Brief Description.", MsgBoxStyle.Exclamation, "Cannot save this Brief Template")
            Exit Sub
        End If

        lsSQLStub = "SaveBriefTemplate"

        ReDim asParams(3)
        asParams(0) = OriginalBriefID.ToString
        asParams(1) = txtBriefTitle.Text
        asParams(2) = txtBriefAuthor.Text
        asParams(3) = txtBriefDescription.Text

        lsSQL = GetSQLStatement(lsSQLStub, asParams)

        If ExecuteQuery(lsSQL) = False Then
            MsgBox("Error saving Brief Template: " & mnLastErrorCode.ToString & " - " & msLastError, MsgBoxStyle.Exclamation, "Failure saving Brief Template")
            Exit Sub
        End If

        Me.Cancelled = False

        Me.Close()

    End Sub

    Private Sub AfterLoad()
        txtOriginalBriefTitle.Text = OriginalBriefTitle
        txtBriefAuthor.Text = msCurrentHandlerName

    End Sub

End Class
