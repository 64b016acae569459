' Stand-in for EldaTor's update server: serves the folder named by its argument over HTTP on 127.0.0.1.
' GET /files/ver.upd answers files/ver.upd; /downloads/stable... and /downloads/beta... answer stable.zip
' and beta.zip; anything else is 404. It prints its base address, then the path of every request.
Module UpdateServer
    Sub Main(ByVal args() As String)
        Dim Free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Free.Start()
        Dim Url As String = "http://127.0.0.1:" & CType(Free.LocalEndpoint, Net.IPEndPoint).Port
        Free.Stop()
        Dim Listener As New Net.HttpListener
        Listener.Prefixes.Add(Url & "/")
        Listener.Start()
        Console.WriteLine(Url)
        Do
            Dim Context As Net.HttpListenerContext = Listener.GetContext()
            Dim Path As String = Context.Request.Url.AbsolutePath
            Console.WriteLine(Path)
            Dim File As String = ""
            If Path = "/files/ver.upd" Then
                File = IO.Path.Combine(args(0), "files", "ver.upd")
            ElseIf Path.StartsWith("/downloads/stable") Then
                File = IO.Path.Combine(args(0), "stable.zip")
            ElseIf Path.StartsWith("/downloads/beta") Then
                File = IO.Path.Combine(args(0), "beta.zip")
            End If
            If IO.File.Exists(File) Then
                Dim Data() As Byte = IO.File.ReadAllBytes(File)
                Context.Response.ContentLength64 = Data.Length
                Context.Response.OutputStream.Write(Data, 0, Data.Length)
            Else
                Context.Response.StatusCode = 404
            End If
            Context.Response.Close()
        Loop
    End Sub
End Module
