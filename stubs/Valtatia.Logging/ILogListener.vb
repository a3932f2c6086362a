' Stand-in for the maker's Valtatia.Logging library: what Log hands each entry to.
Public Interface ILogListener
    Sub Write(llLevel As LogLevel, strMessage As String, exException As Exception)
End Interface
