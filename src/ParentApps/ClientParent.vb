Imports System.ServiceProcess
Imports CR.Logging

Namespace ParentApps
    ''' <summary>
    ''' Holds one FileClient for a grandparent (the host program) and decides, through ShouldReact and
    ''' ReactToEvent, what the client's transfer events do.
    ''' </summary>
    Public MustInherit Class ClientParent
        Protected _fileClient As New FileClient

        Public Property Parent As FileClient.IGrandParent
        ''' <summary>Set once the client has shut the grandparent down itself.</summary>
        Public Property GrandParentWasShutdownFromBelow As Boolean

        Public Sub Init(grandparent As FileClient.IGrandParent, frm As IFormLogger, dpi As DirectoryPathInfo)
            Parent = grandparent
            _fileClient.Init(Me, DirectoryPathInfo.UpgraderSettingsPath, frm, , dpi)
        End Sub

        Public MustOverride Sub ConnectandStart()
        Public MustOverride Function ShouldReact(e As FileClient.AppEvent) As Boolean
        Public MustOverride Sub ReactToEvent(e As FileClient.AppEvent)

        Public Sub ShutDownExternal()
            _fileClient.AppEventHandler.SetExternalShutdown()
        End Sub

        Public Overridable Sub StopClientsendThread()
        End Sub

        ''' <summary>Starts the installer for the grandparent's application; it restarts the stopped service.</summary>
        Public Sub ShowInstaller()
            _fileClient.StartProcess(True, True)
        End Sub

        Public Sub TryStopservice(name As String)
            Try
                Using sc As New ServiceController(name)
                    sc.Stop()
                End Using
            Catch ex As Exception
                _fileClient.LogException("TryStopservice " & name, ex)
            End Try
        End Sub

        ''' <summary>failed is set when the service cannot be started, and when no service is named.</summary>
        Public Sub Trystartupservice(name As String, ByRef failed As Boolean)
            If name = "" Then
                _fileClient.LogInDebug("Trystartupservice: no service named")
                failed = True
                Return
            End If
            Try
                Using sc As New ServiceController(name)
                    sc.Start()
                    sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
                End Using
            Catch ex As Exception
                _fileClient.LogException("Trystartupservice " & name, ex)
                failed = True
            End Try
        End Sub
    End Class

    ''' <summary>The plain parent kept when the client does not run in the service: it starts nothing and reacts to nothing.</summary>
    Public Class ShellParent
        Inherits ClientParent

        Public Overrides Sub ConnectandStart()
        End Sub

        Public Overrides Function ShouldReact(e As FileClient.AppEvent) As Boolean
            Return False
        End Function

        Public Overrides Sub ReactToEvent(e As FileClient.AppEvent)
        End Sub
    End Class
End Namespace
