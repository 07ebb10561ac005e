Imports System.Drawing.Drawing2D

''' <summary>
''' A polygon: a list of points joined by lines in order.
''' </summary>
Public Class Polygon

	Protected WithEvents _points As New PointCollection()

	''' <summary>
	''' Raised on each change of the point list.
	''' </summary>
	Public Event Changed(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)

	Public Sub New()
	End Sub

	Public ReadOnly Property Points() As PointCollection
		Get
			Return _points
		End Get
	End Property

	Private Sub Points_Changed(ByVal sender As Object, ByVal e As CollectionChangedEventArgs) Handles _points.Changed
		RaiseEvent Changed(Me, e)
	End Sub

	''' <summary>
	''' The lines through the points in order; empty with fewer than two points. When the last
	''' point equals the first, the figure is closed, so that regions made of it combine.
	''' </summary>
	Public Function CreateGraphicsPath() As GraphicsPath
		Dim path As New GraphicsPath()
		If _points.Count > 1 Then path.AddLines(DirectCast(_points.ToArray(GetType(PointF)), PointF()))
		If _points.IsClosed Then path.CloseFigure()
		Return path
	End Function

	Public Overridable Function GetRegion() As Region
		Return New Region(CreateGraphicsPath())
	End Function

End Class
