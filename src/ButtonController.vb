Imports System.IO.Ports

''' <summary>
''' Receives button events from a DC50 Wiegand controller and raises an event
''' when the state of one of its buttons changes.
''' </summary>
''' <remarks>
''' The DC50 is used to produce button events, often in the absence of physical
''' buttons, as a convenient way to include arbitrary hardware in a system.
''' </remarks>
<ComponentModel.DefaultEvent("ButtonStateChanged")>
Public Class ButtonController
	Implements IDisposable

	''' <summary>
	''' Raised when the state of one of the controller's buttons changes.
	''' </summary>
	Public Event ButtonStateChanged As EventHandler(Of ButtonStateChangedEventArgs)

	''' <summary>
	''' The <see cref="SerialPort"/> used to communicate with the controller.
	''' </summary>
	Private WithEvents m_spPort As SerialPort

	''' <summary>
	''' The time, in milliseconds, within which button presses will be
	''' debounced.
	''' </summary>
	Private m_intDebounceTimeMs

	''' <summary>
	''' Stores the last reported current state of the CTS pin.
	''' </summary>
	Private m_blnCtsCurrentState As Boolean

	''' <summary>
	''' Stores the last reported current state of the DSR pin.
	''' </summary>
	Private m_blnDsrCurrentState As Boolean

	''' <summary>
	''' Stores the last reported current state of the CD pin.
	''' </summary>
	Private m_blnCDCurrentState As Boolean

	''' <summary>
	''' Stores the last reported state of the CTS pin to the event consumer.
	''' </summary>
	Private m_blnCtsLastReportedState As Boolean

	''' <summary>
	''' Stores the last reported state of the DSR pin to the event consumer.
	''' </summary>
	Private m_blnDsrLastReportedState As Boolean

	''' <summary>
	''' Stores the last reported state of the CD pin to the event consumer.
	''' </summary>
	Private m_blnCDLastReportedState As Boolean

	''' <summary>
	''' Stores the UTC <see cref="DateTime"/> that the CTS pin last went true.
	''' </summary>
	Private m_dCtsLastHighUtc As Date

	''' <summary>
	''' Stores the UTC <see cref="DateTime"/> that the DSR pin last went true.
	''' </summary>
	Private m_dDsrLastHighUtc As Date

	''' <summary>
	''' Stores the UTC <see cref="DateTime"/> that the CD pin last went true.
	''' </summary>
	Private m_dCDLastHighUtc As Date

	''' <summary>
	''' Stores whether this instance has been disposed or not.
	''' </summary>
	Private m_blnDisposed As Boolean

	''' <summary>
	''' Instantiates this class with defined properties.
	''' </summary>
	''' <param name="strPort">
	''' The port name to use to receive button events.
	''' </param>
	Public Sub New(strPort As String, intDebounceTimeMs As Integer)

		Me.m_intDebounceTimeMs = intDebounceTimeMs

		' ***
		' *** Create and initialize the serial port to receive button events.
		' ***
		Me.m_spPort = New SerialPort(strPort)
		' Open must come first: the holding properties below can only be read on an open port. A
		' missing or busy port makes the constructor throw here.
		m_spPort.Open()

		' ***
		' *** These assignments are where the activation occurs — by raising 
		' *** DTR and RTS on the port.
		' ***
		m_spPort.RtsEnable = True
		' DTR and RTS are raised before the baseline below is read, so the starting pin states are
		' those of the activated controller.
		m_spPort.DtrEnable = True

		' ***
		' *** Set initial states of the pins.
		' ***
		Me.m_blnCtsCurrentState = m_spPort.CtsHolding
		Me.m_blnDsrCurrentState = m_spPort.DsrHolding
		' The last-reported flags stay False, so a pin already high at startup raises no event
		' until it goes low and then high again.
		Me.m_blnCDCurrentState = m_spPort.CDHolding
	End Sub

	''' <summary>
	''' Handles when the state of any of the port's pins changes.
	''' </summary>
	''' <param name="sender">
	''' The object that raised this event.
	''' </param>
	''' <param name="e">
	''' The event arguments passed to this method.
	''' </param>
	Private Sub m_spPort_PinChanged(
			sender As Object, 
			e As SerialPinChangedEventArgs
	) Handles m_spPort.PinChanged

		' SerialPort raises PinChanged on a worker thread, so ButtonStateChanged handlers run on
		' that thread too. All three pins are re-read whichever one changed; unchanged pins stop
		' at the state check.
		Me.HandlePinChange(
			m_spPort.CtsHolding,
			SerialButtonPin.PinCTS, 
			Me.m_blnCtsCurrentState, 
			Me.m_blnCtsLastReportedState, 
			Me.m_dCtsLastHighUtc
		)

		Me.HandlePinChange(
			m_spPort.DsrHolding,
			SerialButtonPin.PinDSR, 
			Me.m_blnDsrCurrentState, 
			Me.m_blnDsrLastReportedState, 
			Me.m_dDsrLastHighUtc
		)

		Me.HandlePinChange(
			m_spPort.CDHolding,
			SerialButtonPin.PinCD, 
			Me.m_blnCDCurrentState, 
			Me.m_blnCDLastReportedState, 
			Me.m_dCDLastHighUtc
		)
	End Sub

	''' <summary>
	''' Handles whether button state should be reported up to the event 
	''' consumer.
	''' </summary>
	''' <param name="blnNewState">
	''' A <see cref="Boolean"/> indicating the newly reported state of the pin.
	''' </param>
	''' <param name="sbpPin">
	''' The <see cref="SerialButtonPin"/> being changed.
	''' </param>
	''' <param name="blnPinCurrentState">
	''' Passes a flag by reference that stores the last reported current state 
	''' of the <paramref name="sbpPin"/> <see cref="SerialButtonPin"/>.
	''' </param>
	''' <param name="blnPinLastReportedState">
	''' Passes a flag by reference that stores the <paramref name="sbpPin"/> 
	''' last reported to the outside world.
	''' </param>
	''' <param name="dPinLastHighUtc">
	''' Passes a <see cref="DateTime"/> by reference that holds the UTC time at 
	''' which the pin <paramref name="sbpPin"/> last went <c>True</c>.
	''' </param>
	Private Sub HandlePinChange(
			blnNewState As Boolean,
			sbpPin As SerialButtonPin, 
			ByRef blnPinCurrentState As Boolean,
			ByRef blnPinLastReportedState As Boolean,
			ByRef dPinLastHighUtc As Date
	)
		' ***
		' *** Store this moment in time of the event occurring.
		' ***
		Dim dEventTimeUtc As Date = Date.UtcNow

		' Repeated reads of an unchanged level end here, so the same level never raises twice.
		If blnNewState <> blnPinCurrentState Then
			' *** 
			' *** We will always store the new pin state as it changes.
			' *** 
			blnPinCurrentState = blnNewState

			' Only rising edges are debounced; falling edges always pass. Every change stores its
			' time, so the window counts from the last change in either direction. With 50 ms: low
			' at 10 ms, then high at 30 ms is dropped (20 < 50).
			If blnNewState AndAlso dEventTimeUtc - dPinLastHighUtc < TimeSpan.FromMilliseconds(m_intDebounceTimeMs) Then
				' ***
				' *** The new state is true, meaning the pin just went high. 
				' *** Additionally, the time for debouncing has not elapsed,
				' *** so the state change is thrown away.
				' ***
				dPinLastHighUtc = dEventTimeUtc
				' Dropping still restamps the time, so a run of bounces keeps restarting the
				' window until the pin stays quiet for the full debounce time.
				Return
			End If

			' ***
			' *** If we're here, the pin state change event has legitimately 
			' *** occurred.
			' ***
			dPinLastHighUtc = dEventTimeUtc

			' After a dropped rising edge the reported state is still low, so the falling edge
			' that follows raises nothing; events per pin always alternate.
			If blnPinLastReportedState <> blnNewState Then
				blnPinLastReportedState = blnNewState
				RaiseEvent ButtonStateChanged(
					Me,
					New ButtonStateChangedEventArgs(sbpPin, blnNewState)
				)
			End If
		End If
	End Sub

	''' <summary>
	''' Cleans up the <see cref="SerialPort"/>.
	''' </summary>
	''' <param name="disposing">
	''' Whether to dispose the <see cref="SerialPort"/> or not.
	''' </param>
	Protected Overridable Sub Dispose(disposing As Boolean)
		' Repeat calls do nothing. Dispose(False) releases nothing and only marks the instance
		' disposed.
		If Not m_blnDisposed Then
			If disposing AndAlso m_spPort IsNot Nothing Then
				' ***
				' *** Close and dispose of the port.
				' ***
				If m_spPort.IsOpen Then
					m_spPort.Close()
				End If
				m_spPort.Dispose()
				' Setting a WithEvents field to Nothing also unhooks the PinChanged handler.
				m_spPort = Nothing
			End If

			m_blnDisposed = True
		End If
	End Sub

	''' <summary>
	''' Disposes of this instance.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		Me.Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

End Class
