Imports CR.Bytes
Imports UpgraderApp.Registration

Namespace RegService
    ''' <summary>The host of a registration check: the site and group it checks, and where each status goes.</summary>
    Public Interface IRegGrandparent
        Function GetSiteName() As String
        ReadOnly Property ApplicationGroup As String
        Sub SetRegistrationStatus(stat As RegStatus, ba As ByteAppender)
    End Interface
End Namespace
