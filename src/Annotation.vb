' Annotation is a polygon that carries display settings (colour, text, point size, line width,
' visibility) and keeps a cached GraphicsPath and Region built from its points. Any change to the
' point collection marks both caches dirty, and they are rebuilt on the next Path or Region
' access. Hit tests and Draw use the cached path. When the annotation is attached to a container
' with an image, they scale sizes by that image's DisplayZoom. FromXML and ToXML read and write an
' SVG-like group with a title, label text, an optional square marker and a polyline of
' comma-separated coordinates in invariant culture.
Option Strict On

Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Xml
Imports Brirero.Polygons


''' <summary>
''' Annotation is an <see cref="Brirero.Polygons.Polygon">Polygon</see> 
''' having an Annotation. In general, Annotations are small 
''' comments related to certain features of an image.
''' </summary>
Partial Public Class Annotation
  Inherits Brirero.Polygons.Polygon

#Region " VARIABLES AND PROPERTIES "

#Region " VARIABLES "

  ''' <summary>
  ''' Sentinel meaning "no vertex". IsPointVisible returns it when nothing is hit, and Draw compares
  ''' SelectedPointIndex against it before indexing _points.
  ''' </summary>
  Public Const NO_POINT As Integer = -1

  ''' <summary>
  ''' Minimum side of the square used to pick a vertex. IsPointVisible uses the larger of this and
  ''' PointSize, so tiny markers can still be clicked.
  ''' </summary>
  Private Const ANNOTATIONPOINT_MIN_SELECTION_SIZE As Integer = 5
  ''' <summary>
  ''' Minimum pen width for outline hit testing, so thin lines can still be picked.
  ''' </summary>
  Private Const ANNOTATION_MIN_SELECTION_WIDTH As Integer = 3
  ''' <summary>
  ''' Added to both X and Y of the anchor point, so the label sits below and to the right of the
  ''' first vertex.
  ''' </summary>
  Private Const ANNOTATION_TEXT_OFFSET As Integer = 7

  Private _color As Color
  Private _visible As Boolean = True
  Private _closeOnCreation As Boolean = True
  Private _enabled As Boolean = True
  Private _text As String
  Private _AddMode As RegionAddMode = RegionAddMode.XorMode
  ''' <summary>
  ''' -1 means creation is not limited to a number of points.
  ''' </summary>
  Private _maximumNumberOfPointsOnCreation As Integer = -1
  Private _pointSize As Integer = 3
  Private _lineWidth As Integer = 1
  Private _fontSize As Integer = 8

  ''' <summary>
  ''' Index into Points of the selected vertex. PointsChanged_EventHandler clamps it after removals
  ''' and insertions.
  ''' </summary>
  Private _selectedPointIndex As Integer = NO_POINT
  ''' <summary>
  ''' When True, GetDrawUnit returns 1, so marker, line and font sizes are in image units and grow
  ''' with zoom. Otherwise they are divided by zoom.
  ''' </summary>
  Private _ImageDimensions As Boolean = False

  ''' <summary>
  ''' Cached outline. It is replaced and disposed by UpdateCachedPath whenever needPathUpdate is
  ''' set.
  ''' </summary>
  Private _path As New GraphicsPath()
  Private _region As Region
  ''' <summary>
  ''' Dirty flags. PointsChanged_EventHandler sets them and UpdateCachedPath and UpdateCachedRegion
  ''' clear them.
  ''' </summary>
  Private needPathUpdate As Boolean = True
  Private needRegionUpdate As Boolean = True

  ''' <summary>
  ''' While True, the FontSize, PointSize and LineWidth setters skip raising Changed.
  ''' </summary>
  Private _updating As Boolean = False

  ''' <summary>
  ''' StandAlone reads this to decide whether zoom scaling and selection checks apply.
  ''' </summary>
  Friend _annotationContainer As AnnotationContainer
  ''' <summary>
  ''' Written as the id of the SVG group and used to build the marker id in ToXML.
  ''' </summary>
  Friend _key As String

#End Region

