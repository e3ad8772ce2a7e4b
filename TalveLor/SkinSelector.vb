' Provides custom title-bar behaviour for a skin-selection window: dragging, minimizing,
' maximizing and closing through its own header controls. Header presses are timed against one
' shared tick field, so a quick second press marks a double click instead of starting a drag, and
' the following mouse-up toggles the maximized state. Each toggle writes a maximized flag to the
' application registry key. The Loaded handler reads that flag back to restore the state.
Imports System.Windows
Imports System.Windows.Input

Partial Public Class SkinSelector
    Inherits Window

    ''' <summary>
    ''' Tick count of the previous left press on the header or its label. Both MouseDown handlers
    ''' share it, so a press on one and then the other inside the time limit still counts as a
    ''' double click.
    ''' </summary>
    Private mnLastHeaderLeftButtonDown As Long
    ''' <summary>
    ''' Set by a MouseDown that counted as a double click and consumed by FormHeader_MouseUp; every
    ''' press clears it first.
    ''' </summary>
    Private gbHeaderDoubleClicked As Boolean
    ''' <summary>
    ''' Only the close button sets this to True, so code holding the window can tell that close
    ''' apart from others.
    ''' </summary>
    Public Property Cancelled As Boolean = False
    Private Sub FormHeader_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseDown
        gbHeaderDoubleClicked = False
        If e.LeftButton = MouseButtonState.Pressed Then
            'check for double click
            Dim lnNow As Long = Now.Ticks
            ' If the clock moved backwards, only re-arm the timestamp and neither drag nor flag a
            ' double click.
            If lnNow < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = lnNow
                Return
            End If
            Dim lbDoubleClick As Boolean
            ' 2,000,000 ticks of 100 ns is 0.2 s. Presses at 10,000,000 and 11,500,000 differ by
            ' 1,500,000, so the second one is a double click.
            If lnNow - mnLastHeaderLeftButtonDown < 2000000 Then
                lbDoubleClick = True
            End If
            mnLastHeaderLeftButtonDown = lnNow
            ' Only a single press drags; a double click leaves the window in place so the mouse-up
            ' can toggle it.
            If lbDoubleClick = False Then
                Me.DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If


    End Sub

    Private Sub lblHeader_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDown
        gbHeaderDoubleClicked = False
        If e.LeftButton = MouseButtonState.Pressed Then
            'check for double click
            Dim lnNow As Long = Now.Ticks
            If lnNow < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = lnNow
                Return
            End If
            Dim lbDoubleClick As Boolean
            If lnNow - mnLastHeaderLeftButtonDown < 2000000 Then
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

    ''' <summary>
    ''' The top-left area drags on any left press, without the double-click timing.
    ''' </summary>
    Private Sub FormTopLeft_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormTopLeft.MouseDown
        If e.LeftButton = MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub

    Private Sub FormHeader_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseUp
        ' The toggle happens on release, after MouseDown has decided whether this was a double
        ' click.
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
    ''' Minimized and normal both store "no", which Window_Loaded treats as not maximized.
    ''' </summary>
    Private Sub SaveWindowState()
        Dim key As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
        If Me.WindowState = Windows.WindowState.Maximized Then
            key.SetValue("SkinSelectorWindowMaximized", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            key.SetValue("SkinSelectorWindowMaximized", "no", Microsoft.Win32.RegistryValueKind.String)
        End If

    End Sub

    Private Sub xButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xButton.Click
        Cancelled = True
        HandleCancel()
        Me.Close()
    End Sub

    Private Sub SizeButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles SizeButton.Click
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If
        SaveWindowState()
    End Sub

    Private Sub MinButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MinButton.Click
        Me.WindowState = Windows.WindowState.Minimized
    End Sub

    Private Sub lblHeader_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDoubleClick
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If
        SaveWindowState()
    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim key As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
        ' A missing value defaults to "no", so with nothing saved the window keeps its initial
        ' state.
        If key.GetValue("SkinSelectorWindowMaximized", "no") = "yes" Then
            Me.WindowState = Windows.WindowState.Maximized
        End If


        Me.AfterLoad()
    End Sub
    Private Sub HandleCancel()


    End Sub

    Private Sub HandleAccepted()

    End Sub

    Private Sub AfterLoad()


    End Sub
End Class
