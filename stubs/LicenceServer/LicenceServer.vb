' STAND-IN for the VeltaNo licence server (the maker's online licence service, which can't be had
' here). It GRANTS NO LEVEL, EVER: every licence request (/scan/, /scan/verify_token, /scan/logout)
' gets a page without the licence answer, which RalraRia reads as view level -1, so the program's
' start ends in the licence refusal. It says the server is up (/scan/verify_server_status/ answers
' data-check="OK"), accepts the client logs (/ClientLogs/*.php) and publishes its own build version
' as the current one (/CurrentVersion.htm), so no download is offered to a program of that version.
' Start: mono stubs/LicenceServer/bin/Debug/net48/LicenceServer.exe &   (listens on Prefix below;
' RalraRia's setting LicenceServerAddress points at it by default).

Public Class LicenceStandIn
    Public Const Prefix As String = "http://127.0.0.1:8765/"
    Private ReadOnly _Listener As New HttpListener

    Public Sub Start()
        _Listener.Prefixes.Add(Prefix)
        _Listener.Start()
        Dim Worker As New Thread(AddressOf Serve)
        Worker.IsBackground = True
        Worker.Start()
    End Sub

    Public Sub [Stop]()
        _Listener.Close()
    End Sub

    Private Sub Serve()
        While _Listener.IsListening
            Try
                Reply(_Listener.GetContext())
            Catch ex As Exception
                ' The listener was closed, or the client went away.
            End Try
        End While
    End Sub

    Private Sub Reply(ByVal Context As HttpListenerContext)
        Dim Path As String = Context.Request.Url.AbsolutePath.TrimEnd("/"c).ToLowerInvariant()
        Dim Page As String
        If Path = "/scan/verify_server_status" Then
            Page = "<html><head><meta name=""application-name"" data-check=""OK""></head><body>Server up</body></html>"
        ElseIf Path = "/scan" OrElse Path.StartsWith("/scan/") Then
            Page = "<html><head><title>VeltaNo licence</title></head><body>No valid licence.</body></html>"
        ElseIf Path = "/currentversion.htm" Then
            Page = "<HTML><HEAD><TITLE>" & GetType(LicenceStandIn).Assembly.GetName().Version.ToString() & "</TITLE></HEAD></HTML>"
        ElseIf Path.StartsWith("/clientlogs/") Then
            Context.Request.InputStream.CopyTo(IO.Stream.Null)
            Page = "OK"
        Else
            Context.Response.StatusCode = 404
            Page = "Not found"
        End If
        Dim Body As Byte() = Text.Encoding.UTF8.GetBytes(Page)
        Context.Response.KeepAlive = False
        Context.Response.ContentType = "text/html; charset=utf-8"
        Context.Response.ContentLength64 = Body.Length
        Context.Response.OutputStream.Write(Body, 0, Body.Length)
        Context.Response.Close()
    End Sub
End Class

Public Module LicenceServerProgram
    Public Sub Main()
        Dim Server As New LicenceStandIn
        Server.Start()
        Console.WriteLine("Licence stand-in listening on " & LicenceStandIn.Prefix & " (grants no level, ever)")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
