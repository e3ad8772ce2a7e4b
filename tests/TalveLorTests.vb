Imports System.IO
Imports Microsoft.Win32
Imports TalveLor
Imports Xunit

''' <summary>
''' TalveLor's own helpers: temp folders, file names, PATH, registry keys, skin settings and PDF rendering.
''' </summary>
<Collection("Registry")>
Public Class TalveLorTests

    ''' <summary>
    ''' The rendering test writes the "Inno Setup: App Path" value under this uninstall key in HKLM
    ''' to register a Ghostscript folder, then deletes the key.
    ''' </summary>
    Private Const GS_KEY As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1"

    <Fact>
    Public Sub CreateATempFolder_MakesAUniqueFolderAndClearsTheOthersOnRequest()
        ' False keeps the existing temp folders; each call makes a new one.
        Dim sFirst As String = Globals.CreateATempFolder(False)
        Dim sSecond As String = Globals.CreateATempFolder(False)

        Assert.True(Directory.Exists(sFirst))
        Assert.NotEqual(sFirst, sSecond)
        ' Each folder is the temp root, a backslash and a 32-character name, so cutting 32
        ' characters from the end leaves the root and its separator.
        Assert.Equal(Globals.EvlavelTempFolderPath & "\", sFirst.Substring(0, sFirst.Length - 32))
        Assert.EndsWith("\Evlavel\DocMgr\Temp", Globals.EvlavelTempFolderPath)

        ' True clears the folders already there before making the new one, so both earlier folders
        ' go while the third stays.
        Dim sThird As String = Globals.CreateATempFolder(True)
        Assert.False(Directory.Exists(sFirst))
        Assert.False(Directory.Exists(sSecond))
        Assert.True(Directory.Exists(sThird))
    End Sub

    <Fact>
    Public Sub MakeFilePathSafe_KeepsTheSafeCharactersAndReplacesTheRestOneForOne()
        ' Each unsafe character, the dot included, becomes one underscore, so the length is kept:
        ' nine characters in and nine out.
        Assert.Equal("a_b_c_pdf", Globals.MakeFilePathSafe("a/b c.pdf"))
        Assert.Equal("Az09,_$£#()-+!;~", Globals.MakeFilePathSafe("Az09,_$£#()-+!;~"))
        Assert.Equal("O_Neil__x_", Globals.MakeFilePathSafe("O'Neil\:x*"))
        ' Nothing and "" both give "novalue", so a caller always gets a usable name part.
        Assert.Equal("novalue", Globals.MakeFilePathSafe(Nothing))
        Assert.Equal("novalue", Globals.MakeFilePathSafe(""))
    End Sub

    <Fact>
    Public Sub AddPathToEnvPath_PutsThePathFirstOnceAndIgnoresAnEmptyOne()
        ' PATH belongs to the whole process, so it is saved and restored in Finally for the tests
        ' that follow.
        Dim sSaved As String = Environment.GetEnvironmentVariable("PATH")
        Try
            Environment.SetEnvironmentVariable("PATH", "C:\A;C:\B")
            ' Matching ignores case: "c:\b" removes C:\B, is put first as passed, and the rebuilt
            ' value ends with ";".
            Globals.AddPathToEnvPath("c:\b")
            Assert.Equal("c:\b;C:\A;", Environment.GetEnvironmentVariable("PATH"))

            Environment.SetEnvironmentVariable("PATH", "C:\A;C:\B")
            Globals.AddPathToEnvPath("C:\A")
            ' A path that is already first is still rebuilt, so only the trailing ";" changes.
            Assert.Equal("C:\A;C:\B;", Environment.GetEnvironmentVariable("PATH"))

            Globals.AddPathToEnvPath("C:\New")
            ' The trailing ";" left by the last call becomes an empty entry kept as ";;", so empty
            ' entries are not dropped.
            Assert.Equal("C:\New;C:\A;C:\B;;", Environment.GetEnvironmentVariable("PATH"))

            Globals.AddPathToEnvPath("")
            Assert.Equal("C:\New;C:\A;C:\B;;", Environment.GetEnvironmentVariable("PATH"))
        Finally
            Environment.SetEnvironmentVariable("PATH", sSaved)
        End Try
    End Sub

    <Fact>
    Public Sub RegistryKeys_AreTheProductAndTheSharedSkinKeysUnderEvlavel()
        ' The key names are compared ignoring case.
        Using oApp As RegistryKey = RegCode.GetAppRegistryKey(), oSkin As RegistryKey = RegCode.GetEvlavelSkinRegistryKey()
            Assert.Equal("HKEY_CURRENT_USER\Software\Evlavel\TalveLor", oApp.Name, ignoreCase:=True)
            Assert.Equal("HKEY_CURRENT_USER\Software\Evlavel\Skin", oSkin.Name, ignoreCase:=True)
            ' The value is read back through a freshly opened key and then deleted, so the key
            ' must be writable and the test leaves nothing behind.
            oApp.SetValue("TestValue", "kept")
        End Using
        Using oApp As RegistryKey = RegCode.GetAppRegistryKey()
            Assert.Equal("kept", oApp.GetValue("TestValue"))
            oApp.DeleteValue("TestValue")
        End Using
    End Sub

    <Fact>
    Public Sub Skin_SaveThenLoad_GivesBackTheSavedSettings()
        Skin.FontFamily = "Arial"
        Skin.TinyFontSize = 7
        Skin.HeaderFontSize = 40
        ' The values changed after SaveSkin show that LoadSkin reads the registry rather than
        ' keeping what is in memory.
        Skin.SaveSkin()
        Skin.FontFamily = "Other"
        Skin.TinyFontSize = 1
        Skin.HeaderFontSize = 1

        Skin.LoadSkin()

        Assert.Equal("Arial", Skin.FontFamily)
        Assert.Equal(7, Skin.TinyFontSize)
        Assert.Equal(40, Skin.HeaderFontSize)
        ' Font sizes are stored as DWORD values, not strings.
        Assert.Equal(Registry.CurrentUser.OpenSubKey("Software\Evlavel\Skin").GetValueKind("TinyFontSize"), RegistryValueKind.DWord)
        ' With the Skin key gone, LoadSkin falls back to its defaults, Trebuchet MS and size 10.
        Registry.CurrentUser.DeleteSubKeyTree("Software\Evlavel\Skin")
        Skin.LoadSkin()
        Assert.Equal("Trebuchet MS", Skin.FontFamily)
        Assert.Equal(10, Skin.TinyFontSize)
    End Sub

    <Fact>
    Public Sub RenderImages_RendersEveryPageThroughTheRegisteredGhostscript()
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(sFolder, "gs"))
        Dim sPdf As String = Path.Combine(sFolder, "two.pdf")
        ' Two pages of PostScript, turned into a PDF by Ghostscript itself.
        File.WriteAllText(Path.Combine(sFolder, "two.ps"), "72 700 moveto 100 0 rlineto stroke showpage" & vbLf & "72 600 moveto 100 0 rlineto stroke showpage" & vbLf)
        ' Ghostscript turns the PostScript into a two-page PDF; WaitForExit makes sure the file is
        ' complete before rendering.
        Process.Start("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=pdfwrite -sOutputFile=" & sPdf & " " & Path.Combine(sFolder, "two.ps")).WaitForExit()
        ' gswin32c in the registered folder hands on to Debian's gs, with the Windows separators turned round.
        Dim sGs As String = Path.Combine(sFolder, "gs", "gswin32c")
        ' The script turns every backslash in its arguments into a slash, then calls gs.
        File.WriteAllText(sGs, "#!/bin/bash" & vbLf & "exec gs ""${@//\\//}""" & vbLf)
        Process.Start("chmod", "+x " & sGs).WaitForExit()

        Dim oRendering As New PDFRendering()
        oRendering.PDFFile = sPdf
        oRendering.RenderTo = sFolder
        oRendering.Resolution = 20

        ' With no Ghostscript registered, RenderImages gives back the PDF path instead of an
        ' image.
        ResetGhostscriptCheck()
        Assert.Equal(sPdf, oRendering.RenderImages("g"))

        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey(GS_KEY)
            oKey.SetValue("Inno Setup: App Path", Path.Combine(sFolder, "gs"))
        End Using
        Try
            ResetGhostscriptCheck()
            ' The first page's image path is returned; pages are named prefix, underscore and a
            ' four-digit page number, and only the PDF's two pages are written.
            Dim sFirst As String = oRendering.RenderImages("g")
            Assert.Equal(sFolder & "\g_0001.png", sFirst)
            Assert.True(File.Exists(Path.Combine(sFolder, "g_0001.png")))
            Assert.True(File.Exists(Path.Combine(sFolder, "g_0002.png")))
            Assert.False(File.Exists(Path.Combine(sFolder, "g_0003.png")))
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(GS_KEY)
            ResetGhostscriptCheck()
            Directory.Delete(sFolder, True)
        End Try
    End Sub

    ''' <summary>RegCode checks the registry once a process; the tests need it to look again.</summary>
    Private Shared Sub ResetGhostscriptCheck()
        ' The private shared flag is set back to False through reflection; the field name must
        ' match RegCode's exactly, or GetField returns Nothing and SetValue throws.
        GetType(RegCode).GetField("mbGhostScriptChecked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, False)
    End Sub

End Class
