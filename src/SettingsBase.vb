' Base class for both upload settings classes, carrying the socket ISettings values they share: a
' port defaulting to 2349, an address, a name and a receive buffer length defaulting to 2000.
Imports CR.Serialisation
Imports TComSettings
Imports TComSettings.SycroSocket

Public Class Settingsbase
    Implements TComSettings.SycroSocket.ISettings
    Public Sub New()

    End Sub
    Public Property Port As Integer = 2349 Implements ISettings.Port
    Public Property IPAddress As String Implements ISettings.IPAddress
    ''' <summary>
    ''' Both derived classes copy this into their ReceiveBuffLen.
    ''' </summary>
    Public Property Receivebuflen As Integer = 2000 Implements ISettings.Receivebuflen
    Public Property Name As String Implements ISettings.Name


    Private Function GetUpgraderFileName(ByVal di As DirectoryPathInfo, filename As String) As String

    End Function

End Class
