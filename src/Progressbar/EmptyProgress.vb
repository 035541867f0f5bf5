' Acts as the parent for a ProgressbarApp built from startup arguments. Run initialises the app
' with this object as its parent and no logger or form, then starts it. The app calls back through
' the IGrandParent members, most of which do nothing here.
Imports SULogic.ParentApps
Imports FileClient

Namespace Progressbar
Public Class EmptyProgress
    Implements FileClient.IGrandParent
    Dim _args As ProcessStarter.StartupArguments

    Dim _PbApp As ProgressbarApp

    Public Sub New(args As ProcessStarter.StartupArguments)
        _args = args
        _PbApp = New ProgressbarApp

    End Sub
    Public Sub Run()
        _PbApp.Init(Me, Nothing, Nothing)
        _PbApp.ConnectandStart()
    End Sub
#Region "FILE CLIENT INTERFACE"
    Public ReadOnly Property IsUpgraderApp As Boolean Implements FileClient.IGrandParent.IsUpgraderApp
        Get
            Return True
        End Get
    End Property


    Public ReadOnly Property ApplicationName As String Implements FileClient.IGrandParent.ApplicationName
        Get

            ' Taken directly from the startup arguments, so it is whatever name the process was
            ' launched with.
            Return _args.ApplicationName
        End Get
    End Property


    Public ReadOnly Property ServiceName As String Implements FileClient.IGrandParent.ServiceName
        Get
            Return ""
        End Get
    End Property

    Public Sub Shutdown(wasfromBelow As Boolean) Implements FileClient.IGrandParent.Shutdown

    End Sub

    Public Sub AfterFileDataReceived(filename As String, currenttotal As Long, totalsize As Long) Implements FileClient.IGrandParent.AfterFileDataReceived

    End Sub

    Public Sub AfterFinalShutdown() Implements FileClient.IGrandParent.AfterFinalShutdown
        Dim failed As Boolean
        ' After the final shutdown, the app is asked to start the service named by
        ' ServiceRestartName.
        _PbApp.Trystartupservice(_args.ServiceRestartName,failed)
    End Sub
#End Region


End Class
 
End Namespace
