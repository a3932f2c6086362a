''' <summary>
''' Lists three serial port status pins: CTS, DSR and CD.
''' </summary>
Public Enum SerialButtonPin
  PinCTS
  PinDSR
  PinCD
End Enum
