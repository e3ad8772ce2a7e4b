' Keeps the client's font family and font sizes as shared properties with built-in defaults, and
' loads or saves them through the Skin key from RegCode. LoadSkin overwrites every property,
' falling back to the same defaults for values not stored; SaveSkin writes all seven back.
Imports Microsoft.Win32

Class Skin
    Public Shared Property DefaultFontSize As Integer = 14
    Public Shared Property BigFontSize As Integer = 16
    Public Shared Property LittleFontSize As Integer = 12
    Public Shared Property TinyFontSize As Integer = 10
    Public Shared Property HeaderFontSize As Integer = 30
    Public Shared Property SubHeaderFontSize As Integer = 20
    Public Shared Property FontFamily As String = "Trebuchet MS"

    Public Shared Sub LoadSkin()
        Dim oKey As RegistryKey
        oKey = RegCode.GetEvlavelSkinRegistryKey()
        FontFamily = oKey.GetValue("FontFamily", "Trebuchet MS").ToString
        ' The defaults are strings that CInt converts, so a missing value and a DWord written by
        ' SaveSkin both become Integer; for example, an absent TinyFontSize gives 10.
        TinyFontSize = CInt(oKey.GetValue("TinyFontSize", "10"))
        LittleFontSize = CInt(oKey.GetValue("LittleFontSize", "12"))
        DefaultFontSize = CInt(oKey.GetValue("DefaultFontSize", "14"))
        BigFontSize = CInt(oKey.GetValue("BigFontSize", "16"))
        SubHeaderFontSize = CInt(oKey.GetValue("SubHeaderFontSize", "20"))
        HeaderFontSize = CInt(oKey.GetValue("HeaderFontSize", "30"))
        oKey.Close()
    End Sub

    Public Shared Sub SaveSkin()
        Dim oKey As RegistryKey
        oKey = RegCode.GetEvlavelSkinRegistryKey()
        oKey.SetValue("FontFamily", FontFamily, RegistryValueKind.String)
        ' Sizes are written as DWord values exactly as the properties hold them, with no range
        ' check, and LoadSkin reads them back as integers.
        oKey.SetValue("TinyFontSize", TinyFontSize, RegistryValueKind.DWord)
        oKey.SetValue("LittleFontSize", LittleFontSize, RegistryValueKind.DWord)
        oKey.SetValue("DefaultFontSize", DefaultFontSize, RegistryValueKind.DWord)
        oKey.SetValue("BigFontSize", BigFontSize, RegistryValueKind.DWord)
        oKey.SetValue("SubHeaderFontSize", SubHeaderFontSize, RegistryValueKind.DWord)
        oKey.SetValue("HeaderFontSize", HeaderFontSize, RegistryValueKind.DWord)
        oKey.Close()
    End Sub
End Class
