''' <summary>
''' Holds a greyscale image as a Width by Height grid of Singles and turns it into packed one-bit
''' rows. FromBitmap fills the grid with luminance clamped to 0 to 1. DitherPixels then rounds each
''' pixel in row order and spreads its rounding error to pixels not yet visited. ToPrinterBytes
''' packs the result with a set bit for each dark pixel, padding each row to WidthBytes bytes.
''' Callers use the three in that order.
''' </summary>
Public Class ImageProcessor

  Public Width As Integer
  Public Height As Integer
  Public Pixels(,) As Single

  Public Sub New(intWidth As Integer, intHeight As Integer)
    Me.Width = intWidth
    Me.Height = intHeight
    ' Indexed as Pixels(x, y), column first; dithering can push values outside 0 to 1.
    ReDim Pixels(intWidth - 1, intHeight - 1)
  End Sub

  Public Sub DitherPixels()
    Dim sngColor As Single
    Dim sngError As Single
    Dim x, y As Integer

    For y = 0 To Height - 1
      For x = 0 To Width - 1
        Dim sngOldColor As Single = Pixels(x, y)
        ' CByte rounds to a whole number before the compare, so 0.4 becomes 0 and stays black,
        ' leaving an error of 0.4 of which 0.175 goes to the right neighbour.
        sngColor = Threshold(CByte(sngOldColor), 0.5F)
        Pixels(x, y) = sngColor
        sngError = sngOldColor - sngColor
        ' The 7, 3, 5 and 1 sixteenths go only to pixels later in row order, and each bound check
        ' drops the share that would fall off the image.
        If x < Width - 1 Then
          Pixels(x + 1, y) = Pixels(x + 1, y) + sngError * 7.0! / 16.0!
        End If
        If x > 0 AndAlso y < Height - 1 Then
          Pixels(x - 1, y + 1) = Pixels(x - 1, y + 1) + sngError * 3.0! / 16.0!
        End If
        If y < Height - 1 Then
          Pixels(x, y + 1) = Pixels(x, y + 1) + sngError * 5.0! / 16.0!
        End If
        If x < Width - 1 AndAlso y < Height - 1 Then
          Pixels(x + 1, y + 1) = Pixels(x + 1, y + 1) + sngError * 1.0! / 16.0!
        End If
      Next
    Next
  End Sub

  Public ReadOnly Property WidthBytes As Integer
    Get
      ' Rounds up to whole bytes: Width 10 gives 2 bytes per row, Width 384 gives 48.
      Return Int((Width + 7.0!) / 8.0!)
    End Get
  End Property

  Public Function ToPrinterBytes(blnBitOrderMSBFirst As Boolean) As Byte()
    Dim abytOutput(WidthBytes * Height - 1) As Byte

    Dim x, y, intTargetIndex As Integer

    Dim intAndMaskFirst As Integer = If(blnBitOrderMSBFirst, 128, 1)
    Dim intAndMask As Integer = intAndMaskFirst

    For y = 0 To Height - 1
      For x = 0 To Width - 1
        Dim sngColor As Single = Threshold(CByte(Pixels(x, y)), 0.5)
        ' With MSB first, the leftmost pixel of each byte lands in bit 128.
        If sngColor < 0.5 Then abytOutput(intTargetIndex) = abytOutput(intTargetIndex) Or intAndMask

        If blnBitOrderMSBFirst Then
          intAndMask >>= 1
        Else
          intAndMask <<= 1
        End If

        ' Past the last bit of a byte: 0 when shifting right, 256 when shifting left.
        If intAndMask = 0 OrElse intAndMask = 256 Then
          intAndMask = intAndMaskFirst
          intTargetIndex += 1
        End If
      Next

      ' A row ending mid-byte moves on to a fresh byte; with Width 10 the mask stands at 32 here.
      If intAndMask <> intAndMaskFirst Then
        intAndMask = intAndMaskFirst
        intTargetIndex += 1
      End If
    Next

    Return abytOutput
  End Function

  Public Shared Function FromBitmap(bBitmap As Bitmap) As ImageProcessor
    Dim ipProcessor As New ImageProcessor(bBitmap.Width, bBitmap.Height)

    Dim bmData As Imaging.BitmapData = bBitmap.LockBits(New Rectangle(0, 0, bBitmap.Width, bBitmap.Height),
        Imaging.ImageLockMode.ReadOnly,
        Imaging.PixelFormat.Format24bppRgb)

    Dim abData(bmData.Height * bmData.Stride - 1) As Byte
    Runtime.InteropServices.Marshal.Copy(bmData.Scan0, abData, 0, abData.Length)
    bBitmap.UnlockBits(bmData)

    Dim x, y, i As Integer
    Dim sngR, sngG, sngB, sngGrey As Single

    For y = 0 To bBitmap.Height - 1
      ' Stride can exceed Width times 3, so each row restarts at y times Stride to skip padding;
      ' bytes come blue, green, red.
      i = y * bmData.Stride
      For x = 0 To bBitmap.Width - 1
        sngB = abData(i) / 255.0! : i += 1
        sngG = abData(i) / 255.0! : i += 1
        sngR = abData(i) / 255.0! : i += 1

        sngGrey = RGBToGreyscale(sngR, sngG, sngB)

        ipProcessor.Pixels(x, y) = Clamp(sngGrey, 0, 1)
      Next
    Next

    Return ipProcessor
  End Function

  Private Shared Function RGBToGreyscale(sngR As Single, sngG As Single, sngB As Single) As Single
    ' The weights sum to 1, so white maps to 1 and black to 0.
    Return 0.2126 * sngR + 0.7152 * sngG + 0.0722 * sngB
  End Function

  Private Shared Function Threshold(bytGrey As Byte, sngThreshold As Single) As Single
    If bytGrey < sngThreshold Then Return 0
    Return 1
  End Function

  Private Shared Function Clamp(sngValue As Single, sngMin As Single, sngMax As Single) As Single
    Return Math.Min(Math.Max(sngValue, sngMin), sngMax)
  End Function

End Class
