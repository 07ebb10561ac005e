' Holds a group of annotations that together form one region over an image. The group can be built
' from a 1-bit mask or from an SVG group, and it is written back as an SVG group. The collection's
' events report changes to the collection, to a point list or to an annotation; each one marks the
' combined region stale and is passed on as this object's own event. The region is rebuilt only on
' the next read of Region, by folding each annotation's region in collection order with its add
' mode. It then serves area, hit tests and the fill in Draw, and property setters raise Changed.
Option Strict On
Imports System.Xml
Imports System.Globalization
Imports System.Drawing.Imaging
Imports Brirero.ImageProcessing

Public Class AnnotationContainer
    Implements IDisposable
    Public Sub New()
        Me.New(Color.Transparent)
    End Sub
    ''' <summary>
    ''' Starts visible, enabled and with its region shown. The cache flag starts False because an
    ''' empty collection yields no region, so _region stays Nothing until the collection reports a
    ''' change.
    ''' </summary>
    Public Sub New(ByVal color As Color)
        _visible = True
        _regionVisible = True
        _enabled = True
        _color = color
        _needCachedObjectsUpdate = False
    End Sub
    ''' <summary>
    ''' Alpha used for mask-built containers, and for SVG groups saved with a fill opacity of 0, so
    ''' the color stays usable if RegionVisible is switched on later.
    ''' </summary>
    Public Shared DefaultOpacity As Integer = 64
    Public Shared Function FromImage(ByVal mask As Bitmap, ByVal image As Bitmap) As AnnotationContainer
        ' The scale is the image width over the mask width, so a 256-wide mask on a 1024-wide
        ' image gives 4.
        Return FromImage(mask, CSng(image.Width / mask.Width))
    End Function
    Public Shared Function FromImage(ByVal mask As Bitmap, ByVal scale As Single) As AnnotationContainer
        If mask.PixelFormat <> PixelFormat.Format1bppIndexed Then Throw New ArgumentException("Can only create an annotation container from a 1 bit image")
        Dim palet As ColorPalette = mask.Palette
        ' In a 1-bit palette, entry 1 is the color of the set pixels, and that color is combined
        ' here with DefaultOpacity.
        Dim container As New AnnotationContainer(Color.FromArgb(DefaultOpacity, palet.Entries(1)))

        ' Each inner array holds the border points of one object found in the mask.
        Dim objectPoints As Point()() = Image1.GetObjectBorderPoints(mask)
        Dim nrOfPoints As Integer = 0
        Dim i As Integer, j As Integer
        For i = 1 To container.Annotations.Count - 1
            container.Annotations.Remove(1)
        Next
        For i = 0 To objectPoints.GetUpperBound(0)
            Dim points As Point() = objectPoints(i)
            Dim scaledPoints As PointF() = New PointF(points.Length - 1) {}
            Dim anno As New Annotation
            For j = 0 To points.Length - 1
                ' Mask coordinates become image coordinates. With a scale of 4, the point (10,20)
                ' becomes (40,80).
                scaledPoints(j).X = points(j).X * scale
                scaledPoints(j).Y = points(j).Y * scale
            Next
            anno.PointSize = 0
            ' Each border is stored as a closed outline with no point markers drawn.
            anno.CloseOnCreation = True
            anno.Points.AddRange(scaledPoints)
            ' Keys are the object index as text ("0", "1", ...), so they are unique within the
            ' container.
            container.Annotations.Add(anno, i.ToString)
            nrOfPoints += objectPoints.GetUpperBound(0) + 1
        Next
        Return container
    End Function
    Public Shared Function FromXML(ByVal node As XmlNode) As AnnotationContainer
        Dim format As NumberFormatInfo = NumberFormatInfo.InvariantInfo
        ' Reads the fill color and the fill-opacity attribute, which must be present. The opacity
        ' is parsed with invariant culture so that "0.25" reads the same in every locale.
        Dim fillColor As Color = Util.WebColorToColor(node.Attributes.GetNamedItem("fill").Value)
        Dim alpha As Integer
        ' The opacity fraction is scaled to a byte alpha, for example 0.25 * 255 = 63.75, which
        ' rounds to 64.
        alpha = CInt(Math.Round(Single.Parse(node.Attributes.GetNamedItem("fill-opacity").Value, format) * 255))

        Dim container As New AnnotationContainer()
        ' An opacity of 0 is how ToXML stores a hidden region, so it is read back as RegionVisible
        ' False with the default alpha rather than a transparent color.
        If alpha > 0 Then
            container.Color = Color.FromArgb(alpha, fillColor)
            container.RegionVisible = True
        Else
            container.Color = Color.FromArgb(DefaultOpacity, fillColor)
            container.RegionVisible = False
        End If
        container.Text = Util.GetSVGText(node, "title")
        ' Only direct "g" children are read, and each one becomes one annotation.
        Dim annotationNodes As XmlNodeList = node.SelectNodes("g")
        For Each subnode As XmlNode In annotationNodes
            Dim anno As Annotation = Annotation.FromXML(subnode)
            Dim idAttr As XmlNode = subnode.Attributes.GetNamedItem("id")
            If Not idAttr Is Nothing Then
                container.Annotations.Add(anno, idAttr.Value)
            Else 'older schema
                ' Groups without their own id take the key from the id of their polyline child.
                Dim polyLineNode As XmlNode = subnode.SelectSingleNode("polyline")
                container.Annotations.Add(anno, polyLineNode.Attributes.GetNamedItem("id").Value)
            End If
        Next
        Return container
    End Function
#Region " IDisposable Support "
    ' Dispose() wordt door het ontwerp toegevoegd voor een correcte ondersteuning van Status
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Annotations are disposed only on an explicit Dispose. The cached region is disposed in both
    ''' cases.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Dim anno As Annotation
            For Each anno In _annotations
                anno.Dispose()
            Next
        End If
        If Not _region Is Nothing Then
            _region.Dispose()
        End If
    End Sub
