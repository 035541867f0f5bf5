' Numbers registration requests; ServerReply.ReplyTypes reuses the RegistrationStatus value.
Namespace RegService
    Public Enum RequestTypes
        RegistrationStatus = 4
        ServiceException = 5
    End Enum
End Namespace
