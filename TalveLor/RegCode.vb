' Finds or creates the per-user registry keys that the client keeps its settings under, and
' detects a Ghostscript install from the machine-wide uninstall entries. Both key getters walk
' HKCU\Software, then Evlavel, then a leaf key. At each level they try to open the key for
' read-write and create it when opening yields nothing. The leaf is the executing assembly's short
' name in one getter and the fixed name Skin in the other, and the caller receives that leaf still
' open. The Ghostscript result is looked up once and cached in shared fields, which
' GhostScriptPath also reads.
Imports System.Security
Imports Microsoft.Win32
Imports System.Security.AccessControl

' Class RegCode handles Windows registry values for the client.
'
'Purpose:   TalveLor registry interaction
'
Class RegCode
    'MODULE:    RegCode.vb
    'PURPOSE:   registry-handling for TalveLor
    '---------------------------------------------------------------------------------------


    ''' <summary>
    ''' Get Evlavel registry key.
    ''' </summary>
    ''' <returns>Microsoft.Win32.RegistryKey</returns>
    Friend Shared Function GetAppRegistryKey() As Microsoft.Win32.RegistryKey
        ' Returns HKCU\Software\Evlavel\<assembly name>, opened for read and write, creating any
        ' level that is missing. Any failure along the chain gives Nothing, so callers must check
        ' the result.
        Dim oBase As Microsoft.Win32.RegistryKey
        Dim oVendor As Microsoft.Win32.RegistryKey
        Dim oProduct As Microsoft.Win32.RegistryKey

        Dim sName As String = ""
        Try
            ' GetName().ToString gives the display name, such as "TalveLor, Version=...,
            ' Culture=..., PublicKeyToken=...", and cutting it at the first comma leaves
            ' "TalveLor" as the leaf key name.
            sName = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString
            sName = sName.Substring(0, sName.IndexOf(","))
        Catch ex As Exception

        End Try
        ' The fallback to Unknown ensures the leaf key always has a name. If only the Substring
        ' step threw, sName keeps the full display name instead.
        If String.IsNullOrEmpty(sName) Then sName = "Unknown"

        ' Try to open Software\Evlavel\<assembly name>
        oBase = Nothing
        Try
            oBase = Registry.CurrentUser.OpenSubKey("Software", _
                RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try

        ' OpenSubKey returns Nothing for a missing key, and an exception above also leaves
        ' Nothing, so both cases fall through to CreateSubKey, which opens the key if it exists or
        ' makes it.
        If oBase Is Nothing Then
            Try
                oBase = Registry.CurrentUser.CreateSubKey("Software", _
                    RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        ' This guards against CreateSubKey returning Nothing without throwing, so oBase is not
        ' dereferenced below.
        If oBase Is Nothing Then
            Return Nothing
        End If

        oVendor = Nothing
        Try
            oVendor = oBase.OpenSubKey("Evlavel", _
                RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try

        If oVendor Is Nothing Then
            Try
                oVendor = oBase.CreateSubKey("Evlavel", _
                  RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        ' The parent is closed once the child is open; the child is a separate handle and stays
        ' usable.
        oBase.Close()
        ' Vendor key is not there now. Can't set product information key.
        If oVendor Is Nothing Then Return Nothing

        ' There is a vendor key, let's try product
        oProduct = Nothing
        Try
            oProduct = oVendor.OpenSubKey(sName, _
                RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try

        If oProduct Is Nothing Then
            Try
                oProduct = oVendor.CreateSubKey(sName, _
                    RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        ' Only the product key comes back open, so the caller owns it and must close it.
        oVendor.Close()
        Return oProduct

    End Function

#Region "Ghostscript"
    ''' <summary>
    ''' These fields cache IsGhostscriptActive: the checked flag limits the registry lookup to once
    ''' per process, and the other two hold its result.
    ''' </summary>
    Private Shared mbGhostScriptChecked As Boolean
    Private Shared mbGhostScriptActive As Boolean
    Private Shared msGhostScriptPath As String

    Public Shared Function IsGhostscriptActive() As Boolean
        Dim oKey As Microsoft.Win32.RegistryKey

        ' The flag is set before the lookup, so a failed or negative lookup is not retried on
        ' later calls.
        If mbGhostScriptChecked = False Then
            msGhostScriptPath = ""
            mbGhostScriptChecked = True
            oKey = Nothing
            Try
                ' The key is opened read-only with only the QueryValues right, which is all that
                ' is needed to read one value.
                oKey = Registry.LocalMachine.OpenSubKey( _
                     "Software\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1", _
                    RegistryKeyPermissionCheck.ReadSubTree, _
                    RegistryRights.QueryValues)
            Catch ex As Exception
                oKey = Nothing
            End Try

            If oKey IsNot Nothing Then
                mbGhostScriptActive = True
                Try
                    ' A missing value yields the default empty string. Otherwise gswin32c is
                    ' appended to the folder, so C:\gs gives C:\gs\gswin32c, with no extension.
                    Dim sPath As String = oKey.GetValue("Inno Setup: App Path", "").ToString
                    If String.IsNullOrEmpty(sPath) Then
                        msGhostScriptPath = ""
                    Else
                        msGhostScriptPath = sPath
                        msGhostScriptPath &= "\gswin32c"
                    End If
                Catch ex As Exception
                    msGhostScriptPath = ""
                    mbGhostScriptActive = False
                End Try
                oKey.Dispose()
                oKey = Nothing
            End If
            ' An entry without a usable path counts as not installed, so active always implies a
            ' non-empty path.
            If msGhostScriptPath = "" Then mbGhostScriptActive = False
        End If
        Return mbGhostScriptActive
    End Function

    Public Shared Function GhostScriptPath() As String
        If IsGhostscriptActive() = False Then
            msGhostScriptPath = ""
            Return msGhostScriptPath
        Else
            If String.IsNullOrEmpty(msGhostScriptPath) Then
                Return ""
            Else
                Return msGhostScriptPath
            End If
        End If
    End Function

#End Region


    ''' <summary>
    ''' Get Evlavel Skin registry key.
    ''' </summary>
    ''' <returns>Microsoft.Win32.RegistryKey</returns>
    Friend Shared Function GetEvlavelSkinRegistryKey() As Microsoft.Win32.RegistryKey
        Dim oBase As Microsoft.Win32.RegistryKey
        Dim oVendor As Microsoft.Win32.RegistryKey
        Dim oProduct As Microsoft.Win32.RegistryKey

        ' The open-or-create walk is the same as in GetAppRegistryKey, but the leaf is the fixed
        ' name Skin. The settings therefore sit under Evlavel\Skin whichever assembly calls this,
        ' and the caller must close the returned key.
        Dim sName As String = "Skin"

        ' Try to open Software\Evlavel\Skin
        oBase = Nothing
        Try
            oBase = Registry.CurrentUser.OpenSubKey("Software", _
                RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try

        If oBase Is Nothing Then
            Try
                oBase = Registry.CurrentUser.CreateSubKey("Software", _
                    RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oBase Is Nothing Then
            Return Nothing
        End If

        oVendor = Nothing
        Try
            oVendor = oBase.OpenSubKey("Evlavel", _
                RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try

        If oVendor Is Nothing Then
            Try
                oVendor = oBase.CreateSubKey("Evlavel", _
                  RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        oBase.Close()
        ' Vendor key is not there now. Can't set product information key.
        If oVendor Is Nothing Then Return Nothing

        ' There is a vendor key, let's try product
        oProduct = Nothing
        Try
            oProduct = oVendor.OpenSubKey(sName, _
                RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try

        If oProduct Is Nothing Then
            Try
                oProduct = oVendor.CreateSubKey(sName, _
                    RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        oVendor.Close()
        Return oProduct

    End Function

End Class
