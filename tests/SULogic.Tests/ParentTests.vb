Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports SULogic.FileClient
Imports SULogic.ParentApps
Imports SULogic.ParentApps.UpgraderService
Imports SULogic.Progressbar
Imports Xunit

''' <summary>
''' Each test instance gets its own port and its own server and client application folders, so no
''' test sees another's files. The constructor switches settings reads and writes to the test
''' settings before any test body runs.
''' </summary>
Public Class ParentTests
    Private ReadOnly _port As Integer = FreePort()
    Private ReadOnly _serverApp As String = NewFolder()
    Private ReadOnly _clientApp As String = NewFolder()

    Public Sub New()
        UseTestSettings()
    End Sub

    ''' <summary>An installer program that writes its command line to args.txt beside it.</summary>
    Private Shared Function WriteInstaller() As String
        Dim folder = NewFolder()
        Dim script = Path.Combine(folder, "install.sh")
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo ""$@"" > """ & Path.Combine(folder, "args.txt") & """" & vbLf)
        ' The script must be executable before anything launches it. WaitForExit keeps the test
        ' from racing the chmod.
        Process.Start("chmod", "+x """ & script & """").WaitForExit()
        Return folder
    End Function

    <Fact>
    Public Sub ServiceClientStartsTheInstallerWhenItsApplicationHasNewerFiles()
        ' The server copy is newer and the client copy older, which is the difference that should
        ' make the client ask for an install.
        File.Copy(NewerAssembly, Path.Combine(_serverApp, "ReadyApp.exe"))
        File.Copy(OlderAssembly, Path.Combine(_clientApp, "ReadyApp.exe"))
        Dim serverLog As New MessageLog
        SaveDirectorySettings(_serverApp, NewFolder(), app:="ReadyApp")
        Dim server = StartServer(_port, serverLog)
        ' Removing the server settings file once the server has started keeps the combined service
        ' below from reading the port and folder saved for that test server.
        File.Delete(Path.Combine(SettingsFolder, "UpgraderServerSettings.xml"))
        Dim installer = WriteInstaller()
        ' The client's upgrader folder is the script folder, with install.sh passed as well, so
        ' the installer the client launches is the script written above.
        SaveDirectorySettings(_clientApp, installer, "install.sh", "ReadyApp")
        SaveClientSettings(_port, runServiceAsClient:=True)
        Dim host As New RecordingHost With {.Name = "ReadyApp"}
        Dim service As New CombinedUpgraderServerClient(host)
        Try
            ' Init comes before ConnectandStart. The test then waits for both the host's final
            ' shutdown and the script's output file before stopping the server.
            service.Init(Nothing, Nothing)
            service.ConnectandStart()
            WaitFor(Function() host.FinalShutdowns > 0)
            WaitFor(Function() File.Exists(Path.Combine(installer, "args.txt")))
        Finally
            server.ShutDown()
        End Try

        Assert.True(serverLog.Has("received ShutDown_Client_and_StartInstaller"))
        ' The expected line is what the installer received: the install switch, the application
        ' name and True.
        Assert.Equal("/install ReadyApp True", File.ReadAllText(Path.Combine(installer, "args.txt")).Trim())
        Assert.Equal({True}, host.ShutdownCalls)
        Assert.Equal(1, host.FinalShutdowns)
        ' The client's executable is still the old one, because the script only records its
        ' arguments and copies nothing.
        Assert.Equal(File.ReadAllBytes(OlderAssembly), File.ReadAllBytes(Path.Combine(_clientApp, "ReadyApp.exe")))
        Assert.False(service.IsConnectedOrRunning)
    End Sub

    <Fact>
    Public Sub ServiceClientTakesNewerUpgraderFilesWithoutAShutdown()
        ' Both sides hold the same newer application, so only the upgrader files differ and no
        ' application install is due.
        File.Copy(NewerAssembly, Path.Combine(_serverApp, "UpApp.exe"))
        File.Copy(NewerAssembly, Path.Combine(_clientApp, "UpApp.exe"))
        Dim serverUpgrader = NewFolder()
        Dim clientUpgrader = NewFolder()
        File.Copy(NewerAssembly, Path.Combine(serverUpgrader, "Upgrader.exe"))
        File.Copy(OlderAssembly, Path.Combine(clientUpgrader, "Upgrader.exe"))
        SaveDirectorySettings(_serverApp, serverUpgrader, app:="UpApp")
        Dim server = StartServer(_port)
        File.Delete(Path.Combine(SettingsFolder, "UpgraderServerSettings.xml"))
        SaveDirectorySettings(_clientApp, clientUpgrader, app:="UpApp")
        SaveClientSettings(_port, runServiceAsClient:=True)
        Dim host As New RecordingHost With {.Name = "UpApp"}
        Dim service As New CombinedUpgraderServerClient(host)
        Try
            service.Init(Nothing, Nothing)
            service.ConnectandStart()
            ' The wait compares only lengths, so the full byte comparison after Stopme confirms
            ' that the whole file arrived.
            WaitFor(Function() File.ReadAllBytes(Path.Combine(clientUpgrader, "Upgrader.exe")).Length = New FileInfo(NewerAssembly).Length)
            service.Stopme()
        Finally
            server.ShutDown()
        End Try

        Assert.Equal(File.ReadAllBytes(NewerAssembly), File.ReadAllBytes(Path.Combine(clientUpgrader, "Upgrader.exe")))
        ' No shutdown is recorded: taking newer upgrader files alone does not stop the host.
        Assert.Empty(host.ShutdownCalls)
    End Sub

    <Fact>
    Public Sub StopmeStopsTheServiceServerAndClient()
        SaveDirectorySettings(_serverApp, NewFolder(), app:="StopApp")
        ' Server settings on the test port are saved before the service starts. After Stopme, a
        ' connection to that port must be refused.
        Dim settings As New ServerUploadSettings With {.IPAddress = "127.0.0.1", .Port = _port}
        settings.Serialise()
        SaveClientSettings(_port, runServiceAsClient:=True)
        Dim host As New RecordingHost With {.Name = "StopApp"}
        Dim service As New CombinedUpgraderServerClient(host)
        service.Init(Nothing, Nothing)
        service.ConnectandStart()
        Assert.True(service.IsConnectedOrRunning)

        service.Stopme()

        Assert.False(service.IsConnectedOrRunning)
        ' A SocketException here shows that nothing is listening on the port any more.
        Assert.Throws(Of SocketException)(Sub()
                                                  Dim client As New TcpClient("127.0.0.1", _port)
                                              End Sub)
        Assert.Empty(host.ShutdownCalls)
    End Sub

    <Fact>
    Public Sub InstallerFetchesTheFilesKeepingTheOldOnesThenShutsDown()
        File.Copy(NewerAssembly, Path.Combine(_serverApp, "MyApp.exe"))
        ' New Byte(299) gives 300 zero bytes, which is the 300 in the expected total below.
        File.WriteAllBytes(Path.Combine(_serverApp, "MyApp.Data.dll"), New Byte(299) {})
        File.Copy(OlderAssembly, Path.Combine(_clientApp, "MyApp.exe"))
        SaveDirectorySettings(_serverApp, NewFolder())
        Dim server = StartServer(_port)
        SaveDirectorySettings(_clientApp, NewFolder())
        SaveClientSettings(_port)
        Dim host As New RecordingHost
        Dim installer As New ProgressbarApp
        Try
            installer.Init(host, Nothing, Nothing)
            installer.ConnectandStart()
        Finally
            server.ShutDown()
        End Try

        Assert.Equal(File.ReadAllBytes(NewerAssembly), File.ReadAllBytes(Path.Combine(_clientApp, "MyApp.exe")))
        ' The client's old executable survives under LastVersion, beside the new copy that
        ' replaced it.
        Assert.Equal(File.ReadAllBytes(OlderAssembly), File.ReadAllBytes(Path.Combine(_clientApp, "LastVersion", "MyApp.exe")))
        ' The reported total is the size of every server file: 300 for the data file plus the new
        ' executable's length. It must also equal the total size reported before the transfer.
        Assert.Equal(300 + New FileInfo(NewerAssembly).Length, host.LastTotal)
        Assert.Equal(host.TotalSize, host.LastTotal)
        Assert.Equal({True}, host.ShutdownCalls)
        Assert.Equal(1, host.FinalShutdowns)
    End Sub

    <Theory>
    <InlineData("MyApp")>
    <InlineData("NoSuchApp")>
    Public Sub InstallerRevertsAnApplicationThatDoesNotStart(applicationToShutDown As String)
        ' Here the server has the older copy and the client the newer one, the reverse of a normal
        ' upgrade.
        File.Copy(OlderAssembly, Path.Combine(_serverApp, "MyApp.exe"))
        File.Copy(NewerAssembly, Path.Combine(_clientApp, "MyApp.exe"))
        SaveDirectorySettings(_serverApp, NewFolder())
        Dim server = StartServer(_port)
        Dim clientSettings = SaveDirectorySettings(_clientApp, NewFolder())
        ' The theory runs once with the application's own name and once with a name that matches
        ' nothing, and both runs must end the same way.
        clientSettings.DirectoryList(0).ApplicationToShutDown = applicationToShutDown
        Dim serr = ""
        clientSettings.Serialise(serr)
        SaveClientSettings(_port)
        Try
            Dim installer As New EmptyProgress(New ProcessStarter.StartupArguments("MyApp", False, ""))
            installer.Run()
        Finally
            server.ShutDown()
        End Try

        ' Both asserts expect the newer bytes. LastVersion holds the copy that was replaced, and
        ' the executable itself has been put back from it.
        Assert.Equal(File.ReadAllBytes(NewerAssembly), File.ReadAllBytes(Path.Combine(_clientApp, "LastVersion", "MyApp.exe")))
        Assert.Equal(File.ReadAllBytes(NewerAssembly), File.ReadAllBytes(Path.Combine(_clientApp, "MyApp.exe")))
    End Sub

    <Fact>
    Public Sub ShutdownEventSetByAnotherRaisesEventSignaled()
        SaveDirectorySettings(_clientApp, NewFolder(), app:="EventApp")
        SaveClientSettings(_port)
        Dim parent As New RecordingParent
        parent.Init(New RecordingHost With {.Name = "EventApp"}, Nothing, Nothing)
        ' Before any thread has created the event, setting it by application name must fail.
        Assert.False(Events.SetEventWaitHandle("EventApp", parent.Client))

        ' CreateEventwait blocks on its own thread, and WaitFor keeps retrying the set until the
        ' waiter's event exists.
        Dim waiter As New Thread(AddressOf parent.Client.CreateEventwait)
        waiter.Start()
        WaitFor(Function() Events.SetEventWaitHandle("EventApp", parent.Client))

        ' The waiter must return within ten seconds of being signalled, and the parent's recorded
        ' kinds must read EventSignaled.
        Assert.True(waiter.Join(10000))
        Assert.Equal("EventSignaled", parent.Kinds())
    End Sub
End Class