#Region " PROPERTIES "

  ''' <summary>
  ''' Not validated here. Draw indexes _points with it, so it must be NO_POINT or a valid index.
  ''' </summary>
  Public Property SelectedPointIndex() As Integer
    Get
      Return _selectedPointIndex
    End Get
    Set(ByVal Value As Integer)
      _selectedPointIndex = Value
    End Set
  End Property

  Public Property ImageDimensions() As Boolean
    Get
      Return _ImageDimensions
    End Get
    Set(ByVal Value As Boolean)
      _ImageDimensions = Value
    End Set
  End Property

  Public ReadOnly Property Key() As String
    Get
      Return _key
    End Get
  End Property

  ''' <summary> Specifies how this annotation should be added to the 'total' ROI </summary>
  Public Property AddMode() As RegionAddMode
    Get
      Return _AddMode
    End Get
    Set(ByVal Value As RegionAddMode)
      _AddMode = Value
      ' Display setters raise Changed so listeners can redraw. CloseOnCreation and
      ' MaximumNumberOfPointsOnCreation do not raise it.
      RaiseEvent Changed(Me)
    End Set
  End Property

  ''' <summary> Get or set the color of the annotation </summary>
  Public Property Color() As Color
    Get
      Return _color
    End Get
    Set(ByVal Value As Color)
      _color = Value
      RaiseEvent Changed(Me)
    End Set
  End Property

  ''' <summary> Get or set the visibility of the annotation </summary>
  Public Property Visible() As Boolean
    Get
      Return _visible
    End Get
    Set(ByVal Value As Boolean)
      _visible = Value
      RaiseEvent Changed(Me)
    End Set
  End Property

  ''' <summary> Get or set the enabled property of the annotation. Use this to prevent an annotation from being changed. </summary>
  Public Property Enabled() As Boolean
    Get
      Return _enabled
    End Get
    Set(ByVal Value As Boolean)
      _enabled = Value
      RaiseEvent Changed(Me)
    End Set
  End Property

  ''' <summary> Get or set the text associated with this annotation </summary>
  Public Property Text() As String
    Get
      Return _text
    End Get
    Set(ByVal Value As String)
      _text = Value
      RaiseEvent Changed(Me)
    End Set
  End Property

  ''' <summary> 
  ''' Set or get to actively close the Polygon when it is created by the user. When set to true 
  ''' the first point and last point need not be brought together actively by the user. 
  ''' This might be handy for 'rectangles', 'triangles', etc.
  ''' </summary>
  Public Property CloseOnCreation() As Boolean
    Get
      Return _closeOnCreation
    End Get
    Set(ByVal Value As Boolean)
      _closeOnCreation = Value
    End Set
  End Property

  ''' <summary>
  ''' Set or get to restrict the maximum number of points that a Polygon can have upon creation by the user. 
  ''' When set to -1, creation of a Polygon can continue indefinitly. 
  ''' This might for instance be handy for Polygons of 'rectangles', 'triangles', etc.
  ''' </summary>
  Public Property MaximumNumberOfPointsOnCreation() As Integer
    Get
      Return _maximumNumberOfPointsOnCreation
    End Get
    Set(ByVal Value As Integer)
      _maximumNumberOfPointsOnCreation = Value
    End Set
  End Property

  ''' <summary> Get or set the font size </summary>
  Public Property FontSize() As Integer
    Get
      Return _fontSize
    End Get
    Set(ByVal Value As Integer)
      _fontSize = Value
      If _updating = False Then
        RaiseEvent Changed(Me)
      End If
    End Set
  End Property

  ''' <summary> Get or set the size of the points </summary>
  Public Property PointSize() As Integer
    Get
      Return _pointSize
    End Get
    Set(ByVal Value As Integer)
      _pointSize = Value
      If _updating = False Then
        RaiseEvent Changed(Me)
      End If
    End Set
  End Property

  ''' <summary> Get or set the linewidth </summary>
  Public Property LineWidth() As Integer
    Get
      Return _lineWidth
    End Get
    Set(ByVal Value As Integer)
      _lineWidth = Value
      If _updating = False Then
        RaiseEvent Changed(Me)
      End If
    End Set
  End Property

  Public ReadOnly Property AnnotationContainer() As AnnotationContainer
    Get
      Return _annotationContainer
    End Get
  End Property

  ''' <summary>
  ''' Get reference to the Region representing the annotation.
  ''' </summary>
  Friend ReadOnly Property Region() As Region
    Get
      ' Rebuilds the cached region if the points changed; it is Nothing with fewer than two
      ' points. The returned object is the cache itself, so callers must not dispose it; GetRegion
      ' hands out a clone for that purpose.
      UpdateCachedRegion()
      Return _region
    End Get
  End Property
  ''' <summary>
  ''' Get reference to the Path representing the annotation.
  ''' </summary>
  Friend ReadOnly Property Path() As GraphicsPath
    Get
      ' Returns the cached path object itself. It is disposed on the next rebuild after a point
      ' change, so callers should neither keep it across changes nor dispose it.
      UpdateCachedPath()
      Return _path
    End Get
  End Property

#End Region

#End Region

#Region " DE/CONSTRUCTOR "

  Public Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' Handles the base class Changed event for the point collection. It marks both caches dirty,
  ''' clamps the selection, and re-raises the event as PointsChanged with this annotation as sender.
  ''' </summary>
  Private Sub PointsChanged_EventHandler(ByVal sender As Object, ByVal e As CollectionChangedEventArgs) Handles MyBase.Changed
    needPathUpdate = True
    needRegionUpdate = True

    Dim argsout As New CollectionChangedEventArgs
    With argsout
      .Type = e.Type
      .Item = e.Item
    End With
    Select Case e.Type
      Case CollectionChangedEventArgs.EventType.Cleared
      ' Only removal can shrink the list. For example, with 3 points and index 2 selected,
      ' removing a point leaves Count 2 and the index becomes 1. Removing the last remaining point
      ' sets it to -1, which equals NO_POINT.
      Case CollectionChangedEventArgs.EventType.ItemSet, CollectionChangedEventArgs.EventType.ItemRemoved
        If e.Type = CollectionChangedEventArgs.EventType.ItemRemoved And _
        _selectedPointIndex >= _points.Count Then
          _selectedPointIndex = _points.Count - 1
        End If
      Case CollectionChangedEventArgs.EventType.ItemAdded
      Case CollectionChangedEventArgs.EventType.ItemInserted
        If _selectedPointIndex >= _points.Count Then
          _selectedPointIndex = _points.Count - 1
        End If
    End Select

    RaiseEvent PointsChanged(Me, argsout)
  End Sub

  Public Sub New(ByVal poly As Polygon)
    Me.New()
    ' Copies only the coordinates, converting the base collection to a PointF array. Style
    ' settings keep their defaults.
    Points.AddRange(DirectCast(poly.Points.ToArray(GetType(PointF)), PointF()))
  End Sub

  ''' <summary>
  ''' Copies style settings only; points, key, container and selection are not copied. Fields are
  ''' assigned directly, so no Changed event is raised.
  ''' </summary>
  Public Sub New(ByVal ann As Annotation)
    Me.New()
    _text = ann.Text
    _color = ann.Color
    _visible = ann.Visible
    _enabled = ann.Enabled
    _AddMode = ann.AddMode
    _pointSize = ann.PointSize
    _lineWidth = ann.LineWidth
    _fontSize = ann.FontSize
    _maximumNumberOfPointsOnCreation = ann.MaximumNumberOfPointsOnCreation
    _closeOnCreation = ann.CloseOnCreation
  End Sub

  'XML deserialization  (Factory method)
  Public Shared Function FromXML(ByVal node As XmlNode) As Annotation

    Dim ann As New Annotation()
    ' Invariant culture keeps '.' as the decimal separator, matching what ToXML writes.
    Dim ni As NumberFormatInfo = System.Globalization.NumberFormatInfo.InvariantInfo

    'Name
    ann.Text = Util.GetSVGText(node, "title")
    'Font Size
    ann.FontSize = Util.GetSVGTextFontSize(node, "text")

    'Marker
    Dim polyline As XmlNode
    ' The marker's marker-height becomes PointSize. With no marker, PointSize is 0, which makes
    ' ToXML omit the marker again.
    Dim marker As XmlNode = node.SelectSingleNode("./defs/Marker")
    If marker IsNot Nothing Then
      ' GetNamedItem returns Nothing when the attribute is missing, so a Marker without
      ' marker-height throws here.
      ann.PointSize = Integer.Parse(marker.Attributes.GetNamedItem("marker-height").Value)
    Else
      ann.PointSize = 0
    End If

    ' With no polyline the annotation keeps no points and default colour and line width. If a
    ' polyline exists, its stroke and stroke-width attributes are required.
    polyline = node.SelectSingleNode("polyline")
    If polyline IsNot Nothing Then
      Dim pointsNode As XmlNode
      Dim sLineWidth As String = polyline.Attributes.GetNamedItem("stroke-width").Value
      ann.Color = Util.WebColorToColor(polyline.Attributes.GetNamedItem("stroke").Value)
      ann.LineWidth = CInt(sLineWidth)

      'Points
      pointsNode = polyline.Attributes.GetNamedItem("points")
      If pointsNode IsNot Nothing Then
        Dim i As Int32
        Dim ptf As System.Drawing.PointF()
        Dim sa As String()
        Dim sPoints As String = pointsNode.Value
        sPoints = sPoints.Trim()
        ' Coordinates are stored as one flat list x,y,x,y. For example, "1.5,2,3,4" gives the
        ' points (1.5,2) and (3,4).
        sa = sPoints.Split(","c)

        ' An odd count drops the last value. "1,2,3,4," splits into five items with an empty last
        ' one, which is removed, leaving two points. An empty string gives one empty item, which
        ' is removed, leaving a zero-length array.
        If (sa.Length Mod 2) <> 0 Then
          ReDim Preserve sa(sa.Length - 2)
        End If
        ' Array sized to half the value count. For 4 values the upper bound is 1, giving two
        ' points; for 0 values it is -1, giving an empty array.
        ReDim ptf(sa.Length \ 2 - 1)
        For i = 0 To sa.Length - 1 Step 2
          ptf(i \ 2).X = Single.Parse(sa(i), ni)
          ptf(i \ 2).Y = Single.Parse(sa(i + 1), ni)
        Next
        ann.Points.AddRange(ptf)
      End If
    End If
    Return ann
  End Function

  'XML serialization
  Public Sub ToXML(ByVal SVG As XmlWriter)
    Dim ni As NumberFormatInfo = System.Globalization.NumberFormatInfo.InvariantInfo


    SVG.WriteStartElement("g")
    SVG.WriteAttributeString("id", Key)
    Dim pt As PointF
    Dim markerId As String = "M" & Key 'adds a 'M' to avoid errors while processing the XML (cannot start with a digit)

    'Write line attributes
    Dim s As String
    ' The marker is written only for a positive PointSize; FromXML reads marker-height back into
    ' PointSize.
    If PointSize > 0 Then
      SVG.WriteStartElement("defs")
      SVG.WriteStartElement("Marker")
      SVG.WriteAttributeString("id", markerId)
      SVG.WriteAttributeString("markerUnits", "strokeWidth")
      SVG.WriteAttributeString("orient", "auto")
      SVG.WriteAttributeString("marker-height", CStr(PointSize))
      SVG.WriteAttributeString("marker-width", CStr(PointSize))
      SVG.WriteStartElement("path")
      ' Square outline of side PointSize. For PointSize 3 this is "M 0 0 L 0 3 3 3 3 0 z".
      SVG.WriteAttributeString("d", "M 0 0 L 0 " & PointSize & " " & PointSize & " " & PointSize & " " & PointSize & " 0 z")
      SVG.WriteEndElement()
      SVG.WriteEndElement()
      SVG.WriteEndElement()
    End If

    'Write name and font attributes
    If Not Text Is Nothing Then
      SVG.WriteElementString("title", Text)
      If Points.Count > 0 Then
        Util.AddSVGText(SVG, Text, Points(0), FontSize, Color, ni) ' text should be relating to origin coordinate (pt)
      End If
    End If


    'Write points
    SVG.WriteStartElement("polyline")
    SVG.WriteAttributeString("stroke", Util.ColorToWebColor(Color))
    SVG.WriteAttributeString("stroke-width", CStr(LineWidth))
    If PointSize > 0 Then SVG.WriteAttributeString("marker", "url(#" & markerId & ")")
    ' Builds "x,y,x,y" and trims the trailing comma. For (1,2) and (3.5,4) this gives "1,2,3.5,4".
    ' With no points the attribute is omitted, and FromXML then adds none.
    s = ""
    For Each pt In Points
      s &= pt.X.ToString(ni) & "," & pt.Y.ToString(ni) & ","
    Next
    If s.Length > 0 Then
      s = s.Substring(0, s.Length - 1)    ' get rid of last ","
      SVG.WriteAttributeString("points", s)
    End If
    SVG.WriteEndElement() ' polyline
    ' Closes the "g" group opened at the start.
    SVG.WriteEndElement()
  End Sub


#Region " Dispose              "

  ''' <summary>
  ''' Releases the cached path and region.
  ''' </summary>
  Public Sub Dispose()
    Me.Dispose(True)
    ' Take yourself off the Finalization queue 
    ' to prevent finalization code for this object
    ' from executing a second time.
    GC.SuppressFinalize(Me)

  End Sub

  Protected Sub Dispose(ByVal disposing As Boolean)
    If Not _region Is Nothing Then _region.Dispose()
    _path.Dispose()
  End Sub


