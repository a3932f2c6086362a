Imports System.ServiceProcess
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Formatting
Imports Newtonsoft.Json.Linq

''' <summary>
''' The ticket is fixed by the constructor and cannot be changed.
''' </summary>
Public Class TicketEventArgs
	Inherits EventArgs

	Private _Ticket As LineQueueTicketing.API.Ticket
	Public ReadOnly Property Ticket As LineQueueTicketing.API.Ticket
		Get
			Return _Ticket
		End Get
	End Property

	Public Sub New(ByVal tTicket As LineQueueTicketing.API.Ticket)

		_Ticket = tTicket

	End Sub

End Class

''' <summary>
''' Carries one debounced pin change; IsPressed is the pin's new level, True when it went high.
''' </summary>
Public Class ButtonStateChangedEventArgs
	Inherits EventArgs

	Private _Pin As SerialButtonPin
	Public ReadOnly Property Pin As SerialButtonPin
		Get
			Return _Pin
		End Get
	End Property

	Private _IsPressed As Boolean
	Public ReadOnly Property IsPressed As Boolean
		Get
			Return _IsPressed
		End Get
	End Property

	Public Sub New(ByVal sbpPin As SerialButtonPin, ByVal blnIsPressed As Boolean)

		_Pin = sbpPin
		_IsPressed = blnIsPressed

	End Sub

End Class
