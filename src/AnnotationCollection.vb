' Keyed, ordered collection of Annotation objects owned by one AnnotationContainer. Adding an
' annotation subscribes this collection to the annotation's Changed and PointsChanged events.
' Those events are re-raised as AnnotationChanged and AnnotationPointCollectionChanged, with the
' original sender passed through. Add also stamps the owner and key on the annotation and gives an
' uncolored annotation the owner's color. Each Add and Remove raises Changed with a
' CollectionChangedEventArgs. Draw walks the annotations in index order and passes each one the
' zoom and the container's selection state and text.
Imports System
Imports System.Collections
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports Brirero.Polygons

#Region " AnnotationCollection "
Public Class AnnotationCollection
	Inherits NameObjectCollectionBase

	''' <summary>
	''' Owner stamped onto each added annotation; Add also reads its color for annotations without
	''' one.
	''' </summary>
	Private _container As AnnotationContainer
	Private _updating As Boolean = False

	Public Sub New(ByVal annotationContainer As AnnotationContainer)
		MyBase.New()
		Me._container = annotationContainer
	End Sub

#Region " Events "
	Friend Delegate Sub ChangedEventHandler(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
	Friend Delegate Sub AnnotationChangedEventHandler(ByVal sender As Object)
	Friend Delegate Sub AnnotationPointCollectionChangedEventHandler(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)

	Friend Event Changed As ChangedEventHandler
	Friend Event AnnotationChanged As AnnotationChangedEventHandler
	Friend Event AnnotationPointCollectionChanged As AnnotationPointCollectionChangedEventHandler

	Private Sub RaiseAnnotationChanged(ByVal sender As Object)
		RaiseEvent AnnotationChanged(sender)
	End Sub

	Private Sub RaiseAnnotationPointCollectionChanged(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
		RaiseEvent AnnotationPointCollectionChanged(sender, e)
	End Sub

#End Region

#Region " NameObjectCollectionBase Implementation "

#Region " Properties "
	Default Public ReadOnly Property Item(ByVal key As String) As Annotation
		Get
			Return BaseGet(key)
		End Get
	End Property

	Default Public ReadOnly Property Item(ByVal index As Integer) As Annotation
		Get
			Return BaseGet(index)
		End Get
	End Property
#End Region

#Region " Methods "
	''' <summary>
	''' Relies on BaseGet returning Nothing for an absent key, so a key stored with a Nothing value
	''' also counts as absent.
	''' </summary>
	Public Function KeyExists(ByVal key As String) As Boolean
		If Item(key) Is Nothing Then
			Return False
		Else
			Return True
		End If
	End Function

	''' <summary>
	''' Compares with Object.Equals, which is reference equality unless Annotation overrides Equals,
	''' and scans every item, so the cost grows with Count.
	''' </summary>
	Public Function ItemExists(ByVal objAnn As Annotation) As Boolean
     Dim i As Integer
     For i = 0 To Count - 1
       If Object.Equals(Item(i), objAnn) Then
         Return True
       End If
     Next i
     Return False
   End Function

	Public Shadows Sub Add(ByVal value As Annotation, ByVal key As String)
		' Replacing a key removes the old entry first, so the new annotation lands at the end
		' rather than at the old position, and only ItemAdded is raised for the swap.
		If KeyExists(key) Then BaseRemove(key)
		AddHandler value.Changed, AddressOf RaiseAnnotationChanged
		AddHandler value.PointsChanged, AddressOf RaiseAnnotationPointCollectionChanged
		BaseAdd(key, value)
		value._annotationContainer = _container
     value._key = key
     'zet kleur gelijk aan die van de groep als deze niet is ingevuld:
     If value.Color.A = 0 And value.Color.R = 0 And value.Color.B = 0 And value.Color.G = 0 Then
       value.Color = Color.FromArgb(Byte.MaxValue, _container.Color)
     End If
     ' Count - 1 is the new item's index because BaseAdd appends.
     RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemAdded, value, Count - 1))
   End Sub

   ''' <summary>
   ''' Tries suffixes from 1 upward and takes the first free one. With prefix "ann" and keys "ann1"
   ''' and "ann2" present, the key is "ann3"; with only "ann2" present, it is "ann1".
   ''' </summary>
   Public Sub AddWithSequentialKey(ByVal value As Annotation, ByVal keyPrefix As String)
     Dim index As Integer = 0
     Do
       index += 1
     Loop While KeyExists(keyPrefix & index)
     Add(value, keyPrefix & index)
   End Sub

	''' <summary>
	''' Clears the owner link before removing by the annotation's own Key, so the link is cleared
	''' even if that key is not in this collection.
	''' </summary>
	Public Shadows Sub Remove(ByVal ann As Annotation)
		ann._annotationContainer = Nothing
		Remove(ann.Key)
	End Sub

	Public Shadows Sub Remove(ByVal key As String)
		BaseRemove(key)
		' Raised even when the key was absent, since BaseRemove does nothing for an unknown key.
		RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemRemoved))
	End Sub

	Public Shadows Sub Remove(ByVal index As Integer)
		BaseRemoveAt(index)
		RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemRemoved, index))
	End Sub

	Public Shadows Sub Clear()
		BaseClear()
		RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemsCleared))
	End Sub

#End Region

#End Region

#Region " Enumeration "
	Public Shadows Function GetEnumerator() As AnnotationCollectionEnumerator
		Return New AnnotationCollectionEnumerator(Me)
	End Function

	Public Class AnnotationCollectionEnumerator
		Implements IEnumerator

		Private objAnnotationCollection As AnnotationCollection
		''' <summary>
		''' Starts before the first item, so MoveNext must run before Current is read.
		''' </summary>
		Private index As Integer = -1

		Public Sub New(ByVal objAnnotationCollection As AnnotationCollection)
			Me.objAnnotationCollection = objAnnotationCollection
		End Sub

		Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
			Get
				' Reads the live collection by position, so adding or removing items during a For
				' Each changes what later steps see.
				Return objAnnotationCollection.Item(index)
			End Get
		End Property

		Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
			If index < objAnnotationCollection.Count - 1 Then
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

   Friend Overloads Sub Draw(ByVal g As Graphics, ByVal zoom As Single, ByVal containerSelected As Boolean, ByVal containerText As String)
     Dim ann As Annotation
     ' For Each binds to the shadowing GetEnumerator, so annotations are visited in index order.
     For Each ann In Me
       ann.Draw(g, zoom, containerSelected, containerText)
     Next
   End Sub

End Class

#End Region
