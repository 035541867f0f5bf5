Imports UpgraderApp.Registration

Namespace RegService
    ''' <summary>
    ''' Reports a failed check to the registration server. Layout, as DecodedServiceException reads it:
    ''' request type, status byte, error byte, then site|group|date and the ETX byte 3.
    ''' </summary>
    Public Class ClientServiceException
        Inherits ClientStatusRequest

        Protected Overrides Function GetRequestType() As RequestTypes
            Return RequestTypes.ServiceException
        End Function

        Public Sub New(siteName As String, ApplicationGroup As String, dtreg As Date, stat As RegStatus, Regserr As RegErrors)
            MyBase.New(siteName, ApplicationGroup, dtreg)
            Dim text = GetBuffendAt(1)
            Cut(1)
            Append(CByte(stat))
            Append(CByte(Regserr))
            Append(text)
        End Sub
    End Class
End Namespace
