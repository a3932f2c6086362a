' Turns an XML ticket layout into a bitmap. The layout is parsed into a tree of element objects
' (div, text, br, img, grid with rows and cells), and Render walks that tree twice: once on a
' one-pixel bitmap to learn the height, and once on the real bitmap. Elements share a LayoutParams
' cursor whose AreaStartY drawn elements advance, so content stacks top to bottom, and nested
' boxes get their own LayoutParams derived from the parent by margin, border and padding. Text
' values are read at draw time from the dictionary filled through the default Data property, and
' images are obtained by raising RequestingImage, so callers set data and handle that event before
' calling Render. Sizes are pixels or percentages of the enclosing content width, and the base
' font size scales with the render width.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

''' <summary>
''' Instances come only from the shared Load functions, since the constructor is private; callers
''' then fill data and call Render.
''' </summary>
Public Class TicketLayout

  ''' <summary>
  ''' Top-level elements in document order; LoadLayout replaces them and Render draws them in this
  ''' order.
  ''' </summary>
  Private ReadOnly m_lstElements As New List(Of LayoutElement)
  ''' <summary>
  ''' Values looked up by LayoutTextValue entries through their source attribute; passed unchanged
  ''' to every Draw call.
  ''' </summary>
  Private ReadOnly m_dicSource As New Dictionary(Of String, Object)

  ''' <summary>
  ''' Raised whenever an image element draws, which is twice per image for each Render because of
  ''' the two passes; a handler must set Bytes or GetTemplateFile throws.
  ''' </summary>
  Public Event RequestingImage As EventHandler(Of RequestingImageEventArgs)

  ''' <summary>
  ''' Reading a key that was never set raises the dictionary's KeyNotFoundException; setting an
  ''' existing key overwrites its value.
  ''' </summary>
  Default Public Property [Data](ByVal strKey As String) As Object
    Get
      Return m_dicSource(strKey)
    End Get
    Set(ByVal objValue As Object)
      m_dicSource(strKey) = objValue
    End Set
  End Property

  ''' <summary>
  ''' When True, elements that finish through EndElement overlay their margin, padding and content
  ''' boxes; grids and rows finish without it.
  ''' </summary>
  Public Property DebugView As Boolean = False

  Private Sub New()

  End Sub

  ''' <summary>
  ''' Malformed XML surfaces as the XmlException from XDocument.Load, and an unknown element name as
  ''' the ApplicationException from LayoutElement.Load.
  ''' </summary>
  Public Shared Function LoadFromString(ByVal strLayout As String) As TicketLayout
    Dim xdDocument As XDocument
    ' IgnoreWhitespace drops whitespace-only text between tags, so indentation in the layout is
    ' not turned into text elements.
    Dim xrsSettings As New XmlReaderSettings() With {.IgnoreWhitespace = True}
    Dim tlResult As New TicketLayout()

    Using srsReader As New StringReader(strLayout)
      Using xrsReader As XmlReader = XmlReader.Create(srsReader, xrsSettings)
        xdDocument = XDocument.Load(xrsReader)
      End Using
    End Using

    tlResult.LoadLayout(xdDocument)
    Return tlResult
  End Function

  ''' <summary>
  ''' Returns Nothing instead of throwing when the path does not exist; the file is opened read-only
  ''' and shared for reading.
  ''' </summary>
  Public Shared Function LoadFromFile(ByVal strFilePath As String) As TicketLayout
    Dim xdDocument As XDocument
    Dim xrsSettings As New XmlReaderSettings() With {.IgnoreWhitespace = True}
    Dim tlResult As New TicketLayout()

    If Not File.Exists(strFilePath) Then
      Return Nothing
    End If

    Using fsReader As New FileStream(strFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
      Using xrsReader As XmlReader = XmlReader.Create(fsReader, xrsSettings)
        xdDocument = XDocument.Load(xrsReader)
      End Using
    End Using

    tlResult.LoadLayout(xdDocument)
    Return tlResult
  End Function

  ''' <summary>
  ''' The resource name is prefixed with TicketLayout's namespace and a dot, so "ticket.xml" is
  ''' looked up as that namespace followed by ".ticket.xml".
  ''' </summary>
  Public Shared Function LoadFromResource(ByVal strResourceName As String) As TicketLayout
    Dim xdDocument As XDocument
    Dim xrsSettings As New XmlReaderSettings() With {.IgnoreWhitespace = True}
    Dim tlResult As New TicketLayout()

    Using stmReader As Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(GetType(TicketLayout).Namespace & "." & strResourceName)
      ' GetManifestResourceStream gives Nothing for an unknown name, which becomes a Nothing
      ' result instead of an exception.
      If stmReader Is Nothing Then Return Nothing

      Using xrsReader As XmlReader = XmlReader.Create(stmReader, xrsSettings)
        xdDocument = XDocument.Load(xrsReader)
      End Using
    End Using

    tlResult.LoadLayout(xdDocument)
    Return tlResult
  End Function

  ''' <summary>
  ''' Produces a white 24-bit bitmap as wide as sngWidth rounded up and exactly as tall as the
  ''' content.
  ''' </summary>
  Public Function Render(ByVal sngWidth As Single) As Bitmap
    Dim lpParams As LayoutParams
    Dim sngFontSizeBase As Single
    Dim intHeight As Integer

    ' Font sizes scale with width from a base of 16 at 512 pixels: width 384 gives 384 / 512 * 16
    ' = 12, so a text size of 150% renders at 18.
    sngFontSizeBase = sngWidth / 512 * 16

    'Slightly messy way to calculate height of layout...
    '-First draw to a 1 pixel high Bitmap and get the starting Y value of the "next element"
    Using bmpTemp As New Bitmap(CInt(Math.Ceiling(sngWidth)), 1, Imaging.PixelFormat.Format24bppRgb)
      ' The first pass needs a real Graphics for MeasureString; drawing beyond the one-pixel
      ' bitmap is clipped, so only the cursor movement matters.
      Using gGraphics As Graphics = Graphics.FromImage(bmpTemp)
        ' A fresh LayoutParams per pass starts the cursor at Y 0; reusing the first one would
        ' start the second pass below all the content.
        lpParams = New LayoutParams(sngWidth, sngFontSizeBase, DebugView, Me)
        For Each leElement As LayoutElement In m_lstElements
          leElement.Draw(gGraphics, lpParams, m_dicSource)
        Next
        ' After the pass the root cursor sits just below the last element, which is the total
        ' height; with no elements it stays 0 and the Bitmap constructor rejects a zero height.
        intHeight = CInt(Math.Ceiling(lpParams.AreaStartY))
      End Using
    End Using

    'Draw again but with height that was determined above
    Dim bmpOutput As New Bitmap(CInt(Math.Ceiling(sngWidth)), intHeight, Imaging.PixelFormat.Format24bppRgb)
    Using gGraphics As Graphics = Graphics.FromImage(bmpOutput)
      ' A new 24-bit bitmap starts black and elements only draw their own ink, so the background
      ' is cleared to white first.
      gGraphics.Clear(Color.White)
      lpParams = New LayoutParams(sngWidth, sngFontSizeBase, DebugView, Me)
      For Each leElement As LayoutElement In m_lstElements
        leElement.Draw(gGraphics, lpParams, m_dicSource)
      Next
    End Using
    ' The caller owns the returned bitmap and disposes it.
    Return bmpOutput
  End Function

  ''' <summary>
  ''' Elements go through LayoutElement.Load, text that is not blank becomes an attribute-less
  ''' LayoutText, and comments or other node kinds are skipped; clearing first makes a reload
  ''' replace rather than append.
  ''' </summary>
  Private Sub LoadLayout(ByVal xdDocument As XDocument)
    m_lstElements.Clear()
    For Each xnNode As XNode In xdDocument.Root.Nodes
      If TypeOf xnNode Is XElement Then
        m_lstElements.Add(LayoutElement.Load(CType(xnNode, XElement)))
      ElseIf TypeOf xnNode Is XText AndAlso CType(xnNode, XText).Value.Trim(" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf).Length > 0 Then
        m_lstElements.Add(New LayoutText(CType(xnNode, XText).Value))
      End If
    Next
  End Sub

  ''' <summary>
  ''' Reached through LayoutParams.GetFile when an image draws; the handler's bytes are wrapped in a
  ''' new MemoryStream that the caller disposes.
  ''' </summary>
  Private Function GetTemplateFile(ByVal strFileName As String) As MemoryStream
    Dim ricEventArgs As New RequestingImageEventArgs(strFileName)
    RaiseEvent RequestingImage(Me, ricEventArgs)
    ' With no handler, or one that leaves Bytes unset, this exception ends the whole Render.
    If ricEventArgs.Bytes Is Nothing Then
      Throw New Exception("Image """ & strFileName & """ not found.")
    End If
    Return New MemoryStream(ricEventArgs.Bytes)
  End Function

  ''' <summary>
  ''' Accepts #RGB, #ARGB, #RRGGBB, #AARRGGBB or a color name; names go to Color.FromName, which
  ''' gives a zero-alpha color for names it does not know.
  ''' </summary>
  Private Shared Function ParseColor(ByVal strColor As String) As Color
    strColor = strColor.Trim
    If strColor.StartsWith("#") Then
      Dim intAlpha As Integer
      Dim intR As Integer
      Dim intG As Integer
      Dim intB As Integer
      ' Single hex digits are scaled from 0-15 to 0-255: #F80 gives 15/15*255 = 255, 8/15*255 =
      ' 136 and 0, so R 255, G 136, B 0 at full alpha.
      If strColor.Length = 4 Then
        intAlpha = 255
        intR = CInt(Integer.Parse(strColor.Substring(1, 1), Globalization.NumberStyles.HexNumber) / 15 * 255)
        intG = CInt(Integer.Parse(strColor.Substring(2, 1), Globalization.NumberStyles.HexNumber) / 15 * 255)
        intB = CInt(Integer.Parse(strColor.Substring(3, 1), Globalization.NumberStyles.HexNumber) / 15 * 255)
      ElseIf strColor.Length = 5 Then
        intAlpha = CInt(Integer.Parse(strColor.Substring(1, 1), Globalization.NumberStyles.HexNumber) / 15 * 255)
        intR = CInt(Integer.Parse(strColor.Substring(2, 1), Globalization.NumberStyles.HexNumber) / 15 * 255)
        intG = CInt(Integer.Parse(strColor.Substring(3, 1), Globalization.NumberStyles.HexNumber) / 15 * 255)
        intB = CInt(Integer.Parse(strColor.Substring(4, 1), Globalization.NumberStyles.HexNumber) / 15 * 255)
      ElseIf strColor.Length = 7 Then
        intAlpha = 255
        intR = Integer.Parse(strColor.Substring(1, 2), Globalization.NumberStyles.HexNumber)
        intG = Integer.Parse(strColor.Substring(3, 2), Globalization.NumberStyles.HexNumber)
        intB = Integer.Parse(strColor.Substring(5, 2), Globalization.NumberStyles.HexNumber)
      ElseIf strColor.Length = 9 Then
        intAlpha = Integer.Parse(strColor.Substring(1, 2), Globalization.NumberStyles.HexNumber)
        intR = Integer.Parse(strColor.Substring(3, 2), Globalization.NumberStyles.HexNumber)
        intG = Integer.Parse(strColor.Substring(5, 2), Globalization.NumberStyles.HexNumber)
        intB = Integer.Parse(strColor.Substring(7, 2), Globalization.NumberStyles.HexNumber)
      End If
      ' A # string of any other length leaves all four channels at 0, which is transparent black;
      ' non-hex digits throw FormatException from Integer.Parse.
      Return Color.FromArgb(intAlpha, intR, intG, intB)
    Else
      Return Color.FromName(strColor)
    End If
  End Function

  ''' <summary>
  ''' Expands one to four comma-separated sizes in top, right, bottom, left order: "5,10" gives top
  ''' and bottom 5 and right and left 10; "1,2,3" gives top 1, right and left 2, bottom 3. Five or
  ''' more parts return False with the outputs untouched.
  ''' </summary>
  Private Shared Function TryParseSizes(ByVal strValue As String, ByRef usTop As UnitSize, ByRef usRight As UnitSize, ByRef usBottom As UnitSize, ByRef usLeft As UnitSize) As Boolean
    Dim strValues() As String = strValue.Split(","c)
    If strValues.Length = 1 Then
      usTop = New UnitSize(strValues(0).Trim)
      usRight = New UnitSize(strValues(0).Trim)
      usBottom = New UnitSize(strValues(0).Trim)
      usLeft = New UnitSize(strValues(0).Trim)
      Return True
    ElseIf strValues.Length = 2 Then
      usTop = New UnitSize(strValues(0).Trim)
      usRight = New UnitSize(strValues(1).Trim)
      usBottom = New UnitSize(strValues(0).Trim)
      usLeft = New UnitSize(strValues(1).Trim)
      Return True
    ElseIf strValues.Length = 3 Then
      usTop = New UnitSize(strValues(0).Trim)
      usRight = New UnitSize(strValues(1).Trim)
      usBottom = New UnitSize(strValues(2).Trim)
      usLeft = New UnitSize(strValues(1).Trim)
      Return True
    ElseIf strValues.Length = 4 Then
      usTop = New UnitSize(strValues(0).Trim)
      usRight = New UnitSize(strValues(1).Trim)
      usBottom = New UnitSize(strValues(2).Trim)
      usLeft = New UnitSize(strValues(3).Trim)
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Unspecified marks a grid cell without a width; GetCellWidths shares out its width later.
  ''' </summary>
  Private Enum UnitSizeEnum
    Pixel
    Percentage
    Unspecified
  End Enum

  ''' <summary>
  ''' Carries the box an element draws into plus a running Y cursor; a child receives a new instance
  ''' and moves its AreaStartY, and the parent then reads how far it moved.
  ''' </summary>
  Private Class LayoutParams

    ''' <summary>
    ''' Root constructor: AreaStartX, AreaStartY and the outside values stay 0.
    ''' </summary>
    Sub New(ByVal sngWidth As Single, ByVal sngFontSizeBase As Single, ByVal blnShowAreas As Boolean, ByVal tlLayout As TicketLayout)
      AreaWidth = sngWidth
      FontSizeBase = sngFontSizeBase
      ShowAreas = blnShowAreas
      Layout = tlLayout
    End Sub

    ''' <summary>
    ''' OrigAreaStartY records the starting Y so the content height can later be computed as
    ''' AreaStartY minus it; font base, debug flag and layout are copied from the parent.
    ''' </summary>
    Public Sub New(ByVal sngAreaStartX As Single, ByVal sngAreaStartY As Single, ByVal sngAreaWidth As Single, ByVal sngOutsideAreaStartX As Single, ByVal sngOutsideAreaStartY As Single, ByVal sngOutsideAreaWidth As Single, ByVal lpTemplate As LayoutParams)
      AreaStartX = sngAreaStartX
      AreaStartY = sngAreaStartY
      AreaWidth = sngAreaWidth
      OutsideAreaStartX = sngOutsideAreaStartX
      OutsideAreaStartY = sngOutsideAreaStartY
      OutsideAreaWidth = sngOutsideAreaWidth
      OrigAreaStartY = sngAreaStartY
      FontSizeBase = lpTemplate.FontSizeBase
      ShowAreas = lpTemplate.ShowAreas
      Layout = lpTemplate.Layout
    End Sub

    ''' <summary>
    ''' Lets nested elements, which hold no TicketLayout reference of their own, reach the image
    ''' event.
    ''' </summary>
    Public Function GetFile(ByVal strFileName As String) As MemoryStream
      Return Layout.GetTemplateFile(strFileName)
    End Function

    Public Property AreaStartX As Single
    ''' <summary>
    ''' The mutable cursor: drawn elements add their height here, so siblings sharing one instance
    ''' stack downward.
    ''' </summary>
    Public Property AreaStartY As Single
    Public Property AreaWidth As Single
    ''' <summary>
    ''' The outside values keep the parent's box before margin, border and padding were removed;
    ''' LayoutImage aligns against OutsideAreaWidth.
    ''' </summary>
    Public Property OutsideAreaStartX As Single
    Public Property OutsideAreaStartY As Single
    Public Property OutsideAreaWidth As Single
    Public Property ParentAreaWidth As Single
    Public Property OrigAreaStartY As Single

    Public Property FontSizeBase As Single
    Public Property ShowAreas As Boolean

    Public Property Layout As TicketLayout
  End Class

  ''' <summary>
  ''' Holds the box model parsed from the common attributes, and the BeginElement and EndElement
  ''' pair that turns it into a nested LayoutParams and cursor movement.
  ''' </summary>
  Private MustInherit Class LayoutElement

    ''' <summary>
    ''' Tag names match case-insensitively; the subclass constructor reads its own attributes and
    ''' children first, then LoadAttribs applies the shared box attributes.
    ''' </summary>
    Public Shared Function Load(ByVal xeElement As XElement) As LayoutElement
      Dim leResult As LayoutElement
      Select Case xeElement.Name.LocalName.ToLower
        Case "div"
          leResult = New LayoutDiv(xeElement)
        Case "text"
          leResult = New LayoutText(xeElement)
        Case "br"
          leResult = New LayoutBreak()
        Case "img"
          leResult = New LayoutImage(xeElement)
        Case "grid"
          leResult = New LayoutGrid(xeElement)
        Case Else
          Throw New ApplicationException("Layout element """ & xeElement.Name.LocalName & """ not understood.")
      End Select
      leResult.LoadAttribs(xeElement)
      Return leResult
    End Function

    ''' <summary>
    ''' Attribute names not listed are ignored here, since subclass constructors read their own. A
    ''' margin or padding list of more than four parts keeps the defaults because the TryParseSizes
    ''' result is not checked, and a border such as "2px" throws FormatException.
    ''' </summary>
    Public Sub LoadAttribs(ByVal xeElement As XElement)
      For Each xaAttribute As XAttribute In xeElement.Attributes
        Select Case xaAttribute.Name.LocalName.ToLower
          Case "margin"
            TryParseSizes(xaAttribute.Value, m_usMarginTop, m_usMarginRight, m_usMarginBottom, m_usMarginLeft)
          Case "width"
            m_usWidth = New UnitSize(xaAttribute.Value)
          Case "border"
            m_intBorder = Integer.Parse(xaAttribute.Value)
          Case "padding"
            TryParseSizes(xaAttribute.Value, m_usPaddingTop, m_usPaddingRight, m_usPaddingBottom, m_usPaddingLeft)
          Case "bordercolor"
            m_cBorderColor = ParseColor(xaAttribute.Value)
          Case "textcolor"
            m_cTextColor = ParseColor(xaAttribute.Value)
        End Select
      Next
    End Sub

    ''' <summary>
    ''' Example: parent at X 0, width 400, with margin 10, border 1 and padding 5 gives content X 16
    ''' and width 400 - 32 = 368. Percentage margins and paddings are taken of the parent's
    ''' AreaWidth.
    ''' </summary>
    Protected Function BeginElement(ByVal lpParams As LayoutParams) As LayoutParams
      Dim sngAreaStartX As Single
      Dim sngAreaStartY As Single
      Dim sngAreaWidth As Single
      Dim sngOutsideAreaStartX As Single
      Dim sngOutsideAreaStartY As Single
      Dim sngOutsideAreaWidth As Single

      sngAreaStartX = lpParams.AreaStartX + (m_usMarginLeft.GetSize(lpParams) + m_intBorder + m_usPaddingLeft.GetSize(lpParams))
      sngAreaStartY = lpParams.AreaStartY + (m_usMarginTop.GetSize(lpParams) + m_intBorder + m_usPaddingTop.GetSize(lpParams))
      sngAreaWidth = lpParams.AreaWidth - (m_usMarginLeft.GetSize(lpParams) + m_intBorder + m_usPaddingLeft.GetSize(lpParams) + m_usPaddingRight.GetSize(lpParams) + m_intBorder + m_usMarginRight.GetSize(lpParams))
      sngOutsideAreaStartX = lpParams.AreaStartX
      sngOutsideAreaStartY = lpParams.AreaStartY
      sngOutsideAreaWidth = lpParams.AreaWidth

      ' The width attribute applies to what remains after the box edges; the default 100% leaves
      ' it unchanged. The left edge does not move, so narrower content sits at the left: 50% of
      ' 368 gives 184.
      sngAreaWidth = m_usWidth.GetSize(sngAreaWidth)

      Return New LayoutParams(sngAreaStartX, sngAreaStartY, sngAreaWidth, sngOutsideAreaStartX, sngOutsideAreaStartY, sngOutsideAreaWidth, lpParams)
    End Function

    ''' <summary>
    ''' Needs the same lpParams that was passed to BeginElement and the instance it returned, called
    ''' after the children have drawn into the latter.
    ''' </summary>
    Protected Sub EndElement(ByVal gGraphics As Graphics, ByVal lpParams As LayoutParams, ByVal lpNewParams As LayoutParams)
      Dim sngAreaHeight As Single
      ' Content height is how far the children moved the nested cursor: from 16 to 56 gives 40.
      sngAreaHeight = lpNewParams.AreaStartY - lpNewParams.OrigAreaStartY
      If lpParams.ShowAreas Then
        DrawElementAreas(gGraphics, lpParams, sngAreaHeight)
      End If
      ' The border is drawn after the children, over them, and spans the parent width minus
      ' margins even when a width attribute narrowed the content.
      If m_intBorder > 0 Then
        Dim sngBorderStartX As Single
        Dim sngBorderStartY As Single
        Dim sngBorderWidth As Single
        Dim sngBorderHeight As Single
        sngBorderStartX = lpParams.AreaStartX + m_usMarginLeft.GetSize(lpParams)
        sngBorderStartY = lpParams.AreaStartY + m_usMarginTop.GetSize(lpParams)
        sngBorderWidth = lpParams.AreaWidth - (m_usMarginLeft.GetSize(lpParams) + m_usMarginRight.GetSize(lpParams))
        sngBorderHeight = sngAreaHeight + (m_usPaddingTop.GetSize(lpParams) + m_intBorder * 2 + m_usPaddingBottom.GetSize(lpParams))
        Using pnPen As New Pen(m_cBorderColor)
          ' Each pass draws a one-pixel rectangle one step further in. The -1 is there because
          ' DrawRectangle covers width + 1 pixels, so a border of 2 on a box 100 wide covers 0-99,
          ' then 1-98.
          For i As Integer = 0 To m_intBorder - 1
            gGraphics.DrawRectangle(pnPen, New Rectangle(CInt(sngBorderStartX + i), CInt(sngBorderStartY + i), CInt(sngBorderWidth - i * 2 - 1), CInt(sngBorderHeight - i * 2 - 1)))
          Next
        End Using
      End If
      ' Advances the parent cursor by the full outer height, so the next sibling starts below this
      ' box's bottom margin.
      lpParams.AreaStartY += sngAreaHeight + m_usMarginTop.GetSize(lpParams) + m_intBorder + m_usPaddingTop.GetSize(lpParams) + m_usPaddingBottom.GetSize(lpParams) + m_intBorder + m_usMarginBottom.GetSize(lpParams)
    End Sub

    ''' <summary>
    ''' Same cursor advance as EndElement but with no border or debug overlay; grids and rows use it
    ''' because their borders are drawn per cell.
    ''' </summary>
    Protected Sub EndElementNoBorder(ByVal lpParams As LayoutParams, ByVal lpNewParams As LayoutParams)
      Dim sngAreaHeight As Single
      sngAreaHeight = lpNewParams.AreaStartY - lpNewParams.OrigAreaStartY
      lpParams.AreaStartY += sngAreaHeight + m_usMarginTop.GetSize(lpParams) + m_intBorder + m_usPaddingTop.GetSize(lpParams) + m_usPaddingBottom.GetSize(lpParams) + m_intBorder + m_usMarginBottom.GetSize(lpParams)
    End Sub

    ''' <summary>
    ''' Fills the margin box red, border plus padding green and content blue on a separate bitmap,
    ''' then blends it over the output.
    ''' </summary>
    Private Sub DrawElementAreas(ByVal gGraphics As Graphics, ByVal lpParams As LayoutParams, ByVal sngElementHeight As Single)
      Dim sngAreaStartX As Single
      Dim sngAreaStartY As Single
      Dim sngAreaWidth As Single
      Dim sngAreaHeight As Single
      Dim rMargin As Rectangle
      Dim rPadding As Rectangle
      Dim rContent As Rectangle

      'Margin rectangle
      sngAreaStartX = lpParams.AreaStartX
      sngAreaStartY = lpParams.AreaStartY
      sngAreaWidth = lpParams.AreaWidth
      ' The outer box height adds both vertical margins, borders and paddings to the content
      ' height.
      sngAreaHeight = sngElementHeight + (m_usMarginTop.GetSize(lpParams) + m_intBorder + m_usPaddingTop.GetSize(lpParams) + m_usPaddingBottom.GetSize(lpParams) + m_intBorder + m_usMarginBottom.GetSize(lpParams))
      rMargin = New Rectangle(CInt(sngAreaStartX), CInt(sngAreaStartY), CInt(sngAreaWidth), CInt(sngAreaHeight))

      'Padding rectangle
      sngAreaStartX = lpParams.AreaStartX + m_usMarginLeft.GetSize(lpParams)
      sngAreaStartY = lpParams.AreaStartY + m_usMarginTop.GetSize(lpParams)
      sngAreaWidth = lpParams.AreaWidth - (m_usMarginLeft.GetSize(lpParams) + m_usMarginRight.GetSize(lpParams))
      sngAreaHeight = sngElementHeight + (m_usPaddingTop.GetSize(lpParams) + m_intBorder * 2 + m_usPaddingBottom.GetSize(lpParams))
      rPadding = New Rectangle(CInt(sngAreaStartX), CInt(sngAreaStartY), CInt(sngAreaWidth), CInt(sngAreaHeight))

      'Content rectangle
      sngAreaStartX = lpParams.AreaStartX + m_usMarginLeft.GetSize(lpParams) + m_intBorder + m_usPaddingLeft.GetSize(lpParams)
      sngAreaStartY = lpParams.AreaStartY + m_usMarginTop.GetSize(lpParams) + m_intBorder + m_usPaddingTop.GetSize(lpParams)
      sngAreaWidth = lpParams.AreaWidth - (m_usMarginLeft.GetSize(lpParams) + m_intBorder + m_usPaddingLeft.GetSize(lpParams) + m_usPaddingRight.GetSize(lpParams) + m_intBorder + m_usMarginRight.GetSize(lpParams))
      sngAreaHeight = sngElementHeight
      rContent = New Rectangle(CInt(sngAreaStartX), CInt(sngAreaStartY), CInt(sngAreaWidth), CInt(sngAreaHeight))

      ' A box with a zero dimension, such as a br without margins, gets no overlay, since a Bitmap
      ' cannot be created with zero width or height.
      If rMargin.Width > 0 AndAlso rMargin.Height > 0 Then
        Using bmpSub As New Bitmap(rMargin.Width, rMargin.Height, Imaging.PixelFormat.Format24bppRgb)
          Using gSub As Graphics = Graphics.FromImage(bmpSub)
            Using brRed As New SolidBrush(Color.FromArgb(255, 0, 0))
              gSub.FillRectangle(brRed, New Rectangle(0, 0, rMargin.Width, rMargin.Height))
            End Using
            Using brGreen As New SolidBrush(Color.FromArgb(0, 255, 0))
              gSub.FillRectangle(brGreen, New Rectangle(rPadding.X - rMargin.X, rPadding.Y - rMargin.Y, rPadding.Width, rPadding.Height))
            End Using
            Using brBlue As New SolidBrush(Color.FromArgb(0, 0, 255))
              gSub.FillRectangle(brBlue, New Rectangle(rContent.X - rMargin.X, rContent.Y - rMargin.Y, rContent.Width, rContent.Height))
            End Using
          End Using
          ' A new ColorMatrix is the identity, so only the alpha scale set below changes the
          ' blended colors.
          Dim cmxAlphaMatrix As New Imaging.ColorMatrix
          Using iaAttribs As New Imaging.ImageAttributes
            cmxAlphaMatrix.Matrix33 = 0.2!       'Global alpha adjustment
            iaAttribs.SetColorMatrix(cmxAlphaMatrix, Imaging.ColorMatrixFlag.Default, Imaging.ColorAdjustType.Bitmap)
            gGraphics.DrawImage(bmpSub, rMargin, 0, 0, bmpSub.Width, bmpSub.Height, GraphicsUnit.Pixel, iaAttribs)
          End Using
          Using penPen As New Pen(Color.Yellow)
            gGraphics.DrawRectangle(penPen, rMargin)
          End Using
        End Using
      End If
    End Sub

    ''' <summary>
    ''' Draws at the current cursor of lpParams and advances lpParams.AreaStartY by the height used,
    ''' since callers stack the next element from there.
    ''' </summary>
    Public MustOverride Sub Draw(ByVal gGraphics As Graphics, ByVal lpParams As LayoutParams, ByVal dicSource As Dictionary(Of String, Object))

    Protected Sub New()

    End Sub

    Public ReadOnly Property MarginLeft As UnitSize
      Get
        Return m_usMarginLeft
      End Get
    End Property

    Public ReadOnly Property MarginTop As UnitSize
      Get
        Return m_usMarginTop
      End Get
    End Property

    Public ReadOnly Property MarginRight As UnitSize
      Get
        Return m_usMarginRight
      End Get
    End Property

    Public ReadOnly Property MarginBottom As UnitSize
      Get
        Return m_usMarginBottom
      End Get
    End Property

    Public ReadOnly Property Width As UnitSize
      Get
        Return m_usWidth
      End Get
    End Property

    Public ReadOnly Property Border As Integer
      Get
        Return m_intBorder
      End Get
    End Property

    Public ReadOnly Property PaddingLeft As UnitSize
      Get
        Return m_usPaddingLeft
      End Get
    End Property

    Public ReadOnly Property PaddingTop As UnitSize
      Get
        Return m_usPaddingTop
      End Get
    End Property

    Public ReadOnly Property PaddingRight As UnitSize
      Get
        Return m_usPaddingRight
      End Get
    End Property

    Public ReadOnly Property PaddingBottom As UnitSize
      Get
        Return m_usPaddingBottom
      End Get
    End Property

    Public ReadOnly Property BorderColor As Color
      Get
        Return m_cBorderColor
      End Get
    End Property

    Public ReadOnly Property TextColor As Color
      Get
        Return m_cTextColor
      End Get
    End Property

    ''' <summary>
    ''' Protected so that LayoutGridCell can replace the 100% default with Unspecified before
    ''' LoadAttribs runs.
    ''' </summary>
    Protected m_usWidth As UnitSize = UnitSize.HundredPercent

    ''' <summary>
    ''' Box defaults are zero, so an element without attributes adds no spacing.
    ''' </summary>
    Private m_usMarginLeft As UnitSize = UnitSize.ZeroPixels
    Private m_usMarginTop As UnitSize = UnitSize.ZeroPixels
    Private m_usMarginRight As UnitSize = UnitSize.ZeroPixels
    Private m_usMarginBottom As UnitSize = UnitSize.ZeroPixels

    ''' <summary>
    ''' Border thickness in whole pixels; BeginElement counts it on both sides and EndElement draws
    ''' it when above zero.
    ''' </summary>
    Private m_intBorder As Integer = 0
    Private m_cBorderColor As Color = Color.Black

    Private m_usPaddingLeft As UnitSize = UnitSize.ZeroPixels
    Private m_usPaddingTop As UnitSize = UnitSize.ZeroPixels
    Private m_usPaddingRight As UnitSize = UnitSize.ZeroPixels
    Private m_usPaddingBottom As UnitSize = UnitSize.ZeroPixels

    Private m_cTextColor As Color = Color.Black
  End Class

  ''' <summary>
  ''' Block container: draws its children stacked in its own box, then closes with EndElement so its
  ''' border and height wrap them.
  ''' </summary>
  Private Class LayoutDiv
    Inherits LayoutElement

    Private ReadOnly m_lstContent As New List(Of LayoutElement)

    Public ReadOnly Property Content As LayoutElement()
      Get
        Return m_lstContent.ToArray
      End Get
    End Property

    ''' <summary>
    ''' Text nodes are not checked for blankness here; a blank one becomes an empty LayoutText,
    ''' which still takes one line of height when drawn.
    ''' </summary>
    Public Sub New(ByVal xeEntry As XElement)
      For Each xnNode As XNode In xeEntry.Nodes
        If TypeOf xnNode Is XElement Then
          m_lstContent.Add(LayoutElement.Load(CType(xnNode, XElement)))
        ElseIf TypeOf xnNode Is XText Then
          m_lstContent.Add(New LayoutText(CType(xnNode, XText).Value))
        End If
      Next
    End Sub

    Public Overrides Sub Draw(ByVal gGraphics As Graphics, ByVal lpParams As LayoutParams, ByVal dicSource As Dictionary(Of String, Object))
      Dim lpNewParams As LayoutParams

      ' Children share lpNewParams, so each starts where the previous one ended.
      lpNewParams = BeginElement(lpParams)
      For Each leElement As LayoutElement In m_lstContent
        leElement.Draw(gGraphics, lpNewParams, dicSource)
      Next
      EndElement(gGraphics, lpParams, lpNewParams)
    End Sub

  End Class

  ''' <summary>
  ''' Draws one run of text, built from static pieces and data values and wrapped to the content
  ''' width, with its own font family, size, style and alignment.
  ''' </summary>
  Private Class LayoutText
    Inherits LayoutElement

    Private ReadOnly m_lstContent As New List(Of LayoutTextEntry)

    Public ReadOnly Property Family As FontFamily = FontFamily.GenericSansSerif
    ''' <summary>
    ''' Taken of LayoutParams.FontSizeBase through GetSize(Single): 150% of a base of 12 is 18,
    ''' while "10" or "10px" is 10 at any render width.
    ''' </summary>
    Public ReadOnly Property Size As UnitSize = UnitSize.HundredPercent
    Public ReadOnly Property Style As FontStyle = FontStyle.Regular
    Public ReadOnly Property Align As StringAlignment = StringAlignment.Near

    Public ReadOnly Property Content As LayoutTextEntry()
      Get
        Return m_lstContent.ToArray
      End Get
    End Property

    ''' <summary>
    ''' Used for bare text outside a text element; no attributes apply, so it gets the default font
    ''' and box.
    ''' </summary>
    Public Sub New(ByVal strText As String)
      m_lstContent.Add(New LayoutTextStatic(FormatText(strText).Trim()))
    End Sub

    ''' <summary>
    ''' Family and align values not listed keep their defaults; style names combine with Or, so
    ''' "bold, italic" sets both.
    ''' </summary>
    Public Sub New(ByVal xeEntry As XElement)
      For Each xaAttribute As XAttribute In xeEntry.Attributes
        Select Case xaAttribute.Name.LocalName.ToLower
          Case "family"
            Select Case xaAttribute.Value.ToLower
              Case "monospace"
                _Family = FontFamily.GenericMonospace
              Case "sansserif"
                _Family = FontFamily.GenericSansSerif
              Case "serif"
                _Family = FontFamily.GenericSerif
            End Select
          Case "size"
            _Size = New UnitSize(xaAttribute.Value)
          Case "style"
            For Each strStyle As String In xaAttribute.Value.Split(","c)
              Select Case strStyle.Trim.ToLower
                Case "bold"
                  _Style = _Style Or FontStyle.Bold
                Case "italic"
                  _Style = _Style Or FontStyle.Italic
                Case "underline"
                  _Style = _Style Or FontStyle.Underline
                Case "strikeout"
                  _Style = _Style Or FontStyle.Strikeout
              End Select
            Next
          Case "align"
            Select Case xaAttribute.Value.ToLower
              Case "left"
                _Align = StringAlignment.Near
              Case "center"
                _Align = StringAlignment.Center
              Case "right"
                _Align = StringAlignment.Far
            End Select
        End Select
      Next

      ' Node position decides trimming: leading space is cut from the first node and trailing
      ' space from the last, while middle nodes keep theirs, so "Total: " before a value keeps its
      ' space.
      Dim lstNodes As List(Of XNode) = xeEntry.Nodes.ToList
      For i As Integer = 0 To lstNodes.Count - 1
        Dim xnNode As XNode = lstNodes(i)
        If TypeOf xnNode Is XText Then
          Dim strText As String
          If i = 0 Then
            strText = FormatText(CType(xnNode, XText).Value).TrimStart()
          ElseIf i = lstNodes.Count - 1 Then
            strText = FormatText(CType(xnNode, XText).Value).TrimEnd()
          Else
            strText = FormatText(CType(xnNode, XText).Value)
          End If
          If strText.Length > 0 Then
            m_lstContent.Add(New LayoutTextStatic(strText))
          End If
        ElseIf TypeOf xnNode Is XElement Then
          ' Any child element, whatever its tag, becomes a data value read through its source and
          ' format attributes.
          m_lstContent.Add(New LayoutTextValue(CType(xnNode, XElement)))
        End If
      Next
    End Sub

    ''' <summary>
    ''' Line breaks become spaces and runs of spaces collapse: "a", CrLf and two spaces before "b"
    ''' give "a   b" and then "a b". Tabs stay as they are.
    ''' </summary>
    Private Function FormatText(ByVal strText As String) As String
      strText = strText.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
      ' One Replace pass only halves each run of spaces, so it repeats until no double space is
      ' left.
      Do While strText.Contains("  ")
        strText = strText.Replace("  ", " ")
      Loop
      Return strText
    End Function

    Public Overrides Sub Draw(ByVal gGraphics As Graphics, ByVal lpParams As LayoutParams, ByVal dicSource As Dictionary(Of String, Object))
      Dim sbText As New StringBuilder
      Dim strText As String

      Dim lpNewParams As LayoutParams = BeginElement(lpParams)

      For Each lteEntry As LayoutTextEntry In m_lstContent
        ' Data values are resolved now, at draw time, so changes to Data between renders show up;
        ' a missing key throws from GetText.
        sbText.Append(lteEntry.GetText(dicSource))
      Next
      strText = sbText.ToString()

      Dim szfSize As SizeF

      ' The size is taken of FontSizeBase, not of the area width.
      Using fntFont As New Font(Family, Size.GetSize(lpNewParams.FontSizeBase), Style)
        Using sfFormat As New StringFormat()
          Using brText As New SolidBrush(TextColor)
            sfFormat.Alignment = Align

            ' Set on the shared Graphics, so it also stays in effect for anything drawn on it
            ' later.
            gGraphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

            ' Empty text still reserves one line of height, measured with a placeholder character
            ' but not drawn, so an empty value does not collapse the layout.
            If String.IsNullOrEmpty(strText) Then
              szfSize = gGraphics.MeasureString("#", fntFont, CInt(lpNewParams.AreaWidth), sfFormat)
            Else
              ' Measuring with the content width as the wrap limit gives the wrapped height, which
              ' is also used as the height of the draw rectangle.
              szfSize = gGraphics.MeasureString(strText, fntFont, CInt(lpNewParams.AreaWidth), sfFormat)
              gGraphics.DrawString(strText, fntFont, brText, New RectangleF(lpNewParams.AreaStartX, lpNewParams.AreaStartY, lpNewParams.AreaWidth, szfSize.Height), sfFormat)
            End If
          End Using
        End Using
      End Using
      ' The measured height moves the nested cursor, which EndElement turns into this element's
      ' content height.
      lpNewParams.AreaStartY += szfSize.Height

      EndElement(gGraphics, lpParams, lpNewParams)
    End Sub
  End Class

  ''' <summary>
  ''' Only its own margin, border and padding produce height, so a br without attributes adds no
  ''' space.
  ''' </summary>
  Private Class LayoutBreak
    Inherits LayoutElement

    Sub New()
      MyBase.New()
    End Sub

    Public Overrides Sub Draw(ByVal gGraphics As Graphics, ByVal lpParams As LayoutParams, ByVal dicSource As Dictionary(Of String, Object))
      Dim lpNewParams As LayoutParams = BeginElement(lpParams)

      EndElement(gGraphics, lpParams, lpNewParams)
    End Sub

  End Class

  ''' <summary>
  ''' One piece of a text element's content, turned into a string at draw time.
  ''' </summary>
  Private MustInherit Class LayoutTextEntry

    Public MustOverride Function GetText(ByVal dicSource As Dictionary(Of String, Object)) As String

  End Class

  ''' <summary>
  ''' Fixed text from the layout; the data dictionary is not consulted.
  ''' </summary>
  Private Class LayoutTextStatic
    Inherits LayoutTextEntry

    Public ReadOnly Property Text As String = String.Empty
    Public Sub New(ByVal strText As String)
      _Text = strText
    End Sub

    Public Overrides Function GetText(ByVal dicSource As Dictionary(Of String, Object)) As String
      Return Text
    End Function
  End Class

  ''' <summary>
  ''' Text taken from the data dictionary by key, optionally formatted.
  ''' </summary>
  Private Class LayoutTextValue
    Inherits LayoutTextEntry

    Public ReadOnly Property Source As String
    Public ReadOnly Property Format As String

    Public Sub New(ByVal xeEntry As XElement)
      For Each xaAttribute As XAttribute In xeEntry.Attributes
        Select Case xaAttribute.Name.LocalName.ToLower
          Case "source"
            _Source = xaAttribute.Value
          Case "format"
            _Format = xaAttribute.Value
        End Select
      Next
    End Sub

    ''' <summary>
    ''' A missing key throws an ApplicationException naming the source, which ends the render.
    ''' </summary>
    Public Overrides Function GetText(ByVal dicSource As Dictionary(Of String, Object)) As String
      Dim strResult As String
      If Not dicSource.ContainsKey(Source) Then
        Throw New ApplicationException("Data source element """ & Source & """ not found.")
      End If
      Dim objTemp As Object = dicSource(Source)
      ' With a format, numeric and date values use ToString(format) under the current culture:
      ' Decimal 12.5 with "0.00" gives "12.50", or "12,50" under a culture with a decimal comma.
      If Format IsNot Nothing Then
        If TypeOf objTemp Is Decimal Then
          strResult = CType(objTemp, Decimal).ToString(Format)
        ElseIf TypeOf objTemp Is Int32 Then
          strResult = CType(objTemp, Int32).ToString(Format)
        ElseIf TypeOf objTemp Is Int64 Then
          strResult = CType(objTemp, Int64).ToString(Format)
        ElseIf TypeOf objTemp Is Single Then
          strResult = CType(objTemp, Single).ToString(Format)
        ElseIf TypeOf objTemp Is Double Then
          strResult = CType(objTemp, Double).ToString(Format)
        ElseIf TypeOf objTemp Is Date Then
          strResult = CType(objTemp, Date).ToString(Format)
        ElseIf TypeOf objTemp Is String Then
          ' Strings are returned as they are; the format has no effect on them.
          strResult = CType(objTemp, String)
        Else
          ' For other types the format is read as a number and used as a character index into the
          ' value's text: format "0" on Boolean True gives "T".
          strResult = CStr(dicSource(Source).ToString.Chars(CInt(Format)))
        End If
      Else
        strResult = dicSource(Source).ToString
      End If
      Return strResult
    End Function
  End Class

  ''' <summary>
  ''' Fetches bytes through the image event, scales the image to the content width keeping its
  ''' aspect ratio, and aligns it within the outer width.
  ''' </summary>
  Private Class LayoutImage
    Inherits LayoutElement

    Public ReadOnly Property Source As String
    Public ReadOnly Property Align As StringAlignment = StringAlignment.Near

    Public Sub New(ByVal xeEntry As XElement)
      For Each xaAttribute As XAttribute In xeEntry.Attributes
        Select Case xaAttribute.Name.LocalName.ToLower
          Case "src"
            _Source = xaAttribute.Value
          Case "align"
            Select Case xaAttribute.Value.ToLower
              Case "left"
                _Align = StringAlignment.Near
              Case "center"
                _Align = StringAlignment.Center
              Case "right"
                _Align = StringAlignment.Far
            End Select
        End Select
      Next
    End Sub

    Public Overrides Sub Draw(ByVal gGraphics As Graphics, ByVal lpParams As LayoutParams, ByVal dicSource As Dictionary(Of String, Object))
      Dim lpNewParams As LayoutParams = BeginElement(lpParams)

      Dim sngHeight As Single
      Dim sngRoom As Single
      Dim rContent As Rectangle

      ' The image is fetched and decoded on every draw, including both Render passes; the stream
      ' and bitmap live only for this draw.
      Using msFile As MemoryStream = lpParams.GetFile(Source)
        Using bmpImage As Bitmap = CType(Bitmap.FromStream(msFile), Bitmap)
          ' Aspect-preserving height: a 200 by 100 image in a content area 300 wide gets 100 / 200
          ' * 300 = 150.
          sngHeight = CSng(bmpImage.Height / bmpImage.Width * lpNewParams.AreaWidth)
          ' The room beside the image is the outside width less margin, border and padding on both
          ' sides, less the content width. For example, outside 400 with width 50% gives area 200
          ' and a centre offset of 100.
          sngRoom = lpNewParams.OutsideAreaWidth - (MarginLeft.GetSize(lpParams) + Border + PaddingLeft.GetSize(lpParams) + PaddingRight.GetSize(lpParams) + Border + MarginRight.GetSize(lpParams)) - lpNewParams.AreaWidth
          ' Alignment only moves X; in every case the drawn rectangle is exactly the content width
          ' wide.
          Select Case Align
            Case StringAlignment.Near
              rContent = New Rectangle(CInt(lpNewParams.AreaStartX), CInt(lpNewParams.AreaStartY), CInt(lpNewParams.AreaWidth), CInt(sngHeight))
            Case StringAlignment.Center
              rContent = New Rectangle(CInt(lpNewParams.AreaStartX + sngRoom / 2), CInt(lpNewParams.AreaStartY), CInt(lpNewParams.AreaWidth), CInt(sngHeight))
            Case StringAlignment.Far
              rContent = New Rectangle(CInt(lpNewParams.AreaStartX + sngRoom), CInt(lpNewParams.AreaStartY), CInt(lpNewParams.AreaWidth), CInt(sngHeight))
            Case Else
              rContent = New Rectangle(CInt(lpNewParams.AreaStartX), CInt(lpNewParams.AreaStartY), CInt(lpNewParams.AreaWidth), CInt(sngHeight))
          End Select
          gGraphics.DrawImage(bmpImage, rContent)
        End Using
      End Using

      lpNewParams.AreaStartY += sngHeight

      EndElement(gGraphics, lpParams, lpNewParams)
    End Sub
  End Class

  ''' <summary>
  ''' Only row children are read, and rows are drawn one below another in the grid's box; the grid
  ''' draws no border of its own, so its border value only adds spacing.
  ''' </summary>
  Private Class LayoutGrid
    Inherits LayoutElement

    Private ReadOnly m_lstRows As New List(Of LayoutGridRow)

    Public ReadOnly Property Rows As LayoutGridRow()
      Get
        Return m_lstRows.ToArray
      End Get
    End Property

    Sub New(ByVal xeEntry As XElement)
      For Each xeChildEntry As XElement In xeEntry.Elements
        Select Case xeChildEntry.Name.LocalName.ToLower
          Case "row"
            Dim lgrRow As New LayoutGridRow(xeChildEntry, Me)
            ' Rows and cells are built directly rather than through LayoutElement.Load, so their
            ' box attributes are applied here explicitly.
            lgrRow.LoadAttribs(xeChildEntry)
            m_lstRows.Add(lgrRow)
        End Select
      Next
    End Sub

    Public Overrides Sub Draw(ByVal gGraphics As Graphics, ByVal lpParams As LayoutParams, ByVal dicSource As Dictionary(Of String, Object))
      Dim lpNewParams As LayoutParams

      lpNewParams = BeginElement(lpParams)
      For Each lgrRow As LayoutGridRow In m_lstRows
        lgrRow.Draw(gGraphics, lpNewParams, dicSource)
      Next
      EndElementNoBorder(lpParams, lpNewParams)
    End Sub

  End Class

  ''' <summary>
  ''' Lays its cells side by side, sizes them with GetCellWidths, makes the row as tall as its
  ''' tallest cell and then draws the cell borders.
  ''' </summary>
  Private Class LayoutGridRow
    Inherits LayoutElement

    Private ReadOnly m_lstCells As New List(Of LayoutGridCell)

    Public ReadOnly Property Cells As LayoutGridCell()
      Get
        Return m_lstCells.ToArray
      End Get
    End Property

    Public ReadOnly Property Parent As LayoutGrid

    Public Sub New(ByVal xeEntry As XElement, ByVal lgParent As LayoutGrid)
      _Parent = lgParent
      For Each xeChildEntry As XElement In xeEntry.Elements
        Select Case xeChildEntry.Name.LocalName.ToLower
          Case "cell"
            Dim lgcCell As New LayoutGridCell(xeChildEntry, Me)
            lgcCell.LoadAttribs(xeChildEntry)
            m_lstCells.Add(lgcCell)
        End Select
      Next
    End Sub

    Public Overrides Sub Draw(ByVal gGraphics As Graphics, ByVal lpParams As LayoutParams, ByVal dicSource As Dictionary(Of String, Object))
      Dim lstCellX As New List(Of Single)
      Dim lstCellWidth As List(Of Single)
      Dim lpNewParams As LayoutParams
      Dim lpCellParams As LayoutParams
      Dim sngCellWidth As Single
      Dim intCurrentX As Integer
      Dim sngBottomY As Single

      lpNewParams = BeginElement(lpParams)

      lstCellWidth = GetCellWidths(lpNewParams)

      ' X is kept whole and rounded after each cell so cells meet on exact pixels: two cells 100.4
      ' wide from 0 start at 0 and 100, and the next X is 200.
      intCurrentX = CInt(lpNewParams.AreaStartX)
      sngBottomY = lpNewParams.AreaStartY
      For i As Integer = 0 To m_lstCells.Count - 1
        Dim lgcCell As LayoutGridCell = m_lstCells(i)
        sngCellWidth = lstCellWidth(i)
        lstCellX.Add(intCurrentX)
        ' Each cell gets its own cursor starting at the row top, so cells are drawn independently
        ' at the same height.
        lpCellParams = New LayoutParams(intCurrentX, lpNewParams.AreaStartY, sngCellWidth, intCurrentX, lpNewParams.AreaStartY, sngCellWidth, lpNewParams)
        lgcCell.Draw(gGraphics, lpCellParams, dicSource)
        intCurrentX = CInt(intCurrentX + sngCellWidth)
        ' The lowest cell cursor becomes the row's bottom.
        If lpCellParams.AreaStartY > sngBottomY Then
          sngBottomY = lpCellParams.AreaStartY
        End If
      Next
      ' Borders come after all cells so later cell content cannot cover them; the height passed is
      ' the tallest cell's content height.
      DrawBorders(gGraphics, lpNewParams, lstCellX, lstCellWidth, sngBottomY - lpNewParams.OrigAreaStartY)
      ' Moving the row cursor to the bottom lets EndElementNoBorder add the row's own spacing
      ' below it.
      lpNewParams.AreaStartY = sngBottomY

      EndElementNoBorder(lpParams, lpNewParams)
    End Sub

    ''' <summary>
    ''' Pixel widths are taken as given, percentages are of the row content width, and what is left
    ''' is split evenly among cells without a width: 400 wide with 100px, 25% and two unspecified
    ''' cells leaves 400 - 100 - 100 = 200, so 100 each.
    ''' </summary>
    Private Function GetCellWidths(ByVal lpNewParams As LayoutParams) As List(Of Single)
      Dim lstResult As New List(Of Single)

      Dim sngTotalWidth As Single
      Dim intUnspecifiedCount As Integer

      sngTotalWidth = lpNewParams.AreaWidth

      For Each lgcCell As LayoutGridCell In m_lstCells
        Select Case lgcCell.Width.Unit
          Case UnitSizeEnum.Pixel
            sngTotalWidth -= lgcCell.Width.Value
          Case UnitSizeEnum.Percentage
            sngTotalWidth -= lgcCell.Width.GetSize(lpNewParams)
          Case Else
            intUnspecifiedCount += 1
        End Select
      Next

      For Each lgcCell As LayoutGridCell In m_lstCells
        Select Case lgcCell.Width.Unit
          Case UnitSizeEnum.Pixel
            lstResult.Add(lgcCell.Width.Value)
          Case UnitSizeEnum.Percentage
            lstResult.Add(lgcCell.Width.GetSize(lpNewParams))
          Case Else
            ' Only reached when at least one unspecified cell exists, so the count is not zero
            ' here; the share is negative when fixed widths exceed the row.
            lstResult.Add(sngTotalWidth / intUnspecifiedCount)
        End Select
      Next
      Return lstResult
    End Function

    ''' <summary>
    ''' A cell's border starts at the cell X plus its left margin and the row top plus its top
    ''' margin; the cell supplies the thickness, while the row supplies the color and the padding
    ''' and border added to the height.
    ''' </summary>
    Private Sub DrawBorders(ByVal gGraphics As Graphics, ByVal lpParams As LayoutParams, ByVal lstCellX As List(Of Single), ByVal lstCellWidth As List(Of Single), ByVal sngElementHeight As Single)
      Dim sngBorderX As Single
      Dim sngBorderY As Single
      Dim sngBorderWidth As Single
      Dim sngBorderHeight As Single

      For i As Integer = 0 To m_lstCells.Count - 1
        Dim lgcCell As LayoutGridCell = m_lstCells(i)
        sngBorderX = lstCellX(i) + lgcCell.MarginLeft.GetSize(lpParams)
        sngBorderY = lpParams.AreaStartY + lgcCell.MarginTop.GetSize(lpParams)
        sngBorderHeight = sngElementHeight + (PaddingTop.GetSize(lpParams) + Border * 2 + PaddingBottom.GetSize(lpParams))
        ' Every cell but the last is one pixel wider, so its right edge lands where the next cell
        ' starts and adjacent borders share one line: a cell 200 wide at X 0 draws its right edge
        ' at X 200.
        sngBorderWidth = lstCellWidth(i) - (lgcCell.MarginLeft.GetSize(lpParams) + lgcCell.MarginRight.GetSize(lpParams)) + If(i < m_lstCells.Count - 1, 1, 0)
        DrawBorder(gGraphics, New Rectangle(CInt(sngBorderX), CInt(sngBorderY), CInt(sngBorderWidth), CInt(sngBorderHeight)), lgcCell.Border)
      Next

    End Sub

    Private Sub DrawBorder(ByVal gGraphics As Graphics, ByVal rRect As Rectangle, ByVal intWidth As Integer)
      Using pnPen As New Pen(BorderColor)
        For i As Integer = 0 To intWidth - 1
          ' The -1 follows from DrawRectangle covering width + 1 pixels; each step insets one
          ' pixel to build up intWidth of thickness.
          gGraphics.DrawRectangle(pnPen, New Rectangle(rRect.X + i, rRect.Y + i, rRect.Width - i * 2 - 1, rRect.Height - i * 2 - 1))
        Next
      End Using

    End Sub

  End Class

  ''' <summary>
  ''' Draws its children straight into the column box the row gives it; the cell's own margin and
  ''' padding are not applied to the content, and its margins only offset its border in DrawBorders.
  ''' </summary>
  Private Class LayoutGridCell
    Inherits LayoutElement

    Private ReadOnly m_lstContent As New List(Of LayoutElement)

    Public ReadOnly Property Parent As LayoutGridRow

    Public ReadOnly Property Content As LayoutElement()
      Get
        Return m_lstContent.ToArray
      End Get
    End Property

    Sub New(ByVal xeEntry As XElement, ByVal lgrParent As LayoutGridRow)
      _Parent = lgrParent
      ' Starts as Unspecified instead of 100% so that, unless a width attribute follows in
      ' LoadAttribs, GetCellWidths shares free row width with this cell.
      m_usWidth = UnitSize.Unspecified
      For Each xnNode As XNode In xeEntry.Nodes
        If TypeOf xnNode Is XElement Then
          m_lstContent.Add(LayoutElement.Load(CType(xnNode, XElement)))
        ElseIf TypeOf xnNode Is XText Then
          m_lstContent.Add(New LayoutText(CType(xnNode, XText).Value))
        End If
      Next
    End Sub

    ''' <summary>
    ''' The cell's height comes only from its children moving lpParams.AreaStartY; an empty cell
    ''' adds no height.
    ''' </summary>
    Public Overrides Sub Draw(ByVal gGraphics As Graphics, ByVal lpParams As LayoutParams, ByVal dicSource As Dictionary(Of String, Object))
      For Each leElement As LayoutElement In m_lstContent
        leElement.Draw(gGraphics, lpParams, dicSource)
      Next
    End Sub

  End Class

  ''' <summary>
  ''' A length that is either absolute pixels or a percentage of an available width, parsed from
  ''' attribute text.
  ''' </summary>
  Private Class UnitSize

    ''' <summary>
    ''' Default instances shared by all elements; their values cannot change after construction.
    ''' </summary>
    Public Shared ReadOnly Property HundredPercent As New UnitSize(100, UnitSizeEnum.Percentage)
    Public Shared ReadOnly Property ZeroPixels As New UnitSize(0, UnitSizeEnum.Pixel)
    Public Shared ReadOnly Property Unspecified As New UnitSize(0, UnitSizeEnum.Unspecified)

    Public ReadOnly Property Value As Single = 100
    Public ReadOnly Property Unit As UnitSizeEnum = UnitSizeEnum.Percentage

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Parses "50%" as 50 percent and "12px" or a bare "12" as 12 pixels; text that is not a number
    ''' throws FormatException from Single.Parse, which uses the current culture.
    ''' </summary>
    Public Sub New(ByVal strValue As String)
      If strValue.Trim.EndsWith("%") Then
        _Value = Single.Parse(strValue.Substring(0, strValue.Length - 1))
        _Unit = UnitSizeEnum.Percentage
      ElseIf strValue.Trim.EndsWith("px") Then
        _Value = Single.Parse(strValue.Substring(0, strValue.Length - 2))
        _Unit = UnitSizeEnum.Pixel
      Else
        _Value = Single.Parse(strValue)
        _Unit = UnitSizeEnum.Pixel
      End If
    End Sub

    Private Sub New(ByVal sngValue As Single, ByVal useUnit As UnitSizeEnum)
      _Value = sngValue
      _Unit = useUnit
    End Sub

    ''' <summary>
    ''' Resolves against the content width of lpParams: 10% of 400 is 40, and Unspecified gives the
    ''' whole width.
    ''' </summary>
    Public Function GetSize(ByVal lpParams As LayoutParams) As Single
      Select Case Unit
        Case UnitSizeEnum.Percentage
          Return lpParams.AreaWidth * (Value / 100)
        Case UnitSizeEnum.Pixel
          Return Value
        Case UnitSizeEnum.Unspecified
          Return lpParams.AreaWidth
        Case Else
          Return Value
      End Select
    End Function

    ''' <summary>
    ''' Same rules against a plain number; used for the width attribute against the remaining
    ''' content width, and for font size against the base size.
    ''' </summary>
    Public Function GetSize(ByVal sngAvailable As Single) As Single
      Select Case Unit
        Case UnitSizeEnum.Percentage
          Return sngAvailable * (Value / 100)
        Case UnitSizeEnum.Pixel
          Return Value
        Case UnitSizeEnum.Unspecified
          Return sngAvailable
        Case Else
          Return Value
      End Select
    End Function

  End Class
End Class
