' Turns a button press or a hub notification into a printed ticket. The constructor creates the
' queue API client and, as the settings allow, a serial button controller and a hub client, whose
' events are wired through WithEvents. A press on the configured pin asks the API to enqueue a
' ticket and prints it. If printing throws, the ticket is deleted from the queue again. A hub
' request prints the ticket it carries without calling the API. Printing fills a ticket layout
' with the number and local creation time and supplies images from the layout folder on request.
Imports System.IO
Imports Valtatia.Logging
Imports LineQueueTicketing

Public Class TicketingController
    Implements IDisposable

#Region "Methods"

    Private WithEvents m_bcButton As ButtonController
    Private WithEvents m_hcHub As HubClient
    Private ReadOnly m_qaApi As API.QueueApi
    Private m_blnDisposed As Boolean

    Public Sub New()
        ' Built once from settings read at construction, passing the machine name along with the
        ' URL and access key.
        m_qaApi = New API.QueueApi(Settings.WebServiceBaseUrl, My.Computer.Name, Settings.WebServiceAccessKey)

        If Settings.ButtonInputEnable Then
            ' Any exception leaves m_bcButton as Nothing, so no button events arrive, but hub
            ' printing still works; the failure is logged.
            Try
                m_bcButton = New ButtonController(Settings.ButtonInputPort, Settings.ButtonInputDebounceTimeMs)
            Catch ex As Exception
                Log.LogError($"Button input disabled. {ex.GetType().Name}: {ex.Message}", ex)
            End Try
        End If

        If Settings.HubEnabled Then
            ' Unlike the button controller, hub creation is not wrapped in Try, so an exception
            ' here leaves the constructor.
            m_hcHub = New HubClient(Settings.HubEndoint, Settings.HubName)
        End If
    End Sub

    ''' <summary>
    ''' Everything is caught and logged so an exception does not propagate back into the hub client
    ''' that raised the event.
    ''' </summary>
    Private Sub m_hcHub_TicketPrintRequested(sender As Object, e As TicketEventArgs) Handles m_hcHub.TicketPrintRequested
        Try
            Log.LogDebug("Received ticket print request from controller")

            ' Print the ticket
            PrintTicket(e.Ticket)
            Log.LogInfo($"Printed ticket #{e.Ticket.TicketNumber}")
        Catch ex As Exception
            Log.LogError($"Error in ticket print hub request handler. {ex.GetType().Name}: {ex.Message}", ex)
        End Try
    End Sub

    Private Sub PrintTicket(tTicket As API.Ticket)
        ' Image names are resolved inside the "Ticket Layout" folder; a missing file leaves Bytes
        ' as Nothing for the layout to handle.
        Dim shImageEvent As EventHandler(Of RequestingImageEventArgs) = Sub(sender, e)
                                                                             Dim strPath As String = Path.Combine(SettingsStore.SettingsPath, "Ticket Layout", e.ImageName)
                                                                             If File.Exists(strPath) Then e.Bytes = File.ReadAllBytes(strPath)

                                                                             Return
                                                                         End Sub

        Dim tlTicket As TicketLayout

        ' Load ticket layout
        tlTicket = TicketLayout.LoadFromFile(Path.Combine(SettingsStore.SettingsPath, "Ticket Layout", Settings.TicketLayoutFile))
        tlTicket("TicketNumber") = tTicket.TicketNumber
        ' SpecifyKind marks the value as UTC so ToLocalTime converts it, e.g. 02:00 UTC prints as
        ' 12:00 on a UTC+10 machine.
        tlTicket("GenerateDate") = DateTime.SpecifyKind(tTicket.CreatedUTC, DateTimeKind.Utc).ToLocalTime()

        ' Attached only for this print call and detached afterwards.
        AddHandler tlTicket.RequestingImage, shImageEvent

        TicketPrinter.PrintTicket(tlTicket)

        RemoveHandler tlTicket.RequestingImage, shImageEvent
    End Sub

#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls do nothing.
        If Not m_blnDisposed Then
            If disposing Then
                ' Either object can be Nothing when its input is disabled or failed to start,
                ' hence the null-conditional calls.
                m_hcHub?.Dispose()
                m_hcHub = Nothing

                m_bcButton?.Dispose()
                m_bcButton = Nothing
            End If

            m_blnDisposed = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' An Async Sub returns to the event raiser at its first Await, so later exceptions could not
    ''' reach a caller; they are all caught and logged here.
    ''' </summary>
    Private Async Sub m_bcButton_ButtonStateChanged(sender As Object, e As ButtonStateChangedEventArgs) Handles m_bcButton.ButtonStateChanged
        Try
            ' Releases and presses on other pins are ignored.
            If e.IsPressed AndAlso e.Pin = Settings.ButtonInputPin Then
                Log.LogDebug("Serial port button pressed")

                Await ProcessButtonPressAsync()
            End If
        Catch ex As Exception
            Log.LogError($"Error in button handler. {ex.GetType().Name}: {ex.Message}", ex)
        End Try
    End Sub

    Private Async Function ProcessButtonPressAsync() As Task
        ' Not guarded locally; an enqueue failure goes to the handler's Catch, and no ticket is
        ' created or printed.
        Dim tTicket As API.Ticket = Await m_qaApi.EnqueueAsync()
        Dim blnRestore As Boolean

        Log.LogDebug($"Generated ticket #{tTicket}")

        If tTicket IsNot Nothing Then
            Log.LogDebug("Printing ticket")
            Try
                PrintTicket(tTicket)
                Log.LogInfo($"Printed ticket #{tTicket.TicketNumber}")
            Catch ex As Exception
                Log.LogError($"Printing failed. {ex.GetType().Name}: {ex.Message}", ex)
                ' Visual Basic does not allow Await inside a Catch block, so the failure is
                ' flagged and the delete runs after the Try.
                blnRestore = True
            End Try

            If blnRestore Then
                Log.LogDebug("Removing generated ticket due to print failure.")

                ' Removes the number that was enqueued but never printed.
                Await m_qaApi.DeleteAsync(tTicket.TicketNumber)

                Log.LogDebug("Generated ticket removed.")
            End If
        End If
    End Function
End Class
