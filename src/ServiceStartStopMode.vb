''' <summary>
''' Two choices, start or stop the service; StartService is zero.
''' </summary>
Public Enum ServiceStartStopMode
  StartService
  StopService
End Enum
