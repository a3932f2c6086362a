''' <summary>
''' Lists the program's run modes, with Unspecified as the zero default.
''' </summary>
Public Enum AppMode
  Unspecified
  Service
  Config
  Debug
  StartService
  StopService
End Enum
