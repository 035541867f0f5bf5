Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports CR.Bytes
Imports SULogic.Bytes

''' <summary>
''' Hands the files that DirectoryPathInfo lists to FileClients. It listens on the settings' IPAddress
''' and Port and answers each connection on its own thread, one reply for each client message.
''' </summary>
Public Class FileServer
    Implements IFileServer
    ''' <summary>
    ''' Init assigns these fields and ConnectandStart and Exchange read them. Init must therefore
    ''' come first, or ConnectandStart meets a Nothing _settings.
    ''' </summary>
    Private _dpi As DirectoryPathInfo
    Private _settings As ServerUploadSettings
    Private _logger As CR.Logging.ALogBase
    ''' <summary>
    ''' Set between ConnectandStart and CloseandShutdown, and IsConnected reports exactly that.
    ''' </summary>
    Private _listener As TcpListener

    ''' <summary>Nothing for dpi or settings loads the saved ones; Nothing for logger logs to UpgradeLogger.</summary>
    Public Sub Init(dpi As DirectoryPathInfo, Optional logger As CR.Logging.ALogBase = Nothing, Optional frm As CR.Logging.IFormLogger = Nothing, Optional settings As ServerUploadSettings = Nothing) Implements IFileServer.Init
        ' If(a, b) calls Deserialise only when the argument is Nothing, so passed-in settings skip
        ' loading.
        _settings = If(settings, ServerUploadSettings.Deserialise())
        _dpi = If(dpi, DirectoryPathInfo.Deserialise())
        _logger = If(logger, Logging.UpgradeLogger.Inst)
        ' Without frm the logger keeps whatever form logger it already had.
        If frm IsNot Nothing Then _logger.InitFormLogger(frm)
    End Sub

    Public Sub ConnectandStart() Implements IFileServer.ConnectandStart
        ' IPAddress.Parse throws FormatException when the setting is not an IP address.
        _listener = New TcpListener(IPAddress.Parse(_settings.IPAddress), _settings.Port)
        _listener.Start()
        _logger.LogAlways("file server listening on " & _settings.IPAddress & ":" & _settings.Port)
        Dim listen As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
        ' The loop gets the listener itself, so setting _listener to Nothing in CloseandShutdown
        ' does not touch it. Stopping the listener is what ends the loop.
        listen.Start(_listener)
    End Sub

    Public Sub CloseandShutdown() Implements IFileServer.CloseandShutdown
        ' Returns at once when not started or already closed, so repeated calls do nothing.
        If _listener Is Nothing Then Return
        ' Makes the blocked AcceptTcpClient throw, which AcceptClients catches. Connections
        ' already accepted keep their own threads.
        _listener.Stop()
        _listener = Nothing
        _logger.LogAlways("file server stopped")
    End Sub

    Public ReadOnly Property IsConnected As Boolean Implements IFileServer.IsConnected
        Get
            Return _listener IsNot Nothing
        End Get
    End Property

    Private Sub AcceptClients(listener As Object)
        Try
            Do
                ' Each accepted client gets its own background thread and, in ServeClient, its own
                ' Exchange, so connections never share a file list or position.
                Dim client = CType(listener, TcpListener).AcceptTcpClient()
                Dim serve As New Thread(AddressOf ServeClient) With {.IsBackground = True}
                serve.Start(client)
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub ServeClient(tcpclient As Object)
        Dim exchange As New Exchange(Me)
        Try
            Using client = CType(tcpclient, TcpClient), stream = client.GetStream()
                ' Each Read is handled as one whole message, limited by the Receivebuflen setting.
                Dim buffer(_settings.Receivebuflen - 1) As Byte
                Do
                    Dim n = stream.Read(buffer, 0, buffer.Length)
                    ' A zero-byte read means the client closed its side.
                    If n = 0 Then Exit Do
                    Dim request As New ByteAppender(buffer)
                    ' Cut keeps only the bytes read this time. With Receivebuflen 1024 and n = 40,
                    ' only 40 bytes are parsed, and any earlier read's leftovers past 40 are
                    ' ignored.
                    request.Cut(n)
                    Dim pd = New protocoldata(request)
                    _logger.Logindebug("server received " & pd.ToString)
                    Dim reply = exchange.Answer(pd)
                    ' Leaving the loop ends the Using, which closes the connection.
                    If reply Is Nothing Then Exit Do
                    stream.Write(reply.Buff, 0, reply.Length)
                Loop
            End Using
        Catch ex As Exception
            ' Any failure, whether a read, a parse or a file read, drops this connection only.
            ' Other connection threads go on.
            _logger.LogException("file server connection", ex)
        End Try
    End Sub

    ''' <summary>The files still to send on one connection.</summary>
    Private Class Exchange
        Private ReadOnly _server As FileServer
        Private _files As New List(Of FileInfo)
        Private _next As Integer
        Private _totalsize As Long
        Private _application As String

        Public Sub New(server As FileServer)
            _server = server
        End Sub

        ''' <summary>Nothing ends the exchange: the client's last reply, or a message the server does not answer.</summary>
        Public Function Answer(pd As protocoldata) As ByteAppender
            ' The nested class reads the server's private DirectoryPathInfo directly.
            Dim dpi = _server._dpi
            Select Case pd.MsgType
                Case MSGTypes.Are_Files_Ready
                    If dpi.GetDf(False, pd.Application) Is Nothing Then Return BuildFilesNoFilesAvailableReply(pd.Application)
                    If pd.FileVersion = dpi.GetVersionstring(pd.Application, False) Then Return BuildFilesNotReadyReply(pd.Application)
                    ' Arguments evaluate left to right, so the ready reply reads _totalsize only
                    ' after GetallFiles has been handed it.
                    Return Prepare(dpi.GetallFiles(pd.Application, _totalsize), pd, BuildFileAreReadyReply(_totalsize, pd.Application))
                Case MSGTypes.Are_Upgrader_files_Ready
                    ' Unlike the application branch, there is no no-files check before the version
                    ' comparison.
                    If pd.FileVersion = dpi.GetVersionstring(pd.Application, True) Then Return Upgrader.BuildFilesNotReadyReply(pd.Application)
                    Return Prepare(dpi.GetAllUpgraderFiles(_totalsize), pd, Upgrader.BuildFileAreReadyReply(_totalsize, pd.Application))
                ' Both the first ready message and each acknowledgement pull exactly one next
                ' file.
                Case MSGTypes.ClientReady, MSGTypes.File_Received_OK
                    Return SendNext(False)
                Case MSGTypes.ClientReady_for_Upgrader, MSGTypes.UpgradeFile_Received_OK
                    Return SendNext(True)
                Case Else
                    ' Unrecognised message types return Nothing, which closes the connection.
                    Return Nothing
            End Select
        End Function

        Private Function Prepare(files As List(Of FileInfo), pd As protocoldata, reply As ByteAppender) As ByteAppender
            _files = files
            ' Resetting here means a new ready question restarts the sequence from the first file.
            _next = 0
            _application = pd.Application
            Return reply
        End Function

        ''' <summary>The next file's header followed by its encrypted blocks; Nothing after the last file.</summary>
        Private Function SendNext(isupgrader As Boolean) As ByteAppender
            If _next >= _files.Count Then Return Nothing
            Dim fi = _files(_next)
            _next += 1
            ' With 3 files, the third call leaves _next at 3, so only that send is marked last.
            Dim islast = _next = _files.Count
            Dim message As ByteAppender
            If isupgrader Then
                message = Upgrader.BuildFileSend(fi, islast, _totalsize, _application)
            Else
                message = BuildFileSend(fi, islast, _totalsize, _application)
            End If
            ' The whole file is read into memory. Encrypt pads it to whole 256-byte blocks, so a
            ' 1000-byte file is sent as 1024 bytes after the header.
            Dim blocks As New EncryptedBa(File.ReadAllBytes(fi.FullName))
            blocks.Encrypt()
            message.Append(blocks)
            _server._logger.Logindebug("server sending " & fi.Name & " " & fi.Length & " bytes")
            Return message
        End Function
    End Class
End Class

''' <summary>The server kept when the settings say not to serve: it serves nothing.</summary>
Public Class EmptyFileserver
    Implements IFileServer

    Public Sub Init(dpi As DirectoryPathInfo, Optional logger As CR.Logging.ALogBase = Nothing, Optional frm As CR.Logging.IFormLogger = Nothing, Optional settings As ServerUploadSettings = Nothing) Implements IFileServer.Init
    End Sub
    Public Sub ConnectandStart() Implements IFileServer.ConnectandStart
    End Sub
    Public Sub CloseandShutdown() Implements IFileServer.CloseandShutdown
    End Sub
    Public ReadOnly Property IsConnected As Boolean Implements IFileServer.IsConnected
        Get
            ' Reports no connection, since this server never listens.
            Return False
        End Get
    End Property
End Class
