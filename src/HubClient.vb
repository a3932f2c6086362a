Imports Microsoft.AspNet.SignalR.Client
Imports LineQueueTicketing

''' <summary>
''' Holds a connection to the web service's SignalR hub and raises TicketPrintRequested for every
''' print request the hub sends. The constructor throws when the hub can't be reached.
''' </summary>
Public Class HubClient
    Implements IDisposable

    Public Event TicketPrintRequested As EventHandler(Of TicketEventArgs)

    Private m_hcConnection As HubConnection

    Public Sub New(strEndpoint As String, strHubName As String)
        m_hcConnection = New HubConnection(strEndpoint)
        Dim ihpProxy As IHubProxy = m_hcConnection.CreateHubProxy(strHubName)
        ihpProxy.On(Of API.Ticket)("PrintTicket", Sub(tTicket) RaiseEvent TicketPrintRequested(Me, New TicketEventArgs(tTicket)))
        Try
            m_hcConnection.Start().Wait()
        Catch
            m_hcConnection.Dispose()
            Throw
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_hcConnection IsNot Nothing Then
            m_hcConnection.Stop()
            m_hcConnection.Dispose()
            m_hcConnection = Nothing
        End If
    End Sub

End Class
