Imports System.ServiceProcess
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Formatting
Imports Newtonsoft.Json.Linq
Imports Valtatia.Logging

''' <summary>
''' The debug console: runs the service daemon in this process while it is open and shows the log as
''' it comes.
''' </summary>
Public Class frmDebug
	Implements ILogListener

	Private m_lqtdDaemon As New LineQueueTicketingDaemon()

	Private Sub frmDebug_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		Log.AddListener(Me)
	End Sub

	Private Sub frmDebug_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
		m_lqtdDaemon.StartService()
	End Sub

	Private Sub frmDebug_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
		m_lqtdDaemon.StopService()
		Log.RemoveListener(Me)
	End Sub

	''' <summary>
	''' Entries come from the daemon's timer and hub threads too, so they are appended on the UI thread.
	''' </summary>
	Private Sub WriteLog(llLevel As LogLevel, strMessage As String, exException As Exception) Implements ILogListener.Write
		Dim strLine As String = String.Format("{0:HH:mm:ss.fff} [{1}] {2}", Date.Now, llLevel, strMessage)
		If exException IsNot Nothing Then strLine &= Environment.NewLine & exException.ToString()
		If IsHandleCreated AndAlso Not IsDisposed Then BeginInvoke(Sub() txtLog.AppendText(strLine & Environment.NewLine))
	End Sub

End Class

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
