Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports Brirero.ImageProcessing

Public Class ContainerTests

    ' Two 10 x 10 squares that overlap in 5 x 10 pixels; the mode changes once the union is cached.
    <TestCase(Annotation.RegionAddMode.Union, 150)>
    <TestCase(Annotation.RegionAddMode.Intersect, 50)>
    <TestCase(Annotation.RegionAddMode.XorMode, 100)>
    <TestCase(Annotation.RegionAddMode.Complement, 50)>
    Public Sub AddModesCombineTheRegions(ByVal mode As Annotation.RegionAddMode, ByVal area As Integer)
        ' The first square spans x 0 to 10 and the second x 5 to 15, so each has an area of 100
        ' and they share 50. That gives 150 for union, 50 for intersect, 100 for xor, and 50 for
        ' the part of the second outside the first.
        Dim first As Annotation = Square(0, 0, 10)
        Dim second As Annotation = Square(5, 0, 10)
        first.AddMode = Annotation.RegionAddMode.Union
        second.AddMode = Annotation.RegionAddMode.Union
        Dim container As AnnotationContainer = Attached(first, second)
        ' This first GetArea computes and caches the union, so the next call only passes if
        ' changing AddMode invalidates that cache.
        Assert.That(container.GetArea(), [Is].EqualTo(150))
        second.AddMode = mode
        Assert.That(container.GetArea(), [Is].EqualTo(area))
    End Sub

    <Test>
    Public Sub ScaleAndMoveChangeEveryAnnotation()
        Dim container As AnnotationContainer = Attached(Square(0, 0, 10))
        container.Annotations(0).AddMode = Annotation.RegionAddMode.Union
        ' Scale(2) turns the 10 x 10 square into 20 x 20, which gives an area of 400.
        container.Scale(2)
        Assert.That(container.GetArea(), [Is].EqualTo(400))
        ' After the move the square spans x 50 to 70, so (60, 10) is inside and (10, 10) no longer
        ' is.
        container.Move(50, 0)
        Assert.That(container.IsVisible(New Point(60, 10)), [Is].True)
        Assert.That(container.IsVisible(New Point(10, 10)), [Is].False)
        ' Scale and Move must leave the image's Updating flag cleared once they finish.
        Assert.That(container.AnnotatedImage.Updating, [Is].False)
    End Sub

    <Test>
    Public Sub MaskImageGivesAClosedAnnotationPerObject()
        ' The three objects are a 4 x 3 block at (2, 2), a 3 x 3 block at (10, 5) and a single
        ' pixel at (16, 8), all in a 20 x 10 image.
        Dim objects As New Region(New Rectangle(2, 2, 4, 3))
        objects.Union(New Rectangle(10, 5, 3, 3))
        objects.Union(New Rectangle(16, 8, 1, 1))
        ' The second argument of 2 is expected to multiply every traced coordinate.
        Dim container As AnnotationContainer = AnnotationContainer.FromImage(Image1.FromRegion(objects, 20, 10, Color.Red), 2)
        Assert.That(container.Annotations.Count, [Is].EqualTo(3))
        Dim border As New List(Of PointF)
        ' The traced outline walks the edge pixels of the 4 x 3 block, x 2 to 5 and y 2 to 4,
        ' clockwise from (2, 2). It closes by repeating (2, 2), and each point is then doubled by
        ' the factor of 2.
        For Each pt As Point In {New Point(2, 2), New Point(3, 2), New Point(4, 2), New Point(5, 2), New Point(5, 3), New Point(5, 4), New Point(4, 4), New Point(3, 4), New Point(2, 4), New Point(2, 3), New Point(2, 2)}
            border.Add(New PointF(pt.X * 2, pt.Y * 2))
        Next
        Assert.That(container.Annotations("0").Points.ToArray(GetType(PointF)), [Is].EqualTo(border.ToArray()))
        Assert.That(container.Annotations("1").Points.IsClosed, [Is].True)
        ' A single pixel traces to two equal points, (16, 8) times 2.
        Assert.That(container.Annotations("2").Points.ToArray(GetType(PointF)), [Is].EqualTo({New PointF(32, 16), New PointF(32, 16)}))
        ' The container takes the mask's colour with its alpha replaced by DefaultOpacity.
        Assert.That(container.Color.ToArgb(), [Is].EqualTo(Color.FromArgb(AnnotationContainer.DefaultOpacity, Color.Red).ToArgb()))
        ' A blank bitmap has no objects to trace, and the test expects it to be rejected with
        ' ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() AnnotationContainer.FromImage(New Bitmap(4, 4), 1))
    End Sub

    <Test>
    Public Sub IndexedImageGivesAContainerPerPaletteEntryInUse()
        Dim image As New Bitmap(20, 10, PixelFormat.Format8bppIndexed)
        ' Bitmap.Palette returns a copy, so the edited palette has to be assigned back for the
        ' entries to take effect.
        Dim palette As ColorPalette = image.Palette
        palette.Entries(1) = Color.Red
        palette.Entries(2) = Color.Blue
        palette.Entries(3) = Color.Green
        image.Palette = palette
        Dim data As BitmapData = image.LockBits(New Rectangle(0, 0, 20, 10), ImageLockMode.WriteOnly, PixelFormat.Format8bppIndexed)
        ' The buffer is sized and indexed by Stride rather than width, because rows may be padded.
        Dim bytes(data.Stride * 10 - 1) As Byte
        For y As Integer = 0 To 9
            For x As Integer = 0 To 19
                ' Columns 0 to 7 use entry 1 (80 pixels) and columns 8 to 19 use entry 2 (120
                ' pixels). Entry 3 is then left with one pixel.
                bytes(y * data.Stride + x) = CByte(If(x < 8, 1, 2))
            Next
        Next
        ' One pixel of entry 3 is too few for a container.
        bytes(0) = 3
        Marshal.Copy(bytes, 0, data.Scan0, bytes.Length)
        image.UnlockBits(data)
        Dim containers As New AnnotationContainerCollection(New AnnotatedImage())
        ' Container keys are the given prefix followed by the palette index, so the expected keys
        ' are "mask1" and "mask2". Unused entries and entry 3 are skipped.
        containers.Add(image, 1, "mask")
        Assert.That(containers.Count, [Is].EqualTo(2))
        Assert.That(containers("mask1").Color.ToArgb(), [Is].EqualTo(Color.FromArgb(AnnotationContainer.DefaultOpacity, Color.Red).ToArgb()))
        ' All pixels of entry 2 form one connected block, so they yield a single annotation.
        Assert.That(containers("mask2").Annotations.Count, [Is].EqualTo(1))
        ' An image that is not indexed is expected to be stored under the key as given, without an
        ' index suffix.
        containers.Add(Image1.FromRegion(New Region(New Rectangle(1, 1, 3, 3)), 10, 10, Color.Red), 1, "single")
        Assert.That(containers.KeyExists("single"), [Is].True)
    End Sub

    <Test>
    Public Sub IndexedImageWithAShortPaletteGivesItsContainers()
        ' A 16-colour image saved as GIF loads as 8 bpp with 16 palette entries.
        Dim gif As New MemoryStream()
        Using sixteenColours As New Bitmap(20, 10, PixelFormat.Format4bppIndexed)
            sixteenColours.Save(gif, ImageFormat.Gif)
        End Using
        ' A Bitmap loaded from a stream needs that stream to stay open, which is why the
        ' MemoryStream is not disposed here.
        Dim image As New Bitmap(gif)
        Assert.That(image.Palette.Entries.Length, [Is].EqualTo(16))
        Dim containers As New AnnotationContainerCollection(New AnnotatedImage())
        containers.Add(image, 1, "mask")
        ' A newly created bitmap holds index 0 everywhere, so the only container expected is
        ' "mask0".
        Assert.That(containers.KeyExists("mask0"), [Is].True)
    End Sub

    <Test>
    Public Sub MaskFromRegionSetsItsPixelsAndTransparency()
        Dim mask As Mask = Mask.FromRegion(New Region(New Rectangle(2, 2, 5, 4)), 10, 10, Color.Red)
        ' The 5 x 4 rectangle sets 20 pixels.
        Assert.That(Image1.CountPixels(mask.Bitmap), [Is].EqualTo(20))
        Assert.That(mask.Bitmap.GetPixel(3, 3).ToArgb(), [Is].EqualTo(Color.FromArgb(Mask.DefaultTransparency, Color.Red).ToArgb()))
        ' Pixels outside the region stay fully transparent.
        Assert.That(mask.Bitmap.GetPixel(0, 0).A, [Is].EqualTo(0))
        ' Only the alpha of the coloured pixels changes, from DefaultTransparency to 200.
        mask.SetColorMapTransparency(200)
        Assert.That(mask.Bitmap.GetPixel(3, 3).A, [Is].EqualTo(200))
    End Sub

    <Test>
    Public Sub MaskCollectionKeysItsMasks()
        Dim masks As New MaskCollection()
        Dim container As AnnotationContainer = Attached(Square(0, 0, 4))
        masks.Add(container.Annotations(0), 10, 10, "m1")
        ' "m1" is already taken, so the sequential key moves on to "m2".
        Assert.That(masks.AddWithSequentialKey(Mask.FromAnnotationContainer(container, 10, 10), "m"), [Is].EqualTo("m2"))
        ' A reused key replaces its mask, which moves to the end.
        masks.Add(New Region(New Rectangle(0, 0, 2, 2)), 10, 10, Color.Blue, "m1")
        Assert.That(masks.Count, [Is].EqualTo(2))
        Assert.That(masks.Key(masks(1)), [Is].EqualTo("m1"))
        ' "m2" was drawn from the 4 x 4 square at the origin, giving 16 pixels.
        Assert.That(Image1.CountPixels(masks("m2").Bitmap), [Is].EqualTo(16))
    End Sub

End Class
