''' <summary>
''' Base for ticket printers. PrintTicket renders the layout at the configured width and, unless
''' printing is disabled, creates the configured printer, prints, cuts and disposes it. Subclasses
''' supply PrintImage and CutPaper. They release resources in OnDisposing and OnFinalizing, which
''' both run on the first Dispose call; m_blnDisposed makes later calls do nothing.
''' </summary>
Public MustInherit Class TicketPrinter
  Implements IDisposable

  Private m_blnDisposed As Boolean

  Protected Sub New()

  End Sub

  Public Shared Sub PrintTicket(tlTicket As TicketLayout)
    ' The bitmap is rendered even when the printer type is Disabled.
    Using bBitmap As Bitmap = tlTicket.Render(Settings.TicketPrinterWidth)
      If Settings.TicketPrinterType <> TicketPrinterType.Disabled Then
        Using tpPrinter As TicketPrinter = LoadTicketPrinter()
          tpPrinter.PrintImage(bBitmap)
          tpPrinter.CutPaper(Settings.TicketPrinterCutFeedDots)
        End Using
      End If
    End Using
  End Sub

  Private Shared Function LoadTicketPrinter() As TicketPrinter
    Select Case Settings.TicketPrinterType
      Case TicketPrinterType.DirectSerial
        Return New TicketPrinterDirectSerial()
      Case TicketPrinterType.WindowsRaw
        Return New TicketPrinterWindowsRaw()
      Case Else
        ' Disabled also lands here, but PrintTicket filters it out before calling.
        Throw New ApplicationException(String.Format("Invalid value for settting TicketPrinterType: {0}", Settings.TicketPrinterType))
    End Select
  End Function

  Protected MustOverride Sub PrintImage(bBitmap As Bitmap)
  Protected MustOverride Sub CutPaper(intFeedDots As Integer)

  Protected Overridable Sub OnDisposing()

  End Sub

  Protected Overridable Sub OnFinalizing()

  End Sub

  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not m_blnDisposed Then
      If disposing Then
        OnDisposing()
      End If
      ' Runs whether or not disposing is set, so handle cleanup placed here happens on both paths.
      OnFinalizing()
      m_blnDisposed = True
    End If
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(disposing:=True)
    GC.SuppressFinalize(Me)
  End Sub
End Class
