' Stand-in for the update server and the address-check host, which can't be had here. Usage: UpdateHost folder port
' It serves the folder on the port and answers the address check (API?IP) with the caller's address. Requests come as
' an HTTP proxy receives them, so one stand-in serves every host name: HTTP ones with absolute URLs, HTTPS ones
' through a CONNECT tunnel, in which it answers with a certificate for the host name that it makes with openssl and
' adds to the current user's trusted roots (under XDG_CONFIG_HOME, which the caller points at a folder of its own).
Module UpdateHost
    Private ReadOnly Certificates As New Dictionary(Of String, X509Certificate2)

    Sub Main(ByVal Args() As String)
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Any, CInt(Args(1)))
        Listener.Start()
        Do
            Dim Client = Listener.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                       Try
                                                           Serve(Client, Args(0))
                                                       Catch ' The caller hung up or turned the certificate down; the others are served all the same.
                                                       End Try
                                                   End Sub)
        Loop
    End Sub

    Private Sub Serve(ByVal Client As Net.Sockets.TcpClient, ByVal Folder As String)
        Using Client
            Dim Stream As IO.Stream = Client.GetStream()
            Dim Request = ReadHead(Stream).Split(" "c)
            If Request(0) = "CONNECT" Then
                ' The certificate is trusted before the caller starts its handshake, which looks for the trusted roots.
                Dim HostCertificate = Certificate(Request(1).Split(":"c)(0))
                Write(Stream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                Dim Secure As New Net.Security.SslStream(Stream)
                Secure.AuthenticateAsServer(HostCertificate)
                Stream = Secure
                Request = ReadHead(Stream).Split(" "c)
            End If
            Dim Url As New Uri(New Uri("http://host/"), Request(1))
            Dim File As String = IO.Path.Combine(Folder, Uri.UnescapeDataString(Url.AbsolutePath.TrimStart("/"c)))
            Dim Status As String = "200 OK", Data() As Byte = {}
            If Url.PathAndQuery = "/API?IP" Then
                Data = Text.Encoding.ASCII.GetBytes(CType(Client.Client.RemoteEndPoint, Net.IPEndPoint).Address.ToString)
            ElseIf IO.File.Exists(File) Then
                Data = IO.File.ReadAllBytes(File)
            Else
                Status = "404 Not Found"
            End If
            Write(Stream, "HTTP/1.1 " & Status & vbCrLf & "Content-Length: " & Data.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            Stream.Write(Data, 0, Data.Length)
        End Using
    End Sub

    ''' <summary>Reads a request's head up to its empty line and returns its first line.</summary>
    Private Function ReadHead(ByVal Stream As IO.Stream) As String
        Dim Head As String = ""
        Do Until Head.EndsWith(vbCrLf & vbCrLf)
            Dim Character = Stream.ReadByte()
            If Character < 0 Then Exit Do
            Head &= ChrW(Character)
        Loop
        Return Head.Split(ControlChars.Cr)(0)
    End Function

    Private Sub Write(ByVal Stream As IO.Stream, ByVal Head As String)
        Dim Data = Text.Encoding.ASCII.GetBytes(Head)
        Stream.Write(Data, 0, Data.Length)
    End Sub

    Private Function Certificate(ByVal Host As String) As X509Certificate2
        SyncLock Certificates
            If Not Certificates.ContainsKey(Host) Then
                Dim Folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
                Dim Trust = IO.Directory.CreateDirectory(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono/new-certs/Trust")).FullName
                OpenSSL(Folder, "req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=" & Host & " -addext subjectAltName=DNS:" & Host & " -keyout key.pem -out cert.pem")
                OpenSSL(Folder, "pkcs12 -export -passout pass: -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 -inkey key.pem -in cert.pem -out cert.pfx")
                IO.File.Copy(IO.Path.Combine(Folder, "cert.pem"), IO.Path.Combine(Trust, OpenSSL(Folder, "x509 -hash -noout -in cert.pem").Trim() & ".0"), True)
                Certificates(Host) = New X509Certificate2(IO.File.ReadAllBytes(IO.Path.Combine(Folder, "cert.pfx")), "")
                IO.Directory.Delete(Folder, True)
            End If
            Return Certificates(Host)
        End SyncLock
    End Function

    ''' <summary>Runs openssl in the folder and returns what it prints.</summary>
    Private Function OpenSSL(ByVal Folder As String, ByVal Arguments As String) As String
        Dim Start As New ProcessStartInfo("openssl", Arguments) With {.WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using Run = Process.Start(Start)
            Dim Output = Run.StandardOutput.ReadToEnd()
            Run.StandardError.ReadToEnd()
            Run.WaitForExit()
            Return Output
        End Using
    End Function
End Module
