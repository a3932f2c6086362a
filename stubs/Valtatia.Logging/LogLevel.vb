' Stand-in for the maker's Valtatia.Logging library: the levels, lowest first.
Public Enum LogLevel
    Debug
    Info
    Warning
    [Error]
    Fatal
End Enum
