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

    Public Event Changed(ByVal sender As Object, ByVal e As AnnotatedImageChangedEventArgs)

    Public Sub New()
        MyBase.New()
        DoubleBuffered = True
    End Sub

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
