Imports System.IO
Imports MidaTia
Imports Xunit

''' <summary>
''' What MidaTia's Globals.Main rests on, short of its windows: the texts its ResCode reads, and what DBCode
''' leaves for the ConnectionErrors window when no console.ini is found. Runs with the KHData tests, since it
''' points Mono's XDG folders (where KHData looks for console.ini) at an empty temp folder.
''' </summary>
<Collection("KHData")>
Public Class MidaTiaTests

    <Fact>
    Public Sub ResCode_FillsTheConnectionFailureAndGetLogonTexts()
        Dim sError As String = ResCode.GetError("ConnectionFailure", "Evlavel")
        Assert.Contains("Evlavel", sError)
        Assert.DoesNotContain("%01", sError)

        Assert.Contains("N'someuser'", ResCode.GetSQLStatement("GetLogon", "someuser"))

        ' A name missing from its resource gives "", values or not.
        Assert.Equal("", ResCode.GetSQLStatement("NoSuchStatement", "x"))
        Assert.Equal("", ResCode.GetError("NoSuchError", "x"))
    End Sub

    <Fact>
    Public Sub DBCode_WithNoConsoleIni_FailsWithNothingForTheErrorWindowToShow()
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "MidaTiaTests-" & Guid.NewGuid().ToString("N"))
        Dim sOldData As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        Dim sOldConfig As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(sRoot, "data"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(sRoot, "config"))
        Try
            DBCode.moKHD = Nothing
            Assert.False(DBCode.OpenDBConnection())
            Assert.Equal(6, DBCode.moKHD.KHErrorCode())
            Assert.Equal("Invalid connection string", DBCode.moKHD.KHError())
            Assert.Empty(DBCode.moKHD.ExceptionList())
            Assert.Null(DBCode.GetDataSetStayConnected("SELECT 1"))

            ' The settings Main copies into the window.
            Assert.Equal("", DBCode.moKHD.EvlavelConsole())
            Assert.Equal("", DBCode.moKHD.EvlavelExePath())
            Assert.Equal("", DBCode.moKHD.EvlavelServer())
            Assert.Equal("", DBCode.moKHD.EvlavelDatabase())
            Assert.Equal("", DBCode.moKHD.EvlavelProvider())
            Assert.Equal("", DBCode.moKHD.CurrentLogon())

            Assert.True(DBCode.CloseDBConnection())
            Assert.Null(DBCode.moKHD)
        Finally
            DBCode.moKHD = Nothing
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", sOldData)
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", sOldConfig)
        End Try
    End Sub

End Class
