Imports Microsoft.Win32
''' <summary>
''' Dialog for editing a brief's name, description and author, with a custom title bar that drags
''' the window, toggles maximised size on double-click and remembers that size. Callers set oBrf
''' before showing it; on load the saved window state is applied first, then AfterLoad fills the
''' text boxes from oBrf. OK runs an UpdateBriefSettings statement and closes with Cancelled False
''' only if the query succeeds, while the close and cancel buttons close with Cancelled True. The
''' two header mouse-down handlers share the last press time and a double-click flag, which the
''' mouse-up handler reads.
''' </summary>
Public Class EditBriefInfo

    ''' <summary>
    ''' Tick count of the previous left press on the header or its label, shared by both handlers;
    ''' it starts at zero, so the first press always counts as a single press.
    ''' </summary>
    Dim mnLastHeaderLeftButtonDown As Long
    ''' <summary>
    ''' Set by a mouse-down recognised as a second quick press and read by FormHeader_MouseUp;
    ''' cleared at every header mouse-down.
    ''' </summary>
    Dim gbHeaderDoubleClicked As Boolean
    Public Property Cancelled As Boolean
    Public Property oBrf As BriefInfo = Nothing


    Private Sub FormHeader_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseDown
        gbHeaderDoubleClicked = False

        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then


            Dim lTicks As Long
            lTicks = Now.Ticks
            ' If the clock has gone backwards, only re-base the stored time and ignore this press,
            ' so a negative gap is never taken as a double-click.
            If lTicks < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = lTicks
                Exit Sub
            End If

            Dim bIsDoubleClick As Boolean = False

            ' 2,000,000 ticks of 100 ns is 0.2 s; for example, presses at 10,000,000 and
            ' 11,500,000 ticks differ by 1,500,000, so the second one is a double-click.
            If lTicks - mnLastHeaderLeftButtonDown < 2000000 Then
                bIsDoubleClick = True
            End If
            mnLastHeaderLeftButtonDown = lTicks


            ' Single presses start a window drag; a double-click is left to the mouse-up handler
            ' to toggle the size.
            If bIsDoubleClick = False Then
                Me.DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same timing logic as FormHeader_MouseDown on the same fields, so presses on the label and
    ''' the header count toward one double-click.
    ''' </summary>
    Private Sub lblHeader_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDown

        gbHeaderDoubleClicked = False

        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then


            Dim lTicks As Long
            lTicks = Now.Ticks
            If lTicks < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = lTicks
                Exit Sub
            End If

            Dim bIsDoubleClick As Boolean = False

            If lTicks - mnLastHeaderLeftButtonDown < 2000000 Then
                bIsDoubleClick = True
            End If
            mnLastHeaderLeftButtonDown = lTicks


            If bIsDoubleClick = False Then
                Me.DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If

    End Sub

    Private Sub FormTopLeft_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormTopLeft.MouseDown
        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then

            Me.DragMove()
        End If
    End Sub

    Private Sub FormHeader_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseUp


        ' True only when the matching mouse-down was the second press within 0.2 s.
        If gbHeaderDoubleClicked = True Then
            'toggle maximise/restore state.
            If Me.WindowState = Windows.WindowState.Maximized Then
                Me.WindowState = Windows.WindowState.Normal
            Else
                Me.WindowState = Windows.WindowState.Maximized
            End If
            'save window state to registry so that all document windows start up that way.
            SaveWindowState()
        End If

    End Sub
    Private Sub SaveWindowState()

        Dim rkApp As RegistryKey = GetAppRegistryKey()


        ' Stored as the strings yes or no; Window_Loaded treats anything other than yes, including
        ' a missing value, as normal size.
        If Me.WindowState = Windows.WindowState.Maximized Then
            rkApp.SetValue("EditBriefInfoMaximized", "yes", RegistryValueKind.String)
        Else
            rkApp.SetValue("EditBriefInfoMaximized", "no", RegistryValueKind.String)
        End If


    End Sub

    Private Sub xButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles xButton.Click
        Me.Cancelled = True
        HandleCancel()
        Me.Close()

    End Sub

    Private Sub SizeButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles SizeButton.Click
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If
        SaveWindowState()
    End Sub

    Private Sub MinButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MinButton.Click
        ' Minimising is not written to the registry, so it does not carry over to the next
        ' opening.
        Me.WindowState = Windows.WindowState.Minimized
    End Sub

    Private Sub lblHeader_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDoubleClick
        'toggle maximise/restore state.
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If
        'save window state to registry so that all document windows start up that way.

        SaveWindowState()
    End Sub

    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim rkApp As RegistryKey = GetAppRegistryKey()


        ' Defaults to no when the value has never been saved, so the first opening keeps the XAML
        ' size.
        If rkApp.GetValue("EditBriefInfoMaximized", "no") = "yes" Then
            Me.WindowState = Windows.WindowState.Maximized
        End If
        AfterLoad()
    End Sub

    Private Sub HandleCancel()
        Me.Cancelled = True
        Me.Close()
    End Sub
    Private Sub HandleAccepted()
        ' Parameters are passed in the order ID, name, description, author; the location text box
        ' is shown but not passed.
        Dim lsSQL As String = ResCode.GetSQLStatement("UpdateBriefSettings", {oBrf.ID.ToString, txtBABriefName.Text, txtBABriefDescription.Text, _
                    txtBABriefAuthor.Text})

        ' On a failed query the dialog stays open and Cancelled keeps its current value, so the
        ' user can retry or cancel.
        If Not (DBCode.ExecuteQuery(lsSQL)) Then Exit Sub

        Me.Cancelled = False
        Me.Close()

    End Sub

    Private Sub AfterLoad()
        ' Without a brief, the text boxes keep their XAML contents.
        If oBrf Is Nothing Then Exit Sub

        txtBABriefName.Text = oBrf.TITLE
        txtBABriefDescription.Text = oBrf.DESCRIPTION
        txtBABriefLocation.Text = oBrf.Location
        txtBABriefAuthor.Text = oBrf.Author
        ' Dates are shown as a two-digit day, an abbreviated month name and a four-digit year.
        txtBriefCreated.Text = Format(oBrf.CreationDate, "dd MMM yyyy")
        txtBriefPublished.Text = Format(oBrf.PublishDate, "dd MMM yyyy")
    End Sub
    Private Sub btnBriefInformationOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBriefInformationOk.Click
        HandleAccepted()
    End Sub

    Private Sub btnBriefInformationCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBriefInformationCancel.Click
        HandleCancel()
    End Sub
End Class
