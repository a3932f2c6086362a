''' <summary>
''' Forwards service start and stop to one daemon instance created along with the service.
''' </summary>
Public Class TicketingService

    Private m_lqtdDaemon As New LineQueueTicketingDaemon()

    Protected Overrides Sub OnStart(ByVal args() As String)
        m_lqtdDaemon.StartService()
    End Sub
    Protected Overrides Sub OnStop()
        m_lqtdDaemon.StopService()
    End Sub
End Class
