' Stand-in for the update server and the address-check host, which can't be had here. Usage: UpdateHost folder port
' It serves the folder over HTTP on the port and answers the address check (API?IP) with the caller's address.
' Requests come as an HTTP proxy receives them (absolute URLs), so one stand-in serves every host name.
Module UpdateHost
    Sub Main(ByVal Args() As String)
        Dim Listener As New Net.HttpListener()
        Listener.Prefixes.Add("http://*:" & Args(1) & "/")
        Listener.Start()
        Do
            Dim Context = Listener.GetContext()
            Dim File As String = IO.Path.Combine(Args(0), Uri.UnescapeDataString(Context.Request.Url.AbsolutePath.TrimStart("/"c)))
            Using Response = Context.Response
                If Context.Request.Url.PathAndQuery = "/API?IP" Then
                    Dim Address = Text.Encoding.ASCII.GetBytes(Context.Request.RemoteEndPoint.Address.ToString)
                    Response.OutputStream.Write(Address, 0, Address.Length)
                ElseIf IO.File.Exists(File) Then
                    Dim Data = IO.File.ReadAllBytes(File)
                    Response.OutputStream.Write(Data, 0, Data.Length)
                Else
                    Response.StatusCode = 404
                End If
            End Using
        Loop
    End Sub
End Module
