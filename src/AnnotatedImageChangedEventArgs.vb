' Event data naming one changed setting through a single PropertyType value. The Type property is
' writable, so a handler can read it or reassign it.
Imports System

Public Class AnnotatedImageChangedEventArgs
	Inherits EventArgs

#Region " Properties "

	Public Enum PropertyType
		PhysicalZoom
		DisplayZoom
		DisplayOffset
		Resolution
		MasksVisible
		AnnotationsVisible
		EnableContextMenus
     EnablePropertyDialogs
     PixelAveragingWindowSize
     BitmapUri
     AnnotationUri
     AnnotationsManagerVisible
   End Enum

	Private _type As PropertyType
	Property Type() As PropertyType
		Get
			Return _type
		End Get
		Set(ByVal Value As PropertyType)
			_type = Value
		End Set
	End Property

#End Region

#Region " Constructors "
	Sub New(ByVal propertyType As PropertyType)
		_type = propertyType
	End Sub

	''' <summary>
	''' Leaves Type at the enum's default, PhysicalZoom, until it is set.
	''' </summary>
	Sub New()
	End Sub
#End Region

End Class
