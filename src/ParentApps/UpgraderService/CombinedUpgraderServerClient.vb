' Runs an upgrade client and a file server side by side under one parent. Init must come first: it
' sets up the server, then replaces the default ShellParent with an UpgraderServiceClient when
' client settings ask for client mode. Start and stop are passed to both parts.
Imports SULogic.ParentApps
Imports CR.Logging
Imports FileClient

Namespace ParentApps.UpgraderService
Public Class CombinedUpgraderServerClient
    Private _parent As IGrandParent
    Private _UpgraderClientApp As New ShellParent
    Private _serverApp As New ServerInServiceApp


    Public Sub New(parent As IGrandParent)
        _parent = parent
    End Sub
    Public Sub Init(logger As ALogBase, frm As IFormLogger)
        ServerUploadSettings.Deserialise
        Logging.UpgradeLogger.Inst.LogAlways("init CombinedUpgraderServerClient")

        _serverApp.Init(logger, frm)

        Dim clientSettings = ClientUploadsettings.Deserialise()
        Dim dirInfo = DirectoryPathInfo.Deserialise(False, False)

        If Not clientSettings.RunServiceAsClient Then
            _UpgraderClientApp = New ShellParent
        Else
            _UpgraderClientApp = New UpgraderServiceClient
        End If
       
        _UpgraderClientApp.Init(_parent, frm, dirInfo)
    End Sub

    Public Sub Stopme()
        ' The client is shut down here only when its grandparent did not already shut it down.
        If Not _UpgraderClientApp.GrandParentWasShutdownFromBelow Then
            _UpgraderClientApp.ShutDownExternal()
        End If
        _serverApp.ShutDown()
    End Sub

    Public Sub ConnectandStart()
        _UpgraderClientApp.ConnectandStart
        _serverApp.ConnectandStart()
    End Sub

    Public ReadOnly Property IsConnectedOrRunning As Boolean
        Get
            ' Reflects only the server side; the client's state is not consulted.
            Return _serverApp.Isconnected
        End Get
    End Property
End Class
End Namespace
