' Prints tickets through the Windows spooler by sending raw bytes to a named printer. The
' constructor opens the printer and starts a RAW document and page, so the handle stays inside one
' job for the object's life. PrintImage and CutPaper write the same raster and cut commands as the
' serial printer through WriteBytes. Dispose reaches OnFinalizing, whose Close ends the page and
' document and closes the handle.
Imports System.Runtime.InteropServices

Public Class TicketPrinterWindowsRaw
  Inherits TicketPrinter

  ''' <summary>
  ''' Zero means no open printer; Close checks this so it acts at most once.
  ''' </summary>
  Private m_ipHPrinter As IntPtr

  <StructLayout(LayoutKind.Sequential)>
  Private Structure DOC_INFO

    <MarshalAs(UnmanagedType.LPStr)>
    Public pDocName As String

    <MarshalAs(UnmanagedType.LPStr)>
    Public pOutputFile As String

    <MarshalAs(UnmanagedType.LPStr)>
    Public pDataType As String

  End Structure

  ''' <summary>
  ''' The ANSI entry points match the LPStr marshalling of the printer name and DOC_INFO strings.
  ''' </summary>
  <DllImport("winspool.drv", EntryPoint:="OpenPrinterA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
  Private Shared Function OpenPrinter(<MarshalAs(UnmanagedType.LPStr)> ByVal pPrinterName As String, ByRef phPrinter As IntPtr, ByVal pDefault As IntPtr) As Boolean
  End Function

  <DllImport("winspool.Drv", CharSet:=CharSet.Unicode, SetLastError:=True, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
  Private Shared Function ClosePrinter(ByVal hPrinter As IntPtr) As Boolean
  End Function

  <DllImport("winspool.Drv", EntryPoint:="StartDocPrinterA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
  Private Shared Function StartDocPrinter(ByVal hPrinter As IntPtr, ByVal level As Int32, <[In]> ByRef pDI As DOC_INFO) As Boolean
  End Function

  <DllImport("winspool.Drv", SetLastError:=True, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
  Private Shared Function EndDocPrinter(ByVal hPrinter As IntPtr) As Boolean
  End Function

  <DllImport("winspool.Drv", SetLastError:=True, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
  Private Shared Function StartPagePrinter(ByVal hPrinter As IntPtr) As Boolean
  End Function

  <DllImport("winspool.Drv", SetLastError:=True, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
  Private Shared Function EndPagePrinter(ByVal hPrinter As IntPtr) As Boolean
  End Function

  <DllImport("winspool.Drv", SetLastError:=True, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
  Private Shared Function WritePrinter(ByVal hPrinter As IntPtr, ByVal pBytes As IntPtr, ByVal dwCount As Int32, ByRef dwWritten As Int32) As Boolean
  End Function

  Public Sub New()

    ' RAW makes the spooler pass bytes to the printer unchanged, and a Nothing output file sends
    ' the job to the printer rather than to a file.
    Dim di As New DOC_INFO With {
      .pDocName = "Ticket",
      .pOutputFile = Nothing,
      .pDataType = "RAW"
    }

    ' Each failing step undoes the earlier ones in reverse before throwing, since a throwing
    ' constructor leaves no object to dispose.
    If Not OpenPrinter(Settings.TicketPrinterWindowsRawPrinterName, m_ipHPrinter, IntPtr.Zero) Then
      Marshal.ThrowExceptionForHR(Marshal.GetHRForLastWin32Error)
      Return
    End If

    If Not StartDocPrinter(m_ipHPrinter, 1, di) Then
      ' The error is read first because the cleanup calls below can overwrite the last Win32
      ' error.
      Dim intError As Integer = Marshal.GetHRForLastWin32Error

      ClosePrinter(m_ipHPrinter)
      Marshal.ThrowExceptionForHR(intError)
      Return
    End If

    If Not StartPagePrinter(m_ipHPrinter) Then
      Dim intError As Integer = Marshal.GetHRForLastWin32Error

      EndDocPrinter(m_ipHPrinter)
      ClosePrinter(m_ipHPrinter)
      Marshal.ThrowExceptionForHR(intError)
      Return
    End If

  End Sub

  Protected Overrides Sub PrintImage(bBitmap As Bitmap)
    Dim ipProcessor As ImageProcessor = ImageProcessor.FromBitmap(bBitmap)
    ipProcessor.DitherPixels()
    ' Header gives width in bytes then height in dots, each low byte first.
    WriteBytes({&H1DS, &H76S, &H30S, &H0S,
                ipProcessor.WidthBytes And &HFFS, ipProcessor.WidthBytes >> 8,
                ipProcessor.Height And &HFFS, ipProcessor.Height >> 8})

    WriteBytes(ipProcessor.ToPrinterBytes(True))
  End Sub

  Protected Overrides Sub CutPaper(intFeedDots As Integer)
    WriteBytes({&H1DS, &H56S, &H41S, intFeedDots})
  End Sub

  Private Sub Close()
    If m_ipHPrinter <> IntPtr.Zero Then
      ' The page the constructor started is ended before its document.
      EndPagePrinter(m_ipHPrinter)
      EndDocPrinter(m_ipHPrinter)
      ClosePrinter(m_ipHPrinter)
      m_ipHPrinter = IntPtr.Zero
    End If
  End Sub

  Private Sub WriteBytes(abytData As Byte())
    ' WritePrinter takes a pointer, so the array is copied to unmanaged memory, which is freed
    ' before any throw.
    Dim ipBuffer As IntPtr = Marshal.AllocCoTaskMem(abytData.Length)
    If ipBuffer = IntPtr.Zero Then
      Marshal.ThrowExceptionForHR(Marshal.GetHRForLastWin32Error())
    End If

    Marshal.Copy(abytData, 0, ipBuffer, abytData.Length)

    Dim intWritten As Integer
    Dim blnSucceeded As Boolean = WritePrinter(m_ipHPrinter, ipBuffer, abytData.Length, intWritten)
    Marshal.FreeCoTaskMem(ipBuffer)

    If Not blnSucceeded Then Marshal.ThrowExceptionForHR(Marshal.GetHRForLastWin32Error())
  End Sub

  ''' <summary>
  ''' Closes the spool job and handle on the first Dispose call, whether or not disposing is set.
  ''' </summary>
  Protected Overrides Sub OnFinalizing()
    Close()
  End Sub

End Class
