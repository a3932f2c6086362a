''' <summary>
''' Drives frmConfig, frmStartStopService and frmDebug on the single UI thread from UiHost. Each
''' test reaches controls by name through ShowForm, ClickButton and ControlText, and polls with
''' WaitUntil because the forms act on their own thread. The tests check that OK saves the settings
''' and Cancel does not, that the start/stop form shows the error text, and that the debug console
''' runs the daemon only while it is open.
''' </summary>
Public Class FormTests

    Public Sub New()
        ' The display is opened before a test starts the stand-in.
        UiHost()
    End Sub

    <Fact>
    Public Sub ConfigOkSavesTheEditAndCancelDoesNot()
        ' A fresh store saved to the file makes each check below start from default settings.
        modMain.Settings = New SettingsStore()
        modMain.Settings.SaveSettings()

        Dim fConfig As frmConfig = ShowForm(Function() New frmConfig())
        ' The edit goes to the shared Settings object on the UI thread, which is the object the
        ' property grid is bound to.
        fConfig.Invoke(Sub() modMain.Settings.WebServiceAccessKey = "saved-key")
        ClickButton(fConfig, "btnOK")
        Assert.True(WaitUntil(Function() fConfig.IsDisposed))
        Assert.Equal(DialogResult.OK, fConfig.DialogResult)
        Assert.Contains("<WebServiceAccessKey>saved-key</WebServiceAccessKey>", File.ReadAllText(SettingsStore.SettingsFile))

        fConfig = ShowForm(Function() New frmConfig())
        fConfig.Invoke(Sub() modMain.Settings.WebServiceAccessKey = "dropped-key")
        ClickButton(fConfig, "btnCancel")
        Assert.True(WaitUntil(Function() fConfig.IsDisposed))
        ' Cancel closes without SaveSettings, so the file still holds the first key even though
        ' Settings in memory now holds "dropped-key".
        Assert.Contains("<WebServiceAccessKey>saved-key</WebServiceAccessKey>", File.ReadAllText(SettingsStore.SettingsFile))
    End Sub

    <Fact>
    Public Sub StartStopServiceShowsTheServiceControllerError()
        Dim fStartStop As frmStartStopService = ShowForm(Function() New frmStartStopService() With {.Action = ServiceStartStopMode.StopService})
        ' The test expects ServiceController to throw NotImplementedException on this runtime. The
        ' form puts that exception's message after "Failed to stop service: ".
        Dim strExpected As String = "Failed to stop service: " & New NotImplementedException().Message
        Assert.True(WaitUntil(Function() ControlText(fStartStop, "lblStatus") = strExpected), ControlText(fStartStop, "lblStatus"))
        ClickButton(fStartStop, "btnClose")
        Assert.True(WaitUntil(Function() fStartStop.IsDisposed))
    End Sub

    <Fact>
    Public Sub DebugConsoleRunsTheDaemonWhileOpen()
        Using ssServer As New StandInServer(), lcLog As New LogCapture()
            modMain.Settings = KioskSettings(ssServer.Url)
            Dim fDebug As frmDebug = ShowForm(Function() New frmDebug())
            Assert.True(WaitUntil(Function() ControlText(fDebug, "txtLog").Contains("Service daemon started")), lcLog.Text)
            fDebug.Invoke(Sub() fDebug.Close())
            ' Closing the form stops the daemon, which logs at Info.
            Assert.Contains("[Info] Stopping service", lcLog.Text)
        End Using
    End Sub

End Class
