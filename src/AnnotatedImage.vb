Imports System.IO
Imports System.Drawing.Drawing2D
Imports Brirero.ImageProcessing

''' <summary>
''' A control that shows an image with its masks and annotation containers at a zoom and offset.
''' </summary>
Public Class AnnotatedImage
    Inherits UserControl

    Private WithEvents _annotationContainers As New AnnotationContainerCollection(Me)
    Private WithEvents _masks As New MaskCollection()
    Private _bitmap As Bitmap
    Private _bitmapUri As Uri
    Private _annotationUri As Uri
    Private _constantLineWidthAndFont As Boolean = True
    Private _displayZoom As Single = 1
    Private _displayOffset As Point
    Private _selectedItem As Object
    Private _updating As Boolean = False
    Private _mouseMode As MouseModeType
    Private _magnifier As New Magnifier()
    ' The annotation being drawn, the one whose selected point is dragged, and the image point
    ' of the last mouse event.
    Private _drawing As Annotation
    Private _dragging As Annotation
    Private _lastPoint As PointF

    Public Event Changed(ByVal sender As Object, ByVal e As AnnotatedImageChangedEventArgs)

    ''' <summary>
    ''' What a left click or drag does; each mode has the cursor of its name, None has Cross.
    ''' </summary>
    Public Enum MouseModeType
        None
        SelectAnnotationContainer
        SelectAnnotation
        SelectPoint
        Draw
        Move
    End Enum

    Public Sub New()
        MyBase.New()
        DoubleBuffered = True
        MouseMode = MouseModeType.None
        AddHandler _magnifier.pnlImage.Paint, AddressOf Magnifier_Paint
    End Sub

    Public Property MouseMode() As MouseModeType
        Get
            Return _mouseMode
        End Get
        Set(ByVal Value As MouseModeType)
            _mouseMode = Value
            Dim cursors()() As Byte = {My.Resources.Cross, My.Resources.SelectAnnotationContainer, My.Resources.SelectAnnotation,
                                       My.Resources.SelectPoint, My.Resources.Draw, My.Resources.Move}
            Cursor = New Cursor(New MemoryStream(cursors(Value)))
        End Set
    End Property

    Public ReadOnly Property AnnotationContainers() As AnnotationContainerCollection
        Get
            Return _annotationContainers
        End Get
    End Property

    Public ReadOnly Property Masks() As MaskCollection
        Get
            Return _masks
        End Get
    End Property

    ''' <summary>
    ''' The image: a file, or any other URI, which is downloaded.
    ''' </summary>
    Public Property BitmapUri() As Uri
        Get
            Return _bitmapUri
        End Get
        Set(ByVal Value As Uri)
            _bitmapUri = Value
            Dim stream As Stream
            If Value.IsFile Then
                stream = File.OpenRead(Value.LocalPath)
            Else
                stream = SystemUtil.GetHTTPDownloadStream(Value, "")
            End If
            Using stream
                _bitmap = New Bitmap(Image.FromStream(stream))
            End Using
            OnPropertyChanged(AnnotatedImageChangedEventArgs.PropertyType.BitmapUri)
        End Set
    End Property

    ''' <summary>
    ''' The SVG file or URI the annotation containers are loaded from and saved to.
    ''' </summary>
    Public Property AnnotationUri() As Uri
        Get
            Return _annotationUri
        End Get
        Set(ByVal Value As Uri)
            _annotationUri = Value
            _annotationContainers.Load(Value)
            OnPropertyChanged(AnnotatedImageChangedEventArgs.PropertyType.AnnotationUri)
        End Set
    End Property

    Public Sub SaveAnnotations()
        _annotationContainers.Save(_annotationUri)
    End Sub

    ''' <summary>
    ''' When True, line widths, point sizes and fonts keep their size on screen at any zoom.
    ''' </summary>
    Public Property ConstantLineWidthAndFont() As Boolean
        Get
            Return _constantLineWidthAndFont
        End Get
        Set(ByVal Value As Boolean)
            _constantLineWidthAndFont = Value
        End Set
    End Property

    ''' <summary>
    ''' Screen pixels per image pixel.
    ''' </summary>
    Public Property DisplayZoom() As Single
        Get
            Return _displayZoom
        End Get
        Set(ByVal Value As Single)
            _displayZoom = Value
            OnPropertyChanged(AnnotatedImageChangedEventArgs.PropertyType.DisplayZoom)
        End Set
    End Property

    ''' <summary>
    ''' The image point at the control's upper-left corner.
    ''' </summary>
    Public Property DisplayOffset() As Point
        Get
            Return _displayOffset
        End Get
        Set(ByVal Value As Point)
            _displayOffset = Value
            OnPropertyChanged(AnnotatedImageChangedEventArgs.PropertyType.DisplayOffset)
        End Set
    End Property

    ''' <summary>
    ''' The selected Annotation or AnnotationContainer, or Nothing.
    ''' </summary>
    Public Property SelectedItem() As Object
        Get
            Return _selectedItem
        End Get
        Set(ByVal Value As Object)
            ' A picked point belongs to the selection.
            If TypeOf _selectedItem Is Annotation Then DirectCast(_selectedItem, Annotation).SelectedPointIndex = Annotation.NO_POINT
            _selectedItem = Value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' While True, changes of the containers and masks don't repaint; setting it back to False
    ''' repaints once.
    ''' </summary>
    Public Property Updating() As Boolean
        Get
            Return _updating
        End Get
        Set(ByVal Value As Boolean)
            _updating = Value
            If Not _updating Then Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' How many image pixels the region covers; 0 for Nothing.
    ''' </summary>
    Public Function GetArea(ByVal region As Region) As Single
        If region Is Nothing Then Return 0
        Dim bounds As RectangleF
        Using canvas As New Bitmap(1, 1)
            Using g As Graphics = Graphics.FromImage(canvas)
                bounds = region.GetBounds(g)
            End Using
        End Using
        If bounds.Right <= 0 OrElse bounds.Bottom <= 0 Then Return 0
        Return Image1.CountPixels(Image1.FromRegion(region, CInt(Math.Ceiling(bounds.Right)), CInt(Math.Ceiling(bounds.Bottom)), Color.Black))
    End Function

    ''' <summary>
    ''' The image-to-screen transform: screen = zoom * (point - offset).
    ''' </summary>
    Public Shared Function GetDisplayTransformMatrix(ByVal zoom As Single, ByVal offset As Point) As Matrix
        Dim matrix As New Matrix()
        matrix.Scale(zoom, zoom)
        matrix.Translate(-offset.X, -offset.Y)
        Return matrix
    End Function

    Private Sub OnPropertyChanged(ByVal type As AnnotatedImageChangedEventArgs.PropertyType)
        Invalidate()
        RaiseEvent Changed(Me, New AnnotatedImageChangedEventArgs(type))
    End Sub

    Private Sub Items_Changed() Handles _annotationContainers.Changed, _annotationContainers.AnnotationCollectionChanged,
        _annotationContainers.AnnotationContainerChanged, _annotationContainers.AnnotationPointCollectionChanged,
        _annotationContainers.AnnotationChanged, _masks.Changed
        If Not _updating Then Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Draw(e.Graphics, ClientSize, _displayZoom, _displayOffset)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Dim pt As PointF = Util.ClientToImageCoordinates(e.Location, _displayZoom, _displayOffset)
        _lastPoint = pt
        If e.Button = MouseButtons.Right AndAlso _mouseMode = MouseModeType.Draw Then EndDrawing()
        If e.Button <> MouseButtons.Left Then Return
        Select Case _mouseMode
            Case MouseModeType.SelectAnnotationContainer
                SelectedItem = Nothing
                For i As Integer = _annotationContainers.Count - 1 To 0 Step -1
                    If _annotationContainers(i).Visible AndAlso _annotationContainers(i).IsVisible(Point.Truncate(pt)) Then
                        SelectedItem = _annotationContainers(i)
                        Exit For
                    End If
                Next
            Case MouseModeType.SelectAnnotation
                SelectedItem = AnnotationAt(Function(ann) ann.IsOutlineVisible(pt) OrElse ann.IsVisible(Point.Truncate(pt)))
            Case MouseModeType.SelectPoint
                Dim hit As Annotation = AnnotationAt(Function(ann) ann.IsPointVisible(pt) <> Annotation.NO_POINT)
                SelectedItem = hit
                If hit Is Nothing Then Return
                hit.SelectedPointIndex = hit.IsPointVisible(pt)
                If IsEditable(hit) Then
                    _dragging = hit
                    MoveMagnifier(e.Location)
                End If
            Case MouseModeType.Draw
                AddDrawnPoint(pt)
        End Select
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If e.Button <> MouseButtons.Left Then Return
        Dim pt As PointF = Util.ClientToImageCoordinates(e.Location, _displayZoom, _displayOffset)
        If _dragging IsNot Nothing Then
            Dim index As Integer = _dragging.SelectedPointIndex
            Dim last As Integer = _dragging.Points.Count - 1
            Dim closed As Boolean = _dragging.Points.IsClosed
            _dragging.Points(index) = pt
            ' The first and last point of a closed annotation move together, so it stays closed.
            If closed AndAlso (index = 0 OrElse index = last) Then _dragging.Points(last - index) = pt
            MoveMagnifier(e.Location)
        ElseIf _mouseMode = MouseModeType.Move AndAlso IsEditable(_selectedItem) Then
            If TypeOf _selectedItem Is AnnotationContainer Then
                DirectCast(_selectedItem, AnnotationContainer).Move(pt.X - _lastPoint.X, pt.Y - _lastPoint.Y)
            Else
                DirectCast(_selectedItem, Annotation).Points.Move(pt.X - _lastPoint.X, pt.Y - _lastPoint.Y)
            End If
        End If
        _lastPoint = pt
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        _dragging = Nothing
        _magnifier.Hide()
    End Sub

    ''' <summary>
    ''' The topmost (last drawn) visible annotation that passes the hit test, or Nothing.
    ''' </summary>
    Private Function AnnotationAt(ByVal hitTest As Func(Of Annotation, Boolean)) As Annotation
        For i As Integer = _annotationContainers.Count - 1 To 0 Step -1
            Dim container As AnnotationContainer = _annotationContainers(i)
            For j As Integer = container.Annotations.Count - 1 To 0 Step -1
                Dim ann As Annotation = container.Annotations(j)
                If container.Visible AndAlso ann.Visible AndAlso hitTest(ann) Then Return ann
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A disabled container, and a disabled annotation or one in a disabled container, is not
    ''' changed.
    ''' </summary>
    Private Shared Function IsEditable(ByVal item As Object) As Boolean
        Dim ann As Annotation = TryCast(item, Annotation)
        If ann IsNot Nothing Then Return ann.Enabled AndAlso IsEditable(ann.AnnotationContainer)
        Dim container As AnnotationContainer = TryCast(item, AnnotationContainer)
        Return container IsNot Nothing AndAlso container.Enabled
    End Function

    ''' <summary>
    ''' The first click makes the annotation, with the selected annotation's settings, in the
    ''' selected container or the selected annotation's, or else in a new container.
    ''' </summary>
    Private Sub AddDrawnPoint(ByVal pt As PointF)
        If _drawing Is Nothing Then
            Dim selected As Annotation = TryCast(_selectedItem, Annotation)
            Dim container As AnnotationContainer = TryCast(_selectedItem, AnnotationContainer)
            If selected IsNot Nothing Then container = selected.AnnotationContainer
            If container Is Nothing Then
                container = New AnnotationContainer()
                _annotationContainers.AddWithSequentialKey(container, "container")
            End If
            If Not IsEditable(container) Then Return
            _drawing = If(selected Is Nothing, New Annotation(), New Annotation(selected))
            container.Annotations.AddWithSequentialKey(_drawing, "annotation")
            SelectedItem = _drawing
        End If
        _drawing.Points.Add(pt)
        If _drawing.Points.Count = _drawing.MaximumNumberOfPointsOnCreation Then EndDrawing()
    End Sub

    ''' <summary>
    ''' With CloseOnCreation, the first point is added again at the end.
    ''' </summary>
    Private Sub EndDrawing()
        If _drawing Is Nothing Then Return
        If _drawing.CloseOnCreation Then _drawing.Points.Add(_drawing.Points(0))
        _drawing = Nothing
    End Sub

    Private Sub MoveMagnifier(ByVal location As Point)
        _magnifier.Location = PointToScreen(location + New Size(16, 16))
        _magnifier.Show()
        _magnifier.pnlImage.Invalidate()
    End Sub

    ''' <summary>
    ''' The image, masks and annotations around the dragged point at 4 x DisplayZoom.
    ''' </summary>
    Private Sub Magnifier_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim zoom As Single = 4 * _displayZoom
        Dim size As Size = _magnifier.pnlImage.ClientSize
        Draw(e.Graphics, size, zoom, Point.Round(New PointF(_lastPoint.X - size.Width / 2 / zoom, _lastPoint.Y - size.Height / 2 / zoom)))
    End Sub

    ''' <summary>
    ''' The part of the bitmap that a view of this size shows, the masks over it, then the
    ''' annotation containers.
    ''' </summary>
    Private Sub Draw(ByVal g As Graphics, ByVal size As Size, ByVal zoom As Single, ByVal offset As Point)
        If _bitmap IsNot Nothing Then
            Dim srcRect As Rectangle = Rectangle.Ceiling(Util.ClientToImageCoordinates(New Rectangle(Point.Empty, size), zoom, offset))
            srcRect.Intersect(New Rectangle(Point.Empty, _bitmap.Size))
            Dim dstRect As Rectangle = Util.ImageToClientCoordinates(srcRect, zoom, offset)
            g.InterpolationMode = InterpolationMode.NearestNeighbor
            g.DrawImage(_bitmap, dstRect, srcRect, GraphicsUnit.Pixel)
            _masks.Draw(g, _bitmap, srcRect, dstRect)
        End If
        _annotationContainers.Draw(g, zoom, offset)
    End Sub

End Class
