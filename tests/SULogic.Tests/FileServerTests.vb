Imports System.IO
Imports SULogic.Bytes
Imports SULogic.FileClient
Imports Xunit

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own free port and fresh server
''' and client application folders through these readonly fields.
''' </summary>
Public Class FileServerTests
    Private ReadOnly _port As Integer = FreePort()
    Private ReadOnly _serverApp As String = NewFolder()
    Private ReadOnly _clientApp As String = NewFolder()

    Public Sub New()
        UseTestSettings()
    End Sub

    ''' <summary>Starts the server on its settings, then saves the client's settings, as two machines would hold them.</summary>
    Private Function StartServerAndClient(serverUpgrader As String, clientUpgrader As String, host As RecordingHost, Optional serverLog As MessageLog = Nothing) As Tuple(Of ParentApps.ServerInServiceApp, RecordingParent)
        SaveDirectorySettings(_serverApp, serverUpgrader)
        Dim server = StartServer(_port, serverLog)
        Dim clientSettings = SaveDirectorySettings(_clientApp, clientUpgrader)
        ' A second application, Other.exe in its own folder, is added to the client's directory
        ' list before it is serialised, so the client settings name two applications while the
        ' server's name only MyApp.
        clientSettings.DirectoryList.Add(New DirectoryPathInfo.DirectoryFiles(NewFolder(), "Other.exe"))
        Dim serr = ""
        clientSettings.Serialise(serr)
        SaveClientSettings(_port)
        Dim parent As New RecordingParent
        parent.Init(host, Nothing, Nothing)
        Return Tuple.Create(server, parent)
    End Function

    ''' <summary>
    ''' The server holds the newer MyApp.exe plus a 1000-byte MyApp.Data.dll that the client lacks;
    ''' the client holds the older MyApp.exe.
    ''' </summary>
    <Fact>
    Public Sub OlderClientReceivesEveryFileByteForByteKeepingTheOldOnes()
        File.Copy(NewerAssembly, Path.Combine(_serverApp, "MyApp.exe"))
        ' Bytes run 0 to 250 and then start again, because i Mod 251 is used, so any bytes that
        ' are lost, repeated or reordered change the compared content.
        Dim data = Enumerable.Range(0, 1000).Select(Function(i) CByte(i Mod 251)).ToArray()
        File.WriteAllBytes(Path.Combine(_serverApp, "MyApp.Data.dll"), data)
        File.Copy(OlderAssembly, Path.Combine(_clientApp, "MyApp.exe"))
        Dim host As New RecordingHost
        Dim started = StartServerAndClient(NewFolder(), NewFolder(), host)
        Try
            started.Item2.ConnectandStart()
        Finally
            ' ShutDown sits in Finally so the server's listening port is released even when
            ' ConnectandStart throws.
            started.Item1.ShutDown()
        End Try

        Assert.Equal(File.ReadAllBytes(NewerAssembly), File.ReadAllBytes(Path.Combine(_clientApp, "MyApp.exe")))
        Assert.Equal(data, File.ReadAllBytes(Path.Combine(_clientApp, "MyApp.Data.dll")))
        ' The replaced older exe must end up in a LastVersion folder beside the client's files,
        ' byte for byte.
        Assert.Equal(File.ReadAllBytes(OlderAssembly), File.ReadAllBytes(Path.Combine(_clientApp, "LastVersion", "MyApp.exe")))
        Assert.Equal("Client_FilesReady FileUpload_Complete", started.Item2.Kinds())
        ' The expected total counts both files sent: 1000 data bytes plus the length of the newer
        ' exe; LastTotal equal to it shows that the reported progress reached the whole size.
        Assert.Equal(1000 + New FileInfo(NewerAssembly).Length, host.TotalSize)
        Assert.Equal(host.TotalSize, host.LastTotal)
    End Sub

    <Fact>
    Public Sub AFileThatCannotBeKeptIsReportedAsAnUploadFail()
        File.Copy(NewerAssembly, Path.Combine(_serverApp, "MyApp.exe"))
        File.Copy(OlderAssembly, Path.Combine(_clientApp, "MyApp.exe"))
        ' A plain file named LastVersion takes the path the backup folder needs, so the old exe
        ' cannot be kept.
        File.WriteAllText(Path.Combine(_clientApp, "LastVersion"), "a file where the LastVersion folder goes")
        Dim serverLog As New MessageLog
        Dim started = StartServerAndClient(NewFolder(), NewFolder(), New RecordingHost, serverLog)
        Try
            started.Item2.ConnectandStart()
            ' The client's UploadFail reaches the server's log on its own thread, so the test
            ' waits for it before stopping the server.
            WaitFor(Function() serverLog.Has("received UploadFail"))
        Finally
            started.Item1.ShutDown()
        End Try

        Assert.False(serverLog.Has("received File_Received_OK"))
        Assert.Equal(File.ReadAllBytes(OlderAssembly), File.ReadAllBytes(Path.Combine(_clientApp, "MyApp.exe")))
    End Sub

    <Fact>
    Public Sub AConnectionLostWithinAFileLeavesTheInstalledFile()
        ' The test plays the server over a raw listener. It answers the first request with a
        ' files-ready reply for 1000 bytes. After the next request it sends a file header and only
        ' the first 256 of the 1024 encrypted bytes, then closes the connection.
        Dim sent As New FileInfo(Path.Combine(_serverApp, "MyApp.exe"))
        File.WriteAllBytes(sent.FullName, New Byte(999) {})
        File.Copy(OlderAssembly, Path.Combine(_clientApp, "MyApp.exe"))
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, _port)
        listener.Start()
        Dim server = Task.Run(Sub()
                                  Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                                      Dim request(1999) As Byte
                                      stream.Read(request, 0, request.Length)
                                      Dim ready = Protocol.ProtocolBuilder.BuildFileAreReadyReply(1000, "MyApp")
                                      stream.Write(ready.Buff, 0, ready.Length)
                                      stream.Read(request, 0, request.Length)
                                      Dim blocks As New EncryptedBa(File.ReadAllBytes(sent.FullName))
                                      blocks.Encrypt()
                                      Dim firstBlockOnly = Protocol.ProtocolBuilder.BuildFileSend(sent, True, 1000, "MyApp")
                                      firstBlockOnly.Append(blocks.Buff.Take(256).ToArray())
                                      stream.Write(firstBlockOnly.Buff, 0, firstBlockOnly.Length)
                                  End Using
                              End Sub)
        SaveDirectorySettings(_clientApp, NewFolder())
        SaveClientSettings(_port)
        Dim parent As New RecordingParent
        parent.Init(New RecordingHost, Nothing, Nothing)
        Try
            parent.ConnectandStart()
            server.Wait()
        Finally
            listener.Stop()
        End Try

        Assert.Equal(File.ReadAllBytes(OlderAssembly), File.ReadAllBytes(Path.Combine(_clientApp, "MyApp.exe")))
        ' Only Client_FilesReady is recorded, with no FileUpload_Complete, and the exe above is
        ' still the older one, so a partial file never replaces the installed one.
        Assert.Equal("Client_FilesReady", parent.Kinds())
    End Sub

    <Fact>
    Public Sub ServerSendsNothingForAnEqualVersionOrAnUnknownApplication()
        ' Both sides hold the same assembly, so the client records only Client_FilesNotReady,
        ' writes no file and creates no LastVersion folder.
        File.Copy(NewerAssembly, Path.Combine(_serverApp, "MyApp.exe"))
        File.Copy(NewerAssembly, Path.Combine(_clientApp, "MyApp.exe"))
        Dim started = StartServerAndClient(NewFolder(), NewFolder(), New RecordingHost)
        Dim unknown As New RecordingParent
        ' A host named Other asks for an application that only the client settings list; the
        ' server replies No_Files_Available, which this parent records with the kind Not_Set.
        unknown.Init(New RecordingHost With {.Name = "Other"}, Nothing, Nothing)
        Try
            started.Item2.ConnectandStart()
            unknown.ConnectandStart()
        Finally
            started.Item1.ShutDown()
        End Try

        Assert.Equal("Client_FilesNotReady", started.Item2.Kinds())
        Assert.Equal({"MyApp.exe"}, Directory.GetFiles(_clientApp).Select(Function(f) Path.GetFileName(f)))
        Assert.False(Directory.Exists(Path.Combine(_clientApp, "LastVersion")))
        Assert.Equal("Not_Set", unknown.Kinds())
        Assert.StartsWith("No_Files_Available", unknown.Events(0).Pd.ToString)
    End Sub

    <Fact>
    Public Sub UpgraderFilesLandInTheUpgraderFolder()
        File.Copy(NewerAssembly, Path.Combine(_serverApp, "MyApp.exe"))
        Dim serverUpgrader = NewFolder()
        Dim clientUpgrader = NewFolder()
        File.Copy(NewerAssembly, Path.Combine(serverUpgrader, "Upgrader.exe"))
        File.WriteAllBytes(Path.Combine(serverUpgrader, "Upgrader.Lib.dll"), New Byte(299) {})
        File.Copy(OlderAssembly, Path.Combine(clientUpgrader, "Upgrader.exe"))
        Dim started = StartServerAndClient(serverUpgrader, clientUpgrader, New RecordingHost)
        Try
            ' Passing True asks for the upgrader files. They land in the client's upgrader folder,
            ' while the client application folder stays empty even though the server holds a newer
            ' MyApp.exe.
            started.Item2.Client.SendfileRequest(True, "MyApp")
        Finally
            started.Item1.ShutDown()
        End Try

        Assert.Equal(File.ReadAllBytes(NewerAssembly), File.ReadAllBytes(Path.Combine(clientUpgrader, "Upgrader.exe")))
        Assert.Equal(300, New FileInfo(Path.Combine(clientUpgrader, "Upgrader.Lib.dll")).Length)
        Assert.Empty(Directory.GetFiles(_clientApp))
        Assert.Equal("UpgraderFilesareReady FileUpload_Complete", started.Item2.Kinds())
    End Sub

    <Fact>
    Public Sub FileBytesAssemblesChunksThatDoNotFallOnBlocks()
        ' Encrypting 1000 bytes gives 1024. The assertion below checks that the first 256 bytes
        ' differ from the plain ones, so the receiver must really decrypt.
        Dim plain = Enumerable.Range(0, 1000).Select(Function(i) CByte(i Mod 253)).ToArray()
        Dim sent As New EncryptedBa(plain)
        sent.Encrypt()
        Assert.Equal(1024, sent.Length)
        Assert.NotEqual(plain.Take(256), sent.Buff.Take(256))

        ' The three splits deliver the whole buffer at once, 300-byte chunks that straddle
        ' 256-byte blocks, and an uneven 100 and 924.
        For Each chunks In {({1024}), ({300, 300, 300, 124}), ({100, 924})}
            Dim received As New FileReceiver.FileBytes(1000)
            Dim start = 0
            Dim needed = New List(Of Integer)
            For Each size In chunks
                needed.Add(received.HandleBa(New EncryptedBa(sent.Buff.Skip(start).Take(size).ToArray())))
                start += size
            Next
            Assert.Equal(plain, received.Buff)
            ' HandleBa returns the bytes still missing from the current 256-byte block. After 300
            ' bytes, one block is done and 44 bytes are left over, so 212 are needed. Then 344
            ' bytes give 88 left over and 168 needed, and 388 bytes give 132 left over and 124
            ' needed. The final 124 close a block exactly, which returns 256.
            If chunks.Length = 4 Then Assert.Equal({212, 168, 124, 256}, needed)
        Next
    End Sub
End Class
