Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports CR.Logging
Imports SULogic.ParentApps
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One settings folder for the whole run: DirectoryPathInfo.UpgraderSettingsPath points at it, and
''' the value the registry held before is put back when the run ends.
''' </summary>
Public Module TestEnv
    ''' <summary>
    ''' Module fields initialise in declaration order, so this folder exists before the next field's
    ''' initialiser reads it; swapping the two lines would make that initialiser redirect settings
    ''' to Nothing.
    ''' </summary>
    Public ReadOnly SettingsFolder As String = NewFolder()
    ''' <summary>
    ''' Initialising this field performs the redirect once, the first time any member of the module
    ''' is touched, and keeps the registry value that was there before.
    ''' </summary>
    Private ReadOnly _previousPath As String = PointSettingsAtTestFolder()

    Private Function PointSettingsAtTestFolder() As String
        ' The registry value is read before the path is overwritten, so the exit handler can
        ' restore the value from before the run.
        Dim previous = New UpgraderApp.Reg().UpgraderSettingsPath
        DirectoryPathInfo.UpgraderSettingsPath = SettingsFolder
        ' The lambda captures the local previous, so the exit handler restores it even though the
        ' module field is never read again.
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() DirectoryPathInfo.UpgraderSettingsPath = previous
        Return previous
    End Function

    Public Sub UseTestSettings()
        ' A test may point the settings path elsewhere; calling this puts it back, and it writes
        ' only when the value differs.
        If DirectoryPathInfo.UpgraderSettingsPath <> SettingsFolder Then DirectoryPathInfo.UpgraderSettingsPath = SettingsFolder
    End Sub

    Public Function NewFolder() As String
        ' The "N" format gives 32 hex digits with no hyphens, so each call yields a distinct
        ' folder under the temp directory's sulogic-tests folder. Folders are not removed here.
        Dim folder = Path.Combine(Path.GetTempPath(), "sulogic-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public Function FreePort() As Integer
        ' Binding to port 0 makes the operating system pick an unused port; stopping the listener
        ' releases it for the caller to bind.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>Assemblies with different file versions (2.9.3 and 1.0.0), to stand as two versions of one file.</summary>
    Public ReadOnly NewerAssembly As String = GetType(FactAttribute).Assembly.Location
    Public ReadOnly OlderAssembly As String = GetType(CR.Bytes.ByteAppender).Assembly.Location

    ''' <summary>Saves settings listing one application (version file app.exe) and the Upgrader entry.</summary>
    Public Function SaveDirectorySettings(appDir As String, upgraderDir As String, Optional upgraderFile As String = "Upgrader.exe", Optional app As String = "MyApp") As DirectoryPathInfo
        Dim dpi As New DirectoryPathInfo
        ' Extensions are set to empty lists so the entries carry no extra file types beyond the
        ' named file.
        dpi.DirectoryList.Add(New DirectoryPathInfo.DirectoryFiles(appDir, app & ".exe") With {.Extensions = New List(Of String)})
        dpi.Upgrader = New DirectoryPathInfo.DirectoryFiles(upgraderDir, upgraderFile) With {.Extensions = New List(Of String)}
        Dim serr = ""
        ' Serialise reports problems through the string passed by reference; an empty result means
        ' it succeeded, and the assertion fails the test otherwise.
        dpi.Serialise(serr)
        Assert.Equal("", serr)
        Return dpi
    End Function

    ''' <summary>Starts a file server through ServerInServiceApp on 127.0.0.1 with the saved directory settings.</summary>
    Public Function StartServer(port As Integer, Optional logger As MessageLog = Nothing) As ServerInServiceApp
        ' The settings are written before the server object is created, so they are already saved
        ' when Init and ConnectandStart run. The logger may be Nothing.
        Dim settings As New ServerUploadSettings With {.IPAddress = "127.0.0.1", .Port = port}
        settings.Serialise()
        Dim server As New ServerInServiceApp
        server.Init(logger, Nothing)
        server.ConnectandStart()
        Return server
    End Function

    Public Sub SaveClientSettings(port As Integer, Optional runServiceAsClient As Boolean = False)
        Dim settings As New ClientUploadsettings With {.IPAddress = "127.0.0.1", .Port = port, .RunServiceAsClient = runServiceAsClient}
        settings.Serialise()
    End Sub

    Public Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30)
        ' With the default 30 seconds and 50 ms sleeps, the condition is checked roughly 600 times
        ' before the assertion throws and fails the test.
        Dim until = Now.AddSeconds(seconds)
        Do Until condition()
            Assert.True(Now <= until, "timed out")
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>Keeps every message logged.</summary>
    Public Class MessageLog
        Inherits ALogBase
        Public ReadOnly Messages As New List(Of String)
        Public Overrides Sub LogMessage(msg As String, onlyindebug As Boolean)
            ' Messages can arrive from server or client threads, so both adding and searching lock
            ' the same list.
            SyncLock Messages
                Messages.Add(msg)
            End SyncLock
        End Sub
        Public Function Has(text As String) As Boolean
            SyncLock Messages
                ' Matches on substrings, so Has("conn") is true for a logged message such as
                ' "connected".
                Return Messages.Any(Function(m) m.Contains(text))
            End SyncLock
        End Function
    End Class

    ''' <summary>A host program that records what its client reports.</summary>
    Public Class RecordingHost
        Implements FileClient.IGrandParent
        Public Property Name As String = "MyApp"
        Public Property IsUpgrader As Boolean
        ''' <summary>
        ''' Each Shutdown call appends its wasfromBelow flag, keeping the calls in order for tests
        ''' to inspect.
        ''' </summary>
        Public ReadOnly ShutdownCalls As New List(Of Boolean)
        Public FinalShutdowns As Integer
        Public LastTotal As Long
        Public TotalSize As Long

        Public ReadOnly Property IsUpgraderApp As Boolean Implements FileClient.IGrandParent.IsUpgraderApp
            Get
                Return IsUpgrader
            End Get
        End Property
        Public ReadOnly Property ApplicationName As String Implements FileClient.IGrandParent.ApplicationName
            Get
                Return Name
            End Get
        End Property
        Public ReadOnly Property ServiceName As String Implements FileClient.IGrandParent.ServiceName
            Get
                Return ""
            End Get
        End Property
        Public Sub Shutdown(wasfromBelow As Boolean) Implements FileClient.IGrandParent.Shutdown
            ShutdownCalls.Add(wasfromBelow)
        End Sub
        ''' <summary>
        ''' Only the most recent progress is kept; earlier totals are overwritten.
        ''' </summary>
        Public Sub AfterFileDataReceived(filename As String, currenttotal As Long, totalsize As Long) Implements FileClient.IGrandParent.AfterFileDataReceived
            LastTotal = currenttotal
            Me.TotalSize = totalsize
        End Sub
        Public Sub AfterFinalShutdown() Implements FileClient.IGrandParent.AfterFinalShutdown
            FinalShutdowns += 1
        End Sub
    End Class

    ''' <summary>A client parent that reacts to every event by recording it.</summary>
    Public Class RecordingParent
        Inherits ClientParent
        Public ReadOnly Events As New List(Of FileClient.AppEvent)

        Public ReadOnly Property Client As FileClient
            Get
                Return _fileClient
            End Get
        End Property
        ''' <summary>
        ''' Starting sends a single file request carrying the host's application name, rather than
        ''' any other start-up the base class might do.
        ''' </summary>
        Public Overrides Sub ConnectandStart()
            _fileClient.SendfileRequest(False, Parent.ApplicationName)
        End Sub
        ''' <summary>
        ''' Returning True routes every event to ReactToEvent, so nothing is filtered out.
        ''' </summary>
        Public Overrides Function ShouldReact(e As FileClient.AppEvent) As Boolean
            Return True
        End Function
        Public Overrides Sub ReactToEvent(e As FileClient.AppEvent)
            SyncLock Events
                Events.Add(e)
            End SyncLock
        End Sub
        ''' <summary>The events reacted to, by name, space-separated.</summary>
        Public Function Kinds() As String
            SyncLock Events
                ' Events whose kinds are A then B give the string "A B", in the order they were
                ' reacted to.
                Return String.Join(" ", Events.Select(Function(e) e.AEvent.ToString))
            End SyncLock
        End Function
    End Class
End Module
