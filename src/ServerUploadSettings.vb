' Holds the server-side upgrader settings, persisted to UpgraderServerSettings.xml in the upgrader
' settings directory. Unlike the client class, each Serialise or Deserialise call builds its own
' XMLSerialise bound to the file path. If nothing can be read, an instance with constructor
' defaults is returned: run as server, registration port 9789. GetRegistrationServerSettings
' copies the port together with the inherited IPAddress and Receivebuflen into a nested
' RegServerSettings object, which implements the socket server settings interface.
Imports System.IO
Imports CR.Serialisation
Public Class ServerUploadSettings
    Inherits Settingsbase

    Public Sub New()
        RunServiceAsServer = True
        RegistrationServerPort = 9789
    End Sub

    Public Sub Serialise()
        Dim mpath = Path.Combine(DirectoryPathInfo.UpgraderSettingsPath, "UpgraderServerSettings.xml")
        Dim mser As New XMLSerialise(mpath)
        mser.Serialise(Me)
    End Sub
    Public Shared Function Deserialise() As ServerUploadSettings
        Dim mpath = Path.Combine(DirectoryPathInfo.UpgraderSettingsPath, "UpgraderServerSettings.xml")
        Dim mser As New XMLSerialise(mpath)
        Dim mstruct = mser.Deserialise(Of ServerUploadSettings)
        ' Returning a defaulted instance when deserialising yields Nothing means callers never
        ' receive Nothing from this method.
        If (mstruct Is Nothing) Then
            Return New ServerUploadSettings
        Else
            Return mstruct
        End If
    End Function
    Public Shared Function SettingsExist() As Boolean
        If IO.File.Exists(Path.Combine(DirectoryPathInfo.UpgraderSettingsPath, "UpgraderServerSettings.xml", "")) Then
            Return True
        End If
        Return False
    End Function
    Public Class RegServerSettings
        Implements TComSettings.Sock.IServerSettings
        Public Property ListeningPort As Integer Implements TComSettings.Sock.IServerSettings.ListeningPort
        Public Property IPAddress As String Implements TComSettings.Sock.IServerSettings.IPAddress
        Public Property TimeoutMS As Integer Implements TComSettings.Sock.IServerSettings.TimeoutMS
        Public Property Name As String Implements TComSettings.Sock.IServerSettings.Name
        Public Property ReceiveBuffLen As Integer Implements TComSettings.Sock.IServerSettings.ReceiveBuffLen
    End Class

    Public Property RunServiceAsServer As Boolean
    Public Property RegistrationServerPort As Integer

    Public Function GetRegistrationServerSettings() As RegServerSettings
        ' Name and the 10000 ms timeout are fixed; the port, address and buffer length come from
        ' the stored settings.
        Dim mrs As New RegServerSettings With
            {
                .ListeningPort = Me.RegistrationServerPort,
                .IPAddress = IPAddress,
                .Name = "Registration Server",
                .TimeoutMS = 10000,
                .ReceiveBuffLen = Me.Receivebuflen
            }
        Return mrs


    End Function
End Class
