''' <summary>
''' Annotations and collections that the tests share.
''' </summary>
Module Shapes

    ''' <summary>
    ''' A closed square annotation with its upper-left corner at (x, y).
    ''' </summary>
    Function Square(ByVal x As Single, ByVal y As Single, ByVal size As Single) As Annotation
        Dim ann As New Annotation()
        ann.Points.AddRange({New PointF(x, y), New PointF(x + size, y), New PointF(x + size, y + size), New PointF(x, y + size), New PointF(x, y)})
        Return ann
    End Function

    ''' <summary>
    ''' A container holding the annotations, added as "c" to a collection of a new AnnotatedImage.
    ''' </summary>
    Function Attached(ByVal ParamArray annotations() As Annotation) As AnnotationContainer
        Dim container As New AnnotationContainer(Color.Red)
        For i As Integer = 0 To annotations.Length - 1
            container.Annotations.Add(annotations(i), "a" & i)
        Next
        Dim containers As New AnnotationContainerCollection(New AnnotatedImage())
        containers.Add(container, "c")
        Return container
    End Function

End Module
