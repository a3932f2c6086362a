Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

' The program keeps one settings file and one log folder, so no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Collects log entries while it is open.</summary>
Friend Class LogCapture
    Implements ILogListener, IDisposable

    ''' <summary>
    ''' Each entry is kept as "[Level] message"; the exception is dropped.
    ''' </summary>
    Private ReadOnly m_lstLines As New List(Of String)

    ''' <summary>
    ''' Registering in the constructor and removing in Dispose ties capture to a Using block.
    ''' </summary>
    Public Sub New()
        Log.AddListener(Me)
    End Sub

    Public ReadOnly Property Text As String
        Get
            SyncLock m_lstLines
                Return String.Join(Environment.NewLine, m_lstLines)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Polls Text every 100 ms through WaitUntil and gives False if the text does not appear within
    ''' the timeout.
    ''' </summary>
    Public Function WaitFor(strText As String, Optional intTimeoutMs As Integer = 20000) As Boolean
        Return WaitUntil(Function() Text.Contains(strText), intTimeoutMs)
    End Function

    Private Sub Write(llLevel As LogLevel, strMessage As String, exException As Exception) Implements ILogListener.Write
        SyncLock m_lstLines
            m_lstLines.Add($"[{llLevel}] {strMessage}")
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Log.RemoveListener(Me)
    End Sub
End Class

