' Shows the details of a failed database connection or logon: the caller fills its string and flag
' properties and then shows the window, which is its own DataContext. On Loaded it restores the
' saved maximized state and then raises one PropertyChanged with an empty name, so every binding
' picks up the values set after construction. The header and its label implement dragging and a
' double-press maximize toggle by timing left presses themselves. The size button and the label's
' double-click also toggle the state, and every toggle writes the maximized flag to the
' application registry key so the next load can read it back.
Imports System.Windows

Public Class ConnectionErrors
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Raised once for every property when the window loads, because the properties are filled
    ''' after the constructor has set the DataContext and their setters do not notify.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Ticks of the last left press on the header.
    ''' </summary>
    Private mnLastHeaderLeftButtonDown As Long
    ''' <summary>
    ''' Set by a header MouseDown when the press falls within the double-press interval;
    ''' FormHeader_MouseUp reads it and toggles the window state on release.
    ''' </summary>
    Private gbHeaderDoubleClicked As Boolean

    Private _Cancelled As Boolean
    ''' <summary>
    ''' Only the close button sets this, just before closing, so after ShowDialog returns the caller
    ''' can tell a close from other outcomes.
    ''' </summary>
    Public Property Cancelled() As Boolean
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Private _ErrTitle As String
    Public Property ErrTitle() As String
        Get
            Return _ErrTitle
        End Get
        Set(ByVal value As String)
            _ErrTitle = value
        End Set
    End Property

    Private _ErrDetail As String
    Public Property ErrDetail() As String
        Get
            Return _ErrDetail
        End Get
        Set(ByVal value As String)
            _ErrDetail = value
        End Set
    End Property

    ''' <summary>
    ''' Free text that the caller builds from exception messages separated by blank lines; the
    ''' window only displays it.
    ''' </summary>
    Private _ErrorList As String
    Public Property ErrorList() As String
        Get
            Return _ErrorList
        End Get
        Set(ByVal value As String)
            _ErrorList = value
        End Set
    End Property

    Private _ConsoleINI As String
    Public Property ConsoleINI() As String
        Get
            Return _ConsoleINI
        End Get
        Set(ByVal value As String)
            _ConsoleINI = value
        End Set
    End Property

    ''' <summary>
    ''' Computed by the caller with File.Exists on ConsoleINI; the window never checks the file
    ''' itself.
    ''' </summary>
    Private _ConsoleINIExists As Boolean
    Public Property ConsoleINIExists() As Boolean
        Get
            Return _ConsoleINIExists
        End Get
        Set(ByVal value As Boolean)
            _ConsoleINIExists = value
        End Set
    End Property

    Private _SAMINI As String
    Public Property SAMINI() As String
        Get
            Return _SAMINI
        End Get
        Set(ByVal value As String)
            _SAMINI = value
        End Set
    End Property

    ''' <summary>
    ''' Like ConsoleINIExists, this is filled by the caller from File.Exists on SAMINI.
    ''' </summary>
    Private _SAMINIExists As Boolean
    Public Property SAMINIExists() As Boolean
        Get
            Return _SAMINIExists
        End Get
        Set(ByVal value As Boolean)
            _SAMINIExists = value
        End Set
    End Property

    Private _EvlavelServer As String
    Public Property EvlavelServer() As String
        Get
            Return _EvlavelServer
        End Get
        Set(ByVal value As String)
            _EvlavelServer = value
        End Set
    End Property

    Private _EvlavelDatabase As String
    Public Property EvlavelDatabase() As String
        Get
            Return _EvlavelDatabase
        End Get
        Set(ByVal value As String)
            _EvlavelDatabase = value
        End Set
    End Property

    Private _EvlavelProvider As String
    Public Property EvlavelProvider() As String
        Get
            Return _EvlavelProvider
        End Get
        Set(ByVal value As String)
            _EvlavelProvider = value
        End Set
    End Property

    Private _CurrentLogon As String
    Public Property CurrentLogon() As String
        Get
            Return _CurrentLogon
        End Get
        Set(ByVal value As String)
            _CurrentLogon = value
        End Set
    End Property

    ''' <summary>
    ''' Now.Ticks counts 100 ns units, so 2,000,000 ticks is 0.2 s. A second press 1,500,000 ticks
    ''' after the first sets the double-press flag instead of dragging, while one 3,000,000 ticks
    ''' later drags. Every press stores its ticks, so a third quick press also counts as a double.
    ''' </summary>
    Private Sub FormHeader_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseDown
        Dim bDoubleDown As Boolean

        gbHeaderDoubleClicked = False
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            Dim lnTicks As Long
            lnTicks = Now.Ticks
            ' If the clock went backwards, the press only resets the reference time: there is no
            ' drag and no flag.
            If lnTicks < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = lnTicks
            Else
                If (lnTicks - mnLastHeaderLeftButtonDown) < 2000000 Then bDoubleDown = True
                mnLastHeaderLeftButtonDown = lnTicks
                If bDoubleDown = False Then
                    ' DragMove needs the left button held down, which the Pressed check above
                    ' guarantees.
                    DragMove()
                Else
                    gbHeaderDoubleClicked = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same timing as FormHeader_MouseDown, sharing the same stored ticks and flag; the flag it
    ''' sets is read only by FormHeader_MouseUp.
    ''' </summary>
    Private Sub lblHeader_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDown
        Dim bDoubleDown As Boolean

        gbHeaderDoubleClicked = False
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            Dim lnTicks As Long
            lnTicks = Now.Ticks
            If lnTicks < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = lnTicks
            Else
                If (lnTicks - mnLastHeaderLeftButtonDown) < 2000000 Then bDoubleDown = True
                mnLastHeaderLeftButtonDown = lnTicks
                If bDoubleDown = False Then
                    Me.DragMove()
                Else
                    gbHeaderDoubleClicked = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The top-left area drags on every left press, with no double-press detection.
    ''' </summary>
    Private Sub FormTopLeft_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormTopLeft.MouseDown
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub


    ''' <summary>
    ''' Every MouseDown clears the flag first, so a single press never reaches the toggle here.
    ''' </summary>
    Private Sub FormHeader_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseUp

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
    ''' Stores "yes" or "no" under CEWindowMaximized. A minimized window is saved as "no", and
    ''' MinButton never calls this.
    ''' </summary>
    Private Sub SaveWindowState()

        Dim oAppKey As Microsoft.Win32.RegistryKey

        oAppKey = RegCode.GetAppRegistryKey

        If Me.WindowState = Windows.WindowState.Maximized Then
            oAppKey.SetValue("CEWindowMaximized", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            oAppKey.SetValue("CEWindowMaximized", "no", Microsoft.Win32.RegistryValueKind.String)
        End If

    End Sub

    ''' <summary>
    ''' Cancelled is set before Close so that it is already true when ShowDialog returns to the
    ''' caller.
    ''' </summary>
    Private Sub xButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xButton.Click
        Me.Cancelled = True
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

    ''' <summary>
    ''' Toggles on the label's own double-click event, independent of the tick timing in
    ''' lblHeader_MouseDown.
    ''' </summary>
    Private Sub lblHeader_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDoubleClick
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If

        SaveWindowState()
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim oAppKey As Microsoft.Win32.RegistryKey
        oAppKey = RegCode.GetAppRegistryKey

        ' If the value is missing the "no" default applies, and anything other than "yes" leaves
        ' the window in its normal state.
        If oAppKey.GetValue("CEWindowMaximized", "no") = "yes" Then
            Me.WindowState = Windows.WindowState.Maximized
        End If
        ' The state is restored before bindings are refreshed, so the values are laid out in the
        ' final window size.
        AfterLoad()

    End Sub

#Region " Handler Methods "

    ''' <summary>
    ''' Empty hook, called by xButton_Click before the window closes.
    ''' </summary>
    Private Sub HandleCancel()
        'don't do anything here
    End Sub

    Private Sub HandleAccepted()
        'don't do anything here
    End Sub

    ''' <summary>
    ''' An empty property name tells WPF that all properties changed, so this single event refreshes
    ''' every binding filled since construction.
    ''' </summary>
    Private Sub AfterLoad()
        ' After load actions are carried out here
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(""))

    End Sub

#End Region


    ''' <summary>
    ''' Setting DataContext to Me lets the XAML bind directly to this window's error properties and
    ''' skin properties.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = Me

    End Sub

#Region " Bindable Skin Properties "


    ''' <summary>
    ''' Skin members are reached through the type name, so a set here changes the value that every
    ''' other reader of Skin sees.
    ''' </summary>
    Public Property MyFontFamily() As String
        Get
            Return Skin.FontFamily
        End Get
        Set(ByVal value As String)
            Skin.FontFamily = value
        End Set
    End Property

    Public Property DefaultFontSize() As Integer
        Get
            Return Skin.DefaultFontSize
        End Get
        Set(ByVal value As Integer)
            Skin.DefaultFontSize = value
        End Set
    End Property

    Public Property BigFontSize() As Integer
        Get
            Return Skin.BigFontSize
        End Get
        Set(ByVal value As Integer)
            Skin.BigFontSize = value
        End Set
    End Property


#End Region

End Class
