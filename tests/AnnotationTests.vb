Imports System.Collections.Generic
Imports System.Text
Imports System.Xml
Imports Brirero.Polygons

''' <summary>
''' The Square helper builds five points with the last repeating the first. The tests below depend
''' on the index of each corner: 0 at (x, y), 1 at (x + size, y), 2 at (x + size, y + size) and 3 at
''' (x, y + size).
''' </summary>
Public Class AnnotationTests

    <Test>
    Public Sub XmlRoundTripKeepsPointsColourTextAndSizes()
        ' The fractional x of 1.5 checks that a non-integer coordinate survives the trip through
        ' XML unchanged.
        Dim ann As Annotation = Square(1.5F, 2, 10)
        ann.Text = "cell"
        ann.Color = Color.FromArgb(255, 0, 128, 255)
        ann.LineWidth = 3
        ann.PointSize = 4
        ann.FontSize = 11
        Dim xml As New StringBuilder()
        ' The Using block disposes the writer, which flushes its buffered output into the
        ' StringBuilder before ToString reads it.
        Using writer As XmlWriter = XmlWriter.Create(xml)
            ann.ToXML(writer)
        End Using
        Dim doc As New XmlDocument()
        doc.LoadXml(xml.ToString())
        Dim copy As Annotation = Annotation.FromXML(doc.DocumentElement)
        Assert.That(copy.Points.ToArray(GetType(PointF)), [Is].EqualTo(ann.Points.ToArray(GetType(PointF))))
        Assert.That(copy.Text, [Is].EqualTo("cell"))
        ' Colours are compared through ToArgb because Color equality also compares names and
        ' known-colour state, not just the channel values.
        Assert.That(copy.Color.ToArgb(), [Is].EqualTo(ann.Color.ToArgb()))
        Assert.That({copy.LineWidth, copy.PointSize, copy.FontSize}, [Is].EqualTo({3, 4, 11}))
    End Sub

    <Test>
    Public Sub ChangesRaiseChangedAndPointsChanged()
        Dim ann As New Annotation()
        Dim changed As Integer = 0
        Dim pointEvents As New List(Of CollectionChangedEventArgs.EventType)
        ' Changed is expected to fire twice, once for the Color setter and once for the LineWidth
        ' setter. The three point edits are reported only through PointsChanged: one ItemAdded,
        ' then one ItemSet each for the indexer and for Scale.
        AddHandler ann.Changed, Sub(sender) changed += 1
        AddHandler ann.PointsChanged, Sub(sender, e) pointEvents.Add(e.Type)
        ann.Color = Color.Red
        ann.LineWidth = 2
        ann.Points.Add(New PointF(1, 1))
        ann.Points(0) = New PointF(2, 2)
        ' Scale(2) on the single point (2, 2) gives (4, 4).
        ann.Points.Scale(2)
        Assert.That(changed, [Is].EqualTo(2))
        Assert.That(pointEvents, [Is].EqualTo({CollectionChangedEventArgs.EventType.ItemAdded, CollectionChangedEventArgs.EventType.ItemSet, CollectionChangedEventArgs.EventType.ItemSet}))
        Assert.That(ann.Points(0), [Is].EqualTo(New PointF(4, 4)))
    End Sub

    <Test>
    Public Sub HitTestsInsideOnTheOutlineAndOnAPoint()
        ' The square covers 10 to 30 on both axes.
        Dim ann As Annotation = Square(10, 10, 20)
        Assert.That(ann.IsVisible(New Point(20, 20)), [Is].True)
        Assert.That(ann.IsVisible(New Point(40, 20)), [Is].False)
        ' (20, 10.5) is half a unit below the top edge, so it falls within the outline's
        ' tolerance. The centre (20, 20) is inside the square but far from every edge.
        Assert.That(ann.IsOutlineVisible(New PointF(20, 10.5F)), [Is].True)
        Assert.That(ann.IsOutlineVisible(New PointF(20, 20)), [Is].False)
        ' (31, 29) is one unit from corner 2 at (30, 30), so that corner's index is returned.
        Assert.That(ann.IsPointVisible(New PointF(31, 29)), [Is].EqualTo(2))
        Assert.That(ann.IsPointVisible(New PointF(20, 20)), [Is].EqualTo(Annotation.NO_POINT))
        ' The cached region follows the points.
        ann.Points.Move(100, 0)
        Assert.That(ann.IsVisible(New Point(20, 20)), [Is].False)
        Assert.That(ann.IsVisible(New Point(120, 20)), [Is].True)
    End Sub

    <Test>
    Public Sub PickSizesFollowTheImageZoomAndSelection()
        Dim ann As Annotation = Square(10, 10, 20)
        ' (12, 10) is 2 units from corner 0 at (10, 10). On a detached annotation this lies within
        ' the pick area.
        Dim near As New PointF(12, 10)
        Assert.That(ann.IsPointVisible(near), [Is].EqualTo(0))
        Dim container As AnnotationContainer = Attached(ann)
        ' At zoom 4 with constant line width, the test expects the 2-unit offset to miss. Turning
        ' that setting off makes the same point hit corner 0 again.
        container.AnnotatedImage.DisplayZoom = 4
        Assert.That(ann.IsPointVisible(near), [Is].EqualTo(Annotation.NO_POINT))
        container.AnnotatedImage.ConstantLineWidthAndFont = False
        Assert.That(ann.IsPointVisible(near), [Is].EqualTo(0))
        Assert.That(ann.IsSelected(), [Is].False)
        container.AnnotatedImage.SelectedItem = ann
        Assert.That(ann.IsSelected(), [Is].True)
        ' Selecting an annotation does not count as selecting the container that holds it.
        Assert.That(container.IsSelected(), [Is].False)
    End Sub

End Class
