''' <summary>
''' Checks the conversions between image and client coordinates for a zoom and offset, and checks
''' that GetDisplayTransformMatrix gives the same mapping as ClientToImageCoordinates. It also
''' covers centring a square on a point, web colour strings, and union with an empty rectangle.
''' </summary>
Public Class UtilTests

    <Test>
    Public Sub CoordinateAndColourConversions()
        Dim offset As New Point(100, 40)
        ' (110.4 - 100) * 2 = 20.8, which rounds to 21, and (50 - 40) * 2 = 20. The reverse gives
        ' 21 / 2 + 100 = 110.5.
        Assert.That(Util.ImageToClientCoordinates(New PointF(110.4F, 50), 2, offset), [Is].EqualTo(New Point(21, 20)))
        Assert.That(Util.ClientToImageCoordinates(New Point(21, 20), 2, offset), [Is].EqualTo(New PointF(110.5F, 50)))
        Assert.That(Util.ImageToClientCoordinates(New Rectangle(101, 40, 3, 2), 1.5F, offset), [Is].EqualTo(New Rectangle(1, 0, 5, 3)))
        Dim points() As PointF = {New PointF(110.5F, 50)}
        AnnotatedImage.GetDisplayTransformMatrix(2, offset).TransformPoints(points)
        Assert.That(points(0), [Is].EqualTo(New PointF(21, 20)))
        Assert.That(Util.PointToRectangle(New Point(10, 10), 6), [Is].EqualTo(New RectangleF(7, 7, 6, 6)))
        ' The alpha of 128 is dropped and only the RGB part is written.
        Assert.That(Util.ColorToWebColor(Color.FromArgb(128, 0, 0, 255)), [Is].EqualTo("#0000FF"))
        Assert.That(Util.WebColorToColor("#0000FF").ToArgb(), [Is].EqualTo(Color.Blue.ToArgb()))
        Dim union As Rectangle = Rectangle.Empty
        ' A union with Rectangle.Empty is expected to yield just the other rectangle.
        Util.RectangleUnion(union, New Rectangle(5, 5, 2, 2))
        Assert.That(union, [Is].EqualTo(New Rectangle(5, 5, 2, 2)))
    End Sub

End Class
