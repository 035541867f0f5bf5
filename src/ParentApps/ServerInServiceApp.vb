' Chooses and wraps the file server for a service, then forwards start, status and shutdown to it.
' A real FileServer is used only when upload settings exist and ask for server mode; otherwise an
' EmptyFileserver is used.
Namespace ParentApps
Public Class ServerInServiceApp
    Dim _fileserver As IFileServer

    Public Sub Init(logger As CR.Logging.ALogBase,frm As CR.Logging.IFormLogger)
        If Not ServerUploadSettings.SettingsExist Then
            ' Returns before Init, so this empty server is never initialised.
            _fileserver = New EmptyFileserver
            Return
        End If
        Dim sus = ServerUploadSettings.Deserialise()


        If sus.RunServiceAsServer Then
            _fileserver = New FileServer
        Else
            _fileserver = New EmptyFileserver
        End If
        _fileserver.Init(Nothing, logger, frm, sus)
    End Sub

    Public Overridable Sub ConnectandStart()
        _fileserver.ConnectandStart()
    End Sub

    Public ReadOnly Property Isconnected As Boolean
        Get
            Return _fileserver.IsConnected
        End Get
    End Property

    Public Overridable Sub ShutDown()
        If _fileserver Is Nothing Then Return
        _fileserver.CloseandShutdown()
    End Sub
End Class
End Namespace
