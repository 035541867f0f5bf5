Namespace ParentApps
    ''' <summary>
    ''' The client inside the installer: it asks once for the application's files, checks that the
    ''' application starts, restarts its service and shuts the installer down.
    ''' </summary>
    Public Class ProgressbarApp
        Inherits ClientParent

        Public Overrides Sub ConnectandStart()
            _fileClient.SendfileRequest(False, Parent.ApplicationName)
        End Sub

        Public Overrides Function ShouldReact(e As AppEvent) As Boolean
            Return True
        End Function

        Public Overrides Sub ReactToEvent(e As AppEvent)
            Select Case e.AEvent
                Case EventTypes.FileUpload_Complete
                    e.TestAppStart()
                    e.StartService()
                    e.FullShutdownWithProgressBarStart(False)
                Case EventTypes.Client_FilesNotReady, EventTypes.No_Files_Available, EventTypes.Socket_Fail, EventTypes.Not_Set
                    e.FullShutdownWithProgressBarStart(False)
            End Select
        End Sub
    End Class
End Namespace
