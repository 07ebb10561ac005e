Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class ServerTests

    Private _folder As String
    Private _prefix As String

    ''' <summary>
    ''' Starts the stub annotation server on a free loopback port, serving a new folder.
    ''' </summary>
    <SetUp>
    Public Sub StartServer()
        ' SetUp runs before every test, so each test gets its own empty folder and its own server.
        _folder = Directory.CreateDirectory(AnnotatedImageTests.TempPath("")).FullName
        ' Binding to port 0 lets the OS pick a free port. The probe is stopped again so the server
        ' can bind that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        _prefix = "http://127.0.0.1:" & port & "/"
        Dim server As New Thread(Sub() AnnotationServer.Program.Main({_prefix, _folder}))
        ' As a background thread the server does not keep the test process alive.
        server.IsBackground = True
        server.Start()
        ' The loop retries a connection up to 50 times, 100 ms apart, until the server accepts. It
        ' gives up silently after about five seconds.
        For attempt As Integer = 1 To 50
            Try
                Using client As New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch e As SocketException
                Thread.Sleep(100)
            End Try
        Next
    End Sub

    ' PUT, and POST for a URI with a query.
    <TestCase("notes.svg")>
    <TestCase("notes.svg?user=1")>
    Public Sub SavedAnnotationsLoadBackAndNoneUploadAnEmptyBody(ByVal name As String)
        AnnotatedImageTests.SaveAndLoad(New Uri(_prefix & name))
        ' With no containers the saved file is expected to exist and be empty, whichever of the
        ' two URIs was used.
        Assert.That(File.ReadAllBytes(Path.Combine(_folder, "notes.svg")), [Is].Empty)
    End Sub

    <Test>
    Public Sub ThreeSavesInARowAllArrive()
        Dim control As New AnnotatedImage()
        control.AnnotationUri = New Uri(_prefix & "notes.svg")
        ' Each save writes every container added so far, so after the last save the file must
        ' contain the group for "c".
        For Each key As String In {"a", "b", "c"}
            control.AnnotationContainers.Add(New AnnotationContainer(), key)
            control.SaveAnnotations()
        Next
        Assert.That(File.ReadAllText(Path.Combine(_folder, "notes.svg")), Does.Contain("<g id=""c"""))
    End Sub

    <Test>
    Public Sub ShowsAnImageFromTheServer()
        AnnotatedImageTests.WriteWhiteImage(Path.Combine(_folder, "photo.png"))
        Dim control As New AnnotatedImage()
        control.Size = New Size(60, 40)
        control.BitmapUri = New Uri(_prefix & "photo.png")
        ' (5, 5) is expected to show the white image, while (50, 5) is expected to show only the
        ' control's BackColor.
        AnnotatedImageTests.AssertPainted(control, 5, 5, Color.White)
        AnnotatedImageTests.AssertPainted(control, 50, 5, control.BackColor)
    End Sub

    <Test>
    Public Sub MissingAnnotationsLeaveNoContainers()
        Dim control As New AnnotatedImage()
        control.AnnotationContainers.Add(New AnnotationContainer(), "c")
        ' Pointing AnnotationUri at a missing file is expected to drop the container added before
        ' it.
        control.AnnotationUri = New Uri(_prefix & "missing.svg")
        Assert.That(control.AnnotationContainers.Count, [Is].EqualTo(0))
    End Sub

End Class
