Imports System
Imports System.Collections.Generic
Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' 1 bpp images: a pixel is set when its palette index is 1.
''' </summary>
Public Class Image1

	' Neighbour offsets, clockwise from east (y grows downwards).
	Private Shared ReadOnly _dx() As Integer = {1, 1, 0, -1, -1, -1, 0, 1}
	Private Shared ReadOnly _dy() As Integer = {0, 1, 1, 1, 0, -1, -1, -1}

	''' <summary>
	''' A width x height image with the pixels set that the region covers. Palette entry 0 is
	''' transparent, entry 1 the foreground.
	''' </summary>
	Public Shared Function FromRegion(ByVal region As Region, ByVal width As Integer, ByVal height As Integer, ByVal foreground As Color) As Bitmap
		Dim bits(width - 1, height - 1) As Boolean
		Dim bounds As Rectangle
		Using canvas As New Bitmap(1, 1)
			Using g As Graphics = Graphics.FromImage(canvas)
				bounds = Rectangle.Ceiling(region.GetBounds(g))
			End Using
		End Using
		bounds.Inflate(1, 1)
		bounds.Intersect(New Rectangle(0, 0, width, height))
		Dim x As Integer, y As Integer
		For y = bounds.Top To bounds.Bottom - 1
			For x = bounds.Left To bounds.Right - 1
				' A pixel is covered when its centre lies in the region.
				bits(x, y) = region.IsVisible(x + 0.5F, y + 0.5F)
			Next
		Next
		Return FromBits(bits, foreground)
	End Function

	''' <summary>
	''' One array of points for each 8-connected object of set pixels: its outer border, traced
	''' clockwise from its top-left pixel and ending on that pixel again.
	''' </summary>
	Public Shared Function GetObjectBorderPoints(ByVal bitmap As Bitmap) As Point()()
		Dim bits(,) As Boolean = ToBits(bitmap)
		Dim labeled(bitmap.Width - 1, bitmap.Height - 1) As Boolean
		Dim borders As New List(Of Point())
		Dim x As Integer, y As Integer
		For y = 0 To bitmap.Height - 1
			For x = 0 To bitmap.Width - 1
				If bits(x, y) AndAlso Not labeled(x, y) Then
					borders.Add(TraceBorder(bits, New Point(x, y)))
					Label(bits, labeled, New Point(x, y))
				End If
			Next
		Next
		Return borders.ToArray()
	End Function

	Public Shared Function CountPixels(ByVal bitmap As Bitmap) As Integer
		Dim count As Integer = 0
		For Each bit As Boolean In ToBits(bitmap)
			If bit Then count += 1
		Next
		Return count
	End Function

	''' <summary>
	''' Moore-neighbour tracing; start is the first set pixel of its object in raster order, so
	''' its west neighbour is background.
	''' </summary>
	Private Shared Function TraceBorder(ByVal bits(,) As Boolean, ByVal start As Point) As Point()
		Dim points As New List(Of Point)
		Dim current As Point = start
		Dim back As Integer = 4
		points.Add(start)
		Do
			Dim found As Boolean = False
			Dim k As Integer, d As Integer
			Dim nextPoint As Point
			For k = 1 To 8
				d = (back + k) Mod 8
				nextPoint = New Point(current.X + _dx(d), current.Y + _dy(d))
				If IsSet(bits, nextPoint) Then
					found = True
					Exit For
				End If
			Next
			If Not found Then
				' A lone pixel: its border is the pixel itself.
				points.Add(start)
				Exit Do
			End If
			If current = start AndAlso points.Count > 1 AndAlso nextPoint = points(1) Then Exit Do
			' The neighbour checked just before nextPoint is background; seen from nextPoint it
			' is where the search around nextPoint starts.
			Dim previous As Integer = (d + 7) Mod 8
			Dim bx As Integer = current.X + _dx(previous) - nextPoint.X
			Dim by As Integer = current.Y + _dy(previous) - nextPoint.Y
			For back = 0 To 7
				If _dx(back) = bx AndAlso _dy(back) = by Then Exit For
			Next
			current = nextPoint
			points.Add(current)
		Loop
		Return points.ToArray()
	End Function

	Private Shared Sub Label(ByVal bits(,) As Boolean, ByVal labeled(,) As Boolean, ByVal start As Point)
		Dim stack As New Stack(Of Point)
		stack.Push(start)
		labeled(start.X, start.Y) = True
		While stack.Count > 0
			Dim pt As Point = stack.Pop()
			For d As Integer = 0 To 7
				Dim n As New Point(pt.X + _dx(d), pt.Y + _dy(d))
				If IsSet(bits, n) AndAlso Not labeled(n.X, n.Y) Then
					labeled(n.X, n.Y) = True
					stack.Push(n)
				End If
			Next
		End While
	End Sub

	Private Shared Function IsSet(ByVal bits(,) As Boolean, ByVal pt As Point) As Boolean
		Return pt.X >= 0 AndAlso pt.Y >= 0 AndAlso pt.X <= bits.GetUpperBound(0) AndAlso pt.Y <= bits.GetUpperBound(1) AndAlso bits(pt.X, pt.Y)
	End Function

	Private Shared Function ToBits(ByVal bitmap As Bitmap) As Boolean(,)
		Dim bytes() As Byte = ReadBytes(bitmap, PixelFormat.Format1bppIndexed)
		Dim stride As Integer = bytes.Length \ bitmap.Height
		Dim bits(bitmap.Width - 1, bitmap.Height - 1) As Boolean
		Dim x As Integer, y As Integer
		For y = 0 To bitmap.Height - 1
			For x = 0 To bitmap.Width - 1
				bits(x, y) = (bytes(y * stride + x \ 8) And (&H80 >> (x Mod 8))) <> 0
			Next
		Next
		Return bits
	End Function

	''' <summary>
	''' A 1 bpp image of the set bits; palette entry 0 transparent, entry 1 the foreground.
	''' </summary>
	Friend Shared Function FromBits(ByVal bits(,) As Boolean, ByVal foreground As Color) As Bitmap
		Dim width As Integer = bits.GetLength(0), height As Integer = bits.GetLength(1)
		Dim bitmap As New Bitmap(width, height, PixelFormat.Format1bppIndexed)
		Dim palette As ColorPalette = bitmap.Palette
		palette.Entries(0) = Color.FromArgb(0, 0, 0, 0)
		palette.Entries(1) = foreground
		' libgdiplus draws palette alpha only when the palette is flagged as having alpha (1);
		' ColorPalette.Flags has no setter.
		Dim flags As FieldInfo = GetType(ColorPalette).GetField("_flags", BindingFlags.NonPublic Or BindingFlags.Instance)
		If flags IsNot Nothing Then flags.SetValue(palette, 1)
		bitmap.Palette = palette
		Dim data As BitmapData = bitmap.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, PixelFormat.Format1bppIndexed)
		Dim bytes(data.Stride * height - 1) As Byte
		Dim x As Integer, y As Integer
		For y = 0 To height - 1
			For x = 0 To width - 1
				If bits(x, y) Then bytes(y * data.Stride + x \ 8) = bytes(y * data.Stride + x \ 8) Or CByte(&H80 >> (x Mod 8))
			Next
		Next
		Marshal.Copy(bytes, 0, data.Scan0, bytes.Length)
		bitmap.UnlockBits(data)
		Return bitmap
	End Function

	Friend Shared Function ReadBytes(ByVal bitmap As Bitmap, ByVal format As PixelFormat) As Byte()
		Dim data As BitmapData = bitmap.LockBits(New Rectangle(0, 0, bitmap.Width, bitmap.Height), ImageLockMode.ReadOnly, format)
		Dim bytes(data.Stride * bitmap.Height - 1) As Byte
		Marshal.Copy(data.Scan0, bytes, 0, bytes.Length)
		bitmap.UnlockBits(data)
		Return bytes
	End Function

End Class
