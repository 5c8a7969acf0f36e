''' <summary>
''' Runs Version, its settings and UpdateHostAlive against the one Host that the "Host" collection
''' shares, so these tests run one at a time on the same served folder. Registry settings and
''' Version's shared values outlive each test, so tests set what they depend on first and put back
''' any served file or proxy they change.
''' </summary>
<Collection("Host")>
Public Class VersionTests
    Private ReadOnly Host As Host

    Public Sub New(ByVal Host As Host)
        Me.Host = Host
    End Sub

    <Fact>
    Public Sub Start_InstallsItselfThenTheNewestVersionAndStartsIt()
        Host.UseFolder("Start")
        ' With no CurrentVersion and status 0, version.txt's "1.0" is installed rather than
        ' version.test.txt's "2.0".
        ConfigInfo.Delete("CurrentVersion")
        Version.UpdateStatus = 0
        Dim Output = Host.StartUpdater()
        Assert.Contains("AlveVio.POS started from " & Path.Combine(Host.Root, "Start"), Output)
        Assert.Equal(File.ReadAllBytes(Host.Served("POS/Updater.exe")), File.ReadAllBytes(Version.ApplicationPath & Version.Updater))
        Assert.True(File.Exists(Version.ApplicationPath & Version.Application))
        Assert.Equal("1.0", Version.CurrentVersion)
    End Sub

    <Fact>
    Public Sub Update_InstallsTheTestVersionWithStatus2AndNothingWhenCurrent()
        Host.UseFolder("Test")
        ConfigInfo.Delete("CurrentVersion")
        ' Status 2 installs version.test.txt's "2.0", and the status then returns to 0.
        Version.UpdateStatus = 2
        Host.StartUpdater()
        Assert.Equal("2.0", Version.CurrentVersion)
        Assert.Equal(0, Version.UpdateStatus)

        Version.CurrentVersion = "1.0"
        Dim Patch = Version.PatchPath & Version.Application
        ' The old write time marks the patch file; finding it unchanged shows that the current
        ' version was not downloaded again.
        File.SetLastWriteTime(Patch, New Date(2000, 1, 1))
        Assert.Contains("AlveVio.POS started", Host.StartUpdater())
        Assert.Equal(New Date(2000, 1, 1), File.GetLastWriteTime(Patch))
        Assert.Equal(File.ReadAllBytes(Patch), File.ReadAllBytes(Version.BackupPath & Version.Application))
    End Sub

    <Fact>
    Public Sub Settings_WriteTheirDefaultOnFirstReadAndKeepASetValue()
        ConfigInfo.Delete("Title")
        ConfigInfo.Delete("UpdateHost")
        ' Reading a deleted Title returns its default and also writes it back, as IsExist shows.
        Assert.Equal("AlveVio POS", Version.Title)
        Assert.True(ConfigInfo.IsExist("Title"))
        Assert.Equal("https://upgrade.pos-vendor.example/POS/", Version.UpdatePOS)
        ' UploadPOS is built from UpdateHost, which is deleted again so that later reads see the
        ' default.
        Version.UpdateHost = "localhost"
        Assert.Equal("ftp://localhost/POS/", Version.UploadPOS)
        ConfigInfo.Delete("UpdateHost")

        Host.UseFolder("Settings")
        ' The expected path keeps the "/" that UseFolder appends, followed by the invoice folder's
        ' backslashes.
        Assert.Equal(Path.Combine(Host.Root, "Settings") & "/POS\Data\Invoice\", Version.InvoicePath)
        Version.UpdateStatus = 2
        Assert.Equal(2, Version.UpdateStatus)
        ' DesktopPath follows the UserProfile variable that Host set to Root/home.
        Assert.Equal(Path.Combine(Host.Root, "home") & "\Desktop\", Version.DesktopPath)
    End Sub

    <Fact>
    Public Sub Settings_DeleteTheirLegacyNames()
        For Each Name In {"Config", "Link", "ApplicationPath", "PatchPath"}
            ConfigInfo.SetString(Name, "legacy")
        Next
        Assert.Equal("AlveVio.POS.exe", Version.Application)
        Assert.Equal(Version.Title & ".lnk", Version.Link)
        Assert.EndsWith("/POS\Patch\", Version.PatchPath)
        For Each Name In {"Config", "Link", "ApplicationPath", "PatchPath"}
            Assert.False(ConfigInfo.IsExist(Name), Name)
        Next
    End Sub

    <Fact>
    Public Sub Init_MakesTheFoldersConfigFilesAndShortcuts()
        Host.UseFolder("Init")
        Version.Init()
        For Each Folder In {Version.OrderPath, Version.InvoicePath, Version.ShiftPath, Version.LogPath, Version.PatchPath, Version.BackupPath, Version.TempPath, Version.ImagePath}
            Assert.True(Directory.Exists(Folder), Folder)
        Next
        ' Each config file that Init writes must match Updater.exe.config beside the test
        ' binaries, apart from trailing whitespace.
        Dim Config = File.ReadAllText(Path.Combine(Host.Bin, "Updater.exe.config")).TrimEnd
        For Each Name In {"AlveVio.POS.exe", "Updater.exe", "RaldeTro.AlveVio.AP.dll", "RaldeTro.AlveVio.AP.Data.dll"}
            Assert.Equal(Config, File.ReadAllText(Version.ApplicationPath & Name & ".config").TrimEnd)
        Next
        Assert.True(File.Exists(Version.DesktopPath & Version.Link))
        Assert.True(File.Exists(Version.AlveVioPath & Version.Link))
    End Sub

    <Fact>
    Public Sub SetOEMInformation_WritesTheSupportDetails()
        Version.SetOEMInformation()
        Assert.Equal(Version.ImagePath & Version.Logo, WindowsSetting.OEMInformation.Logo)
        Assert.Equal(Version.AlveVioURL, WindowsSetting.OEMInformation.SupportURL)
        Assert.Contains("RaldeTro", WindowsSetting.OEMInformation.Manufacturer)
        ' The three fields are joined, so this passes when any one of them is non-empty.
        Assert.NotEmpty(WindowsSetting.OEMInformation.Model & WindowsSetting.OEMInformation.SupportHours & WindowsSetting.OEMInformation.SupportPhone)
    End Sub

    <Fact>
    Public Sub CreateShortCut_WritesTheLink()
        Dim Link = Path.Combine(Host.Root, "test.lnk")
        ' Maximized must be written as ShowCommand=3, since the link is saved with one Name=Value
        ' line per field.
        Version.CreateShortCut(Link, "/pos/Updater.exe", "-x", "POS", "/pos/", Version.WindowShowCommand.Maximized, "/pos/icon.ico")
        Dim Fields = File.ReadAllLines(Link)
        Assert.Contains("Path=/pos/Updater.exe", Fields)
        Assert.Contains("WorkingDirectory=/pos/", Fields)
        Assert.Contains("ShowCommand=3", Fields)
        Assert.Contains("IconLocation=/pos/icon.ico", Fields)
    End Sub

    <Fact>
    Public Sub UpdateHostAlive_TrustsASuccessFor300SecondsButNoFailureAndFillsLocalIP()
        Const Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        ' Clearing the cached result through its backing field makes the test start from a failed
        ' check.
        GetType(Public_Module).GetField("_UpdateHostAlive", Flags).SetValue(Nothing, False)
        Dim Free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Free.Start()
        ' Gone points at a port whose listener was just stopped, so no host answers through it.
        Dim Gone As New Net.WebProxy("127.0.0.1", CType(Free.LocalEndpoint, Net.IPEndPoint).Port)
        Free.Stop()
        Try
            Net.WebRequest.DefaultWebProxy = Gone
            Assert.False(UpdateHostAlive())
            Net.WebRequest.DefaultWebProxy = New Net.WebProxy("127.0.0.1", Host.Port)
            ' A failure is not cached: right after False, a reachable host gives True, and LocalIP
            ' takes the address from the API?IP reply.
            Assert.True(UpdateHostAlive())
            Assert.Equal("127.0.0.1", LocalIP)
            ' Once LocalIP is filled, a new value is ignored, as the next assert shows.
            LocalIP = "no address"
            Assert.Equal("127.0.0.1", LocalIP)

            Net.WebRequest.DefaultWebProxy = Gone
            ' A success is trusted for 300 seconds: with the host gone it stays True until the
            ' check time is 301 seconds old.
            Assert.True(UpdateHostAlive())
            GetType(Public_Module).GetField("_UpdateHostAliveCheckTime", Flags).SetValue(Nothing, Now.AddSeconds(-301))
            Assert.False(UpdateHostAlive())
        Finally
            ' DefaultWebProxy is process-wide, so the shared host's proxy is restored here.
            Net.WebRequest.DefaultWebProxy = New Net.WebProxy("127.0.0.1", Host.Port)
        End Try
    End Sub

    <Fact>
    Public Sub GetLastVersion_ReadsBothVersionFiles()
        Version.Init()
        ' Returns version.txt's value, keeps version.test.txt's value in TestVersion and leaves
        ' version.test.txt in PatchPath.
        Assert.Equal("1.0", Version.GetLastVersion())
        Assert.Equal("1.0", Version.LastVersion)
        Assert.Equal("2.0", Version.TestVersion)
        Assert.True(File.Exists(Version.PatchPath & "version.test.txt"))
    End Sub

    <Fact>
    Public Sub DownloadDLL_InstallsTheDllsOfCurrentVersionAndBacksUpTheOldOnes()
        Version.Init()
        Version.CurrentVersion = "2.0"
        File.WriteAllText(Version.ApplicationPath & "Fennolin.dll", "old")
        Version.DownloadDLL()
        For Each Dll In {"Fennolin.dll", "Fennolin.AP.dll", "RaldeTro.AlveVio.AP.dll", "RaldeTro.AlveVio.AP.Data.dll"}
            ' Host wrote each served DLL as its release and name, so this text shows the files
            ' came from 2.0.
            Assert.Equal("2.0 " & Dll, File.ReadAllText(Version.ApplicationPath & Dll))
        Next
        Assert.Equal("old", File.ReadAllText(Version.BackupPath & "Fennolin.dll"))
    End Sub

    <Fact>
    Public Sub UpdateUpdater_InstallsTheServedUpdaterElseThePatchApplication()
        Version.Init()
        Version.UpdateUpdater()
        Assert.Equal(File.ReadAllBytes(Host.Served("POS/Updater.exe")), File.ReadAllBytes(Version.ApplicationPath & Version.Updater))

        ' Without a served Updater.exe, UpdateUpdater falls back to the application file in
        ' PatchPath; Finally puts the served file back for the other tests.
        File.Move(Host.Served("POS/Updater.exe"), Host.Served("POS/Updater.bak"))
        Try
            File.WriteAllText(Version.PatchPath & Version.Application, "application")
            Version.UpdateUpdater()
            Assert.Equal("application", File.ReadAllText(Version.ApplicationPath & Version.Updater))
        Finally
            File.Move(Host.Served("POS/Updater.bak"), Host.Served("POS/Updater.exe"))
        End Try
    End Sub
End Class