#End Region

#End Region

#Region " PUBLIC METHODS "

  Public Event Changed(ByVal sender As Object)
  Public Event PointsChanged(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)

  ''' <summary>
  ''' A region exists only for two or more points, so empty and single-point annotations always
  ''' return False here. IsOutlineVisible handles the single-point case.
  ''' </summary>
  Public Function IsVisible(ByVal oPt As Point) As Boolean
    Dim theRegion As Region = Region

    If theRegion Is Nothing Then
      Return False
    End If

    Return theRegion.IsVisible(oPt)
  End Function

  ''' <summary>
  ''' The test pen width is the larger of the line width and the minimum drag width, adjusted for
  ''' zoom. For example, with zoom 4 and ConstantLineWidthAndFont False, LineWidth 1 becomes 4
  ''' against 3, giving 4. With ConstantLineWidthAndFont True, the drag width becomes 3/4 = 0.75
  ''' against 1, giving 1.
  ''' </summary>
  Public Function IsOutlineVisible(ByVal pt As PointF) As Boolean
    If Points.Count > 1 Then
      Dim pn As Pen

      Dim widthPen As Single = LineWidth       'Width in pixels
      Dim widthDrag As Single = ANNOTATION_MIN_SELECTION_WIDTH        'Width in pixels

      If StandAlone() = False Then
        If AnnotationContainer.AnnotatedImage.ConstantLineWidthAndFont = False Then
          'Taking into account the zoom of the AnnotatedImage
          widthPen *= AnnotationContainer.AnnotatedImage.DisplayZoom
        Else
          'Taking into account the zoom of the AnnotatedImage
          widthDrag /= AnnotationContainer.AnnotatedImage.DisplayZoom
        End If
      End If

      ' Only the pen width matters to IsOutlineVisible; the colour is irrelevant.
      pn = New Pen(Color.Black, Math.Max(widthPen, widthDrag))

      Dim hit As Boolean = Path.IsOutlineVisible(pt, pn)
      pn.Dispose()
      Return hit

    ElseIf Points.Count = 1 Then
      If IsPointVisible(pt) > NO_POINT Then Return True
      Return False
    End If

    Return False
  End Function

  ''' <summary>
  ''' Returns the index of the first vertex inside a square centred on pt, so the lowest index wins
  ''' when markers overlap. For example, a standalone annotation with PointSize 3 uses max(3,5) = 5,
  ''' a square from pt-2.5 to pt+2.5.
  ''' </summary>
  Public Function IsPointVisible(ByVal pt As PointF) As Integer
    Dim MIN_SELECTION_SIZE As Single = ANNOTATIONPOINT_MIN_SELECTION_SIZE
    Dim curDia As Single = PointSize

    If StandAlone() = False Then
      If AnnotationContainer.AnnotatedImage.ConstantLineWidthAndFont = False Then
        'Taking into account the zoom of the AnnotatedImage
        curDia *= AnnotationContainer.AnnotatedImage.DisplayZoom
      Else
        'Taking into account the zoom of the AnnotatedImage
        MIN_SELECTION_SIZE /= AnnotationContainer.AnnotatedImage.DisplayZoom
      End If
    End If

    Dim halfDia As Single = Math.Max(curDia, MIN_SELECTION_SIZE) / 2
    Dim dia As Single = 2 * halfDia
    Dim rect As New RectangleF(pt.X - halfDia, pt.Y - halfDia, dia, dia)
    Dim i As Integer
    For i = 0 To Points.Count - 1
      If rect.Contains(Points(i)) Then Return i
    Next

    Return NO_POINT
  End Function

  ''' <summary>
  ''' True only when attached and the image's SelectedItem is this same object by reference.
  ''' </summary>
  Public Function IsSelected() As Boolean
    Dim selected As Boolean = False

    If StandAlone() = False Then
      If Object.ReferenceEquals(Me, AnnotationContainer.AnnotatedImage.SelectedItem) Then
        selected = True
      End If
    End If

    Return selected
  End Function

  ''' <summary>
  ''' Returns a clone, so the caller owns it and may dispose it without touching the cache. Returns
  ''' Nothing for fewer than two points.
  ''' </summary>
  Public Overrides Function GetRegion() As Region
    Dim tmpRegion As Region = Region

    If tmpRegion Is Nothing Then
      Return Nothing
    End If

    Return tmpRegion.Clone
  End Function

  ''' <summary>
  ''' Draws in one of two styles. The normal style uses coloured outline, markers and label. The
  ''' emphasised style uses a black-and-white dashed outline with white-filled, outlined markers and
  ''' larger text. containerText, when set, prefixes the label as "container:text".
  ''' </summary>
  Friend Sub Draw(ByVal g As Graphics, ByVal zoom As Single, ByVal containerSelected As Boolean, ByVal containerText As String)
    If Not Me.Visible OrElse _points.Count = 0 Then Exit Sub
    Dim path As GraphicsPath = Me.Path
    Dim br As SolidBrush
    Dim drawUnit As Single
    Dim fontSize As Single
    Dim pointInPath As PointF

    ' A single point has no usable path points, so the label and marker anchor directly on that
    ' point.
    If _points.Count = 1 Then
      pointInPath = _points(0)
    Else
      pointInPath = path.PathPoints(0)
    End If

    drawUnit = Me.GetDrawUnit(zoom)
    Dim pen As Pen = Me.GetBasicLinePen(drawUnit, zoom)

    ' And binds tighter than Or. The normal style is used when neither this annotation nor its
    ' container is selected, or when this annotation is selected with a vertex chosen.
    If Not (Me.IsSelected() Or containerSelected) Or Me.IsSelected() And Me.SelectedPointIndex <> NO_POINT Then
      If Me._lineWidth > 0 And _points.Count > 1 Then
        g.DrawPath(pen, path)
      End If
      br = New SolidBrush(Me._color)
      If _points.Count > 1 Then
        ' Each vertex gets a filled square of side PointSize*drawUnit.
        g.FillRectangles(br, Util.PointToRectangle(path.PathPoints, Me._pointSize * drawUnit))
      Else
        g.FillRectangle(br, Util.PointToRectangle(pointInPath, Me._pointSize * drawUnit))
      End If
      Dim sText As String = Me._text
      If sText IsNot Nothing AndAlso sText.Length > 0 Then
        If containerText IsNot Nothing AndAlso containerText.Length > 0 Then sText = containerText & ":" & sText
        ' The font is never smaller than 8/zoom, which multiplied by zoom gives 8.
        fontSize = Math.Max(Me._fontSize * drawUnit, 8 / zoom)
        Dim font As New Font(FontFamily.GenericSansSerif, fontSize, FontStyle.Bold)
        g.DrawString(sText, font, br, pointInPath.X + ANNOTATION_TEXT_OFFSET, pointInPath.Y + ANNOTATION_TEXT_OFFSET)
        font.Dispose()
      End If
      ' Marks the selected vertex as a white square with a black border, reusing the same brush
      ' and pen.
      If Me.SelectedPointIndex <> NO_POINT Then
        br.Color = Color.White
        pen.Color = Color.Black
        pen.Width = Math.Min(2 * drawUnit, 1 / zoom)

        Dim rect As RectangleF = Util.PointToRectangle(Me._points.Item(SelectedPointIndex), Me._pointSize * drawUnit)
        g.FillRectangle(br, rect)
        g.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height)
      End If
    Else
      ' Draws the outline twice with 3-on, 3-off dashes, the second pass shifted by one dash. This
      ' alternates white and black segments that show on any background.
      If Me._lineWidth > 0 And _points.Count > 1 Then
        Dim dashValues() As Single = New Single() {3, 3}

        pen.Color = Color.White
        pen.DashPattern = dashValues
        g.DrawPath(pen, path)
        pen.DashOffset = pen.DashPattern(0)
        pen.Color = Color.Black
        g.DrawPath(pen, path)
      End If
      ' Collects marker squares and label glyphs into one path, which is then outlined and filled
      ' white.
      Dim pathEmphasize As New GraphicsPath
      If _points.Count > 1 Then
        Dim pts() As PointF = path.PathPoints
        ' For closed point lists the last path point is dropped before the marker squares are
        ' added.
        If _points.IsClosed Then
          ReDim Preserve pts(UBound(pts) - 1)
        End If
        pathEmphasize.AddRectangles(Util.PointToRectangle(pts, drawUnit * Me._pointSize))
      Else
        pathEmphasize.AddRectangle(Util.PointToRectangle(pointInPath, drawUnit * Me._pointSize))
      End If
      Dim sText As String = Me._text
      If sText IsNot Nothing AndAlso sText.Length > 0 Then
        If containerText IsNot Nothing AndAlso containerText.Length > 0 Then sText = containerText & ":" & _text
        ' Emphasised text is 4 larger than the normal font size, with a floor of 12/zoom.
        fontSize = Math.Max((Me._fontSize + 4) * drawUnit, 12 / zoom)
        pathEmphasize.AddString(sText, FontFamily.GenericSansSerif, _
        FontStyle.Bold, fontSize, New PointF( _
         pointInPath.X + ANNOTATION_TEXT_OFFSET, pointInPath.Y + ANNOTATION_TEXT_OFFSET), StringFormat.GenericDefault)
      End If

      br = New SolidBrush(Color.White)
      pen.DashStyle = Drawing2D.DashStyle.Solid
      pen.Width = Math.Min(2 * drawUnit, 1 / zoom)
      g.DrawPath(pen, pathEmphasize)
      g.FillPath(br, pathEmphasize)
      pathEmphasize.Dispose()
      br.Dispose()
      pen.Dispose()
    End If
    pen.Dispose()
    br.Dispose()
  End Sub

  ''' <summary>
  ''' The width is at least 0.5/zoom. For example, at zoom 2 with ImageDimensions False, drawUnit is
  ''' 0.5, so LineWidth 1 gives 0.5 against a floor of 0.25, which is 0.5. Round joins and caps give
  ''' smooth corners.
  ''' </summary>
  Friend Function GetBasicLinePen(ByVal drawUnit As Single, ByVal zoom As Single) As Pen
    Dim pn As New Pen(_color, CSng(Math.Max(drawUnit * _lineWidth, 0.5 / zoom)))
    pn.LineJoin = Drawing2D.LineJoin.Round
    pn.EndCap = Drawing2D.LineCap.Round
    pn.StartCap = Drawing2D.LineCap.Round
    Return pn
  End Function

  ''' <summary>
  ''' Converts size settings to drawing units. At zoom 4 this returns 0.25 unless ImageDimensions is
  ''' set, so a PointSize 3 marker spans 0.75 units, which multiplied by the zoom gives 3 again.
  ''' </summary>
  Friend Function GetDrawUnit(ByVal zoom As Single) As Single
    If _ImageDimensions Then
      Return 1
    Else
      Return 1 / zoom
    End If
  End Function

