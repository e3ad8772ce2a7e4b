' Builds per-user registry paths under HKEY_CURRENT_USER by walking Software, then Evlavel, then a
' final subkey, trying OpenSubKey first and falling back to CreateSubKey at each level.
' GetAppRegistryKey ends at a subkey named after the executing assembly, while
' GetEvlavelSkinRegistryKey ends at a fixed Skin subkey. On the success path each parent key is
' closed once its child is in hand, so only the returned key stays open and the caller must close
' it, as Skin.LoadSkin and SaveSkin do.
Imports System.Windows
Imports Microsoft.Win32
Imports System.Reflection

''' <summary>
''' Finds or creates per-user keys under HKEY_CURRENT_USER\Software\Evlavel, always opened
''' writable.
''' </summary>
Friend Class RegCode


    'Application Registry Key
    'Allows for the storage of user specific information
    'Should not store any passwords or other sensitive information as the registry can easily be accessed and reviewed
    Friend Shared Function GetAppRegistryKey() As RegistryKey

        ' Returns Software\Evlavel\<assembly name>, creating any missing level; Nothing if a
        ' level can neither be opened nor created.
        Dim key As RegistryKey
        Dim keySoftware As RegistryKey
        Dim keyEvlavel As RegistryKey
        Dim sAppName As String = ""

        Try
            sAppName = Assembly.GetExecutingAssembly.GetName.ToString
            sAppName = sAppName.Substring(0, sAppName.IndexOf(","))
        Catch ex As Exception

        End Try

        ' Every caller whose name cannot be read ends up sharing Software\Evlavel\Unknown.
        If String.IsNullOrEmpty(sAppName) Then sAppName = "Unknown"

        keySoftware = Nothing
        Try
            ' OpenSubKey returns Nothing for a missing key, and any exception is swallowed so that
            ' the create path below still gets a chance.
            keySoftware = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try

        If keySoftware Is Nothing Then
            Try
                ' CreateSubKey also opens the key if it already exists, so a Nothing or exception
                ' here means the level is unreachable and the method gives up.
                keySoftware = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If keySoftware Is Nothing Then Return Nothing

        keyEvlavel = Nothing
        Try
            keyEvlavel = keySoftware.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If keyEvlavel Is Nothing Then
            Try
                keyEvlavel = keySoftware.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        ' Software is no longer needed once Evlavel has been obtained, because later steps only
        ' navigate from keyEvlavel.
        keySoftware.Close()
        If keyEvlavel Is Nothing Then Return Nothing

        key = Nothing
        Try
            key = keyEvlavel.OpenSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If key Is Nothing Then
            Try
                ' The per-application key is created lazily on first use, so a fresh user profile
                ' gets it without any installer step.
                key = keyEvlavel.CreateSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        keyEvlavel.Close()
        If key Is Nothing Then Return Nothing

        Return key

    End Function

    'Get the Registry Key for the Evlavel Skin
    Friend Shared Function GetEvlavelSkinRegistryKey() As RegistryKey

        ' Unlike the per-assembly key, Skin sits directly under Evlavel, so every program using
        ' this method reads and writes the same font settings.
        Const SKIN_Key As String = "Skin"

        Dim key As RegistryKey
        Dim keySoftware As RegistryKey
        Dim keyEvlavel As RegistryKey

        'Software and Evlavel should already be present
        keySoftware = Nothing
        Try
            keySoftware = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try

        If keySoftware Is Nothing Then
            Try
                keySoftware = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If keySoftware Is Nothing Then Return Nothing

        keyEvlavel = Nothing
        Try
            keyEvlavel = keySoftware.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If keyEvlavel Is Nothing Then
            Try
                keyEvlavel = keySoftware.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        keySoftware.Close()
        If keyEvlavel Is Nothing Then Return Nothing

        key = Nothing
        Try
            key = keyEvlavel.OpenSubKey(SKIN_Key, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If key Is Nothing Then
            Try
                key = keyEvlavel.CreateSubKey(SKIN_Key, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        keyEvlavel.Close()
        If key Is Nothing Then Return Nothing

        Return key

    End Function

End Class
