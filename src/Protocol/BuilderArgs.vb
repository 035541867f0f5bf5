' Carries the application name, plus an optional version and file name, into the request builders.
Namespace Protocol
Public Class BuilderArgs
    Public version As String
    Public Application As String
    Public filename As String
    Public Sub New(Application As String)
        Me.Application = Application
    End Sub
End Class
End Namespace
