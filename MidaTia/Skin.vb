' Keeps the process-wide font family and font sizes in shared properties that start with built-in
' defaults, and persists them to the Evlavel Skin registry key. LoadSkin overwrites every property
' from the registry, falling back to the same defaults for absent values. SaveSkin writes the
' current values back. The setters accept any value without checks, so whatever a caller sets is
' what SaveSkin stores.
Imports System.Windows
Imports System.Windows.Media
Imports Microsoft.Win32

Friend Class Skin

#Region " Declarations "


    ''' <summary>
    ''' These initial values repeat the fallbacks used in LoadSkin; changing one without the other
    ''' makes a fresh profile load differently from an unloaded start.
    ''' </summary>
    Private Shared _DefaultFontSize As Integer = 14
    Public Shared Property DefaultFontSize() As Integer
        Get
            Return _DefaultFontSize
        End Get
        Set(ByVal value As Integer)
            _DefaultFontSize = value
        End Set
    End Property

    Private Shared _BigFontSize As Integer = 16
    Public Shared Property BigFontSize() As Integer
        Get
            Return _BigFontSize
        End Get
        Set(ByVal value As Integer)
            _BigFontSize = value
        End Set
    End Property

    Private Shared _LittleFontSize As Integer = 12
    Public Shared Property LittleFontSize() As Integer
        Get
            Return _LittleFontSize
        End Get
        Set(ByVal value As Integer)
            _LittleFontSize = value
        End Set
    End Property

    Private Shared _TinyFontSize As Integer = 10
    Public Shared Property TinyFontSize() As Integer
        Get
            Return _TinyFontSize
        End Get
        Set(ByVal value As Integer)
            _TinyFontSize = value
        End Set
    End Property

    Private Shared _HeaderFontSize As Integer = 30
    Public Shared Property HeaderFontSize() As Integer
        Get
            Return _HeaderFontSize
        End Get
        Set(ByVal value As Integer)
            _HeaderFontSize = value
        End Set
    End Property


    Private Shared _SubHeaderFontSize As Integer = 20
    Public Shared Property SubHeaderFontSize() As Integer
        Get
            Return _SubHeaderFontSize
        End Get
        Set(ByVal value As Integer)
            _SubHeaderFontSize = value
        End Set
    End Property


    Private Shared _FontFamily As String = "Trebuchet MS"
    Public Shared Property FontFamily() As String
        Get
            Return _FontFamily
        End Get
        Set(ByVal value As String)
            _FontFamily = value
        End Set
    End Property

#End Region

#Region " Functions "

    Public Shared Sub LoadSkin()

        ' GetEvlavelSkinRegistryKey returns Nothing when the key can neither be opened nor
        ' created; the reads below then throw, and LoadSkin leaves that to the caller.
        Dim key As RegistryKey = RegCode.GetEvlavelSkinRegistryKey()

        ' GetValue returns the supplied default when the value name is absent, so a newly created
        ' Skin key yields the built-in settings.
        FontFamily = key.GetValue("FontFamily", "Trebuchet MS").ToString
        ' CInt accepts either a DWORD stored by SaveSkin or the string default, but a non-numeric
        ' string put there by other means throws InvalidCastException.
        TinyFontSize = CInt(key.GetValue("TinyFontSize", "10"))
        LittleFontSize = CInt(key.GetValue("LittleFontSize", "12"))
        DefaultFontSize = CInt(key.GetValue("DefaultFontSize", "14"))
        BigFontSize = CInt(key.GetValue("BigFontSize", "16"))
        SubHeaderFontSize = CInt(key.GetValue("SubHeaderFontSize", "20"))
        HeaderFontSize = CInt(key.GetValue("HeaderFontSize", "30"))
        ' The key returned by RegCode is owned here and is closed once all reads finish.
        key.Close()

    End Sub

    Public Shared Sub SaveSkin()

        Dim key As RegistryKey = RegCode.GetEvlavelSkinRegistryKey()

        key.SetValue("FontFamily", FontFamily, RegistryValueKind.String)
        ' The Integer is stored as a DWORD, which LoadSkin's CInt reads straight back; for
        ' example, 10 is written and later read as 10.
        key.SetValue("TinyFontSize", TinyFontSize, RegistryValueKind.DWord)
        key.SetValue("LittleFontSize", LittleFontSize, RegistryValueKind.DWord)
        key.SetValue("DefaultFontSize", DefaultFontSize, RegistryValueKind.DWord)
        key.SetValue("BigFontSize", BigFontSize, RegistryValueKind.DWord)
        key.SetValue("SubHeaderFontSize", SubHeaderFontSize, RegistryValueKind.DWord)
        key.SetValue("HeaderFontSize", HeaderFontSize, RegistryValueKind.DWord)
        key.Close()

    End Sub


#End Region

End Class
