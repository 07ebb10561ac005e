' Provides shared helpers for rectangle union, zoom-and-offset mapping between client and image
' coordinates, and turning points into small square rectangles. It also reads and writes SVG text
' elements and converts colors to and from "#RRGGBB" strings. The client-to-image and
' image-to-client methods invert each other, apart from the rounding on the image-to-client side.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Xml

Public Class Util
    ''' <summary>
    ''' Rectangle.IsEmpty is true only when location and size are all zero, and Union with such a
    ''' rectangle would stretch the result to the origin, so an empty rectangle is treated as
    ''' "nothing yet".
    ''' </summary>
    Public Shared Sub RectangleUnion(ByRef rectDst As Rectangle, ByVal rectSrc As Rectangle)
        If rectDst.IsEmpty Then
            rectDst = rectSrc
        ElseIf Not rectSrc.IsEmpty Then
            rectDst = Rectangle.Union(rectDst, rectSrc)
        End If
    End Sub

#Region " Coordinate Conversion "
    'Return coordinates of image point relative to upper-left corner of screen
    Public Overloads Shared Function ImageToClientCoordinates(ByVal objPt As PointF, ByVal sZoom As Single, ByVal objOffset As Point) As Point
        ' The offset is subtracted, the result is scaled and then rounded; point (10.4,5), zoom 2
        ' and offset (3,1) give (15,8).
        Return New Point(CInt(Math.Round((objPt.X - objOffset.X) * sZoom)), CInt(Math.Round((objPt.Y - objOffset.Y) * sZoom)))
    End Function

    ''' <summary>
    ''' Rectangle (3,3,5,5) at zoom 1.5 with zero offset gives (4,4,8,8), because 4.5 rounds down
    ''' and 7.5 rounds up.
    ''' </summary>
    Public Overloads Shared Function ImageToClientCoordinates(ByVal objRect As Rectangle, ByVal sZoom As Single, ByVal objOffset As Point) As Rectangle
        ' Adjust floor in x and y to handle possible rounding error from prior
        ' inverse transformation (through ClientToImageCoordinates).
        Return New Rectangle(CInt(Math.Floor((objRect.X - objOffset.X) * sZoom)),
                             CInt(Math.Floor((objRect.Y - objOffset.Y) * sZoom)),
                             CInt(Math.Ceiling(objRect.Width * sZoom)),
                             CInt(Math.Ceiling(objRect.Height * sZoom)))
    End Function

    'Return coordinates of screen point relative to image coordinates system.
    'The origin of the image coordinates system coincides with the upper-left corner of the image.  However, if scrolling is enabled and
    'the scrollbars are not at their starting positions, then the upper-left of the visible image differs from the upper left of the image, and
    'offsets are required.
    Public Overloads Shared Function ClientToImageCoordinates(ByVal objPt As Point, ByVal sZoom As Single, ByVal objOffset As Point) As PointF
        ' Divides by zoom and adds the offset without rounding; (15,8), zoom 2 and offset (3,1)
        ' give (10.5,5). A zoom of zero yields infinite values, not an exception.
        Return New PointF(objPt.X / sZoom + objOffset.X, objPt.Y / sZoom + objOffset.Y)
    End Function

    Public Overloads Shared Function ClientToImageCoordinates(ByVal objRect As Rectangle, ByVal sZoom As Single, ByVal objOffset As Point) As RectangleF
        ' Only the origin is shifted by the offset; width and height are just divided by zoom.
        Return New RectangleF(objRect.X / sZoom + objOffset.X, objRect.Y / sZoom + objOffset.Y, objRect.Width / sZoom, objRect.Height / sZoom)
    End Function
#End Region
#Region " Point conversion "
    ''' <summary>
    ''' Centers a square of side sRectSize on the point through the implicit return variable; point
    ''' (10,10) with size 4 gives (8,8,4,4).
    ''' </summary>
    Public Overloads Shared Function PointToRectangle(ByVal objPt As Point, ByVal sRectSize As Single) As RectangleF
        PointToRectangle.X = objPt.X - sRectSize / 2
        PointToRectangle.Y = objPt.Y - sRectSize / 2
        PointToRectangle.Width = sRectSize
        PointToRectangle.Height = sRectSize
    End Function
    Public Overloads Shared Function PointToRectangle(ByVal objPt As PointF, ByVal sRectSize As Single) As RectangleF
        PointToRectangle.X = objPt.X - sRectSize / 2
        PointToRectangle.Y = objPt.Y - sRectSize / 2
        PointToRectangle.Width = sRectSize
        PointToRectangle.Height = sRectSize
    End Function
    ''' <summary>
    ''' Maps each point to its own square in order; an empty array gives an empty result.
    ''' </summary>
    Public Overloads Shared Function PointToRectangle(ByVal objPts() As Point, ByVal sRectSize As Single) As RectangleF()
        Dim iPt As Integer
        Dim objRects(objPts.Length - 1) As RectangleF
        For iPt = 0 To objPts.Length - 1
            objRects(iPt) = PointToRectangle(objPts(iPt), sRectSize)
        Next
        Return objRects
    End Function
    Public Overloads Shared Function PointToRectangle(ByVal objPts() As PointF, ByVal sRectSize As Single) As RectangleF()
        Dim iPt As Integer
        Dim objRects(objPts.Length - 1) As RectangleF
        For iPt = 0 To objPts.Length - 1
            objRects(iPt) = PointToRectangle(objPts(iPt), sRectSize)
        Next
        Return objRects
    End Function
