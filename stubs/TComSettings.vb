' Stand-in for the outside TComSettings library: the settings interfaces SULogic implements.
Namespace TComSettings.SycroSocket
    Public Interface ISettings
        Property Port As Integer
        Property IPAddress As String
        Property Receivebuflen As Integer
        Property Name As String
    End Interface
End Namespace

Namespace TComSettings.Sock
    Public Interface IClientSettings
        Property RemotePort As Integer
        Property LocalPort As Integer
        Property RetryConnectwaitSecs As Integer
        Property IPAddress As String
        Property TimeoutMS As Integer
        Property Name As String
        Property ReceiveBuffLen As Integer
    End Interface

    Public Interface IServerSettings
        Property ListeningPort As Integer
        Property IPAddress As String
        Property TimeoutMS As Integer
        Property Name As String
        Property ReceiveBuffLen As Integer
    End Interface
End Namespace
