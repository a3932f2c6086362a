Public Class CommandLineTests

    <Fact>
    Public Sub UsageSwitchPrintsTheUsage()
        Dim strOutput As String = RunService("-?")
        Assert.Contains("Usage:", strOutput)
        Assert.Contains("-loglevel <level>", strOutput)
    End Sub

    <Fact>
    Public Sub LogLevelWithoutValuePrintsTheErrorAndTheUsage()
        Dim strOutput As String = RunService("-loglevel")
        Assert.Contains("Missing argument to command line switch ""LogLevel"".", strOutput)
        Assert.Contains("Usage:", strOutput)
    End Sub

    <Fact>
    Public Sub ServiceModeWithoutUrlLogsTheErrorAtTheChosenLevel()
        Call New SettingsStore().SaveSettings()
        Dim strLog As String = NewLogText(Sub() RunService("-service -loglevel warning"))
        Assert.Contains("[Error] Attempted to start as Windows service, but web service base URL has not been set.", strLog)
        Assert.DoesNotContain("[Info]", strLog)
    End Sub

    <Fact>
    Public Sub BrokenSettingsFileIsReplacedByDefaults()
        Directory.CreateDirectory(SettingsStore.SettingsPath)
        File.WriteAllText(SettingsStore.SettingsFile, "<Settings><WebServiceBaseUrl>")
        Dim strLog As String = NewLogText(Sub() RunService("-service"))
        Assert.Contains("web service base URL has not been set", strLog)
        Assert.Contains("<HubName>LineQueueTicketing</HubName>", File.ReadAllText(SettingsStore.SettingsFile))
    End Sub

End Class