#End Region


    ''' <summary>
    ''' Item returns the first child element with that name; a missing element and an empty one both
    ''' give "".
    ''' </summary>
    Friend Overloads Shared Function GetSVGText(ByVal oParent As XmlNode, ByVal strName As String) As String
        Dim oNode As XmlNode = oParent.Item(strName)
        If oNode Is Nothing Then
            Return ""
        Else
            Return oNode.InnerText
        End If
    End Function

    Friend Overloads Shared Function GetSVGTextFontSize(ByVal oParent As XmlNode, ByVal strName As String) As Integer
        Dim oNode As XmlNode = oParent.Item(strName)
        If Not oNode Is Nothing Then
            ' The named child must carry a font-size attribute holding text that CInt can convert.
            Return CInt(oNode.Attributes.GetNamedItem("font-size").Value)
        Else
            Return 0
        End If
    End Function

    Friend Overloads Shared Sub AddSVGText(ByVal SVGXMLFile As System.Xml.XmlWriter, ByVal strText As String, ByVal oPt As PointF,
       ByVal iFontSize As Integer, ByVal oColor As Color, ByVal numberFormat As System.Globalization.NumberFormatInfo)
        SVGXMLFile.WriteStartElement("text")
        ' numberFormat fixes the decimal separator, so coordinates are written the same way under
        ' any culture.
        SVGXMLFile.WriteAttributeString("x", oPt.X.ToString(numberFormat))
        SVGXMLFile.WriteAttributeString("y", oPt.Y.ToString(numberFormat))
        SVGXMLFile.WriteAttributeString("font-family", "Verdana")
        SVGXMLFile.WriteAttributeString("font-size", iFontSize.ToString())
        ' ColorToWebColor drops alpha, so fill and stroke are always opaque in the same color.
        SVGXMLFile.WriteAttributeString("fill", ColorToWebColor(oColor))
        SVGXMLFile.WriteAttributeString("fill-opacity", "1")
        SVGXMLFile.WriteAttributeString("stroke", ColorToWebColor(oColor))
        SVGXMLFile.WriteString(strText)
        SVGXMLFile.WriteEndElement()
    End Sub

    Public Overloads Shared Function ColorToWebColor(ByVal oColor As Color) As String
        Dim strColor As String
        ' Masking with 16777215 keeps only RGB, and Hex omits leading zeros; ARGB (255,0,10,255)
        ' gives "AFF", which is padded to "#000AFF".
        strColor = Hex(oColor.ToArgb() And 16777215)
        While strColor.Length < 6
            strColor = "0" + strColor
        End While
        strColor = "#" + strColor
        Return strColor
    End Function

    Public Shared Function WebColorToColor(ByVal strColor As String) As Color
        Dim iColor As Int32
        ' Expects one leading character followed by six hex digits; "#000AFF" becomes "FF000AFF",
        ' and the HexNumber parse reads it as a bit pattern with opaque alpha.
        strColor = "FF" + strColor.Substring(1)
        iColor = Int32.Parse(strColor, System.Globalization.NumberStyles.HexNumber)
        Return Color.FromArgb(iColor)

    End Function

End Class
