''' <summary>
''' Starts the installer program with the application it is to install on its command line:
''' /install "application" showdialog "service to restart".
''' </summary>
Public Class ProcessStarter
    Private ReadOnly _client As FileClient

    ''' <summary>
    ''' The client is used only for logging.
    ''' </summary>
    Public Sub New(client As FileClient)
        _client = client
    End Sub

    Public Sub StartInstaller(args As InstallArguments)
        Dim p As New Process
        ' Without the shell, the executable at InstallerPath is started directly.
        p.StartInfo.UseShellExecute = False
        p.StartInfo.FileName = args.InstallerPath
        With args.StartupArguments
            ' The Boolean is written as True or False, which Program's /install reads back with
            ' CBool. The quotes keep names with spaces as one argument, and an empty service name
            ' becomes "".
            p.StartInfo.Arguments = String.Format("/install ""{0}"" {1} ""{2}""", .ApplicationName, .showdialog, .ServiceRestartName)
        End With
        Try
            p.Start()
            _client.LogAlways("started installer " & args.InstallerPath & " " & p.StartInfo.Arguments)
        Catch ex As Exception
            ' A failed start is logged and not rethrown.
            _client.LogException("StartInstaller " & args.InstallerPath, ex)
        End Try
    End Sub

    Public Class StartupArguments
        Public ApplicationName As String
        Public showdialog As Boolean
        Public ServiceRestartName As String

        Public Sub New(ApplicationName As String, showdialog As Boolean, ServiceRestartName As String)
            Me.ApplicationName = ApplicationName
            Me.showdialog = showdialog
            Me.ServiceRestartName = ServiceRestartName
        End Sub
    End Class

    Public Class InstallArguments
        Public StartupArguments As StartupArguments
        Public InstallerPath As String
    End Class
End Class
