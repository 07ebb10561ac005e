Imports System

#Region " Magnifier "
''' <summary>
''' Borderless topmost form, disabled, so it shows over others without taking input.
''' </summary>
Public Class Magnifier

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call
  End Sub

End Class
#End Region
