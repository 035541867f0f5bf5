' Implements the client side of a socket file-transfer protocol. HandleReceive parses each
' incoming buffer into protocol data and acts on its message type. It returns the reply bytes or
' Nothing, and on terminal messages it clears SockBuff.TryReceive to end the receive loop. File
' contents go through FileReceiver, where FileBytes reassembles and decrypts the blocks and trims
' them to the declared size; the receiver then backs up any existing copy into a LastVersion
' folder and writes the new file. Status changes become AppEvent objects handed to
' ApplicationEventHandler, which either runs the parent's reaction at once or holds it until the
' socket closes normally. Init must run first, because it sets the parent, settings, directory
' info and logger.
Imports CR.Bytes
Imports CodeEx.Splitters
Imports SULogic.Bytes
Imports SULogic.Protocol
Imports System.IO
Imports System.Threading
Imports TComm.SycroSocket
Public Class FileClient
    Inherits Client
    ''' <summary>
    ''' Reset to False before the call to Events.CreateEventandWait and read once that call returns;
    ''' True then marks the shutdown as caused by the named event.
    ''' </summary>
    Friend EventCreated As Boolean
    ''' <summary>
    ''' Constructing a Task does not start it, so CreateEventwait runs only once some caller starts
    ''' this task.
    ''' </summary>
    Friend tskCreateEvntWait As New Tasks.Task(AddressOf CreateEventwait)
    Friend wasShutdownByEvent As Boolean
    Private _FileReceiver As New FileReceiver(Me)
    Private Const SHOULD_SPLIT As Boolean = False
    ''' <summary>
    ''' 3 is the ASCII end-of-text control code, used as the splitter's end character.
    ''' </summary>
    Private Const ETX As Byte = 3
    Private _splitter As New EndCharSplitter(ETX, 2)
    ''' <summary>
    ''' Shared by all instances. It selects the upgrader test directory in HandleReceive and
    ''' GetFileRequestBa, and it is passed to DPI.GetPath when building file paths.
    ''' </summary>
    Public Shared IS_TEST As Boolean = False
    ''' <summary>
    ''' Waits through Events.CreateEventandWait on the event named after the parent application. If
    ''' EventCreated comes back True, it records an event-driven shutdown and raises EventSignaled
    ''' with RunNow True, so the parent reacts at once instead of after the socket closes.
    ''' </summary>
    Public Sub CreateEventwait()
        EventCreated = False
        Events.CreateEventandWait(_parent.Parent.ApplicationName, EventCreated, Me)
        If EventCreated Then
            wasShutdownByEvent = True
            _AppEventHandler.Checkevent(New AppEvent(EventTypes.EventSignaled, Nothing, True, Me))
        End If
        LogInDebug("finished CreateEventwait")
    End Sub
    ''' <summary>
    ''' Returns the reply to send back, or Nothing when there is none. Message types that end the
    ''' exchange also clear TryReceive on the buffer, so the receive loop stops after this call.
    ''' </summary>
    Public Overrides Function HandleReceive(sb As SockBuff) As ByteAppender
        ' Throws instead of returning Nothing, so a malformed buffer is never parsed into protocol
        ' data.
        If Not IsValidProtocol(sb) Then Throw New System.IO.InvalidDataException("invalid data in buffer")
        Dim pd = New protocoldata(sb.ba)
        LogInDebug("received pd " & pd.ToString)
        ' Cleared on every message; only the shutdown branch of Files_are_Ready sets it again.
        ShutdownNotified = False
        Select Case pd.MsgType
            Case MSGTypes.Files_are_Ready
                ' Dropping the stored first-file data makes the next Sending_File message the
                ' start of a new upload, so the running progress total starts again from that
                ' file.
                _FileReceiver.ClearFirstFile()
                ' This constructor derives the event type from the message, here
                ' Client_FilesReady.
                Dim e = New AppEvent(pd, True, Me)
                _AppEventHandler.Checkevent(e)
                If Not e.ShutdownComing Then
                    ' The ready reply carries the file request arguments for the announced
                    ' application, using TestDirectoryPath when it is set.
                    Dim Ba = BuildClientReadyReply(DPI.GetFileRequestArgs(pd.Application, TestDirectoryPath))
                    LogPDR("return", Ba)
                    Return Ba
                Else
                    ' When ShutdownComing is set, the server gets a shutdown-restart reply instead
                    ' of a ready reply, and the receive loop is ended. The reply is still
                    ' returned.
                    Dim Ba = BuildShutDownRestart(pd.Application)
                    ShutdownNotified = True
                    Exitloop(sb, pd.MsgType)
                    LogPDR("return", Ba)
                    Return Ba
                End If

            Case MSGTypes.Upgrader_Files_Are_Ready
                _FileReceiver.ClearFirstFile()
                Dim e = New AppEvent(EventTypes.UpgraderFilesareReady, pd, True, Me)
                _AppEventHandler.Checkevent(e)
                ' A normal application client still answers ready for the upgrader files and then
                ' reports Wrong_Client_ParentAppType. The upgrader app itself answers
                ' Wrong_Client_Type and ends the loop.
                If Not _parent.Parent.IsUpgraderApp Then
                    Dim bar As BuilderArgs
                    If IS_TEST Then
                        bar = DPI.GetUpgraderRequestArgs(DPI.Upgrader.TestDirectoryPath)
                    Else
                        bar = DPI.GetUpgraderRequestArgs("")
                    End If
                    Dim Ba = Upgrader.BuildClientReadyReply(bar)
                    LogPDR("return", Ba)
                    ' Checkevent keeps only one pending event. If the parent reacts to this event,
                    ' it replaces the UpgraderFilesareReady event held by the earlier call.
                    e = New AppEvent(EventTypes.Wrong_Client_ParentAppType, pd, False, Me)
                    _AppEventHandler.Checkevent(e)
                    Return Ba
                Else
                    Exitloop(sb, pd.MsgType)
                    Dim ba = BuildBasicReply(MSGTypes.Wrong_Client_Type)
                    LogPDR("return", ba)
                    Return ba
                End If
            ' The not-ready and no-files cases send no reply: they fall through to the final
            ' Return Nothing after stopping the loop.
            Case MSGTypes.Files_Not_Ready
                _FileReceiver.ClearFirstFile()
                Dim e = New AppEvent(EventTypes.Client_FilesNotReady, pd, False, Me)
                _AppEventHandler.Checkevent(e)
                Exitloop(sb, pd.MsgType)
            Case MSGTypes.No_Files_Available
                Dim e = New AppEvent(pd, False, Me)
                _AppEventHandler.Checkevent(e)
                Exitloop(sb, pd.MsgType)

            Case MSGTypes.Upgrade_Files_Not_Ready
                Dim e = New AppEvent(pd, False, Me)
                _AppEventHandler.Checkevent(e)
                Exitloop(sb, pd.MsgType)

            ' The receiver keeps reading chunks until the whole file has arrived, and it returns
            ' the acknowledgement reply.
            Case MSGTypes.Sending_File, MSGTypes.Sending_Upgrader_File
                Return _FileReceiver.ReceiveFile(sb, pd)
            ' Unknown message types get no reply, and the loop keeps running because TryReceive is
            ' left unchanged.
            Case Else
                Return Nothing
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Clearing TryReceive on the buffer is the signal that ends the receive loop. Any reply the
    ''' caller is building is still returned.
    ''' </summary>
    Private Sub Exitloop(sb As SockBuff, msg As MSGTypes)
        LogInDebug("exit loop " & msg.ToString)
        sb.TryReceive = False
    End Sub
    Friend ReadOnly Property AppEventHandler As ApplicationEventHandler
        Get
            Return _AppEventHandler
        End Get
    End Property
    Private Property ShutdownNotified As Boolean
        Get
            Return _ShutdownNotified
        End Get
        Set(value As Boolean)
            _ShutdownNotified = value
        End Set
    End Property

    ''' <summary>
    ''' One handler serves HandleReceive, FileReceiver and the socket callbacks, so a deferred event
    ''' is held in a single place.
    ''' </summary>
    Private _AppEventHandler As ApplicationEventHandler = New ApplicationEventHandler(Me)
    Public ReadOnly Property ProcessStarter As ProcessStarter = New ProcessStarter(Me)
    Public ShutDowntype As EventTypes = EventTypes.Not_Set
    ''' <summary>
    ''' An empty string means normal operation. Any other value becomes the target folder in
    ''' GetCopyPath and is passed to GetFileRequestArgs.
    ''' </summary>
    Public Property TestDirectoryPath As String = ""

    ''' <summary>
    ''' Backing field for DPI. GetApplicationToShutDown and GetApplicationDirectory read it
    ''' directly, so DPI must already have been set or read, as Init does.
    ''' </summary>
    Private _dpi As DirectoryPathInfo

    ''' <summary>
    ''' Event kinds carried by AppEvent. Not_Set is the default, and it is also what GetAevent
    ''' returns for message types it does not map.
    ''' </summary>
    Public Enum EventTypes
        Not_Set
        FileUpload_Complete
        UpgraderUpload_Complete
        Socket_Fail
        EventSignaled
        Client_FilesReady
        Client_FilesNotReady
        External_Close
        UpgraderFilesareReady
        No_Files_Available
        Upgrade_Files_Not_Ready
        Wrong_Client_ParentAppType

    End Enum
    ''' <summary>
    ''' Does nothing until Init has supplied a parent that itself has a parent.
    ''' </summary>
    Public Sub StartProcess(showdialog As Boolean, isstoppingService As Boolean)

        If _parent IsNot Nothing AndAlso _parent.Parent IsNot Nothing Then
            Dim args = DPI.GetInstallerArguments(_parent.Parent.ApplicationName, showdialog, isstoppingService)
            _ProcessStarter.StartInstaller(args)
        End If

    End Sub
    Public Function GetApplicationToShutDown(ApplicationName As String, isupgraderFiles As Boolean) As String
        Return _dpi.GetApplicationToShutDown(ApplicationName, isupgraderFiles)
    End Function

    Public Function GetApplicationDirectory(appname As String) As String
        Return _dpi.GetApplicationDirectory(appname)
    End Function
    ''' <summary>
    ''' Returns an empty string when DPI yields Nothing. AppEvent.Stopservice and StartService treat
    ''' an empty name as "no service" and return.
    ''' </summary>
    Public Function GetServiceName(appname As String) As String
        If DPI IsNot Nothing Then
            Return DPI.GetServiceName(appname)
        Else
            Return ""
        End If
    End Function

    Public Function GetUpgraderServicename() As String
        If DPI IsNot Nothing Then
            Return DPI.GetUpgraderServicename
        Else
            Return ""
        End If
    End Function
    Public Function GetAllAplicationNames() As List(Of String)
        If DPI IsNot Nothing Then
            Return DPI.GetAllAplicationNames
        Else
            Return New List(Of String)
        End If
    End Function
    ''' <summary>
    ''' Receives on this client are not asynchronous.
    ''' </summary>
    Public Sub New()
        AsyncReceive = False
    End Sub
    ''' <summary>
    ''' Returns Nothing when there is no directory info or no request arguments, and SendfileRequest
    ''' then sends nothing. Upgrader requests use the upgrader's builder and, when IS_TEST is set,
    ''' its test directory.
    ''' </summary>
    Private Function GetFileRequestBa(isupgrader As Boolean, applicationName As String) As ByteAppender

        If DPI Is Nothing Then Return Nothing
        Dim requestArgs As BuilderArgs
        If Not isupgrader Then
            requestArgs = DPI.GetFileRequestArgs(applicationName, TestDirectoryPath)
        Else
            If IS_TEST Then requestArgs = DPI.Upgrader.GetFileRequestArgs(DPI.Upgrader.TestDirectoryPath) Else requestArgs = DPI.Upgrader.GetFileRequestArgs("")
        End If
        If requestArgs Is Nothing Then Return Nothing
        Dim Ba As ByteAppender
        If Not isupgrader Then
            Ba = protocolbuilder.BuildAreFilesReadyRequest(requestArgs)
        Else
            Ba = Upgrader.BuildAreFilesReadyRequest(requestArgs)
        End If
        LogInDebug("GetFileRequest  " & Ba.ToString)
        Return Ba
    End Function

    ''' <summary>
    ''' Sends only when a request could be built; otherwise the call does nothing.
    ''' </summary>
    Public Sub SendfileRequest(isupgrader As Boolean, ApplicationName As String)
        Dim Ba = GetFileRequestBa(isupgrader, ApplicationName)
        If Ba IsNot Nothing Then SendReceive(Of ByteAppender)(Ba)

    End Sub
    Protected _parent As ParentApps.ClientParent

    Private _UpgraderSettingsPath As String
    ''' <summary>
    ''' The order matters. The parent is stored and the settings and directory info are loaded, then
    ''' the logger is chosen, and the base Init runs last so that it receives the chosen logger.
    ''' </summary>
    Public Sub Init(parent As ParentApps.ClientParent, UpgraderSettingsPath As String, frm As CR.Logging.IFormLogger, Optional logger As CR.Logging.ALogBase = Nothing, Optional dpi As DirectoryPathInfo = Nothing)
        _parent = parent
        _UpgraderSettingsPath = UpgraderSettingsPath
        Dim ss = ClientUploadsettings.Deserialise
        If dpi Is Nothing Then
            Me.DPI = DirectoryPathInfo.Deserialise
        Else
            Me.DPI = dpi
        End If
        ' This single-line If continues onto the next line. Each branch sets both the client's
        ' logger and the receiver's logger, so the two always match.
        If logger Is Nothing Then _logger = Logging.UpgradeLogger.Inst : _FileReceiver.Logger = Logging.UpgradeLogger.Inst _
         Else _logger = logger : _FileReceiver.Logger = logger
        If frm IsNot Nothing Then
            _logger.InitFormLogger(frm)
        End If


        MyBase.Init(ss, _logger)
    End Sub

    Public ReadOnly Property ClientUploadSettings As ClientUploadsettings
        Get
            Return _settings
        End Get
    End Property

    ''' <summary>
    ''' Called for each decrypted chunk that FileBytes appends, with running totals over the whole
    ''' upload. It forwards to the top-level application, and derived classes can override it.
    ''' </summary>
    Public Overridable Sub OnFileDataReceived(filename As String, currentTotal As Long, totuploadsize As Long)
        _parent.Parent.AfterFileDataReceived(filename, currentTotal, totuploadsize)
    End Sub
    ''' <summary>
    ''' Parses the reply bytes back into protocol data so the log shows the decoded message.
    ''' </summary>
    Private Sub LogPDR(preamble As String, ba As ByteAppender)
        Dim pd = New protocoldata(ba)
        LogInDebug("return   " & pd.ToString)
    End Sub

    Private _ShutdownNotified As Boolean

    ''' <summary>
    ''' After a normal close, any event held back by Checkevent is run.
    ''' </summary>
    Protected Overrides Sub AfterSocketNormalClose()
        _AppEventHandler.CheckShouldRunLastEvent()
    End Sub
    ''' <summary>
    ''' A connection failure raises Socket_Fail with RunNow True, so it is handled at once.
    ''' </summary>
    Protected Overrides Sub OnConnectfail(ex As Exception, sock As SockBuff)
        _AppEventHandler.Checkevent(New AppEvent(EventTypes.Socket_Fail, Nothing, True, Me))
    End Sub

    Public Sub CloseSocket()
        CloseandShutdown()
    End Sub
    ''' <summary>
    ''' Sets the named event wait handle under the upgrader's name.
    ''' </summary>
    Public Sub CloseDownUpgraderapp()
        Events.SetEventWaitHandle(DPI.Upgrader.Name, Me)
    End Sub
    Friend ReadOnly Property ClientSettings As ClientUploadsettings
        Get
            Return _settings
        End Get
    End Property
    ''' <summary>
    ''' On first read without a value, the directory info is loaded by deserialising; later reads
    ''' return the same instance.
    ''' </summary>
    Public Property DPI As DirectoryPathInfo
        Get
            If _dpi Is Nothing Then _dpi = DirectoryPathInfo.Deserialise
            Return _dpi
        End Get
        Set(value As DirectoryPathInfo)
            _dpi = value
        End Set
    End Property
    ''' <summary>
    ''' One event plus the actions the parent may run in response. RunNow and ShutdownComing decide
    ''' whether Checkevent runs it at once or holds it. Pd is Nothing for EventSignaled, Socket_Fail
    ''' and External_Close, so members that read Pd need an event built from a message.
    ''' </summary>
    Public Class AppEvent
        Public AEvent As EventTypes
        Public Pd As protocoldata
        Public RunNow As Boolean
        Public _Parent As FileClient
        Public EventWaithandleset As Boolean
        Public ShutdownComing As Boolean

        Public Sub New(aEvent As EventTypes, pd As protocoldata, runNow As Boolean, fileClient As FileClient)
            Me.AEvent = aEvent
            Me.Pd = pd
            Me.RunNow = runNow
            _Parent = fileClient
        End Sub

        ''' <summary>
        ''' Maps a message type to an event type. For example, No_Files_Available, which
        ''' HandleReceive passes to this constructor, becomes Not_Set.
        ''' </summary>
        Private Function GetAevent(pd As protocoldata) As EventTypes
            Select Case pd.MsgType
                Case MSGTypes.Files_are_Ready
                    Return EventTypes.Client_FilesReady
                Case MSGTypes.Files_Not_Ready
                    Return EventTypes.Client_FilesNotReady
                Case MSGTypes.Upgrader_Files_Are_Ready
                    Return EventTypes.UpgraderFilesareReady
                Case MSGTypes.Upgrade_Files_Not_Ready
                    Return EventTypes.Upgrade_Files_Not_Ready
                Case Else
                    Return EventTypes.Not_Set
            End Select
        End Function
        Sub New(pd As protocoldata, runNow As Boolean, fileClient As FileClient)

            AEvent = GetAevent(pd)

            Me.Pd = pd
            Me.RunNow = runNow
            _Parent = fileClient

        End Sub

        ''' <summary>
        ''' Upgrader files map to the upgrader's service; other files map to the service of the
        ''' application named in the message.
        ''' </summary>
        Friend Function GetServiceName() As String
            Dim p = _Parent

            If Pd.IsUpgraderFiles Then
                Return p.GetUpgraderServicename
            Else
                Return p.GetServiceName(Pd.Application)
            End If
        End Function
        ''' <summary>
        ''' After asking the parent to stop the service, it pauses 15 seconds before returning, so
        ''' callers continue only after that pause.
        ''' </summary>
        Public Sub Stopservice()
            Dim service = GetServiceName()
            If service = "" Then Exit Sub
            _Parent._parent.TryStopservice(service)
            Thread.Sleep(15000)
        End Sub
        ''' <summary>
        ''' Closes the socket, then waits on the copying step, then stops the parent's send thread.
        ''' </summary>
        Public Sub ExternalClose()

            Dim parent = _Parent
            parent.CloseSocket()
            parent._FileReceiver.WaitforCopyingthreadFinishandClose()
            parent._parent.StopClientsendThread()

        End Sub
        Public Sub StartService()
            Dim service = GetServiceName()
            If service = "" Then Exit Sub
            ' Starts False and is read after Trystartupservice returns.
            Dim failed As Boolean
            _Parent._parent.Trystartupservice(service, failed)
            ' When Trystartupservice sets failed, the previous version is restored and any error
            ' message is logged.
            If failed Then
                Dim emsg = ""
                _Parent.DPI.RevertToPrevious(Pd.IsUpgraderFiles, Pd.Application, emsg)
                If Not emsg = "" Then
                    _Parent.LogAlways(emsg)
                End If
            End If
        End Sub
        ''' <summary>
        ''' The grandparent is flagged as shut down from below before anything closes. Then the
        ''' socket, copying and send thread are closed, the optional installer is shown, and the
        ''' top-level Shutdown(True) and AfterFinalShutdown run, in that order.
        ''' </summary>
        Public Sub FullShutdownWithProgressBarStart(bstartUpgradeProcess As Boolean)

            Dim Parent = _Parent

            Parent._parent.GrandParentWasShutdownFromBelow = True
            Parent.CloseSocket()
            Parent._FileReceiver.WaitforCopyingthreadFinishandClose()
            Parent._parent.StopClientsendThread()
            If bstartUpgradeProcess Then UpgradeprogressBarStart()
            Parent._parent.Parent.Shutdown(True)
            Parent._parent.Parent.AfterFinalShutdown()


        End Sub

        ''' <summary>
        ''' Only EventSignaled and Client_FilesReady show the installer, after a two-second pause;
        ''' every other event type does nothing here.
        ''' </summary>
        Public Sub UpgradeprogressBarStart()

            Dim p As FileClient = _Parent


            Select Case AEvent
                Case FileClient.EventTypes.EventSignaled, FileClient.EventTypes.Client_FilesReady
                    Thread.Sleep(2000)
                    p._parent.ShowInstaller()

            End Select

        End Sub

        ''' <summary>
        ''' Records whether the wait handle named after the message's application was set.
        ''' </summary>
        Public Sub SetWaitHandle()
            EventWaithandleset = Events.SetEventWaitHandle(Pd.Application, _Parent)
        End Sub

        ''' <summary>
        ''' An empty name is replaced by the application that DPI gives for the message. Every
        ''' process with that name is killed and the number killed is returned; for example, two
        ''' running copies give 2, and no name or no running copy gives 0.
        ''' </summary>
        Public Function KillApplication(Optional app As String = "") As Integer
            If app = "" Then
                app = _Parent.GetApplicationToShutDown(Pd.Application, Pd.IsUpgraderFiles)
            End If
            Dim cnt As Int32
            If Not app = "" Then
                For Each item In Process.GetProcessesByName(app)
                    item.Kill()
                    cnt += 1
                Next
                _Parent.LogInDebug("kill " & app & " count " & cnt)
            Else
                _Parent.LogInDebug("no app for shutdown")
            End If
            Return cnt
        End Function
        ''' <summary>
        ''' Starts the application's file hidden and without shell execution, waits one second, then
        ''' kills it by name. The update is reverted when nothing was killed or an exception was
        ''' thrown. When no file is found, it only logs the message and does not revert.
        ''' </summary>
        Public Sub TestAppStart()

            Dim revert As Boolean
            Dim emsg = ""
            ' CStr turns the Boolean into the text "True" or "False" for this call.
            Dim apfile = _Parent.DPI.GetFileInfoApplicationToShutDown(Pd.Application, CStr(Pd.IsUpgraderFiles), emsg)
            If apfile IsNot Nothing Then
                Dim p As New Process
                Try

                    p.StartInfo.UseShellExecute = False
                    p.StartInfo.FileName = apfile.FullName
                    p.StartInfo.CreateNoWindow = True
                    p.StartInfo.Arguments = ""
                    p.Start()

                    _Parent.LogInDebug("started app ok " & apfile.FullName)

                    Thread.Sleep(1000)

                    ' A count of zero means the application was no longer running after one
                    ' second, and that is treated as a failed start.
                    If KillApplication(apfile.NameNoExtension) > 0 Then
                        _Parent.LogInDebug("killed app ok " & apfile.FullName)

                    Else
                        revert = True
                    End If
                Catch ex As Exception
                    revert = True
                    _Parent.LogException("testappStart", ex)
                End Try
            Else
                If Not emsg = "" Then
                    _Parent.LogInDebug("TestAppStart " & emsg & " " & Pd.Application)
                End If
            End If


            If revert Then
                RevertToPrevious()
            End If


        End Sub
        ''' <summary>
        ''' Same revert as in StartService, but any message goes to the debug log.
        ''' </summary>
        Public Sub RevertToPrevious()
            Dim emsg = ""
            _Parent.DPI.RevertToPrevious(Pd.IsUpgraderFiles, Pd.Application, emsg)
            If Not emsg = "" Then
                _Parent.LogInDebug("RevertToPrevious " & emsg)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Holds at most one deferred event, which CheckShouldRunLastEvent runs after a normal socket
    ''' close.
    ''' </summary>
    Public Class ApplicationEventHandler
        Private _parent As FileClient
        Private _lastappevent As AppEvent

        Public Sub New(parent As FileClient)
            _parent = parent
        End Sub
        ''' <summary>
        ''' Runs the external close directly, without going through ShouldReact.
        ''' </summary>
        Public Sub SetExternalShutdown()

            Dim evt = New AppEvent(EventTypes.External_Close, Nothing, True, _parent)
            evt.ExternalClose()
        End Sub
        ''' <summary>
        ''' Returns whether the parent chose to react. When it does, any held event is dropped, and
        ''' the new one runs now if RunNow is set and ShutdownComing is not; otherwise it is held.
        ''' For example, FileUpload_Complete, built with RunNow False, waits for the socket to
        ''' close. When the parent does not react, the held event stays.
        ''' </summary>
        Public Function Checkevent(appevent As AppEvent) As Boolean
            If _parent._parent.ShouldReact(appevent) Then
                _lastappevent = Nothing
                If appevent.RunNow And Not appevent.ShutdownComing Then
                    _parent._parent.ReactToEvent(appevent)
                Else
                    _lastappevent = appevent
                End If
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Runs the held event once and then clears it, so a second close does not repeat it.
        ''' </summary>
        Public Sub CheckShouldRunLastEvent()

            If _lastappevent IsNot Nothing Then
                _parent._parent.ReactToEvent(_lastappevent)
                _lastappevent = Nothing
            End If
        End Sub
    End Class

    Public Class FileReceiver
        Inherits CR.Logging.LoggingClass
        ''' <summary>
        ''' The setter of Logger also hands the logger to this queue.
        ''' </summary>
        Public ReadOnly Property CopyingSyncQue As CopySyncQue = New CopySyncQue(Me)
        Private _parent As FileClient
        ''' <summary>
        ''' Data of the first Sending_File message of an upload. Its running total collects bytes
        ''' from every later file until ClearFirstFile.
        ''' </summary>
        Private _firstFilepd As protocoldata
        Public Const USESYNCQUE As Boolean = False
        ''' <summary>
        ''' Name of the subfolder that holds the previous copy of each overwritten file.
        ''' </summary>
        Public Const LASTVERSION As String = "LastVersion"
        Public Overrides Property Logger() As CR.Logging.ALogBase
            Get
                Return MyBase.Logger
            End Get
            Set(value As CR.Logging.ALogBase)
                MyBase.Logger = value
                _CopyingSyncQue.Logger = value

            End Set
        End Property

        Public Sub New(parent As FileClient)
            _parent = parent
        End Sub
        Friend Sub ClearFirstFile()
            _firstFilepd = Nothing
        End Sub

        Friend Function WaitforCopyingthreadFinishandClose()
            Return Nothing
        End Function
        Private Sub logreply(ba As ByteAppender)

            Dim pdr = New protocoldata(ba)

            LogInDebug("reply " & pdr.ToString)

        End Sub

        ''' <summary>
        ''' Reads the declared file size in one Receive call, then feeds FileBytes block by block,
        ''' starting with the chunk carried in the message.
        ''' </summary>
        Public Function ReceiveFile2(sb As SockBuff, pd As protocoldata) As BawithFileComplete
            If _firstFilepd Is Nothing Then _firstFilepd = pd

            Dim received = _parent.Receive(Of EncryptedBa)(pd.FilesizeLong)
            Dim encba = pd.ExtraData(Of EncryptedBa)()
            Dim fileba As New FileBytes(pd, _parent, Me)
            Dim sofar As Long
            Do While sofar <= pd.FilesizeLong
                sofar += fileba.HandleBa(encba)
                If fileba.TotalBytesReceived Mod 768000 = 0 Then
                    _parent.LogInDebug(pd.FileName & " received " & Format(fileba.TotalBytesReceived, "n") & " bytes  of  file size " & Format(pd.FilesizeLong, "n"))
                End If
                If encba Is Nothing Then Exit Do
                encba = received.GetBaAt(Of EncryptedBa)(sofar, EncryptedBa.BLOCKSIZE)
            Loop
            Return GetReplyCheckFileUpdateTryReceive(received, fileba, pd)
        End Function
        ''' <summary>
        ''' The first chunk comes inside the message. Each HandleBa result is the number of bytes
        ''' still needed to fill the current block, and that becomes the next receive size. For
        ''' example, if 100 bytes of a block are pending, BLOCKSIZE minus 100 bytes are requested
        ''' next.
        ''' </summary>
        Public Function ReceiveFile(sb As SockBuff, pd As protocoldata) As BawithFileComplete
            If _firstFilepd Is Nothing Then _firstFilepd = pd

            Dim received = sb
            Dim encba = pd.ExtraData(Of EncryptedBa)()
            Dim bytesfromba As Int32
            Dim fileba As New FileBytes(pd, _parent, Me)
            Do
                bytesfromba = fileba.HandleBa(encba)
                ' Stops once the raw bytes counted reach the declared size. The last buffer read
                ' then goes to the reply step, where TryReceive is cleared for the last file.
                If fileba.TotalBytesReceived >= pd.FilesizeLong Then Exit Do
                received = _parent.Receive(Of EncryptedBa)(bytesfromba)
                ' Progress is logged only when the total is an exact multiple of 768000 bytes.
                If fileba.TotalBytesReceived Mod 768000 = 0 Then
                    _parent.LogInDebug(pd.FileName & " received " & Format(fileba.TotalBytesReceived, "n") & " bytes  of  file size " & Format(pd.FilesizeLong, "n"))
                End If
                ' A failed receive ends the transfer: the partial file is not written and no reply
                ' is sent.
                If received Is Nothing Then Return Nothing
                encba = received.GetBa(Of EncryptedBa)()
            Loop

            Return GetReplyCheckFileUpdateTryReceive(received, fileba, pd)
        End Function


        ''' <summary>
        ''' An empty result writes nothing and sends no reply. Otherwise the file is written. The
        ''' last file stops the loop and queues a deferred FileUpload_Complete, even when the write
        ''' failed, and the reply is FileReceivedOK or UploadFail.
        ''' </summary>
        Public Function GetReplyCheckFileUpdateTryReceive(sb As SockBuff, fb As FileBytes, pd As protocoldata) As BawithFileComplete
            If fb.Length > 0 Then
                Dim copied = CopyFileMoveold(fb, pd)
                If pd.IsLastfile Then
                    sb.TryReceive = False
                    _parent._AppEventHandler.Checkevent(New AppEvent(EventTypes.FileUpload_Complete, pd, False, _parent))
                End If
                ' A file that was not kept or written is reported to the server as UploadFail.
                If copied = 0 Then Return New BawithFileComplete(BuildFileUploadFail(pd.FileName, pd.Application).Buff)
                Return BuildFileReceivedOK(pd.FileName, pd.Application, pd.IsUpgraderFiles, CBool(pd.IsLastfile))

            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Adds to the first file's running total, so the progress covers the whole upload rather
        ''' than one file. ReceiveFile sets _firstFilepd before any FileBytes can call this.
        ''' </summary>
        Private Sub NotifyBytesReceived(pd As protocoldata, BytesReadorwritten As Int32)
            _firstFilepd.IncTotalReceived(BytesReadorwritten)
            _parent.OnFileDataReceived(pd.FileName, _firstFilepd.CurrentTotal, _firstFilepd.TotalUploadSize)
        End Sub
        ''' <summary>
        ''' Rejects empty or rooted names, and names that resolve outside the current directory once
        ''' combined with it. For example, "..\a.dll" resolves above the root and fails, while
        ''' "sub\a.dll" passes. The trailing separator keeps a folder such as "C:\app2" from
        ''' matching root "C:\app".
        ''' </summary>
        Private Shared Function IsNameWithinFolder(fileName As String) As Boolean
            If String.IsNullOrEmpty(fileName) OrElse Path.IsPathRooted(fileName) Then Return False
            Dim root = Path.GetFullPath(Environment.CurrentDirectory).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim full = Path.GetFullPath(Path.Combine(root, fileName))
            Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        End Function
        ''' <summary>
        ''' The name is checked before either branch, so a test directory gets the same validation.
        ''' </summary>
        Private Function GetCopyPath(pd As protocoldata) As String
            If Not IsNameWithinFolder(pd.FileName) Then Throw New System.IO.InvalidDataException("invalid file name in buffer")
            If Not _parent.TestDirectoryPath = "" Then
                Return _parent.TestDirectoryPath & "\" & pd.FileName
            Else
                Return _parent.DPI.GetPath(pd.IsUpgraderFiles, pd.FileName, pd.Application, FileClient.IS_TEST)
            End If

        End Function
        ''' <summary>
        ''' An existing file is first copied into the LASTVERSION directory. If that copy or the
        ''' write fails, the method logs it and returns 0; otherwise it returns -1.
        ''' </summary>
        Protected Overridable Function CopyFileMoveold(fileba As ByteAppender, pd As protocoldata) As Int32
            Dim parent = _parent
            ' GetCopyPath runs outside the Try, so an invalid file name throws to the caller
            ' instead of returning 0.
            Dim path = GetCopyPath(pd)
            Dim fl As New FileInfo(path)
            Try
                If fl.Exists Then
                    parent.LogInDebug("Copying " & fl.Name & " new length " & fileba.Length & " was  " & fl.Length)
                    ' A failed backup returns before the write, so the existing file stays as it
                    ' was.
                    Dim dir = fl.GetAppendedDirectory(LASTVERSION)
                    Directory.CreateDirectory(dir.FullName)
                    Try
                        fl.CopyToDirOverwrite(dir)
                    Catch ex As Exception
                        parent.LogException("MoveToDirOverwrite", ex)
                        Return 0
                    End Try
                End If

                ' FileMode.Create makes a new file or truncates an existing one before the bytes
                ' are written.
                Using writer As New BinaryWriter(File.Open(path, FileMode.Create))
                    writer.Write(fileba.Buff)
                End Using
            Catch ex As Exception
                parent.LogException("BinaryWriter", ex)
                Return 0
            End Try
            Return -1
        End Function
        ''' <summary>
        ''' A worker thread that removes at most one queued file per ThreadFunctions call and writes
        ''' it through CopyFileMoveold; Wait sleeps 20 ms.
        ''' </summary>
        Public Class CopySyncQue
            Inherits CR.ThreadClasses.Safe2022Thread
            Private _parent As FileReceiver
            Friend Que As New CR.SyncQue.SyncQueue(Of Filedata)
            Public Sub New(parent As FileReceiver)
                _parent = parent
            End Sub

            ''' <summary>
            ''' The queue size is logged only after it has moved more than 100 from the last logged
            ''' value; for example, last 0 and now 101 logs and stores 101.
            ''' </summary>
            Friend Sub AddToQue(fileba As ByteAppender, pd As protocoldata)
                Dim fd As New Filedata(fileba, pd)
                Que.AddToque(fd)
                If Math.Abs(_lastcount - Que.Count) > 100 Then
                    LogAlways("que count " & Que.Count)
                    _lastcount = Que.Count
                End If
            End Sub

            Protected Overrides ReadOnly Property Name As String
                Get
                    Return "CopyingSyncQue"
                End Get
            End Property
            Friend Sub Handlebuff(buffsock As Filedata)
                With buffsock
                    LogInDebug("copying  " & .pd.FileName & " " & .fileba.Length & " Bytes")
                    _parent.CopyFileMoveold(.fileba, .pd)
                End With
            End Sub
            Protected Overrides Sub ThreadFunctions()
                If Que.Count > 0 Then
                    Dim fd = Que.RemoveFirst()
                    If fd IsNot Nothing Then
                        Handlebuff(fd)
                    Else
                        LogInDebug("nothing added to queue")
                    End If
                End If

            End Sub

            Protected Overrides Sub Wait()
                Thread.Sleep(20)
            End Sub

            Protected Overrides Sub OnThreadfinish()

                LogInDebug("que  thread finished ")
                MyBase.OnThreadfinish()
            End Sub
            Dim _lastcount As Int64
            ''' <summary>
            ''' Checks once a second until the queue is empty, then closes the thread.
            ''' </summary>
            Public Sub WaitforthreadFinishandClose()
                Do
                    LogInDebug("waiting for que count 0")
                    Thread.Sleep(1000)
                    If Que.Count = 0 Then
                        Exit Do
                    Else
                        LogInDebug(" que count =" & Que.Count)
                    End If
                Loop
                LogInDebug("que count 0")
                Close()
            End Sub
        End Class
        Public Class Filedata
            Public fileba As ByteAppender
            Public pd As protocoldata

            Public Sub New(fileba As ByteAppender, pd As protocoldata)
                Me.fileba = fileba
                Me.pd = pd
            End Sub
        End Class
        ''' <summary>
        ''' Collects the decrypted bytes of one file in the base buffer. _lastBa holds a partly
        ''' filled encrypted block until it reaches BLOCKSIZE.
        ''' </summary>
        Public Class FileBytes
            Inherits BaWITHBCC
            Private _lastBa As New EncryptedBa
            Private _totalBytesReceived As Int64
            Private _pd As protocoldata
            Private _fc As FileClient
            Private _parent As FileReceiver
            ''' <summary>
            ''' With this constructor _parent stays Nothing, so AppendEnc sends no progress notices.
            ''' </summary>
            Public Sub New(filesize As Integer)
                _pd = New protocoldata(filesize)

            End Sub
            Public Sub New(pd As protocoldata, fc As FileClient, parent As FileReceiver)
                _pd = pd
                _fc = fc
                _parent = parent
            End Sub
            ''' <summary>
            ''' Returns how many bytes are still needed to complete the pending block. Example with
            ''' 256-byte blocks: a 100-byte chunk with nothing pending goes into _lastBa and 156 is
            ''' returned; a following 156-byte chunk completes the block, which is decrypted and
            ''' appended, and 256 is returned.
            ''' </summary>
            Public Function HandleBa(encba As EncryptedBa, Optional bytesreceived As Int32 = -1) As Int32
                ' A Nothing chunk adds nothing and asks for a full block.
                If encba Is Nothing Then Return EncryptedBa.BLOCKSIZE
                If bytesreceived = -1 Then bytesreceived = encba.Length
                ' Counts raw encrypted bytes before any trimming, so this total can exceed the
                ' declared size.
                _totalBytesReceived += bytesreceived
                ' A full block with nothing pending skips the buffering and is appended directly.
                If bytesreceived = EncryptedBa.BLOCKSIZE And (_lastBa.Length = 0) Then
                    AppendEnc(encba)
                    Return EncryptedBa.BLOCKSIZE
                End If

                While encba.Length > 0
                    ' Takes no more than the room left in the pending block; any rest of the chunk
                    ' is taken on the next pass.
                    Dim extra = Math.Min(encba.Length, EncryptedBa.BLOCKSIZE - _lastBa.Length)
                    If extra > 0 Then
                        Dim part = encba.RemoveStart1(Of EncryptedBa)(extra)
                        _lastBa.Append(part)
                        If _lastBa.Length = EncryptedBa.BLOCKSIZE Then
                            AppendEnc(_lastBa)
                            _lastBa = New EncryptedBa
                        End If
                    Else
                        Exit While
                    End If
                End While
                Return EncryptedBa.BLOCKSIZE - _lastBa.Length
            End Function
            Private Sub AppendEnc(encba As EncryptedBa)
                encba.Decrypt()
                ' Measured from the bytes already decrypted, as one chunk may hold several blocks.
                ' Example: file size 1000. The fourth block would reach 1024, so 24 bytes are cut
                ' and 232 are kept.
                Dim bytesbeyondlast = Length + encba.Length - _pd.FilesizeLong
                If bytesbeyondlast > 0 Then
                    Dim actualadded = Math.Max(0, encba.Length - bytesbeyondlast)
                    encba.Cut(actualadded)

                End If
                ' A block that lies entirely past the declared size is cut to zero length and is
                ' neither appended nor reported.
                If encba.Length > 0 Then
                    MyBase.Append(encba)
                    If _parent IsNot Nothing Then
                        _parent.NotifyBytesReceived(_pd, encba.Length)
                    End If
                End If
            End Sub
            Public ReadOnly Property TotalBytesReceived As Int64
                Get
                    Return _totalBytesReceived
                End Get
            End Property
        End Class
    End Class

    ''' <summary>
    ''' Members the top-level application provides: shutdown, identity, upload progress, and a final
    ''' call after shutdown.
    ''' </summary>
    Public Interface IGrandParent
        Sub Shutdown(wasfromBelow As Boolean)
        ReadOnly Property IsUpgraderApp As Boolean
        ReadOnly Property ApplicationName As String
        ReadOnly Property ServiceName As String
        Sub AfterFileDataReceived(filename As String, currenttotal As Long, totalsize As Long)
        Sub AfterFinalShutdown()

    End Interface
End Class
