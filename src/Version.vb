Imports System.IO

''' <summary>
''' Central store for install paths, server addresses and update settings; the settable values are
''' kept through ConfigInfo, so they persist between runs and every caller shares them.
''' </summary>
Public Class Version
    ''' <summary>
    ''' Version the installed application was last updated to. Update sets it only after the
    ''' application download succeeds, and DownloadDLL builds its library URLs from it.
    ''' </summary>
    Public Shared Property CurrentVersion() As String
        Get
            Return ConfigInfo.GetString("CurrentVersion")
        End Get
        Set(value As String)
            ConfigInfo.SetString("CurrentVersion", value)
        End Set
    End Property

    ''' <summary>
    ''' Release version read from the server's version.txt by GetLastVersion. Update installs it
    ''' unless UpdateStatus is 2.
    ''' </summary>
    Public Shared Property LastVersion() As String
        Get
            Return ConfigInfo.GetString("LastVersion")
        End Get
        Set(value As String)
            ConfigInfo.SetString("LastVersion", value)
        End Set
    End Property
    ''' <summary>
    ''' Test version read from version.test.txt by GetLastVersion. Update uses it instead of
    ''' LastVersion when UpdateStatus is 2.
    ''' </summary>
    Public Shared Property TestVersion() As String
        Get
            Return ConfigInfo.GetString("TestVersion")
        End Get
        Set(value As String)
            ConfigInfo.SetString("TestVersion", value)
        End Set
    End Property
    ''' <summary>
    ''' Display name; it is also the shortcut file name (see Link) and the startup entry name used
    ''' by StartupAutoRun.
    ''' </summary>
    Public Shared Property Title() As String
        Get
            ' When the key is absent the default is written first, so the stored value and this
            ' return agree from then on. The getters below repeat this pattern.
            If ConfigInfo.IsExist("Title") = False Then ConfigInfo.SetString("Title", "AlveVio POS")
            Return ConfigInfo.GetString("Title")
        End Get
        Set(value As String)
            ConfigInfo.SetString("Title", value)
        End Set
    End Property

    ''' <summary>
    ''' File name of the main executable, relative to ApplicationPath and PatchPath.
    ''' </summary>
    Public Shared Property Application() As String
        Get
            If ConfigInfo.IsExist("Application") = False Then ConfigInfo.SetString("Application", "AlveVio.POS.exe")
            ' Every read also removes the "Config" entry, whether or not it exists.
            ConfigInfo.Delete("Config")
            Return ConfigInfo.GetString("Application")
        End Get
        Set(value As String)
            ConfigInfo.SetString("Application", value)
        End Set
    End Property
    ''' <summary>
    ''' File name of the updater executable. Update compares the running executable against
    ''' ApplicationPath plus this name to decide which role it is playing.
    ''' </summary>
    Public Shared Property Updater() As String
        Get
            If ConfigInfo.IsExist("Updater") = False Then ConfigInfo.SetString("Updater", "Updater.exe")
            Return ConfigInfo.GetString("Updater")
        End Get
        Set(value As String)
            ConfigInfo.SetString("Updater", value)
        End Set
    End Property

    ''' <summary>
    ''' Derived from Title, so changing Title renames the shortcut. For example, Title "X" gives
    ''' "X.lnk". Any stored "Link" entry is removed on each read.
    ''' </summary>
    Public Shared ReadOnly Property Link() As String
        Get
            ' The path getters below follow the same pattern: they drop any stored override and
            ' always rebuild the path from AlveVioPath, so only AlveVioPath moves the install
            ' tree.
            ConfigInfo.Delete("Link")
            Return Title & ".lnk"
        End Get
    End Property
    ''' <summary>
    ''' Image file name, looked up under ImagePath locally and under UpdateImage on the server.
    ''' </summary>
    Public Shared Property Logo() As String
        Get
            If ConfigInfo.IsExist("Logo") = False Then ConfigInfo.SetString("Logo", "RaldeTro.bmp")
            Return ConfigInfo.GetString("Logo")
        End Get
        Set(value As String)
            ConfigInfo.SetString("Logo", value)
        End Set
    End Property
    Public Shared Property LogFile() As String
        Get
            ' The default is a composite format pattern; formatting it with a date as argument 0
            ' gives an eight-digit year-month-day name ending in .log, so a new name each day.
            If ConfigInfo.IsExist("LogFile") = False Then ConfigInfo.SetString("LogFile", "{0:yyyyMMdd}.log")
            Return ConfigInfo.GetString("LogFile")
        End Get
        Set(value As String)
            ConfigInfo.SetString("LogFile", value)
        End Set
    End Property
    ''' <summary>
    ''' Root of the install tree, kept with a trailing backslash because the derived paths append to
    ''' it directly.
    ''' </summary>
    Public Shared Property AlveVioPath() As String
        Get
            If ConfigInfo.IsExist("AlveVioPath") = False Then ConfigInfo.SetString("AlveVioPath", "C:\AlveVio\")
            Return ConfigInfo.GetString("AlveVioPath")
        End Get
        Set(value As String)
            ConfigInfo.SetString("AlveVioPath", value)
        End Set
    End Property
    ''' <summary>
    ''' With the default root this is C:\AlveVio\POS\. DataPath, LogPath, PatchPath, BackupPath,
    ''' ImagePath and TempPath all hang off it.
    ''' </summary>
    Public Shared ReadOnly Property ApplicationPath() As String
        Get
            ConfigInfo.Delete("ApplicationPath")
            Return AlveVioPath & "POS\"
        End Get
    End Property
    ''' <summary>
    ''' Parent of Invoice, Shift and Order, which is why Init creates it before those three.
    ''' </summary>
    Public Shared ReadOnly Property DataPath() As String
        Get
            ConfigInfo.Delete("DataPath")
            Return ApplicationPath & "Data\"
        End Get
    End Property
    Public Shared ReadOnly Property InvoicePath() As String
        Get
            Return DataPath & "Invoice\"
        End Get
    End Property
    Public Shared ReadOnly Property ShiftPath() As String
        Get
            Return DataPath & "Shift\"
        End Get
    End Property
    Public Shared ReadOnly Property OrderPath() As String
        Get
            Return DataPath & "Order\"
        End Get
    End Property
    Public Shared ReadOnly Property LogPath() As String
        Get
            ConfigInfo.Delete("LogPath")
            Return ApplicationPath & "Log\"
        End Get
    End Property
    Public Shared ReadOnly Property PatchPath() As String
        Get
            ConfigInfo.Delete("PatchPath")
            Return ApplicationPath & "Patch\"
        End Get
    End Property
    Public Shared ReadOnly Property BackupPath() As String
        Get
            ConfigInfo.Delete("BackupPath")
            Return ApplicationPath & "Backup\"
        End Get
    End Property
    Public Shared ReadOnly Property ImagePath() As String
        Get
            ConfigInfo.Delete("ImagePath")
            Return ApplicationPath & "Images\"
        End Get
    End Property
    Public Shared ReadOnly Property TempPath() As String
        Get
            ConfigInfo.Delete("TempPath")
            Return ApplicationPath & "Temp\"
        End Get
    End Property
    ''' <summary>
    ''' Stored as an expandable value, so %UserProfile% is resolved when GetExpandString reads it
    ''' rather than when it is saved.
    ''' </summary>
    Public Shared ReadOnly Property DesktopPath() As String
        Get
            If ConfigInfo.IsExist("DesktopPath") = False Then ConfigInfo.SetExpandString("DesktopPath", "%UserProfile%\Desktop\")
            Return ConfigInfo.GetExpandString("DesktopPath")
        End Get
    End Property
    ''' <summary>
    ''' Selects the update channel. Update installs TestVersion when this is 2 and LastVersion
    ''' otherwise, then resets it to 0, so a test install applies to one run only.
    ''' </summary>
    Public Shared Property UpdateStatus() As Integer
        Get
            If ConfigInfo.IsExist("UpdateStatus") = False Then ConfigInfo.SetInteger("UpdateStatus", 0)
            Return ConfigInfo.GetInteger("UpdateStatus")
        End Get
        Set(value As Integer)
            ConfigInfo.SetInteger("UpdateStatus", value)
        End Set
    End Property

    ''' <summary>
    ''' Autostart defaults to on, and the stored integer and the Windows startup entry are kept in
    ''' step.
    ''' </summary>
    Public Shared Property StartupAutoRun() As Boolean
        Get
            ' The first read both records 1 and registers the updater, not the main executable, as
            ' the startup program under Title.
            If ConfigInfo.IsExist("StartupAutoRun") = False Then
                ConfigInfo.SetInteger("StartupAutoRun", 1)
                WindowsSetting.Startup.Set(Title, ApplicationPath & Updater)
            End If
            ' Only a stored 1 counts as enabled; 0 or any other integer reads as False.
            Return ConfigInfo.GetInteger("StartupAutoRun").Equals(1)
        End Get
        Set(value As Boolean)
            ' Turning it on re-registers ApplicationPath plus Updater under Title; turning it off
            ' clears the entry by Title. So if Title changes in between, Clear looks for the new
            ' name.
            If value Then
                ConfigInfo.SetInteger("StartupAutoRun", 1)
                WindowsSetting.Startup.Set(Title, ApplicationPath & Updater)
            Else
                ConfigInfo.SetInteger("StartupAutoRun", 0)
                WindowsSetting.Startup.Clear(Title)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Host of the website used as the OEM support URL.
    ''' </summary>
    Public Shared Property AlveVioHost() As String
        Get
            If ConfigInfo.IsExist("AlveVioHost") = False Then ConfigInfo.SetString("AlveVioHost", "www.pos-vendor.example")
            Return ConfigInfo.GetString("AlveVioHost")
        End Get
        Set(value As String)
            ConfigInfo.SetString("AlveVioHost", value)
        End Set
    End Property
    Public Shared ReadOnly Property AlveVioURL() As String
        Get
            Return "http://" & AlveVioHost & "/"
        End Get
    End Property

    ''' <summary>
    ''' One host serves the https download URLs below and the ftp upload URLs.
    ''' </summary>
    Public Shared Property UpdateHost() As String
        Get
            If ConfigInfo.IsExist("UpdateHost") = False Then ConfigInfo.SetString("UpdateHost", "upgrade.pos-vendor.example")
            Return ConfigInfo.GetString("UpdateHost")
        End Get
        Set(value As String)
            ConfigInfo.SetString("UpdateHost", value)
        End Set
    End Property
    Public Shared ReadOnly Property UpdateURL() As String
        Get
            Return "https://" & UpdateHost & "/"
        End Get
    End Property
    Public Shared ReadOnly Property UpdatePOS() As String
        Get
            Return UpdateURL & "POS/"
        End Get
    End Property

    Public Shared ReadOnly Property UpdateAPI() As String
        Get
            Return UpdateURL & "API/"
        End Get
    End Property
    Public Shared ReadOnly Property UpdateImage() As String
        Get
            Return UpdateURL & "images/"
        End Get
    End Property
    Public Shared ReadOnly Property UpdateDownload() As String
        Get
            Return UpdateURL & "download/"
        End Get
    End Property
    Public Shared ReadOnly Property UpdatePrinter() As String
        Get
            Return UpdateURL & "printer/"
        End Get
    End Property
    Public Shared ReadOnly Property UploadURL() As String
        Get
            Return "ftp://" & UpdateHost & "/"
        End Get
    End Property
    Public Shared ReadOnly Property UploadPOS() As String
        Get
            Return UploadURL & "POS/"
        End Get
    End Property
    Public Shared ReadOnly Property UploadPrinter() As String
        Get
            Return UploadURL & "printer/"
        End Get
    End Property
    ''' <summary>
    ''' False gives the release version file and True gives the test one. GetLastVersion downloads
    ''' both.
    ''' </summary>
    Public Shared ReadOnly Property UpdateFile(Optional IsTest As Boolean = False) As String
        Get
            If IsTest Then Return "version.test.txt" Else Return "version.txt"
        End Get
    End Property
    Public Shared ReadOnly Property UpdateHTML() As String
        Get
            Return "index.html"
        End Get
    End Property
    ''' <summary>
    ''' Prepares a machine. It builds the folder tree, writes the .config files, sets OEM details
    ''' and creates shortcuts. Each step runs even if an earlier one failed.
    ''' </summary>
    Public Shared Sub Init()
        '檢查目錄是否存在
        If My.Computer.FileSystem.DirectoryExists(ApplicationPath) = False Then My.Computer.FileSystem.CreateDirectory(ApplicationPath)
        ' Parents are checked before children, so ApplicationPath and DataPath exist before Order,
        ' Invoice and Shift are created under them.
        If My.Computer.FileSystem.DirectoryExists(DataPath) = False Then My.Computer.FileSystem.CreateDirectory(DataPath)
        If My.Computer.FileSystem.DirectoryExists(OrderPath) = False Then My.Computer.FileSystem.CreateDirectory(OrderPath)
        If My.Computer.FileSystem.DirectoryExists(InvoicePath) = False Then My.Computer.FileSystem.CreateDirectory(InvoicePath)
        If My.Computer.FileSystem.DirectoryExists(ShiftPath) = False Then My.Computer.FileSystem.CreateDirectory(ShiftPath)
        If My.Computer.FileSystem.DirectoryExists(LogPath) = False Then My.Computer.FileSystem.CreateDirectory(LogPath)
        If My.Computer.FileSystem.DirectoryExists(PatchPath) = False Then My.Computer.FileSystem.CreateDirectory(PatchPath)
        If My.Computer.FileSystem.DirectoryExists(BackupPath) = False Then My.Computer.FileSystem.CreateDirectory(BackupPath)
        If My.Computer.FileSystem.DirectoryExists(TempPath) = False Then My.Computer.FileSystem.CreateDirectory(TempPath)
        If My.Computer.FileSystem.DirectoryExists(ImagePath) = False Then My.Computer.FileSystem.CreateDirectory(ImagePath)

        '複製組態設定檔
        Try
            ' The same embedded config text is written to four .config files. False overwrites
            ' rather than appends, so each call resets them, and a write failure for one file is
            ' ignored without stopping the others.
            My.Computer.FileSystem.WriteAllText(ApplicationPath & Application & ".config", My.Resources.config, False)
        Catch
        End Try
        Try
            My.Computer.FileSystem.WriteAllText(ApplicationPath & Updater & ".config", My.Resources.config, False)
        Catch
        End Try
        Try
            My.Computer.FileSystem.WriteAllText(ApplicationPath & "RaldeTro.AlveVio.AP.dll.config", My.Resources.config, False)
        Catch
        End Try
        Try
            My.Computer.FileSystem.WriteAllText(ApplicationPath & "RaldeTro.AlveVio.AP.Data.dll.config", My.Resources.config, False)
        Catch
        End Try

        '進行WIN7 OEM訊息設定
        Call Version.SetOEMInformation()
        ' One shortcut goes on the desktop and one in the root folder. Both point at the updater
        ' rather than the application, so a launch runs through Update first.
        Call Version.CreateShortCut(Version.DesktopPath & Version.Link, Version.ApplicationPath & Version.Updater, String.Empty, Version.Title, Version.ApplicationPath, Version.WindowShowCommand.Maximized, Version.ApplicationPath & Version.Updater)
        Call Version.CreateShortCut(Version.AlveVioPath & Link, Version.ApplicationPath & Updater, String.Empty, Version.Title, Version.ApplicationPath, Version.WindowShowCommand.Maximized, Version.ApplicationPath & Version.Updater)
    End Sub

    ''' <summary>
    ''' Applies the Windows OEM support details. The logo is fetched only when it is missing locally
    ''' and the server answers.
    ''' </summary>
    Public Shared Sub SetOEMInformation()
        If UpdateHostAlive() Then
            Try
                ' A failed download is swallowed, so the following lines still run.
                If My.Computer.FileSystem.FileExists(ImagePath & Logo) = False Then My.Computer.Network.DownloadFile(UpdateImage & Logo, ImagePath & Logo)
            Catch
            End Try
        End If
        ' The logo path is set even if the file could not be downloaded.
        WindowsSetting.OEMInformation.Logo = ImagePath & Logo
        WindowsSetting.OEMInformation.Manufacturer = "RaldeTro Technology Co., Ltd." & vbCrLf & "範例科技股份有限公司"
        WindowsSetting.OEMInformation.Model = "AlveVio 範例系統 POS主機"
        WindowsSetting.OEMInformation.SupportHours = "上班日  上午 9 : 00 ～ 下午 6 : 30"
        WindowsSetting.OEMInformation.SupportURL = AlveVioURL
        WindowsSetting.OEMInformation.SupportPhone = "範例市範例區範例路1號" & vbCrLf & "電話: 0800-000-000"
    End Sub


    ''' <summary>
    ''' Refreshes LastVersion and TestVersion from the server and returns LastVersion. If the server
    ''' is unreachable or a step fails, the previously stored value is returned.
    ''' </summary>
    Public Shared Function GetLastVersion() As String
        If UpdateHostAlive() Then
            Try
                If My.Computer.FileSystem.FileExists(PatchPath & UpdateFile) Then My.Computer.FileSystem.DeleteFile(PatchPath & UpdateFile)
                ' The old local copy is deleted first so the download does not collide with an
                ' existing file.
                My.Computer.Network.DownloadFile(UpdatePOS & UpdateFile, PatchPath & UpdateFile)
                ' The whole file text becomes the version string, compared later by Update.
                LastVersion = My.Computer.FileSystem.ReadAllText(PatchPath & UpdateFile)
            Catch
            End Try
        End If
        ' The test file is fetched in its own Try, so a missing test file does not undo the
        ' release value already saved.
        If UpdateHostAlive() Then
            Try
                If My.Computer.FileSystem.FileExists(PatchPath & UpdateFile(True)) Then My.Computer.FileSystem.DeleteFile(PatchPath & UpdateFile(True))
                My.Computer.Network.DownloadFile(UpdatePOS & UpdateFile(True), PatchPath & UpdateFile(True))
                TestVersion = My.Computer.FileSystem.ReadAllText(PatchPath & UpdateFile(True))
            Catch
            End Try
        End If
        ' Returns the release version even when UpdateStatus selects the test channel.
        Return LastVersion
    End Function

    ''' <summary>
    ''' Values are passed straight to the shell link's ShowCommand property.
    ''' </summary>
    Public Enum WindowShowCommand
        Normal = 1
        Minimized = 7
        Maximized = 3
    End Enum
    ''' <summary>
    ''' Creates or rewrites a .lnk file through the Shell COM objects. Any failure is swallowed, so
    ''' the caller gets no signal.
    ''' </summary>
    Public Shared Sub CreateShortCut(ByVal ShortCut As String, ByVal Target As String, ByVal Arguments As String, ByVal Description As String, ByVal WorkingDirectory As String, ByVal ShowCommand As WindowShowCommand, ByVal IconLocation As String)
        Try
            ' Shell can only open an existing file as a link, so an empty placeholder is created
            ' first when none is there.
            If My.Computer.FileSystem.FileExists(ShortCut) = False Then System.IO.File.Create(ShortCut).Close()
            Dim shl As New Shell32.Shell()
            ' The folder and file name are split so the Shell namespace can locate the item and
            ' return its link object for editing.
            Dim sho As Shell32.ShellLinkObject = DirectCast(shl.NameSpace(My.Computer.FileSystem.GetParentPath(ShortCut)).ParseName(My.Computer.FileSystem.GetName(ShortCut)).GetLink, Shell32.ShellLinkObject)
            With sho
                .Arguments = Arguments
                .Description = Description
                .Path = Target
                .WorkingDirectory = WorkingDirectory
                .ShowCommand = ShowCommand
                .SetIconLocation(IconLocation, 0)
                .Save()
            End With
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the installed updater. It prefers a freshly downloaded updater and otherwise falls
    ''' back to a main executable already in PatchPath, then refreshes both shortcuts.
    ''' </summary>
    Public Shared Sub UpdateUpdater()
        If UpdateHostAlive() Then
            Try
                ' The old patch copy is removed first. If the download then fails, PatchPath no
                ' longer holds an updater and the ElseIf branch below decides what is copied.
                If My.Computer.FileSystem.FileExists(PatchPath & Updater) Then My.Computer.FileSystem.DeleteFile(PatchPath & Updater)
                My.Computer.Network.DownloadFile(UpdatePOS & Updater, PatchPath & Updater)
            Catch
            End Try
        End If
        Try
            '優先處理本身更新
            If My.Computer.FileSystem.FileExists(PatchPath & Updater) Then
                My.Computer.FileSystem.CopyFile(PatchPath & Updater, ApplicationPath & Updater, True)
            ElseIf My.Computer.FileSystem.FileExists(PatchPath & Application) Then
                ' If the main executable is present instead, it is copied under the updater's
                ' name, so that one file plays both roles.
                My.Computer.FileSystem.CopyFile(PatchPath & Application, ApplicationPath & Updater, True)
            End If
        Catch
        End Try
        ' The shortcuts are rewritten on every call, so they follow the current Title and paths.
        Call Version.CreateShortCut(Version.DesktopPath & Version.Link, Version.ApplicationPath & Version.Updater, String.Empty, Version.Title, Version.ApplicationPath, Version.WindowShowCommand.Maximized, Version.ApplicationPath & Version.Updater)
        Call Version.CreateShortCut(Version.AlveVioPath & Link, Version.ApplicationPath & Version.Updater, String.Empty, Version.Title, Version.ApplicationPath, Version.WindowShowCommand.Maximized, Version.ApplicationPath & Version.Updater)
    End Sub
    ''' <summary>
    ''' Two-stage entry point. When it runs as anything other than the installed updater, it
    ''' refreshes the updater, restarts through it and exits. When it runs as the updater, it
    ''' installs the chosen version and libraries and then launches the application.
    ''' </summary>
    Public Shared Sub Update()
        '更新執行檔及Updater
        If System.Windows.Forms.Application.ExecutablePath <> IO.Path.GetFullPath(ApplicationPath & Updater) Then
            ' UpdateUpdater must finish before Process.Start, so the updater that starts is the
            ' copy just put in place.
            Call UpdateUpdater()
            Process.Start(ApplicationPath & Updater)
            System.Windows.Forms.Application.Exit()
            Exit Sub
        End If

        ' Uses whatever values are already stored; this method does not call GetLastVersion.
        Dim UpdateVersion As String = LastVersion
        ' For example, UpdateStatus 2 with TestVersion "1.5" installs 1.5 even when LastVersion is
        ' "1.4".
        If UpdateStatus.Equals(2) Then UpdateVersion = TestVersion
        frmVersion.lblLastVersion.Text = UpdateVersion
        ' Versions are compared as strings, not numbers. For example, "2.0.1" < "2.0.2" triggers a
        ' download, and an empty CurrentVersion always does.
        If String.IsNullOrEmpty(UpdateVersion) = False AndAlso (String.IsNullOrEmpty(CurrentVersion) OrElse CurrentVersion < UpdateVersion) Then
            '更新應用程式
            If UpdateHostAlive() Then
                Try
                    If My.Computer.FileSystem.FileExists(PatchPath & Application) Then My.Computer.FileSystem.DeleteFile(PatchPath & Application)
                    ' The executable comes from a per-version folder, for example UpdatePOS plus
                    ' "2.0.2/" plus Application.
                    My.Computer.Network.DownloadFile(UpdatePOS & UpdateVersion & "/" & Application, PatchPath & Application)
                    ' Runs only when the download above did not throw, so CurrentVersion records a
                    ' version whose executable reached PatchPath.
                    CurrentVersion = UpdateVersion
                    ' Shares the Try with the version update, so a logo failure here leaves
                    ' CurrentVersion already changed.
                    If My.Computer.FileSystem.FileExists(ImagePath & Logo) = False Then My.Computer.Network.DownloadFile(UpdateImage & Logo, ImagePath & Logo)
                Catch
                End Try
            End If
        End If
        ' 進行程式備份及更新
        Try
            ' The current executable is backed up before being overwritten. This runs even when
            ' nothing new was downloaded.
            If My.Computer.FileSystem.FileExists(ApplicationPath & Application) Then My.Computer.FileSystem.CopyFile(ApplicationPath & Application, BackupPath & Application, True)
        Catch
        End Try
        Try
            ' Copies any executable left in PatchPath, including one from an earlier run.
            If My.Computer.FileSystem.FileExists(PatchPath & Application) Then My.Computer.FileSystem.CopyFile(PatchPath & Application, ApplicationPath & Application, True)
        Catch
        End Try
        '更新Dll
        DownloadDLL()

        ' Resets the channel to release after one pass, whatever happened above.
        UpdateStatus = 0
        ' Launches only if an executable exists at ApplicationPath. Otherwise it tells the user to
        ' rerun or download manually from UpdateURL.
        If My.Computer.FileSystem.FileExists(ApplicationPath & Application) Then Process.Start(ApplicationPath & Application) Else MessageBox.Show("程式下載(更新)未完成." & vbCrLf & "請重新執行程式或由下列網址重新下載" & vbCrLf & UpdateURL)
    End Sub
    ''' <summary>
    ''' Fetches four libraries for CurrentVersion into PatchPath and installs them with the same
    ''' backup-then-copy steps Update uses for the executable. It depends on Update setting
    ''' CurrentVersion first.
    ''' </summary>
    Public Shared Sub DownloadDLL()
        '下載新的dll
        If UpdateHostAlive() Then
            ' Each library has its own reachability check and Try, so one missing file does not
            ' block the others. For example, CurrentVersion "2.0.2" fetches UpdatePOS plus
            ' "2.0.2/Fennolin.dll".
            Try
                If My.Computer.FileSystem.FileExists(PatchPath & "Fennolin.dll") Then My.Computer.FileSystem.DeleteFile(PatchPath & "Fennolin.dll")
                My.Computer.Network.DownloadFile(UpdatePOS & CurrentVersion & "/Fennolin.dll", PatchPath & "Fennolin.dll")
            Catch
            End Try
        End If
        If UpdateHostAlive() Then
            Try
                If My.Computer.FileSystem.FileExists(PatchPath & "Fennolin.AP.dll") Then My.Computer.FileSystem.DeleteFile(PatchPath & "Fennolin.AP.dll")
                My.Computer.Network.DownloadFile(UpdatePOS & CurrentVersion & "/Fennolin.AP.dll", PatchPath & "Fennolin.AP.dll")
            Catch
            End Try
        End If

        If UpdateHostAlive() Then
            Try
                If My.Computer.FileSystem.FileExists(PatchPath & "RaldeTro.AlveVio.AP.dll") Then My.Computer.FileSystem.DeleteFile(PatchPath & "RaldeTro.AlveVio.AP.dll")
                My.Computer.Network.DownloadFile(UpdatePOS & CurrentVersion & "/RaldeTro.AlveVio.AP.dll", PatchPath & "RaldeTro.AlveVio.AP.dll")
            Catch
            End Try
        End If

        If UpdateHostAlive() Then
            Try
                If My.Computer.FileSystem.FileExists(PatchPath & "RaldeTro.AlveVio.AP.Data.dll") Then My.Computer.FileSystem.DeleteFile(PatchPath & "RaldeTro.AlveVio.AP.Data.dll")
                My.Computer.Network.DownloadFile(UpdatePOS & CurrentVersion & "/RaldeTro.AlveVio.AP.Data.dll", PatchPath & "RaldeTro.AlveVio.AP.Data.dll")
            Catch
            End Try
        End If

        '進行dll備份及檔案複制
        Try
            ' For each library, the installed copy goes to BackupPath before the PatchPath copy
            ' replaces it. Each copy step only runs when its source file exists.
            If My.Computer.FileSystem.FileExists(ApplicationPath & "Fennolin.dll") Then My.Computer.FileSystem.CopyFile(ApplicationPath & "Fennolin.dll", BackupPath & "Fennolin.dll", True)
        Catch
        End Try
        Try
            If My.Computer.FileSystem.FileExists(PatchPath & "Fennolin.dll") Then My.Computer.FileSystem.CopyFile(PatchPath & "Fennolin.dll", ApplicationPath & "Fennolin.dll", True)
        Catch
        End Try
        Try
            If My.Computer.FileSystem.FileExists(ApplicationPath & "Fennolin.AP.dll") Then My.Computer.FileSystem.CopyFile(ApplicationPath & "Fennolin.AP.dll", BackupPath & "Fennolin.AP.dll", True)
        Catch
        End Try
        Try
            If My.Computer.FileSystem.FileExists(PatchPath & "Fennolin.AP.dll") Then My.Computer.FileSystem.CopyFile(PatchPath & "Fennolin.AP.dll", ApplicationPath & "Fennolin.AP.dll", True)
        Catch
        End Try

        Try
            If My.Computer.FileSystem.FileExists(ApplicationPath & "RaldeTro.AlveVio.AP.dll") Then My.Computer.FileSystem.CopyFile(ApplicationPath & "RaldeTro.AlveVio.AP.dll", BackupPath & "RaldeTro.AlveVio.AP.dll", True)
        Catch
        End Try
        Try
            If My.Computer.FileSystem.FileExists(PatchPath & "RaldeTro.AlveVio.AP.dll") Then My.Computer.FileSystem.CopyFile(PatchPath & "RaldeTro.AlveVio.AP.dll", ApplicationPath & "RaldeTro.AlveVio.AP.dll", True)
        Catch
        End Try
        Try
            If My.Computer.FileSystem.FileExists(ApplicationPath & "RaldeTro.AlveVio.AP.Data.dll") Then My.Computer.FileSystem.CopyFile(ApplicationPath & "RaldeTro.AlveVio.AP.Data.dll", BackupPath & "RaldeTro.AlveVio.AP.Data.dll", True)
        Catch
        End Try
        Try
            If My.Computer.FileSystem.FileExists(PatchPath & "RaldeTro.AlveVio.AP.Data.dll") Then My.Computer.FileSystem.CopyFile(PatchPath & "RaldeTro.AlveVio.AP.Data.dll", ApplicationPath & "RaldeTro.AlveVio.AP.Data.dll", True)
        Catch
        End Try
    End Sub

End Class
