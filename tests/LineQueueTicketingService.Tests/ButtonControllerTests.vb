''' <summary>
''' Tests how ButtonController turns pin readings into ButtonStateChanged events. FeedPin calls its
''' private HandlePinChange on a controller built without a serial port, and Watch records each
''' event as "pin level". The state array from NewPinState is passed back and forth the way the
''' controller's own fields would be, so one array must carry a whole sequence of readings on one
''' pin. With a debounce of 0, a repeated high reading raises nothing.
''' </summary>
Public Class ButtonControllerTests

    ''' <summary>
    ''' Attach this before feeding pins, since earlier events are not recorded; the list fills as
    ''' the handler runs.
    ''' </summary>
    Private Shared Function Watch(bcButton As ButtonController) As List(Of String)
        Dim lstEvents As New List(Of String)
        AddHandler bcButton.ButtonStateChanged, Sub(sender, e) lstEvents.Add($"{e.Pin} {e.IsPressed}")
        Return lstEvents
    End Function

    <Fact>
    Public Sub EdgesRaiseTheirPinAndLevelOnce()
        Dim bcButton As ButtonController = PortlessButton(0)
        Dim lstEvents As List(Of String) = Watch(bcButton)
        Dim abjState As Object() = NewPinState()
        FeedPin(bcButton, SerialButtonPin.PinDSR, True, abjState)
        FeedPin(bcButton, SerialButtonPin.PinDSR, True, abjState)
        FeedPin(bcButton, SerialButtonPin.PinDSR, False, abjState)
        Assert.Equal({"PinDSR True", "PinDSR False"}, lstEvents)
    End Sub

    <Fact>
    Public Sub BounceInsideTheWindowIsDroppedAndRestartsIt()
        Dim bcButton As ButtonController = PortlessButton(300)
        Dim lstEvents As List(Of String) = Watch(bcButton)
        Dim abjState As Object() = NewPinState()
        FeedPin(bcButton, SerialButtonPin.PinCTS, True, abjState)
        FeedPin(bcButton, SerialButtonPin.PinCTS, False, abjState)
        ' Index 2 is the time stamp that the debounce window is measured from, read here after the
        ' first press and release.
        Dim dFallUtc As Date = CDate(abjState(2))
        Thread.Sleep(20)
        ' Inside the window: the rising edge is dropped but stamped, and its fall raises nothing.
        FeedPin(bcButton, SerialButtonPin.PinCTS, True, abjState)
        Assert.True(CDate(abjState(2)) > dFallUtc)
        FeedPin(bcButton, SerialButtonPin.PinCTS, False, abjState)
        Assert.Equal({"PinCTS True", "PinCTS False"}, lstEvents)
        ' 400 ms is more than the 300 ms window counted from the dropped edge's stamp, so the next
        ' rising edge is reported.
        Thread.Sleep(400)
        FeedPin(bcButton, SerialButtonPin.PinCTS, True, abjState)
        Assert.Equal({"PinCTS True", "PinCTS False", "PinCTS True"}, lstEvents)
    End Sub

End Class
