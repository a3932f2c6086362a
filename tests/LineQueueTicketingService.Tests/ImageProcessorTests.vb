Public Class ImageProcessorTests

    <Fact>
    Public Sub DitheringKeepsTheGreyLevel()
        Dim ipImage As New ImageProcessor(64, 64)
        For y As Integer = 0 To 63
            For x As Integer = 0 To 63
                ipImage.Pixels(x, y) = 0.25
            Next
        Next
        ipImage.DitherPixels()
        Dim lstDots As List(Of Single) = ipImage.Pixels.Cast(Of Single)().ToList()
        Assert.All(lstDots, Sub(sngDot) Assert.True(sngDot = 0 OrElse sngDot = 1))
        Assert.InRange(lstDots.Where(Function(sngDot) sngDot = 1).Count() / lstDots.Count, 0.24, 0.26)
    End Sub

    <Fact>
    Public Sub WidthBytesRoundsUp()
        Assert.Equal(1, New ImageProcessor(8, 1).WidthBytes)
        Assert.Equal(2, New ImageProcessor(9, 1).WidthBytes)
    End Sub

    <Fact>
    Public Sub PrinterBytesPackEachRowToWholeBytes()
        Dim ipImage As New ImageProcessor(10, 2)
        For y As Integer = 0 To 1
            For x As Integer = 0 To 9
                ipImage.Pixels(x, y) = 1
            Next
        Next
        ipImage.Pixels(0, 0) = 0
        ipImage.Pixels(9, 0) = 0
        ipImage.Pixels(1, 1) = 0
        Assert.Equal(New Byte() {&H80, &H40, &H40, &H0}, ipImage.ToPrinterBytes(True))
        Assert.Equal(New Byte() {&H1, &H2, &H2, &H0}, ipImage.ToPrinterBytes(False))
    End Sub

End Class
