Imports System

''' <summary>
''' Tells how a collection changed, and which item and index were involved.
''' </summary>
Public Class CollectionChangedEventArgs
	Inherits EventArgs

	Public Enum EventType
		Cleared
		ItemSet
		ItemRemoving
		ItemRemoved
		ItemAdded
		ItemInserted
		ItemsCleared
	End Enum

	Private _type As EventType
	Private _item As Object
	Private _index As Integer = -1

	Property Type() As EventType
		Get
			Return _type
		End Get
		Set(ByVal Value As EventType)
			_type = Value
		End Set
	End Property

	Property Item() As Object
		Get
			Return _item
		End Get
		Set(ByVal Value As Object)
			_item = Value
		End Set
	End Property

	''' <summary>
	''' The index of the changed item, or -1 when the change is not about one item.
	''' </summary>
	ReadOnly Property Index() As Integer
		Get
			Return _index
		End Get
	End Property

	Sub New()
	End Sub

	Sub New(ByVal type As EventType)
		_type = type
	End Sub

	Sub New(ByVal type As EventType, ByVal index As Integer)
		_type = type
		_index = index
	End Sub

	Sub New(ByVal type As EventType, ByVal item As Object, ByVal index As Integer)
		_type = type
		_item = item
		_index = index
	End Sub

End Class
