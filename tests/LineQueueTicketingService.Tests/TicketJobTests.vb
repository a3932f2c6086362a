Imports System.Reflection

Public Class TicketJobTests

    <Fact>
    Public Sub ServiceModePrintsWhatTheHubRequests()
        Using ssServer As New StandInServer()
            Dim ssSettings As SettingsStore = KioskSettings(ssServer.Url)
            ssSettings.HubEnabled = True
            ssSettings.SaveSettings()
            ' A lock file with a unique name in the temp folder keeps mono-service from clashing
            ' with an earlier run.
            Dim strLock As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".lock")
            ' Only log text written after this length belongs to this run.
            Dim intStart As Integer = LogText().Length
            Dim fnNewLog As Func(Of String) = Function() LogText().Substring(intStart)
            Using prcService As Process = StartMono(Path.Combine(BinFolder, "LineQueueTicketingService.exe"), "-service -loglevel Debug", strHost:="mono-service", strHostArgs:=$"--no-daemon -l:{strLock}")
                Assert.True(WaitUntil(Function() fnNewLog().Contains("Service daemon started")), fnNewLog())
                ssServer.Send("print")
                Assert.True(WaitUntil(Function() fnNewLog().Contains("Printed ticket #1")), fnNewLog())
                ' SIGTERM ends the service as a stop would, which should produce the "Stopping
                ' service" entry checked below.
                Process.Start("kill", "-TERM " & prcService.Id).WaitForExit()
                Assert.True(prcService.WaitForExit(20000))
            End Using
            Dim strLog As String = fnNewLog()
            Assert.Contains("[Info] Starting in Windows Service mode.", strLog)
            Assert.Contains("[Debug] Received ticket print request from controller", strLog)
            Assert.Contains("[Info] Stopping service", strLog)
        End Using
    End Sub

    <Fact>
    Public Sub DaemonStartsOnARetryOnceTheWebServiceAnswers()
        ' Nothing listens on this URL yet, so the daemon's first start fails and it schedules
        ' retries.
        Dim strUrl As String = StandInServer.FreeUrl()
        modMain.Settings = KioskSettings(strUrl)
        Dim lqtdDaemon As New LineQueueTicketingDaemon()
        Using lcLog As New LogCapture()
            lqtdDaemon.StartService()
            Assert.True(lcLog.WaitFor("Service will retry periodically"))
            Using ssServer As New StandInServer(strUrl)
                Assert.True(lcLog.WaitFor("Service daemon started"), lcLog.Text)
            End Using
            lqtdDaemon.StopService()
        End Using
    End Sub

    <Fact>
    Public Sub ButtonPressEnqueuesAndPrintsATicket()
        Using ssServer As New StandInServer(), lcLog As New LogCapture()
            modMain.Settings = KioskSettings(ssServer.Url)
            modMain.Settings.ButtonInputPin = SerialButtonPin.PinDSR
            Using tcController As New TicketingController()
                Dim bcButton As ButtonController = AttachButton(tcController)
                FeedPin(bcButton, SerialButtonPin.PinCTS, True, NewPinState())
                FeedPin(bcButton, SerialButtonPin.PinDSR, True, NewPinState())
                Assert.True(lcLog.WaitFor("Printed ticket #1"), lcLog.Text)
                Assert.True(ssServer.WaitFor("Enqueued ticket #1 for " & Environment.MachineName))
                Assert.DoesNotContain("ticket #2", ssServer.Output)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FailedPrintDeletesTheTicketAgain()
        Using ssServer As New StandInServer(), lcLog As New LogCapture()
            modMain.Settings = KioskSettings(ssServer.Url)
            ' A printer on a serial port that does not exist makes printing fail after the ticket
            ' has already been enqueued.
            modMain.Settings.TicketPrinterType = TicketPrinterType.DirectSerial
            modMain.Settings.TicketPrinterDirectSerialPort = "/dev/lqts-no-such-port"
            Using tcController As New TicketingController()
                ' Unlike the test above, ButtonInputPin is left as KioskSettings sets it, and the
                ' test expects a CTS edge to trigger a press.
                FeedPin(AttachButton(tcController), SerialButtonPin.PinCTS, True, NewPinState())
                Assert.True(ssServer.WaitFor("Deleted ticket #1"), ssServer.Output & lcLog.Text)
                Assert.True(lcLog.WaitFor("Generated ticket removed."))
                Assert.Contains("[Error] Printing failed.", lcLog.Text)
            End Using
        End Using
    End Sub

    ''' <summary>Hands the controller a port-less button, as its constructor does with a real one.</summary>
    Private Function AttachButton(tcController As TicketingController) As ButtonController
        Dim bcButton As ButtonController = PortlessButton(0)
        ' m_bcButton is looked up with GetProperty, so it has to stay a non-public instance
        ' property for this reflection call to find it.
        GetType(TicketingController).GetProperty("m_bcButton", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(tcController, bcButton)
        Return bcButton
    End Function

End Class
