''' <summary>
''' Lays out a served folder, runs the stand-in update host on it and points the Updater's settings at a folder
''' of this machine, as the README's start does.
''' </summary>
Public Class Host
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Port As Integer
    Private ReadOnly Server As Process

    Public Sub New()
        For Each Release In {"1.0", "2.0"}
            Directory.CreateDirectory(Served("POS/" & Release))
            File.Copy(Path.Combine(Bin, "AlveVio.POS.exe"), Served("POS/" & Release & "/AlveVio.POS.exe"))
            For Each Dll In {"Fennolin.dll", "Fennolin.AP.dll", "RaldeTro.AlveVio.AP.dll", "RaldeTro.AlveVio.AP.Data.dll"}
                File.WriteAllText(Served("POS/" & Release & "/" & Dll), Release & " " & Dll)
            Next
        Next
        File.WriteAllText(Served("POS/version.txt"), "1.0")
        File.WriteAllText(Served("POS/version.test.txt"), "2.0")
        File.Copy(Path.Combine(Bin, "Updater.exe"), Served("POS/Updater.exe"))
        Directory.CreateDirectory(Path.Combine(Root, "home/Desktop"))
        Environment.SetEnvironmentVariable("UserProfile", Path.Combine(Root, "home"))
        ' The stand-in host makes its certificates trusted under XDG_CONFIG_HOME: here, for these runs alone.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"))

        Dim Free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Free.Start()
        Port = CType(Free.LocalEndpoint, Net.IPEndPoint).Port
        Free.Stop()
        Server = Process.Start("mono", String.Format("""{0}"" ""{1}"" {2}", Path.Combine(Bin, "UpdateHost.exe"), Served(""), Port))
        For Attempt = 1 To 100
            Try
                Using Client As New Net.Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch
                Threading.Thread.Sleep(100)
            End Try
        Next
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("127.0.0.1", Port)
        UseFolder("AlveVio")
    End Sub

    Public Function Served(ByVal Name As String) As String
        Return Path.Combine(Root, "www", Name)
    End Function

    ''' <summary>Points AlveVioPath at a new folder under Root.</summary>
    Public Sub UseFolder(ByVal Name As String)
        Version.AlveVioPath = Path.Combine(Root, Name) & "/"
    End Sub

    ''' <summary>Runs Updater.exe under Mono as the README starts it and returns what it and its children print.</summary>
    Public Function StartUpdater() As String
        Dim Start As New ProcessStartInfo("mono", """" & Path.Combine(Bin, "Updater.exe") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Start.EnvironmentVariables("MONO_IOMAP") = "all"
        Start.EnvironmentVariables("MONO_PATH") = Bin
        Start.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & Port
        Using Run = Process.Start(Start)
            ' The output ends once the Updater, the Updater it restarts and the application they start have all ended.
            Dim Output = Run.StandardOutput.ReadToEndAsync()
            Assert.True(Output.Wait(120000), "Updater.exe did not end")
            Return Output.Result
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Directory.Delete(Root, True)
    End Sub
End Class

<CollectionDefinition("Host")>
Public Class HostCollection
    Implements ICollectionFixture(Of Host)
End Class
