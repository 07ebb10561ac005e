' Keyed, ordered collection of Mask objects. Masks can be added ready-made or built from an
' annotation container, a single annotation or a region at a given width and height. Every Add,
' and every Remove that finds its target, raises Changed with a CollectionChangedEventArgs. A
' mask's key can be looked up by equality. Draw paints each mask into the same destination, first
' rescaling the source rectangle into that mask's own pixel space.
Imports System
Imports System.Collections
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Drawing
Imports Brirero.Polygons

#Region " MaskCollection "
Public Class MaskCollection
	Inherits NameObjectCollectionBase

	Public Sub New()
		MyBase.New()
	End Sub

#Region " Events "
	Public Delegate Sub ChangedEventHandler(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
	Public Event Changed As ChangedEventHandler
#End Region

#Region " NameObjectCollectionBase Implementation "

#Region " Properties "
	Default Public ReadOnly Property Item(ByVal key As String) As Mask
		Get
			Return BaseGet(key)
		End Get
	End Property

	Default Public ReadOnly Property Item(ByVal index As Integer) As Mask
		Get
			Return BaseGet(index)
		End Get
	End Property
#End Region

#Region " Methods "
	''' <summary>
	''' Relies on BaseGet returning Nothing for an absent key, so a key holding Nothing also reads
	''' as absent.
	''' </summary>
	Public Function KeyExists(ByVal key As String) As Boolean
		If Item(key) Is Nothing Then
			Return False
		Else
			Return True
		End If
	End Function

	''' <summary>
	''' Returns the index of the first item equal by Object.Equals, or -1 when none matches; Key and
	''' Remove(mask) build on this.
	''' </summary>
	Public Function ItemExists(ByVal mask As Mask) As Integer
     Dim i As Integer
     For i = 0 To Count - 1
       If Object.Equals(Item(i), mask) Then
         Return i
       End If
     Next i
     Return -1
   End Function

#End Region

#End Region

#Region " Custom Methods "

#Region " Public "
	''' <summary>
	''' Gives the key of the first equal mask, or Nothing when the mask is not held.
	''' </summary>
	Public Function Key(ByVal value As Mask) As String
		Dim index As Integer = ItemExists(value)
		If index > -1 Then Return BaseGetKey(index)
		Return Nothing
	End Function

	' (Re)Add - overwrite existing key
	Public Overloads Sub Add(ByVal value As Mask, ByVal key As String)
		' Remove(key) raises ItemRemoved, so replacing a key fires ItemRemoved then ItemAdded, and
		' the new mask moves to the end of the order.
		If KeyExists(key) Then Remove(key)
		BaseAdd(key, value)
		RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemAdded, value, Count - 1))
	End Sub

	''' <summary>
	''' This overload and the two after it only build a Mask with the factory for their source and
	''' pass it to the key-based Add, which raises the event.
	''' </summary>
	Public Overloads Sub Add(ByVal annContainer As AnnotationContainer, ByVal width As Integer, ByVal heigth As Integer, ByVal key As String)
     Add(Mask.FromAnnotationContainer(annContainer, width, heigth), key)
   End Sub

	Public Overloads Sub Add(ByVal ann As Annotation, ByVal width As Integer, ByVal heigth As Integer, ByVal key As String)
		Add(Mask.FromAnnotation(ann, width, heigth), key)
   End Sub

	Public Overloads Sub Add(ByVal region As Region, ByVal width As Integer, ByVal heigth As Integer, ByVal foreground As Color, ByVal key As String)
		Add(Mask.FromRegion(region, width, heigth, foreground), key)
   End Sub

	''' <summary>
	''' Returns the generated key, since the caller cannot otherwise know which suffix was free:
	''' prefix "m" with "m1" taken gives "m2".
	''' </summary>
	Public Function AddWithSequentialKey(ByVal value As Mask, ByVal keyPrefix As String) As String
		Dim index As Integer = 0
		Do
			index += 1
		Loop While KeyExists(keyPrefix & index)
     Dim newKey As String = keyPrefix & index
		Add(value, newKey)
		Return newKey
	End Function

	Public Shadows Sub Remove(ByVal mask As Mask)
		Dim index As Integer = ItemExists(mask)
		' When the mask is not held, nothing is removed and no event fires.
		If index > -1 Then
			BaseRemoveAt(index)
       RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemRemoved))
     End If
   End Sub

	Public Shadows Sub Remove(ByVal key As String)
		BaseRemove(key)
		' Raised even when the key was absent, since BaseRemove does nothing for an unknown key.
		RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemRemoved))
	End Sub

	Public Shadows Sub Remove(ByVal index As Integer)
		BaseRemoveAt(index)
		' Of the three Remove overloads, only this one passes the removed index in the event args.
		RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemRemoved, index))
	End Sub

	Public Shadows Sub Clear()
		BaseClear()
		RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemsCleared))
	End Sub

#End Region

#Region " Enumeration "
	Public Shadows Function GetEnumerator() As MaskCollectionEnumerator
		Return New MaskCollectionEnumerator(Me)
	End Function

	Public Class MaskCollectionEnumerator
		Implements IEnumerator

		Private objMaskCollection As MaskCollection
		''' <summary>
		''' Starts before the first item, so MoveNext must run before Current is read.
		''' </summary>
		Private index As Integer = -1

		Public Sub New(ByVal objMaskCollection As MaskCollection)
			Me.objMaskCollection = objMaskCollection
		End Sub

		Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
			Get
				' Reads the live collection by position, so changing it during a For Each changes
				' what later steps see.
				Return objMaskCollection.Item(index)
			End Get
		End Property

		Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
			If index < objMaskCollection.Count - 1 Then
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

	Friend Overloads Sub Draw(ByVal g As Graphics, ByVal bitmap As Bitmap, ByVal srcRect As Rectangle, ByVal dstRect As Rectangle)
		Dim objMask As Mask
     Dim factor As Double
		For Each objMask In Me
			Dim maskRect As Rectangle = srcRect
			' Maps the source rectangle from bitmap pixels to mask pixels, in a copy for each
			' mask, using the width ratio for both axes. A mask 200 wide over a bitmap 100 wide
			' gives factor 2, so (10,10,50,50) becomes (20,20,100,100).
			If objMask.Bitmap.Width <> bitmap.Width Then
         ' / is floating division in VB, so a mask 150 wide over a bitmap 100 wide gives 1.5, not
         ' 1.
         factor = objMask.Bitmap.Width / bitmap.Width
         maskRect.X = CInt(Math.Round(srcRect.X * factor))
         maskRect.Y = CInt(Math.Round(srcRect.Y * factor))
				maskRect.Width = CInt(Math.Round(srcRect.Width * factor))
				maskRect.Height = CInt(Math.Round(srcRect.Height * factor))
			End If
			' Every mask targets the same dstRect, in index order, while only the source rectangle
			' differs per mask.
			objMask.Draw(g, maskRect, dstRect)
		Next
	End Sub

#End Region

#End Region

End Class

#End Region
