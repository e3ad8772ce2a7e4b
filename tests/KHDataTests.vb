Imports System.IO
Imports Microsoft.Win32
Imports Xunit
Imports GalvoNix

''' <summary>
''' Runs alone: its tests change what every KHData reads (the XDG folders, HKEY_CLASSES_ROOT, ~/Windows).
''' </summary>
<CollectionDefinition("KHData", DisableParallelization:=True)>
Public Class KHDataCollection
End Class

''' <summary>
''' KHData under Mono, where kernel32's INI functions are missing (DllNotFoundException) and every OLE DB type
''' throws NotImplementedException. Mono takes LocalApplicationData from XDG_DATA_HOME and ApplicationData from
''' XDG_CONFIG_HOME at call time; UserProfile is the home folder the process started with; the Windows folder is
''' empty. HKEY_CLASSES_ROOT is kept under /etc/mono/registry/ClassesRoot. Run with MONO_IOMAP=all.
''' </summary>
<Collection("KHData")>
Public Class KHDataTests
    Implements IDisposable

    Private ReadOnly msRoot As String = Path.Combine(Path.GetTempPath(), "KHDataTests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly msOldData As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
    Private ReadOnly msOldConfig As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
    Private ReadOnly moMade As New List(Of String)
    Private ReadOnly moKeys As New List(Of String)

    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(msRoot, "data"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(msRoot, "config"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", msOldData)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", msOldConfig)
        For Each sKey As String In moKeys
            Registry.ClassesRoot.DeleteSubKeyTree(sKey, False)
        Next
        For Each sPath As String In moMade.Append(msRoot)
            If Directory.Exists(sPath) Then Directory.Delete(sPath, True)
        Next
    End Sub

#Region " Helpers "

    Private Shared ReadOnly Property Roaming As String
        Get
            Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        End Get
    End Property

    ''' <summary>Writes a console.ini into sFolder, making the folder, and returns its path.</summary>
    Private Shared Function PlaceConsole(sFolder As String) As String
        Directory.CreateDirectory(sFolder)
        Dim sFile As String = Path.Combine(sFolder, "console.ini")
        File.WriteAllText(sFile, "[console]" & vbCrLf & "CurrentLogon=ABC" & vbCrLf)
        Return sFile
    End Function

    ''' <summary>Registers an (empty) provider key under HKEY_CLASSES_ROOT; Dispose removes it.</summary>
    Private Sub AddProviderKey(sName As String)
        If Registry.ClassesRoot.OpenSubKey(sName) Is Nothing Then moKeys.Add(sName)
        Registry.ClassesRoot.CreateSubKey(sName).Close()
    End Sub

    ''' <summary>
    ''' KHData's connection string, read from its field: EvlavelConnection, the only member that shows it (in its
    ''' error text), makes an OleDbConnection, whose finalizer under Mono throws and ends the test host.
    ''' </summary>
    Private Shared Function ConnectionString(oData As KHData) As String
        Return CStr(GetType(KHData).GetField("msConnectionString", Reflection.BindingFlags.NonPublic Or
                                             Reflection.BindingFlags.Instance).GetValue(oData))
    End Function

    Private Shared Function Slashed(sPath As String) As String
        Return sPath.Replace("\"c, "/"c)
    End Function

#End Region

    <Fact>
    Public Sub ConsoleIniComesFromTheFirstFolderInSearchOrder()
        Dim sLocal As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim sProfileWindows As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Windows")
        If Not Directory.Exists(sProfileWindows) Then moMade.Add(sProfileWindows)

        ' From the last folder searched to the first: each new console.ini sits in an earlier folder and wins.
        ' The first two folders are also searched below their top.
        For Each sFolder As String In {Path.Combine(sLocal, "Microsoft", "Windows"),
                                       Path.Combine(Roaming, "Evlavel"),
                                       Path.Combine(sProfileWindows, "Evlavel"),
                                       Path.Combine(sLocal, "VirtualStore", "Windows", "Evlavel")}
            Dim sFile As String = PlaceConsole(sFolder)
            Using oData As New KHData()
                Assert.Equal(Slashed(sFile), Slashed(oData.EvlavelConsole()))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub MissingConsoleIniOrSamIniIsReported()
        ' AppData\Evlavel is searched at its top only.
        PlaceConsole(Path.Combine(Roaming, "Evlavel", "Old"))
        Using oData As New KHData()
            Assert.Equal(3, oData.KHErrorCode())
            Assert.Equal("No console found on system. No other errors.", oData.KHError())
            Assert.Equal("", oData.CurrentLogon())
        End Using

        ' No sam.ini beside the program, and the console's ExePath cannot be read here.
        PlaceConsole(Path.Combine(Roaming, "Evlavel"))
        Using oData As New KHData()
            Assert.Equal(2, oData.KHErrorCode())
            Assert.StartsWith("Failed to retrieve sam.ini from Console Exe Path", oData.KHError())
            Assert.Equal("", oData.EvlavelServer())
            Assert.Equal("", oData.EvlavelDatabase())
            Assert.Equal("", oData.DocumentNamingMethod())
        End Using
    End Sub

    <Fact>
    Public Sub ProviderIsTheNewestRegisteredOne()
        Using oData As New KHData()
            oData.ApplicationName("KHDataTests")
            Assert.Equal(5, oData.KHErrorCode())
            Assert.Equal("", oData.EvlavelProvider())
        End Using

        ' Each key added is preferred to those before it.
        For Each aCase As String() In {
                New String() {"SQLOLEDB", "SQLOLEDB", "Provider=SQLOLEDB;Data Source=;Initial Catalog=;User Id=evlavel;Password=<PASSWORD>;"},
                New String() {"SQLNCLI9", "SQLNCLI", "Provider=SQLNCLI;Server=;Database=;Uid=evlavel;Pwd=<PASSWORD>;"},
                New String() {"SQLNCLI12", "SQLNCLI12", "Provider=SQLNCLI12;Server=;Database=;Uid=evlavel;Pwd=<PASSWORD>;"}}
            AddProviderKey(aCase(0))
            Using oData As New KHData()
                oData.ApplicationName("KHDataTests")
                Assert.Equal(0, oData.KHErrorCode())
                Assert.Equal(aCase(1), oData.EvlavelProvider())
                Assert.Equal(aCase(2) & "Application Name=KHDataTests;", ConnectionString(oData))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ApplicationNameReplacesTheApplicationNamePart()
        AddProviderKey("SQLNCLI11")
        Using oData As New KHData()
            oData.ApplicationName("First")
            oData.ApplicationName("Second")
            Assert.Equal("Provider=SQLNCLI11;Server=;Database=;Uid=evlavel;Pwd=<PASSWORD>;Application Name=Second;",
                         ConnectionString(oData))
        End Using
    End Sub

    <Fact>
    Public Sub CallsNeedingAConnectionFailWithoutOne()
        Dim aParams As OleDb.OleDbParameter() = Nothing
        Using oData As New KHData()
            Assert.Null(oData.EvlavelConnection())
            Assert.Equal(6, oData.KHErrorCode())
            Assert.Equal("Invalid connection string", oData.KHError())
            Assert.False(oData.GetSQLTable("SELECT 1"))
            Assert.False(oData.ReadFirst())
            Assert.False(oData.ReadNext())
            Assert.Equal("", oData.RowItemString("Name"))
            Assert.False(oData.RunSQLCommand("UPDATE T SET N = 1"))
            Assert.Null(oData.FillDataTable("spTest"))
            Assert.Null(oData.FillDataSet("spTest", aParams))
            Assert.Null(oData.ExecuteScalar("spTest"))
            Assert.Equal(-1, oData.ExecuteNonQuery("spTest", aParams))
            Assert.False(oData.ConnectionIsOpen())
            Assert.Empty(oData.ExceptionList())
        End Using
    End Sub

    <Fact>
    Public Sub TalveLorGetDataSetWithoutAConnectionKeepsTheReasonForItsCaller()
        TalveLor.DBCode.msLastError = "earlier"
        Assert.Null(TalveLor.DBCode.GetDataSet("SELECT 1"))
        Assert.Equal("Invalid connection string", TalveLor.DBCode.msLastError)
    End Sub

    <Fact>
    Public Sub LogErrorAppendsToTheHandlersFileWhenTheDatabaseLogFails()
        ' The OLE DB parameters for spInsertErrorLog throw here, so LogError takes its fallback.
        Dim sExpected As String = Path.Combine(Roaming, "Evlavel", "Errors", "LOGHandlerABC.txt")
        Using oData As New KHData()
            oData.CurrentHandlerCode = "ABC"
            For Each sMessage As String In {"first failure", "second failure"}
                Try
                    Throw New InvalidOperationException(sMessage)
                Catch ex As Exception
                    Assert.Equal(Slashed(sExpected), Slashed(oData.LogError(ex)))
                End Try
            Next
        End Using
        Dim sText As String = File.ReadAllText(sExpected)
        Assert.Contains("first failure", sText)
        Assert.Contains("second failure", sText)
        Assert.Contains(NameOf(LogErrorAppendsToTheHandlersFileWhenTheDatabaseLogFails), sText)
    End Sub

    <Fact>
    Public Sub IniValuesNeedTheirFile()
        Using oData As New KHData()
            Assert.Equal("", oData.GetConsoleValue("console", "CurrentLogon"))
            Assert.False(oData.SetConsoleValue("console", "CurrentLogon", "XYZ"))
            Assert.Equal("", oData.GetSAMValue("database", "server"))
            Assert.False(oData.SetSAMValue("database", "server", "XYZ"))
            Assert.Equal("", oData.GetINIValue(KHData.INIFileLocations.ExePath, "emails", "mail", "to"))
            Assert.False(oData.SetINIValue(KHData.INIFileLocations.ConsolePath, "emails", "mail", "to", "XYZ"))
        End Using

        ' console.ini found, but no emails.ini beside it.
        PlaceConsole(Path.Combine(Roaming, "Evlavel"))
        Using oData As New KHData()
            Assert.Equal("", oData.GetINIValue(KHData.INIFileLocations.ConsolePath, "emails", "mail", "to"))
            Assert.False(oData.SetINIValue(KHData.INIFileLocations.AbsolutePath, Path.Combine(msRoot, "emails.ini"), "mail", "to", "XYZ"))
        End Using
    End Sub

End Class
