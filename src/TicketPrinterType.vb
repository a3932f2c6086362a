''' <summary>
''' Selects the printer class; Disabled, the zero default, skips printing.
''' </summary>
Public Enum TicketPrinterType
  Disabled
  DirectSerial
  WindowsRaw
End Enum
