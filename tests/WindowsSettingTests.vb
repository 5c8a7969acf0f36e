''' <summary>
''' Checks that StartupAutoRun and the Explorer settings round trip through the current user's
''' registry. Because these tests are in the "Host" collection, they never run alongside
''' VersionTests, which share Version's state.
''' </summary>
<Collection("Host")>
Public Class WindowsSettingTests
    Private Const Explorer As String = "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Explorer"

    <Fact>
    Public Sub StartupAutoRun_WritesAndClearsTheRunEntry()
        ' Creating the Run key first makes the later OpenSubKey return a key rather than Nothing.
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run").Dispose()
        Version.StartupAutoRun = True
        Using Run = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run")
            ' Autorun stores the Updater's full path under the Title value name.
            Assert.Equal(Version.ApplicationPath & Version.Updater, Run.GetValue(Version.Title))
        End Using
        Assert.True(Version.StartupAutoRun)
        Version.StartupAutoRun = False
        Using Run = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run")
            ' Turning autorun off removes the value, so GetValue returns Nothing.
            Assert.Null(Run.GetValue(Version.Title))
        End Using
        Assert.False(Version.StartupAutoRun)
    End Sub

    <Fact>
    Public Sub ShellLink_ReadsAndSetsBit20OfByte4()
        Using Key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Explorer)
            ' Byte 4 is &H24, which has bit &H20 set and so reads as DoubleClick; OneClick clears
            ' only that bit, leaving &H04 and every other byte as it was written.
            Key.SetValue("ShellState", New Byte() {&H24, 0, 0, 0, &H24, &H1}, Microsoft.Win32.RegistryValueKind.Binary)
        End Using
        Assert.Equal(WindowsSetting.ExplorerShellLink.DoubleClick, WindowsSetting.Explorer.ShellLink)
        WindowsSetting.Explorer.ShellLink = WindowsSetting.ExplorerShellLink.OneClick
        Using Key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Explorer)
            Assert.Equal(New Byte() {&H24, 0, 0, 0, &H4, &H1}, Key.GetValue("ShellState"))
        End Using
        Assert.Equal(WindowsSetting.ExplorerShellLink.OneClick, WindowsSetting.Explorer.ShellLink)
        WindowsSetting.Explorer.ShellLink = WindowsSetting.ExplorerShellLink.DoubleClick
        Assert.Equal(WindowsSetting.ExplorerShellLink.DoubleClick, WindowsSetting.Explorer.ShellLink)
    End Sub

    <Fact>
    Public Sub IconUnderline_ReadsWhatItSets()
        ' Each value that is set must be the one read back.
        WindowsSetting.Explorer.IconUnderline = WindowsSetting.IconUnderlineType.Always
        Assert.Equal(WindowsSetting.IconUnderlineType.Always, WindowsSetting.Explorer.IconUnderline)
        WindowsSetting.Explorer.IconUnderline = WindowsSetting.IconUnderlineType.OnIcon
        Assert.Equal(WindowsSetting.IconUnderlineType.OnIcon, WindowsSetting.Explorer.IconUnderline)
    End Sub
End Class
