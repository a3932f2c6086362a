Imports System.Threading
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports Microsoft.Owin
Imports Microsoft.Owin.Hosting
Imports Newtonsoft.Json
Imports Owin
Imports LineQueueTicketing.API

' Stand-in for the Line Queue Ticketing web service: keeps the queue in memory, answers the routes
' that QueueApi calls, and pushes print requests to the kiosks through its SignalR hub when
' "print" is typed on its console.
Module modServer

    Private ReadOnly m_objSyncRoot As New Object
    Private ReadOnly m_dicTickets As New Dictionary(Of Integer, Ticket)
    Private m_intNextNumber As Integer = 1

    Sub Main(args As String())
        Dim strUrl As String = If(args.Length > 0, args(0), "http://127.0.0.1:8080/")
        Using WebApp.Start(strUrl, AddressOf Configure)
            Console.WriteLine("Listening on " & strUrl)
            Dim strLine As String = Console.ReadLine()
            Do While strLine IsNot Nothing
                If strLine.Trim().ToLower() = "print" Then
                    Dim tTicket As Ticket = Enqueue("console")
                    GlobalHost.ConnectionManager.GetHubContext(Of LineQueueTicketingHub)().Clients.All.PrintTicket(tTicket)
                    Console.WriteLine($"Sent print request for ticket #{tTicket.TicketNumber}")
                End If
                strLine = Console.ReadLine()
            Loop
            ' Without a console the server keeps listening until it is killed.
            Thread.Sleep(Timeout.Infinite)
        End Using
    End Sub

    Private Sub Configure(app As IAppBuilder)
        app.Map("/api/test", Sub(a) a.Run(Function(ctx) Answer(ctx, 200, "OK")))
        app.Map("/api/queue", Sub(a) a.Run(AddressOf HandleQueue))
        app.MapSignalR()
    End Sub

    Private Function HandleQueue(ctx As IOwinContext) As Task
        Dim strClient As String = ctx.Request.Headers("X-Client-Name")
        If ctx.Request.Method = "POST" AndAlso ctx.Request.Path.Value = "" Then
            Return Answer(ctx, 200, JsonConvert.SerializeObject(Enqueue(strClient)))
        End If
        Dim intNumber As Integer
        If ctx.Request.Method = "DELETE" AndAlso Integer.TryParse(ctx.Request.Path.Value.TrimStart("/"c), intNumber) Then
            SyncLock m_objSyncRoot
                If Not m_dicTickets.Remove(intNumber) Then Return Answer(ctx, 404, $"Ticket #{intNumber} not found")
            End SyncLock
            Console.WriteLine($"Deleted ticket #{intNumber} for {strClient}")
            Return Answer(ctx, 200, "OK")
        End If
        Return Answer(ctx, 404, "Not found")
    End Function

    Private Function Enqueue(strClient As String) As Ticket
        Dim tTicket As Ticket
        SyncLock m_objSyncRoot
            tTicket = New Ticket With {.TicketNumber = m_intNextNumber, .CreatedUTC = Date.UtcNow}
            m_intNextNumber += 1
            m_dicTickets.Add(tTicket.TicketNumber, tTicket)
        End SyncLock
        Console.WriteLine($"Enqueued ticket #{tTicket.TicketNumber} for {strClient}")
        Return tTicket
    End Function

    Private Function Answer(ctx As IOwinContext, intStatus As Integer, strBody As String) As Task
        ctx.Response.StatusCode = intStatus
        Return ctx.Response.WriteAsync(strBody)
    End Function

End Module

' Stand-in for the web service's hub: the kiosks connect to it, and the server calls their
' PrintTicket through it.
<HubName("LineQueueTicketing")>
Public Class LineQueueTicketingHub
    Inherits Hub
End Class
