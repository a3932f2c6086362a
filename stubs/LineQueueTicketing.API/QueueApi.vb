Imports Newtonsoft.Json

' Stand-in for the maker's client library: calls the web service's queue routes over HTTP,
' sending the client name and access key as headers with each request.
Public Class QueueApi

    Private ReadOnly m_uriBase As Uri
    Private ReadOnly m_strClientName As String
    Private ReadOnly m_strAccessKey As String

    Public Sub New(strBaseUrl As String, strClientName As String, strAccessKey As String)
        m_uriBase = New Uri(If(strBaseUrl.EndsWith("/"), strBaseUrl, strBaseUrl & "/"))
        m_strClientName = strClientName
        m_strAccessKey = strAccessKey
    End Sub

    ''' <summary>True when the web service answers its connection test.</summary>
    Public Async Function TestConnectionAsync() As Task(Of Boolean)
        Using hrmResponse As HttpResponseMessage = Await SendAsync(HttpMethod.Get, "api/test")
            Return hrmResponse.IsSuccessStatusCode
        End Using
    End Function

    ''' <summary>The web service makes the next ticket in the queue.</summary>
    Public Async Function EnqueueAsync() As Task(Of Ticket)
        Using hrmResponse As HttpResponseMessage = Await SendAsync(HttpMethod.Post, "api/queue")
            hrmResponse.EnsureSuccessStatusCode()
            Return JsonConvert.DeserializeObject(Of Ticket)(Await hrmResponse.Content.ReadAsStringAsync())
        End Using
    End Function

    ''' <summary>The web service removes the ticket; throws when it refuses.</summary>
    Public Async Function DeleteAsync(intTicketNumber As Integer) As Task
        Using hrmResponse As HttpResponseMessage = Await SendAsync(HttpMethod.Delete, "api/queue/" & intTicketNumber)
            hrmResponse.EnsureSuccessStatusCode()
        End Using
    End Function

    Private Async Function SendAsync(hmMethod As HttpMethod, strPath As String) As Task(Of HttpResponseMessage)
        Using hcClient As New HttpClient()
            Dim hrmRequest As New HttpRequestMessage(hmMethod, New Uri(m_uriBase, strPath))
            hrmRequest.Headers.Add("X-Client-Name", m_strClientName)
            hrmRequest.Headers.Add("X-Access-Key", m_strAccessKey)
            Return Await hcClient.SendAsync(hrmRequest)
        End Using
    End Function

End Class
