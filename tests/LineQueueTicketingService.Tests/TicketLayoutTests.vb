Imports System.Drawing.Imaging

Public Class TicketLayoutTests

    ''' <summary>
    ''' Every test renders at a width of 300 pixels. The field "N" is set only when a number is
    ''' passed, so leaving out the number leaves the field unset.
    ''' </summary>
    Private Shared Function Render(strLayout As String, Optional objNumber As Object = Nothing) As Bitmap
        Dim tlLayout As TicketLayout = TicketLayout.LoadFromString(strLayout)
        If objNumber IsNot Nothing Then tlLayout("N") = objNumber
        Return tlLayout.Render(300)
    End Function

    ''' <summary>
    ''' The sizes are checked first, so the pixel loop never reads outside either bitmap. The loop
    ''' returns False at the first pixel that differs.
    ''' </summary>
    Private Shared Function SamePixels(bmpA As Bitmap, bmpB As Bitmap) As Boolean
        If bmpA.Size <> bmpB.Size Then Return False
        For y As Integer = 0 To bmpA.Height - 1
            For x As Integer = 0 To bmpA.Width - 1
                If bmpA.GetPixel(x, y) <> bmpB.GetPixel(x, y) Then Return False
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' A pixel counts as dark when its brightness is below one half. Borders and black images read
    ''' as dark, and the white background reads as light.
    ''' </summary>
    Private Shared Function IsDark(bmpImage As Bitmap, x As Integer, y As Integer) As Boolean
        Return bmpImage.GetPixel(x, y).GetBrightness() < 0.5
    End Function

    <Fact>
    Public Sub ValuesRenderAsTheirTextWithAndWithoutFormat()
        ' The "000" format pads 7 to "007", so the formatted value must draw exactly like the
        ' literal text. Without a format, the value draws as its plain text.
        Assert.True(SamePixels(Render("<t><text>007</text></t>"), Render("<t><text><value source=""N"" format=""000"" /></text></t>", 7)))
        Assert.True(SamePixels(Render("<t><text>7</text></t>"), Render("<t><text><value source=""N"" /></text></t>", 7)))
    End Sub

    <Fact>
    Public Sub MissingDataFieldAndUnknownElementAreNamed()
        ' No number is passed here, so the layout has no "N" field when it renders.
        Dim exMissing As ApplicationException = Assert.Throws(Of ApplicationException)(Function() Render("<t><text><value source=""N"" /></text></t>"))
        Assert.Equal("Data source element ""N"" not found.", exMissing.Message)
        Dim exUnknown As ApplicationException = Assert.Throws(Of ApplicationException)(Function() TicketLayout.LoadFromString("<t><table /></t>"))
        Assert.Equal("Layout element ""table"" not understood.", exUnknown.Message)
    End Sub

    <Fact>
    Public Sub DivMarginBorderAndPaddingMoveTheNextElementDown()
        Dim bmpText As Bitmap = Render("<t><text>A</text></t>")
        Dim bmpBoxed As Bitmap = Render("<t><div margin=""10"" border=""2"" padding=""5"" /><text>A</text></t>")
        ' Margin, border and padding each apply at the top and at the bottom: 2 * (10 + 2 + 5) =
        ' 34 pixels are added above and below the text.
        Assert.Equal(bmpText.Height + 2 * (10 + 2 + 5), bmpBoxed.Height)
        ' The 10-pixel margin puts the 2-pixel border at offsets 10 and 11. Offset 9 is still
        ' inside the blank margin.
        Assert.True(IsDark(bmpBoxed, 10, 10) AndAlso IsDark(bmpBoxed, 11, 11) AndAlso Not IsDark(bmpBoxed, 9, 9))
        ' Two values are top/bottom, then right/left.
        Assert.Equal(8, Render("<t><div margin=""4,8"" /></t>").Height)
    End Sub

    <Fact>
    Public Sub DebugViewTintsTheMargin()
        Dim tlLayout As TicketLayout = TicketLayout.LoadFromString("<t><div margin=""10""><text>A</text></div></t>")
        ' Pixel (5, 5) lies inside the 10-pixel margin, which stays plain white when the debug
        ' view is off.
        Assert.Equal(Color.White.ToArgb(), tlLayout.Render(300).GetPixel(5, 5).ToArgb())
        tlLayout.DebugView = True
        Dim cMargin As Color = tlLayout.Render(300).GetPixel(5, 5)
        ' In the debug view the margin is expected to take a reddish tint: red above green, with
        ' green equal to blue. The colour is printed if the check fails.
        Assert.True(cMargin.R > cMargin.G AndAlso cMargin.G = cMargin.B, cMargin.ToString())
    End Sub

    <Fact>
    Public Sub GridCellsTakeTheirWidthsAndShareTheRest()
        Dim bmpGrid As Bitmap = Render("<t><grid><row><cell border=""1"" width=""100px""><text /></cell><cell border=""1"" width=""20%""><text /></cell>" &
                                       "<cell border=""1""><text /></cell><cell border=""1""><text /></cell></row></grid></t>")
        ' A row through the middle of the grid crosses each cell border once. Each boundary is
        ' expected as a single dark column, so neighbouring cells share their border column.
        Dim y As Integer = bmpGrid.Height \ 2
        Dim lstLines As List(Of Integer) = Enumerable.Range(0, bmpGrid.Width).Where(Function(x) IsDark(bmpGrid, x, y)).ToList()
        ' 300 wide: 100, 20% = 60, and 70 each for the two without a width.
        Assert.Equal({0, 100, 160, 230, 299}, lstLines)
    End Sub

    <Fact>
    Public Sub ImagesComeFromRequestingImage()
        Dim tlLayout As TicketLayout = TicketLayout.LoadFromString("<t><img src=""logo.png"" width=""100px"" /></t>")
        ' Until a handler supplies the image, rendering throws an exception of exactly the base
        ' Exception type.
        Assert.Equal("Image ""logo.png"" not found.", Assert.Throws(Of Exception)(Function() tlLayout.Render(300)).Message)

        AddHandler tlLayout.RequestingImage, AddressOf BlackLogo
        Dim bmpTicket As Bitmap = tlLayout.Render(300)
        ' 10 x 5 scaled to the 100 pixel width keeps its aspect ratio.
        Assert.Equal(50, bmpTicket.Height)
        ' Column 50 lies inside the 100-pixel image, and column 150 lies past its right edge.
        Assert.True(IsDark(bmpTicket, 50, 25) AndAlso Not IsDark(bmpTicket, 150, 25))
    End Sub

    <Fact>
    Public Sub AlignedImagesStayInsideTheirMargins()
        ' 300 wide less 50 each side leaves 200: centred, the image spans 100 to 200; at the right, 150 to 250.
        Dim fnRender As Func(Of String, Bitmap) = Function(strAlign)
                                                      ' A margin of "0,50" gives no top or bottom margin
                                                      ' and 50 pixels on each side.
                                                      Dim tlLayout As TicketLayout = TicketLayout.LoadFromString($"<t><img src=""logo.png"" width=""100px"" align=""{strAlign}"" margin=""0,50"" /></t>")
                                                      AddHandler tlLayout.RequestingImage, AddressOf BlackLogo
                                                      Return tlLayout.Render(300)
                                                  End Function
        Dim bmpCentre As Bitmap = fnRender("center")
        ' Column 105 is inside the centred image (100 to 200), and column 205 is past its end.
        Assert.True(IsDark(bmpCentre, 105, 25) AndAlso Not IsDark(bmpCentre, 205, 25))
        Dim bmpRight As Bitmap = fnRender("right")
        Assert.True(IsDark(bmpRight, 155, 25) AndAlso Not IsDark(bmpRight, 255, 25))
    End Sub

    ''' <summary>
    ''' The handler builds a 10 x 5 black PNG. It sets the bytes only for "logo.png", so any other
    ''' image name is left without bytes.
    ''' </summary>
    Private Shared Sub BlackLogo(sender As Object, e As RequestingImageEventArgs)
        Using bmpLogo As New Bitmap(10, 5), msPng As New MemoryStream()
            Graphics.FromImage(bmpLogo).Clear(Color.Black)
            bmpLogo.Save(msPng, ImageFormat.Png)
            If e.ImageName = "logo.png" Then e.Bytes = msPng.ToArray()
        End Using
    End Sub

    <Fact>
    Public Sub ShippedLayoutRendersFromTheResourceAtTheGivenWidth()
        ' The shipped layout uses the fields TicketNumber and GenerateDate, so both are set before
        ' rendering.
        Dim tlTicket As TicketLayout = TicketLayout.LoadFromResource("TicketLayout.xml")
        tlTicket("TicketNumber") = 42
        tlTicket("GenerateDate") = Date.Now
        ' A fractional width of 576.5 is expected to give a bitmap 577 pixels wide.
        Dim bmpTicket As Bitmap = tlTicket.Render(576.5)
        Assert.Equal(577, bmpTicket.Width)
        Dim intOneLine As Integer = Render("<t><text>A</text></t>").Height
        ' Two stacked text lines must be at least twice one line's height, allowing one pixel
        ' less.
        Assert.True(Render("<t><text>A</text><text>B</text></t>").Height >= 2 * intOneLine - 1)
        ' The shipped ticket must be taller than four single lines of text.
        Assert.True(bmpTicket.Height > 4 * intOneLine)
    End Sub

End Class