#End Region

#Region " PRIVATE METHODS "

  ''' <summary>
  ''' Disposes the old region before replacing it. CreateRegion reads Path, so a dirty path is
  ''' rebuilt first.
  ''' </summary>
  Private Sub UpdateCachedRegion()
    If Me.needRegionUpdate Then
      If Not _region Is Nothing Then _region.Dispose()
      _region = Me.CreateRegion()
      Me.needRegionUpdate = False
    End If
  End Sub

  Private Sub UpdateCachedPath()
    If Me.needPathUpdate Then
      _path.Dispose()
      _path = Me.CreateGraphicsPath()
      Me.needPathUpdate = False
    End If
  End Sub

  ''' <summary>
  ''' Fewer than two points cannot form an area, so no region is created.
  ''' </summary>
  Private Function CreateRegion() As Region
    If Points.Count > 1 Then
      Return New Region(Me.Path)
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' True unless both a container and its image are set; callers then skip zoom scaling and
  ''' selection checks.
  ''' </summary>
  Private Function StandAlone() As Boolean
    Dim sa As Boolean = True

    If _annotationContainer IsNot Nothing AndAlso _annotationContainer._annotatedImage IsNot Nothing Then sa = False

    Return sa
  End Function

#Region " GetBoundingBox "


  ''' <summary>
  ''' Box around a vertex and its neighbours; with fewer than three points it covers all points. For
  ''' a closed list of 5 points, index 0 pairs with indices 1 and 3, and index 4 wraps its next
  ''' neighbour to 1. An open list uses one neighbour at either end.
  ''' </summary>
  Private Function GetBoundingBox(ByVal index As Integer) As Rectangle
    If Points.Count > 2 Then
      If Points.IsClosed Then
        Dim ind1 As Integer = index + 1
        If ind1 = Points.Count Then
          ind1 = 1
        End If
        Dim ind2 As Integer = index - 1
        If ind2 < 0 Then
          ind2 = Points.Count - 2
        End If
        Return GetBoundingBox(Points(index), Points(ind1), Points(ind2))
      Else
        If index = Points.Count - 1 Then
          Return GetBoundingBox(Points(index), Points(index - 1))
        ElseIf index = 0 Then
          Return GetBoundingBox(Points(index), Points(index + 1))
        Else
          Return GetBoundingBox(Points(index), Points(index + 1), Points(index - 1))
        End If
      End If
    Else
      Return GetBoundingBox()
    End If

  End Function

  ''' <summary>
  ''' Box around all points, minimums floored and maximums ceiled.
  ''' </summary>
  Private Function GetBoundingBox() As Rectangle
    Dim maxX As Integer = -System.Int32.MaxValue
    Dim maxY As Integer = -System.Int32.MaxValue
    Dim minX As Integer = System.Int32.MaxValue
    Dim minY As Integer = System.Int32.MaxValue

    For Each pt As PointF In Points
      ' Maxima are ceiled and minima floored so fractional points lie inside. For example, X
      ' values 1.2 and 3.7 give a minimum of 1, a maximum of 4 and a width of 3.
      If pt.X > maxX Then maxX = CInt(Math.Ceiling(pt.X))
      If pt.Y > maxY Then maxY = CInt(Math.Ceiling(pt.Y))
      If pt.X < minX Then minX = CInt(Math.Floor(pt.X))
      If pt.Y < minY Then minY = CInt(Math.Floor(pt.Y))
    Next
    Return New Rectangle(minX, minY, maxX - minX, maxY - minY)
  End Function

  ''' <summary>
  ''' Get bounding box
  ''' </summary>
  Private Function GetBoundingBox(ByVal pt1 As PointF, ByVal index As Integer) As Rectangle
    ' Widens the vertex box from GetBoundingBox(index) so that it also contains pt1.
    Dim rect As Rectangle = GetBoundingBox(index)
    Dim right As Integer = rect.Right
    Dim bottom As Integer = rect.Bottom
    rect.X = CInt(Math.Floor(Math.Min(rect.X, pt1.X)))
    rect.Y = CInt(Math.Floor(Math.Min(rect.Y, pt1.Y)))
    rect.Width = CInt(Math.Ceiling(Math.Max(right - rect.X, pt1.X - rect.X)))
    rect.Height = CInt(Math.Ceiling(Math.Max(bottom - rect.Y, pt1.Y - rect.Y)))

    Return rect
  End Function
  ''' <summary>
  ''' Same floor and ceiling rule as the all-points overload, applied to two points.
  ''' </summary>
  Private Function GetBoundingBox(ByVal pt1 As PointF, ByVal pt2 As PointF) As Rectangle
    Dim maxX As Integer = -System.Int32.MaxValue
    Dim maxY As Integer = -System.Int32.MaxValue
    Dim minX As Integer = System.Int32.MaxValue
    Dim minY As Integer = System.Int32.MaxValue

    'Use PointF
    If pt1.X > maxX Then maxX = CInt(Math.Ceiling(pt1.X))
    If pt1.Y > maxY Then maxY = CInt(Math.Ceiling(pt1.Y))
    If pt1.X < minX Then minX = CInt(Math.Floor(pt1.X))
    If pt1.Y < minY Then minY = CInt(Math.Floor(pt1.Y))
    If pt2.X > maxX Then maxX = CInt(Math.Ceiling(pt2.X))
    If pt2.Y > maxY Then maxY = CInt(Math.Ceiling(pt2.Y))
    If pt2.X < minX Then minX = CInt(Math.Floor(pt2.X))
    If pt2.Y < minY Then minY = CInt(Math.Floor(pt2.Y))

    Return New Rectangle(minX, minY, maxX - minX, maxY - minY)
  End Function

  ''' <summary>
  ''' Same rule applied to three points; used for a vertex with two neighbours.
  ''' </summary>
  Private Function GetBoundingBox(ByVal pt1 As PointF, ByVal pt2 As PointF, ByVal pt3 As PointF) As Rectangle
    Dim maxX As Integer = -System.Int32.MaxValue
    Dim maxY As Integer = -System.Int32.MaxValue
    Dim minX As Integer = System.Int32.MaxValue
    Dim minY As Integer = System.Int32.MaxValue

    'Use PointF
    If pt1.X > maxX Then maxX = CInt(Math.Ceiling(pt1.X))
    If pt1.Y > maxY Then maxY = CInt(Math.Ceiling(pt1.Y))
    If pt1.X < minX Then minX = CInt(Math.Floor(pt1.X))
    If pt1.Y < minY Then minY = CInt(Math.Floor(pt1.Y))
    If pt2.X > maxX Then maxX = CInt(Math.Ceiling(pt2.X))
    If pt2.Y > maxY Then maxY = CInt(Math.Ceiling(pt2.Y))
    If pt2.X < minX Then minX = CInt(Math.Floor(pt2.X))
    If pt2.Y < minY Then minY = CInt(Math.Floor(pt2.Y))
    If pt3.X > maxX Then maxX = CInt(Math.Ceiling(pt3.X))
    If pt3.Y > maxY Then maxY = CInt(Math.Ceiling(pt3.Y))
    If pt3.X < minX Then minX = CInt(Math.Floor(pt3.X))
    If pt3.Y < minY Then minY = CInt(Math.Floor(pt3.Y))
    Return New Rectangle(minX, minY, maxX - minX, maxY - minY)
  End Function

  Private Function GetBoundingBox(ByVal pt1 As PointF, ByVal pt2 As PointF, ByVal pt3 As PointF, ByVal pt4 As PointF) As Rectangle
    Dim maxX As Integer = 0
    Dim maxY As Integer = 0
    Dim minX As Integer = 2000000000
    Dim minY As Integer = 2000000000

    'Use PointF
    If pt1.X > maxX Then maxX = CInt(Math.Ceiling(pt1.X))
    If pt1.Y > maxY Then maxY = CInt(Math.Ceiling(pt1.Y))
    If pt1.X < minX Then minX = CInt(Math.Floor(pt1.X))
    If pt1.Y < minY Then minY = CInt(Math.Floor(pt1.Y))
    If pt2.X > maxX Then maxX = CInt(Math.Ceiling(pt2.X))
    If pt2.Y > maxY Then maxY = CInt(Math.Ceiling(pt2.Y))
    If pt2.X < minX Then minX = CInt(Math.Floor(pt2.X))
    If pt2.Y < minY Then minY = CInt(Math.Floor(pt2.Y))
    If pt3.X > maxX Then maxX = CInt(Math.Ceiling(pt3.X))
    If pt3.Y > maxY Then maxY = CInt(Math.Ceiling(pt3.Y))
    If pt3.X < minX Then minX = CInt(Math.Floor(pt3.X))
    If pt3.Y < minY Then minY = CInt(Math.Floor(pt3.Y))
    If pt4.X > maxX Then maxX = CInt(Math.Ceiling(pt4.X))
    If pt4.Y > maxY Then maxY = CInt(Math.Ceiling(pt4.Y))
    If pt4.X < minX Then minX = CInt(Math.Floor(pt4.X))
    If pt4.Y < minY Then minY = CInt(Math.Floor(pt4.Y))
    Return New Rectangle(minX, minY, maxX - minX, maxY - minY)
  End Function

#End Region

#End Region

#Region " CLASS ENUMS "

  ''' <summary>
  ''' How this annotation is combined into the overall region of interest; new annotations default
  ''' to XorMode.
  ''' </summary>
  Public Enum RegionAddMode
    None = 0
    Union = 1
    Intersect = 2
    XorMode = 3
    Complement = 4
  End Enum

#End Region

End Class
