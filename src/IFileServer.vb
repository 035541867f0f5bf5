' Declares what a file server exposes: set-up with directory paths, optional logging and upload
' settings, then start, shutdown and a connection flag.
Imports COMMPRotocol.ClientServerMsgs

Public Interface IFileServer
    Sub Init(dpi As DirectoryPathInfo, Optional logger As CR.Logging.ALogBase = Nothing, Optional frm As CR.Logging.IFormLogger = Nothing, Optional settings As ServerUploadSettings = Nothing)
    Sub ConnectandStart()
    Sub CloseandShutdown()
    ReadOnly Property IsConnected As Boolean
End Interface
