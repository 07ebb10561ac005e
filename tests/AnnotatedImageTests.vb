Imports System.Collections.Generic
Imports System.IO
Imports System.Windows.Forms

Public Class AnnotatedImageTests

    ' A container with no region fill, holding a blue line 3 wide from (5, 5.5) to (35, 5.5).
    Friend Const LineSvg As String = "<svg><g id=""c"" fill=""#FF0000"" fill-opacity=""0""><g id=""a""><polyline stroke=""#0000FF"" stroke-width=""3"" points=""5,5.5,35,5.5""/></g></g></svg>"

    Friend Shared Function TempPath(ByVal extension As String) As String
        ' A GUID name keeps each test's files apart.
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & extension)
    End Function

    ''' <summary>
    ''' Writes a white 40 x 30 image to the path.
    ''' </summary>
    Friend Shared Sub WriteWhiteImage(ByVal fileName As String)
        Using white As New Bitmap(40, 30)
            Using g As Graphics = Graphics.FromImage(white)
                g.Clear(Color.White)
            End Using
            white.Save(fileName)
        End Using
    End Sub

    ''' <summary>
    ''' Asserts the colour that the control paints at (x, y), give or take 8 in each channel.
    ''' </summary>
    Friend Shared Sub AssertPainted(ByVal control As AnnotatedImage, ByVal x As Integer, ByVal y As Integer, ByVal expected As Color)
        Using shown As New Bitmap(control.Width, control.Height)
            ' DrawToBitmap runs the control's painting without showing a window, so tests can
            ' inspect pixels headlessly.
            control.DrawToBitmap(shown, New Rectangle(Point.Empty, control.Size))
            Dim actual As Color = shown.GetPixel(x, y)
            ' Only RGB is compared, and within 8 per channel, so small blending and rounding
            ' differences pass.
            Assert.That({actual.R, actual.G, actual.B}, [Is].EqualTo({expected.R, expected.G, expected.B}).Within(8), "at " & x & "," & y)
        End Using
    End Sub

    <Test>
    Public Sub PaintsImageMasksAndAnnotationsAtZoomAndOffset()
        Dim bitmapFile As String = TempPath(".png"), annotationFile As String = TempPath(".svg")
        WriteWhiteImage(bitmapFile)
        File.WriteAllText(annotationFile, LineSvg)
        Dim control As New AnnotatedImage()
        control.Size = New Size(80, 60)
        Dim types As New List(Of AnnotatedImageChangedEventArgs.PropertyType)
        AddHandler control.Changed, Sub(sender, e) types.Add(e.Type)
        control.BitmapUri = New Uri(bitmapFile)
        control.AnnotationUri = New Uri(annotationFile)
        control.Masks.Add(New Region(New Rectangle(10, 15, 10, 10)), 40, 30, Color.Red, "m")
        ' Red over white at alpha 64 blends to 255, 191, 191, the colour expected where the mask
        ' covers the image.
        Dim pink As Color = Color.FromArgb(255, 191, 191)
        ' At zoom 1 and offset 0, client equals image coordinates: (20, 5) lies on the 3-wide line
        ' around y 5.5, (15, 20) inside the mask square 10..20 by 15..25, and (30, 20) outside
        ' both.
        AssertPainted(control, 20, 5, Color.Blue)
        AssertPainted(control, 15, 20, pink)
        AssertPainted(control, 30, 20, Color.White)
        control.DisplayZoom = 2
        control.DisplayOffset = New Point(10, 0)
        ' Now screen = 2 * (image - (10, 0)): client (20, 11) is image (20, 5.5) on the line, (10,
        ' 40) is image (15, 20) in the mask, and (56, 11) is image (38, 5.5), past the line's end.
        AssertPainted(control, 20, 11, Color.Blue)
        AssertPainted(control, 10, 40, pink)
        AssertPainted(control, 56, 11, Color.White)
        ' Adding a mask raises no Changed; each property set raises one, in the order set.
        Assert.That(types, [Is].EqualTo({AnnotatedImageChangedEventArgs.PropertyType.BitmapUri, AnnotatedImageChangedEventArgs.PropertyType.AnnotationUri,
                                         AnnotatedImageChangedEventArgs.PropertyType.DisplayZoom, AnnotatedImageChangedEventArgs.PropertyType.DisplayOffset}))
    End Sub

    <Test>
    Public Sub MasksWiderThanTheImageAreEachScaledToIt()
        Dim bitmapFile As String = TempPath(".png")
        WriteWhiteImage(bitmapFile)
        Dim control As New AnnotatedImage()
        control.Size = New Size(40, 30)
        control.BitmapUri = New Uri(bitmapFile)
        control.Masks.Add(New Region(New Rectangle(20, 20, 20, 20)), 80, 60, Color.Red, "r")
        control.Masks.Add(New Region(New Rectangle(20, 20, 20, 20)), 80, 60, Color.Blue, "b")
        ' Each 80 x 60 mask is halved to the 40 x 30 image, so the 20..40 square lands on image
        ' 10..20; at transparency 255 the later blue mask must hide the red one.
        control.Masks("b").SetColorMapTransparency(255)
        AssertPainted(control, 15, 15, Color.Blue)
        ' (7, 7) is outside the scaled square, so a mask left unscaled or scaled wrongly would
        ' show here or at (15, 15).
        AssertPainted(control, 7, 7, Color.White)
    End Sub

    ''' <summary>
    ''' Paints a lime square at client (60, 5) after the image, masks and annotations.
    ''' </summary>
    Private Class OverpaintedImage
        Inherits AnnotatedImage

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' This runs after the base painting in client coordinates; if the zoom and offset were
            ' left on the Graphics, the square would land elsewhere.
            e.Graphics.FillRectangle(Brushes.Lime, 60, 5, 4, 4)
        End Sub
    End Class

    <Test>
    Public Sub PaintingAfterTheControlKeepsClientCoordinates()
        Dim control As New OverpaintedImage()
        control.Size = New Size(80, 60)
        control.DisplayZoom = 2
        control.DisplayOffset = New Point(10, 0)
        ' (61, 6) is inside the 4 x 4 square at (60, 5).
        AssertPainted(control, 61, 6, Color.Lime)
    End Sub

    ''' <summary>
    ''' Saves a container to the URI, loads it into a second control and compares; then saves
    ''' that control with no containers.
    ''' </summary>
    Friend Shared Function SaveAndLoad(ByVal annotationUri As Uri) As AnnotatedImage
        Dim first As New AnnotatedImage()
        first.AnnotationUri = annotationUri
        ' An alpha of 64 makes the later ToArgb comparison check that transparency survives saving
        ' and loading.
        Dim container As New AnnotationContainer(Color.FromArgb(64, Color.Green))
        container.Text = "leaf"
        container.Annotations.Add(Square(1, 2.5F, 3), "a")
        first.AnnotationContainers.Add(container, "c")
        first.SaveAnnotations()
        Dim second As New AnnotatedImage()
        second.AnnotationUri = annotationUri
        Dim loaded As AnnotationContainer = second.AnnotationContainers("c")
        Assert.That(loaded.Text, [Is].EqualTo("leaf"))
        Assert.That(loaded.Color.ToArgb(), [Is].EqualTo(container.Color.ToArgb()))
        ' Comparing PointF arrays means any rounding of the square's points on save fails the
        ' test.
        Assert.That(loaded.Annotations("a").Points.ToArray(GetType(PointF)), [Is].EqualTo(container.Annotations("a").Points.ToArray(GetType(PointF))))
        second.AnnotationContainers.Clear()
        ' Saving an empty collection is expected to remove the target rather than write an empty
        ' file.
        second.SaveAnnotations()
        Return second
    End Function

    <Test>
    Public Sub SavedAnnotationsLoadIntoAnotherControlAndNoneDeleteTheFile()
        Dim annotationFile As String = TempPath(".svg")
        SaveAndLoad(New Uri(annotationFile))
        ' With a file URI, the last save of no containers must leave no file behind.
        Assert.That(File.Exists(annotationFile), [Is].False)
    End Sub

    ' A container group after a whole one, and an annotation group with no id of its own or of
    ' its polyline.
    <TestCase("<svg><g id=""c"" fill=""#FF0000"" fill-opacity=""0""/><g fill=""#FF0000"" fill-opacity=""0""/></svg>")>
    <TestCase("<svg><g id=""c"" fill=""#FF0000"" fill-opacity=""0""><g><polyline stroke=""#0000FF"" stroke-width=""3"" points=""5,5,35,5""/></g></g></svg>")>
    Public Sub AGroupWithoutIdLoadsNoContainers(ByVal svg As String)
        Dim annotationFile As String = TempPath(".svg")
        File.WriteAllText(annotationFile, svg)
        Dim control As New AnnotatedImage()
        control.AnnotationUri = New Uri(annotationFile)
        ' One id-less group, at either level, discards the whole load, even the complete container
        ' c before it.
        Assert.That(control.AnnotationContainers.Count, [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub MissingAnnotationFileLeavesNoContainers()
        Dim control As New AnnotatedImage()
        control.AnnotationContainers.Add(New AnnotationContainer(), "c")
        control.AnnotationUri = New Uri(TempPath(".svg"))
        ' Loading from a missing file throws nothing and still clears the container added
        ' beforehand.
        Assert.That(control.AnnotationContainers.Count, [Is].EqualTo(0))
    End Sub

End Class
