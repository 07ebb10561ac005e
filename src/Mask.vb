' Wraps a palette-based mask bitmap with an on/off flag and draws it semi-transparently. The
' factories pass a region, a size and a color to ImageProcessing.Image1.FromRegion and wrap the
' bitmap it returns. Each constructor first lowers the palette alpha, and Draw then copies a
' source rectangle into a destination rectangle.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Public Class Mask

#Region "Class ColorMapSelect"

    Private m_bitmap As Bitmap
    Private m_enabled As Boolean = True

    Public Shared SelectedTransparency As Integer = 255
    Public Shared DefaultTransparency As Integer = 64

    Public Sub New(ByVal mask As Bitmap)
        Me.New(mask, True)
    End Sub
    Public Sub New(ByVal mask As Bitmap, ByVal enabled As Boolean)
        MyBase.New()
        m_bitmap = mask
        m_enabled = enabled
        ' DefaultTransparency is read only here, so changing it later leaves existing masks
        ' unchanged.
        SetColorMapTransparency(DefaultTransparency)
    End Sub
    Public Shared Function FromAnnotation(ByVal ann As Annotation, ByVal width As Integer, ByVal height As Integer) _
        As Mask
        Return FromRegion(ann.GetRegion, width, height, ann.Color)
    End Function
    Public Shared Function FromAnnotationContainer(ByVal annContainer As AnnotationContainer, ByVal width As Integer, ByVal height As Integer) As Mask
        Return FromRegion(annContainer.GetRegion, width, height, annContainer.Color)
    End Function

    Public ReadOnly Property Bitmap() As Bitmap
        Get
            Return m_bitmap
        End Get
    End Property
    Public Property Enabled() As Boolean
        Get
            Return Me.m_enabled
        End Get
        Set(ByVal Value As Boolean)
            Me.m_enabled = Value
        End Set
    End Property
    Public Shared Function FromRegion(ByVal region As Region, ByVal width As Integer, ByVal height As Integer, _
                               ByVal foreground As Color) As Mask
        Return New Mask(ImageProcessing.Image1.FromRegion(region, width, height, foreground))
    End Function


    Public Sub SetColorMapTransparency(ByVal transparency As Integer)
        ' Bitmap.Palette returns a copy, so edits made here take effect only once the palette is
        ' assigned back below.
        Dim colorPalette As ColorPalette = m_bitmap.Palette
        Dim i As Integer
        For i = 0 To colorPalette.Entries.Length - 1
            ' Entries with alpha 0 stay fully transparent so the background stays hidden; with
            ' transparency 64, an entry (255,200,0,0) becomes (64,200,0,0).
            If colorPalette.Entries(i).A > 0 Then
                colorPalette.Entries(i) = Color.FromArgb(transparency, colorPalette.Entries(i))
            End If
        Next i
        m_bitmap.Palette = colorPalette
    End Sub

    Friend Sub Draw(ByVal g As System.Drawing.Graphics, _
    ByVal srcRect As Rectangle, ByVal dstRect As Rectangle)
        ' Nearest-neighbor sampling keeps mask pixels as hard-edged blocks when zoomed, and this
        ' mode stays set on the caller's Graphics.
        g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
        g.DrawImage(Bitmap, dstRect, srcRect, GraphicsUnit.Pixel)
    End Sub

#End Region

End Class
