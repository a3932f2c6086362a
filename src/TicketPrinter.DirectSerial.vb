' Sends ticket images to a printer over a serial port configured from settings. The constructor
' opens the port and sends a reset. PrintImage converts and dithers the bitmap, then writes an
' 8-byte raster header followed by the packed rows. CutPaper sends a feed-and-cut command, and
' OnDisposing closes the port.
Imports System.IO.Ports

Public Class TicketPrinterDirectSerial
  Inherits TicketPrinter

  Private m_spPort As SerialPort

  Public Sub New()
    ' The port stays open for the life of this object and is closed in OnDisposing, or here when
    ' the reset fails, as no caller gets the object to dispose then.
    m_spPort = New SerialPort(Settings.TicketPrinterDirectSerialPort,
                              Settings.TicketPrinterDirectSerialBaud,
                              Settings.TicketPrinterDirectSerialParity,
                              Settings.TicketPrinterDirectSerialDataBits,
                              Settings.TicketPrinterDirectSerialStopBits) With {
                                  .RtsEnable = Settings.TicketPrinterDirectSerialHandshakeRtsCts,
                                  .DtrEnable = Settings.TicketPrinterDirectSerialHandshakeDsrDtr,
                                  .Handshake = Handshake.None}

    ' The RTS/CTS setting drives both RtsEnable and Handshake; XOnXOff is ORed in so both can be
    ' on together.
    If Settings.TicketPrinterDirectSerialHandshakeRtsCts Then m_spPort.Handshake = Handshake.RequestToSend
    If Settings.TicketPrinterDirectSerialHandshakeXOnXOff Then m_spPort.Handshake = m_spPort.Handshake Or Handshake.XOnXOff

    m_spPort.Open()
    Try
      InitPrinter()
    Catch
      m_spPort.Dispose()
      Throw
    End Try
  End Sub

  Protected Overrides Sub PrintImage(bBitmap As Bitmap)
    Dim abytCommand As Byte()

    Dim ipProcessor As ImageProcessor = ImageProcessor.FromBitmap(bBitmap)
    ipProcessor.DitherPixels()
    ' Width in bytes and height in dots go low byte first: 48 bytes by 300 rows gives 48, 0, 44,
    ' 1.
    abytCommand = {&H1DS, &H76S, &H30S, &H0S,
                   ipProcessor.WidthBytes And &HFFS, ipProcessor.WidthBytes >> 8,
                   ipProcessor.Height And &HFFS, ipProcessor.Height >> 8}
    m_spPort.Write(abytCommand, 0, abytCommand.Length)

    abytCommand = ipProcessor.ToPrinterBytes(True)
    m_spPort.Write(abytCommand, 0, abytCommand.Length)
  End Sub

  Protected Overrides Sub CutPaper(intFeedDots As Integer)
    ' intFeedDots is sent as a single byte, so it has to fit in 0 to 255.
    Dim abytCommand As Byte() = {&H1DS, &H56S, &H41S, intFeedDots}
    m_spPort.Write(abytCommand, 0, abytCommand.Length)
  End Sub

  Private Sub InitPrinter()
    Dim abytCommand As Byte() = {27, 64}
    m_spPort.Write(abytCommand, 0, abytCommand.Length)
  End Sub

  Protected Overrides Sub OnDisposing()
    If m_spPort IsNot Nothing Then
      If m_spPort.IsOpen Then m_spPort.Close()
      m_spPort.Dispose()
      m_spPort = Nothing
    End If
  End Sub

End Class
