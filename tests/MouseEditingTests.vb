Imports System.Windows.Forms

Public Class MouseEditingTests

    ''' <summary>
    ''' An AnnotatedImage whose mouse handlers the tests call; at zoom 1 and offset 0 a client
    ''' point is the image point.
    ''' </summary>
    Private Class MouseImage
        Inherits AnnotatedImage

        ''' <summary>
        ''' A down and an up at the same point, with no move in between, make a plain click.
        ''' </summary>
        Sub Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal button As MouseButtons = MouseButtons.Left)
            OnMouseDown(New MouseEventArgs(button, 1, x, y, 0))
            OnMouseUp(New MouseEventArgs(button, 1, x, y, 0))
        End Sub

        Sub Drag(ByVal fromX As Integer, ByVal fromY As Integer, ByVal toX As Integer, ByVal toY As Integer)
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, fromX, fromY, 0))
            ' A single move carries the pointer straight from the press point to the release point
            ' while the left button is held.
            OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, toX, toY, 0))
            OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, toX, toY, 0))
        End Sub

        ''' <summary>
        ''' Adds a container keyed key holding the annotation, keyed key too.
        ''' </summary>
        Function Add(ByVal key As String, ByVal ann As Annotation) As AnnotationContainer
            Dim container As New AnnotationContainer(Color.Red)
            ' The annotation and its container share the same key.
            container.Annotations.Add(ann, key)
            AnnotationContainers.Add(container, key)
            Return container
        End Function
    End Class

    <Test>
    Public Sub ClicksSelectTheTopmostItemAndMissOnEmptySpace()
        Dim image As New MouseImage()
        ' "below" spans 0 to 20 and "above" spans 10 to 30. Both contain (15, 15), and the later
        ' one is expected to win.
        Dim below As AnnotationContainer = image.Add("below", Square(0, 0, 20))
        Dim above As AnnotationContainer = image.Add("above", Square(10, 10, 20))
        image.MouseMode = AnnotatedImage.MouseModeType.SelectAnnotationContainer
        image.Click(15, 15)
        Assert.That(image.SelectedItem, [Is].SameAs(above))
        ' (5, 5) lies only inside "below".
        image.Click(5, 5)
        Assert.That(image.SelectedItem, [Is].SameAs(below))
        image.Click(50, 50)
        Assert.That(image.SelectedItem, [Is].Null)
        image.MouseMode = AnnotatedImage.MouseModeType.SelectAnnotation
        ' (20, 0) lies on the top edge of "below", which is enough in SelectAnnotation mode.
        image.Click(20, 0)
        Assert.That(image.SelectedItem, [Is].SameAs(below.Annotations(0)))
        image.Click(50, 50)
        Assert.That(image.SelectedItem, [Is].Null)
        image.MouseMode = AnnotatedImage.MouseModeType.SelectPoint
        ' (30, 31) is one unit from corner 2 of "above" at (30, 30).
        image.Click(30, 31)
        Assert.That(image.SelectedItem, [Is].SameAs(above.Annotations(0)))
        Assert.That(above.Annotations(0).SelectedPointIndex, [Is].EqualTo(2))
        ' (25, 15) is inside "above" but near none of its points, so in point mode both the
        ' selection and the point index are cleared.
        image.Click(25, 15)
        Assert.That(image.SelectedItem, [Is].Null)
        Assert.That(above.Annotations(0).SelectedPointIndex, [Is].EqualTo(Annotation.NO_POINT))
    End Sub

    <Test>
    Public Sub DraggingAPointMovesOnlyItAndLeavesADisabledAnnotationAlone()
        Dim image As New MouseImage()
        Dim ann As Annotation = Square(10, 10, 20)
        image.Add("a", ann)
        image.MouseMode = AnnotatedImage.MouseModeType.SelectPoint
        ' (30, 10) is corner 1 of the square, and only that point is expected to move, to (35, 5).
        image.Drag(30, 10, 35, 5)
        Assert.That(ann.Points.ToArray(GetType(PointF)), [Is].EqualTo({New PointF(10, 10), New PointF(35, 5), New PointF(30, 30), New PointF(10, 30), New PointF(10, 10)}))
        ' The first and last point move together.
        image.Drag(10, 10, 5, 5)
        Assert.That(ann.Points(0), [Is].EqualTo(New PointF(5, 5)))
        Assert.That(ann.Points(4), [Is].EqualTo(New PointF(5, 5)))
        ann.Enabled = False
        ' (10, 30) is corner 3, which must stay put while the annotation is disabled.
        image.Drag(10, 30, 0, 40)
        Assert.That(ann.Points(3), [Is].EqualTo(New PointF(10, 30)))
    End Sub

    <Test>
    Public Sub DrawingMakesAClosedAnnotationInTheSelectedContainer()
        Dim image As New MouseImage()
        Dim template As Annotation = Square(0, 0, 5)
        ' With a limit of 3 points, the third click should finish the shape without a right click.
        template.MaximumNumberOfPointsOnCreation = 3
        template.LineWidth = 4
        Dim container As AnnotationContainer = image.Add("c", template)
        image.SelectedItem = template
        image.MouseMode = AnnotatedImage.MouseModeType.Draw
        image.Click(10, 10)
        image.Click(20, 10)
        ' After the third click the drawn annotation is closed by appending its first point,
        ' giving four points. It takes its LineWidth from the selected template.
        image.Click(20, 20)
        Assert.That(container.Annotations.Count, [Is].EqualTo(2))
        Dim drawn As Annotation = container.Annotations(1)
        Assert.That(image.SelectedItem, [Is].SameAs(drawn))
        Assert.That(drawn.LineWidth, [Is].EqualTo(4))
        Assert.That(drawn.Points.ToArray(GetType(PointF)), [Is].EqualTo({New PointF(10, 10), New PointF(20, 10), New PointF(20, 20), New PointF(10, 10)}))
    End Sub

    <Test>
    Public Sub DrawingWithNothingSelectedMakesAContainerAndARightClickEnds()
        Dim image As New MouseImage()
        image.MouseMode = AnnotatedImage.MouseModeType.Draw
        image.Click(10, 10)
        image.Click(20, 10)
        ' The right click ends drawing without adding its own point. The two clicked points plus
        ' the closing point make three.
        image.Click(0, 0, MouseButtons.Right)
        Assert.That(image.AnnotationContainers.Count, [Is].EqualTo(1))
        Dim drawn As Annotation = image.AnnotationContainers(0).Annotations(0)
        Assert.That(drawn.Points.Count, [Is].EqualTo(3))
        Assert.That(drawn.Points.IsClosed, [Is].True)
        ' No new annotation goes into a disabled container.
        image.SelectedItem = image.AnnotationContainers(0)
        image.AnnotationContainers(0).Enabled = False
        ' With the only container disabled and selected, this click must not start a new
        ' annotation there.
        image.Click(30, 30)
        Assert.That(image.AnnotationContainers(0).Annotations.Count, [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub MovingShiftsTheSelectedContainerUnlessDisabled()
        Dim image As New MouseImage()
        Dim container As AnnotationContainer = image.Add("c", Square(0, 0, 10))
        image.SelectedItem = container
        image.MouseMode = AnnotatedImage.MouseModeType.Move
        ' The drag offset is (3, 4), so corner 2 moves from (10, 10) to (13, 14).
        image.Drag(5, 5, 8, 9)
        Assert.That(container.Annotations(0).Points(2), [Is].EqualTo(New PointF(13, 14)))
        container.Enabled = False
        ' Once the container is disabled the same kind of drag leaves the points where they were.
        image.Drag(5, 5, 50, 50)
        Assert.That(container.Annotations(0).Points(2), [Is].EqualTo(New PointF(13, 14)))
    End Sub

End Class
