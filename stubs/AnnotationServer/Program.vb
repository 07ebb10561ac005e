' Stand-in for the HTTP server that annotations and images are loaded from and saved to, which is
' outside this project. It serves the files of one folder: GET returns a file (404 when there is
' none); PUT and POST store the request body as that file (the query is not part of the name).
Imports System.IO
Imports System.Net

Public Module Program

    ''' <summary>
    ''' AnnotationServer.exe prefix folder, e.g. AnnotationServer.exe http://127.0.0.1:8080/ files
    ''' </summary>
    Public Sub Main(ByVal args() As String)
        Dim prefixPath As String = New Uri(args(0)).AbsolutePath
        Dim listener As New HttpListener()
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("Serving " & args(1) & " at " & args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim name As String = Uri.UnescapeDataString(context.Request.Url.AbsolutePath.Substring(prefixPath.Length))
            Dim fileName As String = Path.Combine(args(1), name)
            Select Case context.Request.HttpMethod
                Case "GET"
                    If File.Exists(fileName) Then
                        Using input As Stream = File.OpenRead(fileName)
                            input.CopyTo(context.Response.OutputStream)
                        End Using
                    Else
                        context.Response.StatusCode = 404
                    End If
                Case "PUT", "POST"
                    Using output As Stream = File.Create(fileName)
                        context.Request.InputStream.CopyTo(output)
                    End Using
            End Select
            context.Response.Close()
        Loop
    End Sub

End Module
