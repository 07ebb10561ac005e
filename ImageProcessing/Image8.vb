Imports System
Imports System.Drawing.Imaging

''' <summary>
''' 8 bpp indexed images.
''' </summary>
Public Class Image8

	''' <summary>
	''' A 1 bpp image of the pixels whose value is index; palette entry 1 is the source
	''' palette's colour at index.
	''' </summary>
	Public Shared Function Extract(ByVal bitmap As Bitmap, ByVal index As Short) As Bitmap
		Dim bytes() As Byte = Image1.ReadBytes(bitmap, PixelFormat.Format8bppIndexed)
		Dim stride As Integer = bytes.Length \ bitmap.Height
		Dim bits(bitmap.Width - 1, bitmap.Height - 1) As Boolean
		Dim x As Integer, y As Integer
		For y = 0 To bitmap.Height - 1
			For x = 0 To bitmap.Width - 1
				bits(x, y) = bytes(y * stride + x) = index
			Next
		Next
		Return Image1.FromBits(bits, bitmap.Palette.Entries(index))
	End Function

End Class
