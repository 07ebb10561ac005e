''' <summary>
''' A window hosting an AnnotatedImage: BrireroExample.exe image annotations.svg, each a path
''' (relative to the current folder) or a URI. The containers are shown as masks too.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        ' The trailing slash makes the current folder a base URI, so relative arguments resolve
        ' inside it instead of replacing its last segment.
        Dim here As New Uri(Environment.CurrentDirectory & "/")
        Dim bitmapUri As New Uri(here, args(0))
        Dim image As New AnnotatedImage()
        image.Dock = DockStyle.Fill
        image.BitmapUri = bitmapUri
        image.AnnotationUri = New Uri(here, args(1))
        ' The image is opened a second time through WebClient only to learn its size, which each
        ' container's mask is built at.
        Dim size As Size = Drawing.Image.FromStream(New Net.WebClient().OpenRead(bitmapUri)).Size
        For Each container As AnnotationContainer In image.AnnotationContainers
            ' One mask per container loaded from the annotation URI above, keyed like the
            ' container.
            image.Masks.Add(container, size.Width, size.Height, container.Key)
        Next

        Dim save As New Button()
        save.Text = "Save"
        AddHandler save.Click, Sub() image.SaveAnnotations()
        Dim tools As New FlowLayoutPanel()
        tools.Dock = DockStyle.Bottom
        tools.AutoSize = True
        Dim modes As New ComboBox()
        modes.DropDownStyle = ComboBoxStyle.DropDownList
        modes.Width = 200
        modes.DataSource = [Enum].GetValues(GetType(AnnotatedImage.MouseModeType))
        ' The list holds every MouseModeType value, so the selected item casts straight back to a
        ' mode.
        AddHandler modes.SelectedIndexChanged, Sub() image.MouseMode = CType(modes.SelectedItem, AnnotatedImage.MouseModeType)
        tools.Controls.Add(save)
        tools.Controls.Add(modes)

        Dim form As New Form()
        form.Text = "Brirero.Annotations example"
        form.ClientSize = New Size(640, 480)
        form.Controls.Add(image)
        ' Adding the filled image before the bottom-docked panel lets the panel take its strip
        ' first, so the image fills only what is left.
        form.Controls.Add(tools)
        Application.Run(form)
    End Sub

End Module
