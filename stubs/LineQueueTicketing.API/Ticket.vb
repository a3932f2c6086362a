' Stand-in for the maker's client library: a ticket as the web service hands it out.
Public Class Ticket
    Public Property TicketNumber As Integer
    Public Property CreatedUTC As Date

    Public Overrides Function ToString() As String
        Return TicketNumber.ToString()
    End Function
End Class
