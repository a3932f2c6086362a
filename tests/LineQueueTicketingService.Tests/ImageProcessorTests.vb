''' <summary>
''' Tests ImageProcessor on images that Filled sets to one grey value in every pixel. They check
''' that dithering leaves only 0 or 1 and keeps the share of 1s close to the grey level, that the
''' row width in bytes rounds up, and how rows are packed into printer bytes in both bit orders.
''' </summary>
Public Class ImageProcessorTests

    Private Shared Function Filled(intWidth As Integer, intHeight As Integer, sngGrey As Single) As ImageProcessor
        Dim ipImage As New ImageProcessor(intWidth, intHeight)
        For y As Integer = 0 To intHeight - 1
            For x As Integer = 0 To intWidth - 1
                ipImage.Pixels(x, y) = sngGrey
            Next
        Next
        Return ipImage
    End Function

    <Fact>
    Public Sub DitheringKeepsTheGreyLevel()
        Dim ipImage As ImageProcessor = Filled(64, 64, 0.25)
        ipImage.DitherPixels()
        Dim lstDots As List(Of Single) = ipImage.Pixels.Cast(Of Single)().ToList()
        Assert.All(lstDots, Sub(sngDot) Assert.True(sngDot = 0 OrElse sngDot = 1))
        ' There are 64 × 64 = 4096 dots, so a grey of 0.25 should give about 1024 of them at 1.
        Assert.InRange(lstDots.Where(Function(sngDot) sngDot = 1).Count() / lstDots.Count, 0.24, 0.26)
    End Sub

    <Fact>
    Public Sub WidthBytesRoundsUp()
        ' 8 pixels fill exactly 1 byte; 9 pixels need a second, partly used byte.
        Assert.Equal(1, New ImageProcessor(8, 1).WidthBytes)
        Assert.Equal(2, New ImageProcessor(9, 1).WidthBytes)
    End Sub

    <Fact>
    Public Sub PrinterBytesPackEachRowToWholeBytes()
        Dim ipImage As ImageProcessor = Filled(10, 2, 1)
        ipImage.Pixels(0, 0) = 0
        ipImage.Pixels(9, 0) = 0
        ipImage.Pixels(1, 1) = 0
        ' Width 10 gives 2 bytes per row, and a pixel of 0 sets a bit. With True, row 0 has pixel
        ' 0 at bit 7 (&H80) and pixel 9 as the second pixel of byte 2 (&H40). Row 1 has pixel 1
        ' giving &H40, then &H00. With False, each byte's bit order is reversed: &H01, &H02, &H02,
        ' &H00.
        Assert.Equal(New Byte() {&H80, &H40, &H40, &H0}, ipImage.ToPrinterBytes(True))
        Assert.Equal(New Byte() {&H1, &H2, &H2, &H0}, ipImage.ToPrinterBytes(False))
    End Sub

End Class