''' <summary>The web service stand-in, run as its own process on a free loopback port.</summary>
Friend Class StandInServer
    Implements IDisposable

    Private ReadOnly m_prcServer As Process
    Private ReadOnly m_sbOutput As New Text.StringBuilder
    Public ReadOnly Property Url As String

    Public Sub New(Optional strUrl As String = Nothing)
        Url = If(strUrl, FreeUrl())
        m_prcServer = StartMono(Path.Combine(BinFolder, "LineQueueTicketingServer.exe"), Url, True)
        AddHandler m_prcServer.OutputDataReceived, Sub(s, e)
                                                       SyncLock m_sbOutput
                                                           m_sbOutput.AppendLine(e.Data)
                                                       End SyncLock
                                                   End Sub
        ' Reading starts only after the handler is attached, so no early line is lost.
        m_prcServer.BeginOutputReadLine()
        Assert.True(WaitFor("Listening on"), "The stand-in did not start: " & Output)
    End Sub

    Public ReadOnly Property Output As String
        Get
            SyncLock m_sbOutput
                Return m_sbOutput.ToString()
            End SyncLock
        End Get
    End Property

    Public Function WaitFor(strText As String, Optional intTimeoutMs As Integer = 20000) As Boolean
        Return WaitUntil(Function() Output.Contains(strText), intTimeoutMs)
    End Function

    Public Sub Send(strLine As String)
        m_prcServer.StandardInput.WriteLine(strLine)
        m_prcServer.StandardInput.Flush()
    End Sub

    Public Shared Function FreeUrl() As String
        Dim tlListener As New TcpListener(IPAddress.Loopback, 0)
        tlListener.Start()
        Dim intPort As Integer = CType(tlListener.LocalEndpoint, IPEndPoint).Port
        tlListener.Stop()
        Return $"http://127.0.0.1:{intPort}/"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_prcServer.HasExited Then m_prcServer.Kill()
        m_prcServer.WaitForExit(5000)
    End Sub
End Class

Friend Module TestSupport

    Public ReadOnly Property BinFolder As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' The file the program's log listener writes; LogText and NewLogText read it.
    ''' </summary>
    Public ReadOnly Property LogFile As String = Path.Combine(SettingsStore.LogPath, "Log.log")

    ''' <summary>
    ''' Checks the condition before the first sleep, so a condition that already holds returns True
    ''' at once. Otherwise it checks every 100 ms and gives False once more than intTimeoutMs have
    ''' passed; with the default, a condition that never holds fails after about 20.1 s.
    ''' </summary>
    Public Function WaitUntil(fnCondition As Func(Of Boolean), Optional intTimeoutMs As Integer = 20000) As Boolean
        Dim swWatch As Stopwatch = Stopwatch.StartNew()
        Do Until fnCondition()
            If swWatch.ElapsedMilliseconds > intTimeoutMs Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Builds "&lt;host&gt; &lt;hostArgs&gt; "&lt;exe&gt;" &lt;args&gt;", for example mono
    ''' "…\LineQueueTicketingService.exe" -?. Output and error are always redirected, so the caller
    ''' must read them. MONO_IOMAP=all makes Mono match file paths without regard to case and with
    ''' backslashes.
    ''' </summary>
    Public Function StartMono(strExe As String, strArgs As String, Optional blnInput As Boolean = False, Optional strHost As String = "mono", Optional strHostArgs As String = "") As Process
        Dim psiStart As New ProcessStartInfo(strHost, $"{strHostArgs} ""{strExe}"" {strArgs}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .RedirectStandardInput = blnInput}
        psiStart.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(psiStart)
    End Function

    ''' <summary>Runs the service's exe to its end and returns what it printed.</summary>
    Public Function RunService(strArgs As String) As String
        Using prcService As Process = StartMono(Path.Combine(BinFolder, "LineQueueTicketingService.exe"), strArgs)
            ' Reading standard error in the background while standard output is read to its end
            ' keeps either pipe from filling and stalling the child process.
            Dim tskError As Threading.Tasks.Task(Of String) = prcService.StandardError.ReadToEndAsync()
            Dim strOutput As String = prcService.StandardOutput.ReadToEnd()
            Assert.True(prcService.WaitForExit(60000))
            Return strOutput & tskError.Result
        End Using
    End Function

    ''' <summary>What the program's log file gains while the action runs.</summary>
    Public Function NewLogText(actAction As Action) As String
        ' Counts on the log file only growing while the action runs; the returned text is
        ' everything after the old length.
        Dim intStart As Integer = LogText().Length
        actAction()
        Return LogText().Substring(intStart)
    End Function

    Public Function LogText() As String
        If Not File.Exists(LogFile) Then Return String.Empty
        ' FileShare.ReadWrite lets this read the log while the program still has it open for
        ' writing.
        Using srLog As New StreamReader(New FileStream(LogFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return srLog.ReadToEnd()
        End Using
    End Function

    ''' <summary>Settings for a kiosk on the stand-in, with no printer and the shipped layout installed.</summary>
    Public Function KioskSettings(strUrl As String) As SettingsStore
        ' Copies the layout shipped in the bin folder into the settings folder, overwriting an
        ' older copy. The returned store has the hub off, button input off and no printer.
        Dim strLayoutFolder As String = Path.Combine(SettingsStore.SettingsPath, "Ticket Layout")
        Directory.CreateDirectory(strLayoutFolder)
        File.Copy(Path.Combine(BinFolder, "Ticket Layout", "TicketLayout.xml"), Path.Combine(strLayoutFolder, "TicketLayout.xml"), True)
        Return New SettingsStore With {.WebServiceBaseUrl = strUrl, .HubEndoint = strUrl, .HubEnabled = False,
            .ButtonInputEnable = False, .TicketPrinterType = TicketPrinterType.Disabled}
    End Function

    Private m_fUiHost As Form

    ''' <summary>
    ''' All forms share one UI thread, as in the program: Mono's WinForms posts every Await
    ''' continuation to the thread that made the first control.
    ''' </summary>
    Public Function UiHost() As Form
        ' The first call starts a background STA thread. There the host form's Handle is read,
        ' which creates its window on that thread before the caller is released, so Invoke works.
        ' Application.Run then keeps the message loop going for the rest of the test run.
        If m_fUiHost Is Nothing Then
            Dim mreReady As New ManualResetEventSlim()
            Dim thUi As New Thread(Sub()
                                       m_fUiHost = New Form()
                                       Dim ipHandle As IntPtr = m_fUiHost.Handle
                                       mreReady.Set()
                                       Application.Run()
                                   End Sub)
            thUi.SetApartmentState(ApartmentState.STA)
            thUi.IsBackground = True
            thUi.Start()
            mreReady.Wait()
        End If
        Return m_fUiHost
    End Function

    ''' <summary>Shows a form on the UI thread and returns once it is shown.</summary>
    Public Function ShowForm(Of T As Form)(fnCreate As Func(Of T)) As T
        Dim mreShown As New ManualResetEventSlim()
        ' The form is created inside Invoke so that it belongs to the UI thread. Shown is hooked
        ' before Show so the event cannot be missed, and the caller waits up to 30 s for it.
        Dim fForm As T = CType(UiHost().Invoke(Function()
                                                   Dim fNew As T = fnCreate()
                                                   AddHandler fNew.Shown, Sub() mreShown.Set()
                                                   fNew.Show()
                                                   Return fNew
                                               End Function), T)
        Assert.True(mreShown.Wait(30000), "The form was not shown.")
        Return fForm
    End Function

    Public Function ControlText(fForm As Form, strName As String) As String
        ' Find searches child controls at every depth and takes the first match; a name that
        ' matches nothing throws.
        Return CStr(fForm.Invoke(Function() fForm.Controls.Find(strName, True)(0).Text))
    End Function

    Public Sub ClickButton(fForm As Form, strName As String)
        ' PerformClick runs on the form's thread, where its Click handlers expect to run.
        fForm.Invoke(Sub() CType(fForm.Controls.Find(strName, True)(0), Button).PerformClick())
    End Sub

    ''' <summary>
    ''' A ButtonController built without its serial port, which no machine here can open, with the
    ''' given debounce time.
    ''' </summary>
    Public Function PortlessButton(intDebounceTimeMs As Integer) As ButtonController
        ' GetUninitializedObject skips the constructor, so no port is opened and every field keeps
        ' its default except the debounce time set below.
        Dim bcButton As ButtonController = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ButtonController)), ButtonController)
        GetType(ButtonController).GetField("m_intDebounceTimeMs", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(bcButton, intDebounceTimeMs)
        Return bcButton
    End Function

    ''' <summary>
    ''' Feeds one pin reading to ButtonController.HandlePinChange; the pin's state lives in
    ''' abjState (current state, last reported state, last high time), as in the controller's fields.
    ''' </summary>
    Public Sub FeedPin(bcButton As ButtonController, sbpPin As SerialButtonPin, blnLevel As Boolean, abjState As Object())
        ' Invoke writes any ByRef arguments back into abjArgs. Copying elements 2 to 4 back into
        ' abjState keeps the pin's state for the next call.
        Dim abjArgs As Object() = {blnLevel, sbpPin, abjState(0), abjState(1), abjState(2)}
        GetType(ButtonController).GetMethod("HandlePinChange", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(bcButton, abjArgs)
        Array.Copy(abjArgs, 2, abjState, 0, 3)
    End Sub

    Public Function NewPinState() As Object()
        ' Low, not yet reported, and last high at Date.MinValue. With this state the first rising
        ' edge is reported even with a debounce time, as the 300 ms test shows.
        Return {False, False, Date.MinValue}
    End Function

End Module
