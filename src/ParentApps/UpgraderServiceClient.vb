Imports System.Threading

Namespace ParentApps
    ''' <summary>
    ''' The client inside the service host: every SecondsBetweenUploads it asks the server for the host
    ''' application's files and for the upgrader's. When the application's files are ready it shuts the
    ''' application and the host down and starts the installer, which fetches them.
    ''' </summary>
    Public Class UpgraderServiceClient
        Inherits ShellParent
        Private ReadOnly _stopSending As New ManualResetEvent(False)
        Private _filesReadyShutdown As Boolean

        Public Overrides Sub ConnectandStart()
            _fileClient.tskCreateEvntWait.Start()
            Dim sender As New Thread(AddressOf SendRequests) With {.IsBackground = True}
            sender.Start()
        End Sub

        Private Sub SendRequests()
            Do
                _fileClient.SendfileRequest(False, Parent.ApplicationName)
                If _stopSending.WaitOne(0) Then Exit Do
                _fileClient.SendfileRequest(True, Parent.ApplicationName)
            Loop Until _stopSending.WaitOne(TimeSpan.FromSeconds(_fileClient.ClientSettings.SecondsBetweenUploads))
        End Sub

        ''' <summary>Ends the request thread after its current request; it may be that thread calling.</summary>
        Public Overrides Sub StopClientsendThread()
            _stopSending.Set()
        End Sub

        ''' <summary>
        ''' Files ready defers the event: the server is told ShutDown_Client_and_StartInstaller and the
        ''' shutdown runs after the socket closes. The shutdown event that SetWaitHandle signals while
        ''' that shutdown runs is not reacted to, so the installer starts once.
        ''' </summary>
        Public Overrides Function ShouldReact(e As AppEvent) As Boolean
            If e.AEvent = EventTypes.Client_FilesReady Then e.ShutdownComing = True
            Return Not (e.AEvent = EventTypes.EventSignaled AndAlso _filesReadyShutdown)
        End Function

        Public Overrides Sub ReactToEvent(e As AppEvent)
            Select Case e.AEvent
                Case EventTypes.Client_FilesReady
                    _filesReadyShutdown = True
                    e.SetWaitHandle()
                    e.KillApplication()
                    e.Stopservice()
                    e.FullShutdownWithProgressBarStart(True)
                Case EventTypes.EventSignaled
                    e.FullShutdownWithProgressBarStart(True)
            End Select
        End Sub
    End Class
End Namespace
