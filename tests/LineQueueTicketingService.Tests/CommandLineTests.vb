''' <summary>
''' Checks command-line handling and service-mode start-up by running the service exe as a separate
''' process under mono, through RunService. Each test reads either what the process printed or what
''' it added to the program's log file (NewLogText). Several tests first write the one shared
''' settings file, so they depend on the assembly setting that runs no two tests at once. The last
''' test calls modMain.Main inside the test process instead, so a LogCapture can see its entries
''' while the settings file is locked.
''' </summary>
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
        ' Saving a fresh SettingsStore writes defaults to the settings file. The test relies on
        ' those defaults having no web service base URL set.
        Call New SettingsStore().SaveSettings()
        Dim strLog As String = NewLogText(Sub() RunService("-service -loglevel warning"))
        Assert.Contains("[Error] Attempted to start as Windows service, but web service base URL has not been set.", strLog)
        ' With "-loglevel warning", Info entries are filtered out of the file, yet the Error entry
        ' still reaches it.
        Assert.DoesNotContain("[Info]", strLog)
    End Sub

    <Fact>
    Public Sub BrokenSettingsFileIsReplacedByDefaults()
        Directory.CreateDirectory(SettingsStore.SettingsPath)
        ' The XML is cut off, so it cannot be parsed.
        File.WriteAllText(SettingsStore.SettingsFile, "<Settings><WebServiceBaseUrl>")
        Dim strLog As String = NewLogText(Sub() RunService("-service"))
        Assert.Contains("web service base URL has not been set", strLog)
        ' After the run, the file holds the default hub name, which shows that the defaults were
        ' saved over the broken file.
        Assert.Contains("<HubName>LineQueueTicketing</HubName>", File.ReadAllText(SettingsStore.SettingsFile))
    End Sub

    <Fact>
    Public Sub SettingsFileHeldOpenElsewhereLoadsOrFallsBackToDefaults()
        Dim ssSaved As New SettingsStore With {.WebServiceBaseUrl = "http://127.0.0.1:1/"}
        ssSaved.SaveSettings()
        ' Another program reading the file leaves it readable.
        Using fsReader As New FileStream(SettingsStore.SettingsFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' FileShare.Read lets LoadSettings open the file while this reader still holds it.
            Assert.Equal(ssSaved.WebServiceBaseUrl, SettingsStore.LoadSettings().WebServiceBaseUrl)
        End Using
        ' Locked, it can be neither read nor saved, and Main goes on with the defaults.
        Using fsLock As New FileStream(SettingsStore.SettingsFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None), lcLog As New LogCapture()
            Try
                ' Main runs with no arguments inside the test process, so its log entries reach
                ' lcLog.
                modMain.Main()
            Finally
                ' Main adds its own file listener and keeps it in the private shared m_fllFileLog.
                ' Removing it stops entries from later tests in this process from also going to
                ' that listener.
                Log.RemoveListener(GetType(modMain).GetField("m_fllFileLog", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
            End Try
            Assert.Contains("[Warning] Settings failed to load and have been reset", lcLog.Text)
            Assert.Contains("[Error] Attempted to start as Windows service, but web service base URL has not been set.", lcLog.Text)
        End Using
    End Sub

End Class
