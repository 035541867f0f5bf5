Imports System.Threading
Imports CR.Bytes
Imports CR.Logging
Imports SULogic
Imports SULogic.ParentApps.UpgraderService
Imports SULogic.Progressbar
Imports SULogic.RegService
Imports UpgraderApp.Registration

''' <summary>
''' Does a host program's part for SULogic: the upgrader service, the installer it starts, and an
''' application's registration check.
''' </summary>
Module Program
    ''' <summary>
    ''' Returns the process exit code: 0 when a command completes, 1 from Usage for a missing or
    ''' unknown command, and 2 when registration is refused.
    ''' </summary>
    Function Main(args As String()) As Integer
        ' With no arguments the selector is "", which falls to Case Else, so an empty command line
        ' prints the usage and exits with 1.
        Select Case If(args.Length > 0, args(0), "")
            Case "settings"
                If args.Length < 2 Then Return Usage()
                ' Only assigns and echoes the shared path. ClientParent.Init reads this same
                ' property when it initialises its FileClient.
                DirectoryPathInfo.UpgraderSettingsPath = args(1)
                Console.WriteLine("settings path " & DirectoryPathInfo.UpgraderSettingsPath)
            Case "service"
                If args.Length < 2 Then Return Usage()
                ' The optional third argument becomes ServiceName, or "" when it is absent.
                ' Trystartupservice treats "" as having no service named and sets failed.
                RunService(New ServiceHost(args(1), If(args.Length > 2, args(2), "")))
            Case "/install"
                If args.Length < 3 Then Return Usage()
                Logging.UpgradeLogger.Inst.InitFormLogger(New ConsoleLogger)
                ' Given /install "App" True "Svc", the command line yields args(1)=App,
                ' args(2)="True" and args(3)=Svc. CBool turns "True" back into the Boolean that
                ' ProcessStarter wrote, and throws for text it cannot read as a Boolean.
                Dim installer As New EmptyProgress(New ProcessStarter.StartupArguments(args(1), CBool(args(2)), If(args.Length > 3, args(3), "")))
                installer.Run()
                ' Printed once Run returns.
                Console.WriteLine("installer finished")
            Case "register"
                If args.Length < 3 Then Return Usage()
                ' Register's own code is returned here: 0 when accepted, 2 when refused.
                Return Register(New RegistrationHost(args(1), args(2)))
            Case Else
                Return Usage()
        End Select
        ' The settings, service and /install commands all end here with 0.
        Return 0
    End Function

    Private Function Usage() As Integer
        Console.WriteLine("UpgraderHost settings <folder> | service <application> [<service name>] | register <site> <group>")
        ' /install is not offered to users because ProcessStarter.StartInstaller composes that
        ' command line.
        Console.WriteLine("  (the installer command line, /install ""application"" showdialog ""service"", is written by the service)")
        Return 1
    End Function

    ''' <summary>Runs until Enter, or until the client's final shutdown of the host.</summary>
    Private Sub RunService(host As ServiceHost)
        ' The console logger is attached before the service object is built, so messages from Init
        ' and start-up reach the console.
        Logging.UpgradeLogger.Inst.InitFormLogger(New ConsoleLogger)
        Dim service As New CombinedUpgraderServerClient(host)
        service.Init(Nothing, Nothing)
        service.ConnectandStart()
        Console.WriteLine("service for " & host.ApplicationName & " running, file server connected: " & service.IsConnectedOrRunning & "; Enter stops it")
        ' A background thread, so a ReadLine still pending does not keep the process alive after
        ' the final shutdown. At end of input ReadLine returns Nothing and nothing is set, which
        ' leaves only AfterFinalShutdown to end the wait.
        Dim enter As New Thread(Sub()
                                    If Console.ReadLine() IsNot Nothing Then host.Stopped.Set()
                                End Sub) With {.IsBackground = True}
        enter.Start()
        ' Either Enter or ServiceHost.AfterFinalShutdown sets this manual-reset event. It stays
        ' set, so a second Set changes nothing.
        host.Stopped.WaitOne()
        ' Stopme runs on both paths, including after the client's own final shutdown.
        service.Stopme()
        Console.WriteLine("service stopped")
    End Sub

    ''' <summary>
    ''' Init must run before TryRegister. Only RegistrationException is turned into exit code 2; any
    ''' other exception leaves Main unhandled.
    ''' </summary>
    Private Function Register(host As RegistrationHost) As Integer
        Try
            Dim funcs As New ClientRegistrationServiceFuncs(host)
            funcs.Init()
            funcs.TryRegister()
            Console.WriteLine("registration accepted")
            Return 0
        Catch ex As RegistrationException
            Console.WriteLine("registration refused: " & ex.Message)
            Return 2
        End Try
    End Function

    Private Class ConsoleLogger
        Implements IFormLogger
        ''' <summary>Leaves out the encrypted bytes that a logged message may end with.</summary>
        Public Sub DelegateSub(msg As String) Implements IFormLogger.DelegateSub
            ' Keeps the text before the first " extra Data ". For example, "sent 5 extra Data xyz"
            ' prints "sent 5", and a message without the marker prints whole.
            Console.WriteLine(msg.Split({" extra Data "}, StringSplitOptions.None)(0))
        End Sub
    End Class

    Private Class ServiceHost
        Implements FileClient.IGrandParent
        ''' <summary>
        ''' Shared between this host's callbacks and RunService; it starts unset.
        ''' </summary>
        Public ReadOnly Stopped As New ManualResetEvent(False)
        Private ReadOnly _application As String
        Private ReadOnly _service As String

        Public Sub New(application As String, service As String)
            _application = application
            _service = service
        End Sub

        Public ReadOnly Property IsUpgraderApp As Boolean Implements FileClient.IGrandParent.IsUpgraderApp
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property ApplicationName As String Implements FileClient.IGrandParent.ApplicationName
            Get
                Return _application
            End Get
        End Property
        Public ReadOnly Property ServiceName As String Implements FileClient.IGrandParent.ServiceName
            Get
                Return _service
            End Get
        End Property

        ''' <summary>
        ''' Only logs. RunService stops waiting only through AfterFinalShutdown or Enter.
        ''' </summary>
        Public Sub Shutdown(wasfromBelow As Boolean) Implements FileClient.IGrandParent.Shutdown
            Console.WriteLine("shutdown, from below: " & wasfromBelow)
        End Sub
        Public Sub AfterFileDataReceived(filename As String, currenttotal As Long, totalsize As Long) Implements FileClient.IGrandParent.AfterFileDataReceived
            Console.WriteLine(filename & " " & currenttotal & " of " & totalsize & " bytes")
        End Sub
        Public Sub AfterFinalShutdown() Implements FileClient.IGrandParent.AfterFinalShutdown
            Console.WriteLine("final shutdown")
            ' Releases RunService's WaitOne, which then calls Stopme.
            Stopped.Set()
        End Sub
    End Class

    Private Class RegistrationHost
        Implements IRegGrandparent
        Private ReadOnly _site As String
        Private ReadOnly _group As String

        Public Sub New(site As String, group As String)
            _site = site
            _group = group
        End Sub

        Public Function GetSiteName() As String Implements IRegGrandparent.GetSiteName
            Return _site
        End Function
        Public ReadOnly Property ApplicationGroup As String Implements IRegGrandparent.ApplicationGroup
            Get
                Return _group
            End Get
        End Property
        Public Sub SetRegistrationStatus(stat As RegStatus, ba As ByteAppender) Implements IRegGrandparent.SetRegistrationStatus
            ' Only the status is printed; ba is ignored.
            Console.WriteLine("registration status " & stat.ToString)
        End Sub
    End Class
End Module
