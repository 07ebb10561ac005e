Imports System.Drawing.Drawing2D
Imports Brirero.ImageProcessing

''' <summary>
''' A control that shows an image with its masks and annotation containers.
''' </summary>
Public Class AnnotatedImage
    Inherits UserControl

    Private _constantLineWidthAndFont As Boolean = True
    Private _displayZoom As Single = 1
    Private _selectedItem As Object
    Private _updating As Boolean = False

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
        End Set
    End Property

    Public Property Updating() As Boolean
        Get
            Return _updating
        End Get
        Set(ByVal Value As Boolean)
            _updating = Value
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

End Class
