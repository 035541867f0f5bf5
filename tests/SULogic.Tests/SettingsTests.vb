Imports System.IO
Imports Xunit

Public Class SettingsTests
    Public Sub New()
        UseTestSettings()
    End Sub

    <Fact>
    Public Sub UploadSettingsRoundTripAndGiveTheRegistrationSettings()
        ' Both settings files are deleted first so that SettingsExist and the defaults returned
        ' without a file can be checked.
        File.Delete(Path.Combine(SettingsFolder, "UpgraderClientSettings.xml"))
        File.Delete(Path.Combine(SettingsFolder, "UpgraderServerSettings.xml"))
        Assert.False(ClientUploadsettings.SettingsExist())
        Assert.False(ServerUploadSettings.SettingsExist())
        ' Without files, the client defaults to 3600 seconds between uploads and the server
        ' settings default to running as server.
        Assert.Equal(3600, ClientUploadsettings.Deserialise().SecondsBetweenUploads)
        Assert.True(ServerUploadSettings.Deserialise().RunServiceAsServer)

        Dim client As New ClientUploadsettings With {.IPAddress = "127.0.0.1", .RegistrationPort = 9800, .UploadMinites = 30, .RunServiceAsClient = True}
        client.Serialise()
        Dim server As New ServerUploadSettings With {.IPAddress = "127.0.0.1", .Port = 2400, .RegistrationServerPort = 9801, .RunServiceAsServer = False}
        server.Serialise()

        Assert.True(ClientUploadsettings.SettingsExist())
        Assert.True(ServerUploadSettings.SettingsExist())
        Dim loadedClient = ClientUploadsettings.Deserialise()
        Assert.True(loadedClient.RunServiceAsClient)
        Dim reg = loadedClient.GetRegClientSettings()
        ' Address, port and minutes come from the saved values. The 10000 ms timeout and the
        ' 2000-byte receive buffer are not set here, so GetRegClientSettings supplies them itself.
        Assert.Equal({"127.0.0.1", "9800", "30", "10000", "2000"}, {reg.IPAddress, CStr(reg.RemotePort), CStr(reg.UploadMinutes), CStr(reg.TimeoutMS), CStr(reg.ReceiveBuffLen)})
        Dim loadedServer = ServerUploadSettings.Deserialise()
        Assert.False(loadedServer.RunServiceAsServer)
        Assert.Equal(2400, loadedServer.Port)
        Dim regServer = loadedServer.GetRegistrationServerSettings()
        ' The registration server listens on RegistrationServerPort, not on the upload Port.
        Assert.Equal({"127.0.0.1", "9801", "10000"}, {regServer.IPAddress, CStr(regServer.ListeningPort), CStr(regServer.TimeoutMS)})
    End Sub

    <Fact>
    Public Sub BlankSettingsPathGivesTheDefaultFolderWithNewSettings()
        Try
            ' Assigning a blank path makes the property report DEFAULTPATH instead, both on
            ' DirectoryPathInfo and as read through Reg.
            DirectoryPathInfo.UpgraderSettingsPath = ""
            Assert.Equal(DirectoryPathInfo.DEFAULTPATH, DirectoryPathInfo.UpgraderSettingsPath)
            Assert.Equal(DirectoryPathInfo.DEFAULTPATH, New UpgraderApp.Reg().UpgraderSettingsPath)
            ' Deserialising from the default folder gives an empty directory list and an upgrader
            ' entry in that folder itself.
            Dim dpi = DirectoryPathInfo.Deserialise()
            Assert.Empty(dpi.DirectoryList)
            Assert.Equal(DirectoryPathInfo.DEFAULTPATH, dpi.Upgrader.FileDirectory)
        Finally
            ' The test settings are restored first, then the default folder is deleted with its
            ' contents so no later test reads from it.
            UseTestSettings()
            Directory.Delete(DirectoryPathInfo.DEFAULTPATH, True)
        End Try
    End Sub

    <Fact>
    Public Sub MissingDirectorySettingsThrowUnlessANewOneIsAskedFor()
        File.Delete(Path.Combine(SettingsFolder, "UpgraderDirectorySettings.xml"))
        ' Without the file, plain Deserialise throws ArgumentNullException, while
        ' Deserialise(False, True) returns a new settings object with no entries.
        Assert.Throws(Of ArgumentNullException)(Sub() DirectoryPathInfo.Deserialise())
        Assert.Empty(DirectoryPathInfo.Deserialise(False, True).DirectoryList)
    End Sub

    <Fact>
    Public Sub GetallFilesLeavesOutExcludedNamesAndSavesThem()
        Dim appDir = NewFolder()
        File.Copy(NewerAssembly, Path.Combine(appDir, "MyApp.exe"))
        File.WriteAllBytes(Path.Combine(appDir, "MyApp.Core.dll"), New Byte(99) {})
        File.WriteAllBytes(Path.Combine(appDir, "DevExpress.Grid.dll"), New Byte(49) {})
        File.WriteAllText(Path.Combine(appDir, "readme.txt"), "not sent")
        Dim saved = SaveDirectorySettings(appDir, NewFolder())
        ' The exclusion list is emptied, yet DevExpress.Grid.dll is still left out below, so that
        ' name is excluded by the code itself.
        saved.DirectoryList(0).ExclusionList = New List(Of String)
        Dim serr = ""
        saved.Serialise(serr)

        Dim total As Long
        ' GetallFiles returns the entry's files and sets total to their summed size. readme.txt is
        ' not returned either.
        Dim files = DirectoryPathInfo.Deserialise().GetallFiles("MyApp", total)

        Assert.Equal({"MyApp.Core.dll", "MyApp.exe"}, files.Select(Function(f) f.Name).OrderBy(Function(n) n))
        ' 100 is the MyApp.Core.dll size from New Byte(99), added to the executable's length.
        Assert.Equal(100 + New FileInfo(NewerAssembly).Length, total)
        ' The excluded name is saved into the entry's AllExcludeFilesList, as a fresh Deserialise
        ' shows.
        Assert.Equal({"DevExpress.Grid.dll"}, DirectoryPathInfo.Deserialise().DirectoryList(0).AllExcludeFilesList)
        Assert.Empty(DirectoryPathInfo.Deserialise().GetallFiles("Unknown", total))
    End Sub

    <Fact>
    Public Sub PathsAndArgumentsComeFromTheApplicationsEntry()
        Dim appDir = NewFolder()
        Dim upgraderDir = NewFolder()
        File.Copy(NewerAssembly, Path.Combine(appDir, "MyApp.exe"))
        Dim dpi = SaveDirectorySettings(appDir, upgraderDir)
        dpi.DirectoryList(0).ServiceToRestartName = "MyService"
        ' An OtherfilePaths entry for the application takes priority over the application's own
        ' directory for that file name.
        dpi.OtherfilePaths.Add(New DirectoryPathInfo.ApplicationandPath("/elsewhere/Extra.dll", "MyApp"))

        Assert.Equal(Path.Combine("/elsewhere", "Extra.dll"), dpi.GetPath(False, "Extra.dll", "MyApp"))
        Assert.Equal(Path.Combine(appDir, "Core.dll"), dpi.GetPath(False, "Core.dll", "MyApp"))
        ' The first argument chooses the upgrader folder over the application folder. An unknown
        ' application gives Nothing.
        Assert.Equal(Path.Combine(upgraderDir, "Core.dll"), dpi.GetPath(True, "Core.dll", "MyApp"))
        Assert.Null(dpi.GetPath(False, "Core.dll", "Unknown"))

        Dim args = dpi.GetFileRequestArgs("MyApp")
        ' The request arguments take the executable's file version from the file itself.
        Assert.Equal({"MyApp", "MyApp.exe", FileVersionInfo.GetVersionInfo(NewerAssembly).FileVersion}, {args.Application, args.filename, args.version})
        Assert.Null(dpi.GetFileRequestArgs("Unknown"))

        ' The installer is Upgrader.exe in the upgrader folder. The service to restart is passed
        ' only when the last argument is True; otherwise it is an empty string.
        Dim install = dpi.GetInstallerArguments("MyApp", True, True)
        Assert.Equal(Path.Combine(upgraderDir, "Upgrader.exe"), install.InstallerPath)
        Assert.Equal({"MyApp", "MyService"}, {install.StartupArguments.ApplicationName, install.StartupArguments.ServiceRestartName})
        Assert.Equal("", dpi.GetInstallerArguments("MyApp", True, False).StartupArguments.ServiceRestartName)
    End Sub

    <Fact>
    Public Sub RevertToPreviousCopiesLastVersionBack()
        Dim appDir = NewFolder()
        Dim dpi = SaveDirectorySettings(appDir, NewFolder())
        File.Copy(NewerAssembly, Path.Combine(appDir, "MyApp.exe"))
        Dim serr = ""
        ' With no LastVersion folder, the revert reports an error through serr rather than
        ' throwing.
        dpi.RevertToPrevious(False, "MyApp", serr)
        Assert.Equal("Cannot find previous version info", serr)

        Directory.CreateDirectory(Path.Combine(appDir, "LastVersion"))
        File.Copy(OlderAssembly, Path.Combine(appDir, "LastVersion", "MyApp.exe"))
        serr = ""
        ' Once LastVersion holds the older copy, the revert copies it over the current executable
        ' and leaves serr empty.
        dpi.RevertToPrevious(False, "MyApp", serr)
        Assert.Equal("", serr)
        Assert.Equal(File.ReadAllBytes(OlderAssembly), File.ReadAllBytes(Path.Combine(appDir, "MyApp.exe")))
    End Sub

    <Fact>
    Public Sub OnlyTheFirstEntryStaysTheUpgradeClient()
        Dim dpi = SaveDirectorySettings(NewFolder(), NewFolder(), app:="A")
        For Each name In {"B", "C"}
            dpi.DirectoryList.Add(New DirectoryPathInfo.DirectoryFiles(NewFolder(), name & ".exe"))
        Next
        For Each df In dpi.DirectoryList
            ' Every entry is flagged as the upgrade client before saving.
            df.ServiceRunsasUpgradeClient = True
        Next
        Dim serr = ""
        dpi.Serialise(serr)

        Dim loaded = DirectoryPathInfo.Deserialise()
        ' After a save and load, only the first entry keeps the flag, and the XML holds a single
        ' true tag, so the rule is applied when the file is written.
        Assert.Equal({True, False, False}, loaded.DirectoryList.Select(Function(d) d.ServiceRunsasUpgradeClient))
        Dim savedText = File.ReadAllText(Path.Combine(SettingsFolder, "UpgraderDirectorySettings.xml"))
        Assert.Single(savedText.Split({"<ServiceRunsasUpgradeClient>true"}, StringSplitOptions.None).Skip(1))
    End Sub
End Class
