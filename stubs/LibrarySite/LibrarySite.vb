' A stand-in for the library site, which can't be had here. It serves the page files under pages/
' over HTTP, answering by the request's path, also when the request comes through a proxy with the
' full address in its request line, so the program reaches it when HTTP_PROXY points at it.
' "/en/" is served from pages/en/index.html and "/en/wol/d/r1/lp-e/1001" from
' pages/en/wol/d/r1/lp-e/1001.html.
Imports System.IO
Imports System.Net
Imports System.Threading

Public Module LibrarySite
    Public Const DefaultPort As Integer = 8901

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), DefaultPort)
        Start(port)
        Console.WriteLine("The stub library site listens on port " & port & ".")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Function Start(port As Integer) As HttpListener
        Dim listener As New HttpListener
        ' The wildcard host accepts the full addresses of the site that come through a proxy.
        listener.Prefixes.Add("http://*:" & port & "/")
        listener.Start()
        Task.Run(Sub() Serve(listener))
        Return listener
    End Function

    Private Sub Serve(listener As HttpListener)
        Dim pagesFolder As String = Path.Combine(AppContext.BaseDirectory, "pages")
        Do
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As HttpListenerException
                Return
            Catch ex As ObjectDisposedException
                Return
            End Try

            Dim requestPath As String = context.Request.Url.AbsolutePath
            Dim fileName As String = Path.Combine(pagesFolder, requestPath.TrimStart("/"c) & If(requestPath.EndsWith("/"), "index.html", ".html"))
            Using response = context.Response
                If File.Exists(fileName) Then
                    Dim body As Byte() = File.ReadAllBytes(fileName)
                    response.ContentType = "text/html; charset=utf-8"
                    response.OutputStream.Write(body, 0, body.Length)
                Else
                    response.StatusCode = 404
                End If
            End Using
        Loop
    End Sub
End Module
