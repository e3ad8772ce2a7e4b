' A window that moves itself when its header is dragged, has its own minimize, maximize and close
' buttons, and remembers in the application registry key whether it was maximized. A left press on
' the header or its label starts DragMove, unless it comes within 0.2 seconds of the previous
' press. In that case it sets a double-click flag, and the header's MouseUp turns that flag into a
' maximize toggle. Each maximize toggle writes "yes" or "no" under WindowMaximized, and Loaded
' reads that value back before calling AfterLoad.
Imports System.Windows

Public Class WindowTemplate
    ''' <summary>
    ''' Tick count of the last left press on either the header or the label; the two handlers share
    ''' it, so a press on one followed quickly by a press on the other also counts as a
    ''' double-click.
    ''' </summary>
    Dim mnLastHeaderLeftButtonDown As Long
    ''' <summary>
    ''' Cleared on every header or label press and read only by FormHeader_MouseUp.
    ''' </summary>
    Dim gbHeaderDoubleClicked As Boolean

    ''' <summary>
    ''' The shown code sets this only from the close button.
    ''' </summary>
    Public Property Cancelled As Boolean


    Private Sub FormHeader_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseDown
        Dim lnCurrent As Long
        Dim blnDoubleClicked As Boolean
        gbHeaderDoubleClicked = False
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            lnCurrent = Now.Ticks
            ' If the clock has moved backwards, the handler only resynchronizes the stored time,
            ' so this press neither drags nor flags.
            If lnCurrent < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = lnCurrent
                Return
            End If
            ' Ticks are 100 ns, so 2,000,000 is 0.2 s; for example, presses at 10,000,000 and
            ' 11,500,000 differ by 1,500,000 and count as a double-click.
            If lnCurrent - mnLastHeaderLeftButtonDown < 2000000 Then blnDoubleClicked = True
            mnLastHeaderLeftButtonDown = lnCurrent
            If blnDoubleClicked = False Then
                ' DragMove is reached only with the left button pressed; the quick second press
                ' skips it, so the window is not dragged while it toggles.
                DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If
    End Sub

    Private Sub lblHeader_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDown
        Dim lnCurrent As Long
        Dim blnDoubleClicked As Boolean
        ' The label also toggles from its own MouseDoubleClick handler.
        gbHeaderDoubleClicked = False
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            lnCurrent = Now.Ticks
            If lnCurrent < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = lnCurrent
                Return
            End If
            If lnCurrent - mnLastHeaderLeftButtonDown < 2000000 Then blnDoubleClicked = True
            mnLastHeaderLeftButtonDown = lnCurrent
            If blnDoubleClicked = False Then
                DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If
    End Sub

    Private Sub FormTopLeft_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormTopLeft.MouseDown
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            DragMove()
        End If
    End Sub

    Private Sub FormHeader_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseUp
        If gbHeaderDoubleClicked = True Then
            If WindowState = Windows.WindowState.Maximized Then
                WindowState = Windows.WindowState.Normal
            Else
                WindowState = Windows.WindowState.Maximized
            End If
            SaveWindowState()
        End If
    End Sub

    Private Sub SaveWindowState()
        Dim oKey As Microsoft.Win32.RegistryKey

        ' Stored as the strings "yes" and "no" that Window_Loaded compares against.
        oKey = RegCode.GetAppRegistryKey
        If WindowState = Windows.WindowState.Maximized Then
            oKey.SetValue("WindowMaximized", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            oKey.SetValue("WindowMaximized", "no", Microsoft.Win32.RegistryValueKind.String)
        End If
    End Sub

    Private Sub xButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles xButton.Click
        Cancelled = True
        ' Cancelled is set before HandleCancel runs, so the hook can read it.
        HandleCancel()
        Close()
    End Sub

    Private Sub SizeButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles SizeButton.Click
        If WindowState = Windows.WindowState.Maximized Then
            WindowState = Windows.WindowState.Normal
        Else
            WindowState = Windows.WindowState.Maximized
        End If
        SaveWindowState()
    End Sub

    Private Sub MinButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MinButton.Click
        ' Minimizing is not saved, so it is not restored on the next load.
        WindowState = Windows.WindowState.Minimized
    End Sub

    Private Sub lblHeader_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDoubleClick
        If WindowState = Windows.WindowState.Maximized Then
            WindowState = Windows.WindowState.Normal
        Else
            WindowState = Windows.WindowState.Maximized
        End If
        SaveWindowState()
    End Sub

    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Dim oKey As Microsoft.Win32.RegistryKey

        oKey = RegCode.GetAppRegistryKey
        ' A missing value defaults to "no", so the window opens unmaximized.
        If oKey.GetValue("WindowMaximized", "no") = "yes" Then
            WindowState = Windows.WindowState.Maximized
        End If
        ' Runs after the saved maximized state has been applied.
        AfterLoad()
    End Sub

    Private Sub HandleCancel()

    End Sub

    Private Sub HandleAccepted()

    End Sub

    Private Sub AfterLoad()

    End Sub

End Class