#End Region
    ''' <summary>
    ''' The container passes itself as the collection's owner. WithEvents connects the collection's
    ''' events to the three handlers below.
    ''' </summary>
    Private WithEvents _annotations As New AnnotationCollection(Me)
    Private _text As String
    Private _regionVisible As Boolean = False
    Private _enabled As Boolean
    Private _needCachedObjectsUpdate As Boolean
    Private _visible As Boolean
    Private _textVisible As Boolean

    Private _color As Color
    Friend _annotatedImage As AnnotatedImage
    Friend _key As String
    Private _region As Region
    Private _updating As Boolean = False

    Public Event Changed As ChangedEventHandler
    Public Event AnnotationChanged As AnnotationChangedEventHandler
    Public Event AnnotationPointCollectionChanged As AnnotationPointCollectionChangedEventHandler
    Public Event AnnotationCollectionChanged As AnnotationCollectionChangedEventHandler
    ''' <summary>
    ''' All three handlers mark the cached region stale before raising their event, so that handlers
    ''' reading Region get a rebuilt one.
    ''' </summary>
    Private Sub Annotations_Changed(ByVal sender As Object, ByVal e As CollectionChangedEventArgs) Handles _annotations.Changed
        _needCachedObjectsUpdate = True
        RaiseEvent AnnotationCollectionChanged(sender, e)
    End Sub
    Private Sub AnnotationPoints_Changed(ByVal sender As Object, ByVal e As CollectionChangedEventArgs) Handles _annotations.AnnotationPointCollectionChanged
        _needCachedObjectsUpdate = True
        RaiseEvent AnnotationPointCollectionChanged(sender, e)
    End Sub
    Private Sub Annotation_Changed(ByVal sender As Object) Handles _annotations.AnnotationChanged
        _needCachedObjectsUpdate = True
        RaiseEvent AnnotationChanged(sender)
    End Sub
    Public ReadOnly Property Annotations() As AnnotationCollection
        Get
            Return _annotations
        End Get
    End Property
    Public ReadOnly Property AnnotatedImage() As AnnotatedImage
        Get
            Return _annotatedImage
        End Get
    End Property
    Public Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
        Set(ByVal Value As Boolean)
            _enabled = Value
            RaiseEvent Changed(Me)
        End Set
    End Property
    Public Property Visible() As Boolean
        Get
            Return _visible
        End Get
        Set(ByVal Value As Boolean)
            _visible = Value
            RaiseEvent Changed(Me)
        End Set
    End Property
    Public Property RegionVisible() As Boolean
        Get
            Return _regionVisible
        End Get
        Set(ByVal Value As Boolean)
            _regionVisible = Value
            RaiseEvent Changed(Me)
        End Set
    End Property
    Public ReadOnly Property Key() As String
        Get
            Return Me._key
        End Get
    End Property
    Public Property Text() As String
        Get
            Return Me._text
        End Get
        Set(ByVal Value As String)
            _text = Value
            RaiseEvent Changed(Me)
        End Set
    End Property
    Public Property Color() As Color
        Get
            Return Me._color
        End Get
        Set(ByVal Value As Color)
            _color = Value
            RaiseEvent Changed(Me)
        End Set
    End Property
    ''' <summary>
    ''' This getter is the only read path for the combined region, and it rebuilds the region first
    ''' if it is stale.
    ''' </summary>
    Private ReadOnly Property Region() As Region
        Get
            UpdateCachedObjects()
            Return _region
        End Get
    End Property
    Public Sub ToXML(ByVal SVG As XmlWriter)
        Dim format As NumberFormatInfo = NumberFormatInfo.InvariantInfo
        SVG.WriteStartElement("g")
        ' The Key becomes the group id, which FromXML uses again as the annotation key.
        SVG.WriteAttributeString("id", Key)
        SVG.WriteAttributeString("fill", Util.ColorToWebColor(Color))
        SVG.WriteAttributeString("fill-rule", "evenodd")

        If RegionVisible Then
            ' Writes the alpha as a fraction, so 64 becomes about 0.251 and is read back by
            ' FromXML as 64. A hidden region is written as 0.
            SVG.WriteAttributeString("fill-opacity", (Color.A / 255).ToString(format))
        Else
            SVG.WriteAttributeString("fill-opacity", "0")
        End If

        If Not Text Is Nothing Then
            SVG.WriteElementString("title", Text)
            If Annotations.Count > 0 Then
                If Annotations(0).Points.Count > 0 Then
                    ' The title is also drawn as size-12 text at the first point of the first
                    ' annotation, when such a point exists.
                    Util.AddSVGText(SVG, Text, Annotations(0).Points.Item(0), 12, Color, format)
                End If
            End If
        End If
        Dim anno As Annotation
        For Each anno In Annotations
            anno.ToXML(SVG)
        Next
        SVG.WriteEndElement()
    End Sub

    Public Sub Scale(ByVal sScale As Single)
        ' Requires an owning image, because AnnotatedImage is used without a check. Its Updating
        ' flag is True while every annotation's points are changed and False afterwards.
        Me.AnnotatedImage.Updating = True
        Dim anno As Annotation
        For Each anno In _annotations
            anno.Points.Scale(sScale)
        Next
        Me.AnnotatedImage.Updating = False
    End Sub
    Public Sub Move(ByVal dx As Single, ByVal dy As Single)
        Me.AnnotatedImage.Updating = True
        Dim anno As Annotation
        For Each anno In _annotations
            anno.Points.Move(dx, dy)
        Next
        Me.AnnotatedImage.Updating = False
    End Sub
    Public Function GetArea() As Single
        ' Requires an owning image. The area is measured by the owner on the combined region.
        Return _annotatedImage.GetArea(Me.Region)
    End Function
    Public Function GetRegion() As Region
        Dim rgn As Region = Me.Region
        If rgn Is Nothing Then
            Return Nothing
        Else
            ' Returns a copy, so callers cannot change the cached region and must dispose the copy
            ' themselves.
            Return rgn.Clone()
        End If
    End Function
    Private Sub CombineRegions(ByRef oCombinedRgn As Region, _
        ByVal oRgn As Region, ByVal iAddMode As Annotation.RegionAddMode)
        If Not oRgn Is Nothing Then
            If oCombinedRgn Is Nothing Then
                ' The accumulator starts as an empty region, so the first annotation is combined
                ' with nothing. With Union or Xor it becomes that annotation's shape; with
                ' Intersect it stays empty.
                oCombinedRgn = New Region
                oCombinedRgn.MakeEmpty()
            End If

            ' Annotations whose region is Nothing are skipped and leave the result unchanged.
            Select Case iAddMode
                Case Annotation.RegionAddMode.Complement
                    oCombinedRgn.Complement(oRgn)
                Case Annotation.RegionAddMode.Intersect
                    oCombinedRgn.Intersect(oRgn)
                Case Annotation.RegionAddMode.Union
                    oCombinedRgn.Union(oRgn)
                Case Annotation.RegionAddMode.XorMode
                    oCombinedRgn.Xor(oRgn)
            End Select
        End If
    End Sub
    Public Function IsVisible(ByVal oPt As Point) As Boolean
        ' Check if annotation region contains point
        Dim rgn As Region = Me.Region
        If rgn Is Nothing Then
            Return False
        Else
            ' Returns False when no annotation yields a region.
            Return rgn.IsVisible(oPt)
        End If
    End Function
    Public Function IsSelected() As Boolean
        ' Returns True if annotation is selected
        Dim bResult As Boolean = False
        ' A container without an owning image is never selected. Otherwise it is selected when it
        ' is the owner's SelectedItem.
        If Not StandAlone() Then
            If Me Is _annotatedImage.SelectedItem Then
                bResult = True
            End If
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' Rebuilds the combined region only when the collection, a point list or an annotation
    ''' has changed. _region stays Nothing until at least one annotation yields a region.
    ''' </summary>
    Private Sub UpdateCachedObjects()
        If _needCachedObjectsUpdate Then
            If Not _region Is Nothing Then
                ' The existing region object is reused and emptied rather than replaced, so the
                ' rebuild starts from nothing.
                _region.MakeEmpty()
            End If
            Dim oAnn As Annotation
            For Each oAnn In _annotations
                CombineRegions(_region, oAnn.Region, oAnn.AddMode)
            Next
            _needCachedObjectsUpdate = False
        End If
    End Sub
    Friend Sub Draw(ByVal g As Graphics, ByVal sZoom As Single)

        ' Outlines are drawn before the fill, and only when the container is visible and holds
        ' annotations.
        If _visible And (_annotations.Count > 0) Then
            Dim bIsSelected As Boolean = IsSelected()
            _annotations.Draw(g, sZoom, bIsSelected, _text)
            If _regionVisible AndAlso Me.Region IsNot Nothing Then
                Dim oBrush As SolidBrush
                If bIsSelected Then
                    ' A selected region is filled at double alpha, kept between 32 and 255. An
                    ' alpha of 64 gives 128, 10 gives 32 and 200 gives 255.
                    oBrush = New SolidBrush(Color.FromArgb _
                       (Math.Min(255, Math.Max(32, 2 * _color.A)), _color))
                Else
                    oBrush = New SolidBrush(_color)
                End If
                ' _region can be used directly because the Me.Region check above has just rebuilt
                ' it.
                g.FillRegion(oBrush, _region)
                oBrush.Dispose()
            End If
        End If
    End Sub
    ''' <summary>
    ''' A container counts as standalone when no owning image is assigned. _annotatedImage is
    ''' Friend, so any code in the same assembly can set it.
    ''' </summary>
    Private Function StandAlone() As Boolean
        Dim bStandAlone As Boolean = True
        If Not _annotatedImage Is Nothing Then
            bStandAlone = False
        End If
        Return bStandAlone
    End Function
    Public Delegate Sub ChangedEventHandler(ByVal sender As Object)
    Public Delegate Sub AnnotationChangedEventHandler(ByVal sender As Object)
    Public Delegate Sub AnnotationPointCollectionChangedEventHandler(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
    Public Delegate Sub AnnotationCollectionChangedEventHandler(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
End Class
