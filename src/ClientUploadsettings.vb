' Holds the client-side upgrader settings, stored as XML in the upgrader settings directory. The
' constructor's defaults are used whenever no stored file can be read. Deserialise, Serialise and
' SettingsExist all resolve the same file name under DirectoryPathInfo.UpgraderSettingsPath.
' Deserialise and Serialise share one static serializer. GetRegClientSettings maps these values,
' plus the inherited IPAddress and Receivebuflen, onto a nested RegclientSettings object that
' implements the socket client settings interface.
Imports System.IO
Imports CR.Serialisation
Public Class ClientUploadsettings
    Inherits Settingsbase
    Public Sub New()
        ' 3600 seconds is one hour between uploads.
        Me.SecondsBetweenUploads = 3600
        ' 8 * 60 evaluates to 480.
        Me.UploadMinites = 8 * 60
        ' 9789 matches the default RegistrationServerPort in ServerUploadSettings, so a client and
        ' a server that both use defaults target the same port.
        Me.RegistrationPort = 9789
    End Sub
    Public Property SecondsBetweenUploads As Long
    Public Property UploadMinites As Integer
    Public Property RegistrationPort As Integer
    ''' <summary>
    ''' One serializer instance is shared by the class, so its Path is reassigned before each
    ''' deserialise or serialise call.
    ''' </summary>
    Private Shared _ser As New CR.Serialisation.XMLSerialise
    Public Shared Function Deserialise() As ClientUploadsettings
        _ser.Path = Path.Combine(DirectoryPathInfo.UpgraderSettingsPath, "UpgraderClientSettings.xml")
        Dim mstruct = _ser.Deserialise(Of ClientUploadsettings)
        ' When the deserialiser yields Nothing, a fresh instance with constructor defaults is
        ' returned, so callers never get Nothing back from this method.
        If (mstruct Is Nothing) Then
            Return New ClientUploadsettings
        Else
            Return mstruct
        End If
    End Function

    Public Sub Serialise()
        Dim mpath = Path.Combine(DirectoryPathInfo.UpgraderSettingsPath, "UpgraderClientSettings.xml", "")
        _ser.Path = mpath
        _ser.Serialise(Me)
    End Sub

    Public Shared Function SettingsExist() As Boolean
        If IO.File.Exists(Path.Combine(DirectoryPathInfo.UpgraderSettingsPath, "UpgraderClientSettings.xml", "")) Then
            Return True
        End If
        Return False
    End Function


    Public Class RegclientSettings
        Implements TComSettings.Sock.IClientSettings
        ''' <summary>
        ''' This default is replaced by UploadMinites whenever the object is built through
        ''' GetRegClientSettings.
        ''' </summary>
        Public Property UploadMinutes As Integer = 8 * 60

        Public Property RemotePort As Integer Implements TComSettings.Sock.IClientSettings.RemotePort

        Public Property LocalPort As Integer Implements TComSettings.Sock.IClientSettings.LocalPort
        Public Property RetryConnectwaitSecs As Integer Implements TComSettings.Sock.IClientSettings.RetryConnectwaitSecs
        Public Property IPAddress As String Implements TComSettings.Sock.IClientSettings.IPAddress
        Public Property TimeoutMS As Integer Implements TComSettings.Sock.IClientSettings.TimeoutMS
        Public Property Name As String Implements TComSettings.Sock.IClientSettings.Name
        Public Property ReceiveBuffLen As Integer Implements TComSettings.Sock.IClientSettings.ReceiveBuffLen
    End Class

    Public Property RunServiceAsClient As Boolean

    Public Function GetRegClientSettings() As RegclientSettings
        ' LocalPort 0, a 30-second retry wait and a 10000 ms (10 s) timeout are fixed here; only
        ' address, port, buffer length and upload minutes come from the stored settings.
        Dim mrc As New RegclientSettings() With
                {
                    .IPAddress = Me.IPAddress,
                    .RemotePort = Me.RegistrationPort,
                    .ReceiveBuffLen = Me.Receivebuflen,
                    .LocalPort = 0,
                    .Name = "Regstration Client",
                    .RetryConnectwaitSecs = 30,
                    .TimeoutMS = 10000,
                    .UploadMinutes = Me.UploadMinites
                }


        Return mrc

    End Function
End Class
