' Keyed, ordered collection of AnnotationContainer objects belonging to one AnnotatedImage. Each
' added container's four events are re-raised as this collection's own, so listeners can subscribe
' in one place. Containers can also be built from 1-bit or 8-bit indexed mask bitmaps. The whole
' set can be loaded from or saved to svg-style XML, either in a local file or over HTTP. Draw sets
' a zoom-and-offset transform on the Graphics once and has every container paint under it.
Imports System
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.IO.IsolatedStorage
Imports System.Collections
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Brirero.Polygons
Imports Brirero.ImageProcessing

#Region " AnnotationContainerCollection "
Public Class AnnotationContainerCollection
	Inherits NameObjectCollectionBase

	''' <summary>
	''' Owner stamped onto each added container; Remove(container) clears it.
	''' </summary>
	Private _annotatedImage As AnnotatedImage
	''' <summary>
	''' While True, the Changed raises in Add, Remove and Clear are skipped.
	''' </summary>
	Private _updating As Boolean = False

	Public Sub New(ByVal annotatedImage As AnnotatedImage)
		MyBase.New()
		_annotatedImage = annotatedImage
	End Sub

#Region " Events "
	Friend Delegate Sub ChangedEventHandler(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
	Friend Delegate Sub AnnotationCollectionChangedEventHandler(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
	Friend Delegate Sub AnnotationContainerChangedEventHandler(ByVal sender As Object)
   Friend Delegate Sub AnnotationPointCollectionChangedEventHandler(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
   Friend Delegate Sub AnnotationChangedEventHandler(ByVal sender As Object)

   Friend Event Changed As ChangedEventHandler
	Friend Event AnnotationCollectionChanged As AnnotationCollectionChangedEventHandler
	Friend Event AnnotationContainerChanged As AnnotationContainerChangedEventHandler
   Friend Event AnnotationPointCollectionChanged As AnnotationPointCollectionChangedEventHandler
   Friend Event AnnotationChanged As AnnotationChangedEventHandler

   Private Sub RaiseAnnotationChangedEvent(ByVal sender As Object)
     RaiseEvent AnnotationChanged(sender)
   End Sub

   Private Sub RaiseAnnotationContainerChangedEvent(ByVal sender As Object)
		RaiseEvent AnnotationContainerChanged(sender)
	End Sub

	Private Sub RaiseAnnotationCollectionChangedEvent(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
		RaiseEvent AnnotationCollectionChanged(sender, e)
	End Sub

   Private Sub RaiseAnnotationPointCollectionChangedEvent(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
     RaiseEvent AnnotationPointCollectionChanged(sender, e)
   End Sub

#End Region

#Region " NameObjectCollectionBase Implementation "

#Region " Properties "
	Default Public ReadOnly Property Item(ByVal key As String) As AnnotationContainer
		Get
			Return BaseGet(key)
		End Get
	End Property

	Default Public ReadOnly Property Item(ByVal index As Integer) As AnnotationContainer
		Get
			Return BaseGet(index)
		End Get
	End Property

#End Region

#Region " Methods "
	Public Overloads Sub Add(ByVal value As AnnotationContainer, ByVal key As String)
		' Replacing a key removes the old entry first, so the new container moves to the end of
		' the order.
		If KeyExists(key) Then BaseRemove(key)
		value._key = key
		value._annotatedImage = _annotatedImage
     ' These four handlers surface container-level and nested annotation events as this
     ' collection's own events, passing the original sender through.
     AddHandler value.AnnotationChanged, AddressOf RaiseAnnotationChangedEvent
     AddHandler value.AnnotationCollectionChanged, AddressOf RaiseAnnotationCollectionChangedEvent
     AddHandler value.AnnotationPointCollectionChanged, AddressOf RaiseAnnotationPointCollectionChangedEvent
		AddHandler value.Changed, AddressOf RaiseAnnotationContainerChangedEvent
		' value.Key was set from key just above, so both are the same string.
		BaseAdd(value.Key, value)
		If Not _updating Then
			RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemAdded, value, Count - 1))
		End If
	End Sub

   ''' <summary>
   ''' First free suffix from 1 upward: prefix "g" with "g1" taken gives "g2".
   ''' </summary>
   Public Sub AddWithSequentialKey(ByVal value As AnnotationContainer, ByVal keyPrefix As String)
     Dim index As Integer = 0
     Do
       index += 1
     Loop While KeyExists(keyPrefix & index)
     Add(value, keyPrefix & index)
   End Sub

	''' <summary>
	''' An 8-bit indexed image yields one container per palette index whose entry has nonzero alpha
	''' and whose extracted bitmap has more than one counted pixel. Each is keyed key &amp; index,
	''' so key "cell" and index 3 give "cell3". A 1-bit image yields one container under key itself;
	''' any other pixel format adds nothing.
	''' </summary>
	Public Overloads Sub Add(ByVal bitmap As Bitmap, ByVal scale As Single, ByVal key As String)
		Select Case bitmap.PixelFormat
			Case PixelFormat.Format8bppIndexed
				Dim colors As ColorPalette = bitmap.Palette
				Dim index As Integer
				Dim extractedBitmap As Bitmap
				' The loop reads every palette entry; a GIF's palette, for one, may hold fewer than 256.
				For index = 0 To colors.Entries.Length - 1
					If colors.Entries(index).A <> 0 Then
						extractedBitmap = Brirero.ImageProcessing.Image8.Extract(bitmap, CShort(index))
						If Brirero.ImageProcessing.Image1.CountPixels(extractedBitmap) > 1 Then
							Add(AnnotationContainer.FromImage(extractedBitmap, scale), key & index)
						End If
					End If
				Next
			Case PixelFormat.Format1bppIndexed
				Add(AnnotationContainer.FromImage(bitmap, scale), key)
		End Select
	End Sub

	Public Function KeyExists(ByVal key As String) As Boolean
		If Item(key) Is Nothing Then
			Return False
		Else
			Return True
		End If
	End Function

	Public Shadows Sub Remove(ByVal container As AnnotationContainer)
		container._annotatedImage = Nothing
		Remove(container.Key)
	End Sub

	Public Shadows Sub Remove(ByVal key As String)
		BaseRemove(key)
		If Not _updating Then RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemRemoved))
	End Sub

	Public Shadows Sub Remove(ByVal index As Integer)
		BaseRemoveAt(index)
		If Not _updating Then RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemRemoved, index))
	End Sub

	Public Shadows Sub Clear()
		BaseClear()
		If Not _updating Then
			RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemsCleared))
		End If
	End Sub

#End Region

#End Region

#Region " Custom Methods "

#Region " Load & Save "

	Friend Function Load(ByVal oUri As Uri) As Boolean
		Return Load(oUri, "")
	End Function

	''' <summary>
	''' Returns False on a missing file, any read or parse error, or a group without an id. The
	''' collection is emptied first, so a failed load leaves it empty. BaseClear raises no
	''' ItemsCleared event, while each Add that follows raises ItemAdded.
	''' </summary>
	Friend Function Load(ByVal oUri As Uri, ByVal sessionID As String) As Boolean
		Dim oXmlDocument As New XmlDocument()
		Dim oXmlNode As XmlNode
		Dim oXmlNodeList As XmlNodeList
		BaseClear()
		If oUri.IsFile = True Then
			If File.Exists(oUri.LocalPath) Then
				Try
					Using oStreamReader As New StreamReader(oUri.LocalPath)
						Dim oXmlTextReader As New XmlTextReader(oStreamReader)
						' With no resolver, neither the reader nor the document fetches external
						' resources, such as the DTD named in the DOCTYPE that Save writes.
						oXmlTextReader.XmlResolver = Nothing
						oXmlDocument.XmlResolver = Nothing
						oXmlDocument.Load(oXmlTextReader)
					End Using
				Catch e As Exception
					Return False
				End Try
			Else
				Return False
			End If
		Else
			Try
				' Other URIs are read through the HTTP helper's stream, which Using disposes even
				' when parsing throws.
				Using oStream As Stream = SystemUtil.GetHTTPDownloadStream(oUri, sessionID)
					oXmlDocument.XmlResolver = Nothing
					oXmlDocument.Load(oStream)
				End Using
			Catch e As Exception
				Return False
			End Try
		End If
		' The XPath has no namespace, so only g elements directly under an svg root without a
		' default namespace match. Save writes no namespace, so its own output loads back.
		' Each group needs an id attribute, which becomes its key; an annotation group may take
		' its polyline's instead. A document with a group lacking it fails to load.
		If oXmlDocument.SelectNodes("/svg/g[not(@id)] | /svg/g/g[not(@id) and not(polyline/@id)]").Count > 0 Then Return False
		oXmlNodeList = oXmlDocument.SelectNodes("/svg/g")
		For Each oXmlNode In oXmlNodeList
			' Each group is parsed before its key is read; Add then stamps that key and the owner
			' on the container.
			Dim container As AnnotationContainer = AnnotationContainer.FromXML(oXmlNode)
			' With duplicate ids the last group wins, because Add replaces the key.
			Dim key As String = oXmlNode.Attributes.GetNamedItem("id").Value
			Add(container, key)
		Next
		Return True
	End Function

	Friend Sub Save(ByVal oUri As Uri)
		Save(oUri, "")
	End Sub

	''' <summary>
	''' A non-empty collection is written as one svg document. An empty one removes the target
	''' instead: the local file is deleted if present, or a request with an empty body is sent,
	''' using PUT, or POST when the URI has a query string.
	''' </summary>
	Friend Sub Save(ByVal oUri As Uri, ByVal sessionID As String)
		With Me
       If Me.Count > 0 Then
         Dim oXmlTextWriter As XmlTextWriter
         Dim oHTTPRequest As HttpWebRequest = Nothing
         If oUri.IsFile Then
           ' Given a path, XmlTextWriter creates the file or overwrites an existing one.
           oXmlTextWriter = New XmlTextWriter(oUri.LocalPath, System.Text.Encoding.UTF8)
         Else
           oHTTPRequest = SystemUtil.GetHTTPUploadRequest(oUri, sessionID)
           ' For uploads the writer wraps the request stream, so the XML becomes the request body.
           oXmlTextWriter = New XmlTextWriter(oHTTPRequest.GetRequestStream(), System.Text.Encoding.UTF8)
         End If
         ' False writes standalone="no", matching the external DOCTYPE that follows.
         oXmlTextWriter.WriteStartDocument(False)
         oXmlTextWriter.WriteDocType("svg", Nothing, "http://www.w3.org/Graphics/SVG/1.1/DTD/svg11.dtd", Nothing)
         oXmlTextWriter.WriteStartElement("svg")
         Dim objAnnotationContainer As AnnotationContainer
         ' Each container writes its own group, in index order; Load reads the groups back through
         ' FromXML.
         For Each objAnnotationContainer In Me
           objAnnotationContainer.ToXML(oXmlTextWriter)
         Next objAnnotationContainer
         oXmlTextWriter.WriteEndElement()
         oXmlTextWriter.WriteEndDocument()
         ' Closing flushes the writer and ends the request body, which must be complete before the
         ' response is requested below.
         oXmlTextWriter.Close()
         If Not oUri.IsFile Then
           ' Requesting the response sends the upload body to the server; closing it frees
           ' the connection for the next request.
           oHTTPRequest.GetResponse().Close()
         End If
       Else
         If oUri.IsFile Then
           Dim fileName As String = oUri.LocalPath
           If IO.File.Exists(fileName) Then IO.File.Delete(fileName)
         Else
           Dim client As New Net.WebClient()
           Dim method As String = "PUT"
           If oUri.Query.Length > 0 Then method = "POST"
           ' Opening and closing the write stream with no data sends the request with an empty
           ' body.
           Dim outStream As IO.Stream = client.OpenWrite(oUri.ToString(), method)
           outStream.Close()
         End If
       End If
     End With
   End Sub

#End Region

#Region " Enumeration "
	Public Shadows Function GetEnumerator() As AnnotationContainerCollectionEnumerator
		Return New AnnotationContainerCollectionEnumerator(Me)
	End Function

	Public Class AnnotationContainerCollectionEnumerator
		Implements IEnumerator

		Private objAnnotationContainerCollection As AnnotationContainerCollection
		Private index As Integer = -1

		Public Sub New(ByVal objAnnotationContainerCollection As AnnotationContainerCollection)
			Me.objAnnotationContainerCollection = objAnnotationContainerCollection
		End Sub

		Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
			Get
				Return objAnnotationContainerCollection.Item(index)
			End Get
		End Property

		Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
			If index < objAnnotationContainerCollection.Count - 1 Then
				index += 1
				Return True
			Else
				Return False
			End If
		End Function

		Public Sub Reset() Implements System.Collections.IEnumerator.Reset
			index = -1
		End Sub
	End Class

#End Region

#Region " Draw "

	''' <summary>
	''' Points map as zoom*(p - offset): ScaleTransform is prepended, so scaling applies to points
	''' before the translation by -zoom*offset. With zoom 2 and offset (10,20), image point (15,25)
	''' lands at (10,10).
	''' </summary>
	Friend Overloads Sub Draw(ByVal g As Graphics, ByVal zoom As Single, ByVal offset As Point)
		Dim container As AnnotationContainer
		' These quality settings stay on g after drawing; only the transform is reset at the end.
		g.PixelOffsetMode = PixelOffsetMode.HighQuality
		g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
		g.SmoothingMode = SmoothingMode.AntiAlias
		g.TranslateTransform(-zoom * offset.X, -zoom * offset.Y)
     g.ScaleTransform(zoom, zoom)
     Dim transformMatrix As Matrix = AnnotatedImage.GetDisplayTransformMatrix(zoom, offset)
     For Each container In Me
       container.Draw(g, zoom)
     Next
		' Resetting to identity also drops any transform the caller had set on g.
		g.ResetTransform()
	End Sub

#End Region

#End Region

End Class

#End Region
