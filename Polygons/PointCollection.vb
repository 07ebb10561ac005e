Imports System
Imports System.Collections

''' <summary>
''' The points of a polygon, in order. Every change raises Changed.
''' </summary>
Public Class PointCollection
	Implements IEnumerable

	''' <summary>
	''' Points are kept as boxed PointF values in an untyped list; Item casts them back, and
	''' ToArray(GetType(PointF)) gives a typed PointF array.
	''' </summary>
	Private _list As New ArrayList()

	Public Event Changed(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)

	Default Public Property Item(ByVal index As Integer) As PointF
		Get
			Return CType(_list(index), PointF)
		End Get
		Set(ByVal Value As PointF)
			_list(index) = Value
			' The event carries the new value and its index, so a listener can tell which single
			' point changed.
			RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemSet, Value, index))
		End Set
	End Property

	Public ReadOnly Property Count() As Integer
		Get
			Return _list.Count
		End Get
	End Property

	''' <summary>
	''' True when the last point equals the first.
	''' </summary>
	Public ReadOnly Property IsClosed() As Boolean
		Get
			' A single point is never closed, even though it is both first and last; it takes two
			' or more points with equal ends.
			Return _list.Count > 1 AndAlso Item(0) = Item(_list.Count - 1)
		End Get
	End Property

	Public Sub Add(ByVal point As PointF)
		_list.Add(point)
		RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemAdded, point, _list.Count - 1))
	End Sub

	Public Sub AddRange(ByVal points() As PointF)
		_list.AddRange(points)
		' One event covers the whole batch, with no item and Index -1, and it is raised even for
		' an empty array.
		RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemAdded))
	End Sub

	Public Function ToArray(ByVal type As Type) As Array
		Return _list.ToArray(type)
	End Function

	Public Sub Scale(ByVal factor As Single)
		Dim i As Integer
		For i = 0 To _list.Count - 1
			' Writing _list directly rather than through Item raises one ItemSet for the whole
			' list instead of one per point; scaling is about the origin, so (2, 3) by 2 becomes
			' (4, 6).
			_list(i) = New PointF(Item(i).X * factor, Item(i).Y * factor)
		Next
		RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemSet))
	End Sub

	Public Sub Move(ByVal dx As Single, ByVal dy As Single)
		Dim i As Integer
		For i = 0 To _list.Count - 1
			' Like Scale, every point shifts first and a single ItemSet with Index -1 follows, so
			' listeners never see a half-moved polygon.
			_list(i) = New PointF(Item(i).X + dx, Item(i).Y + dy)
		Next
		RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemSet))
	End Sub

	Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
		Return _list.GetEnumerator()
	End Function

End Class
