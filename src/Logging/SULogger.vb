' Two file loggers built on CR.Logging.FileLogger, each reached through a lazily created shared
' Inst. They supply their log folder, base file name and debug setting as overrides.
' Registration-client logs go to a Logfiles\Registration folder beneath
' DirectoryPathInfo.UpgraderSettingsPath, and upgrade logs go to Logfiles directly beneath it.
' Only RegClientLogger overrides LogMessage, adding forwarding to _del and a guarded file write.
Namespace Logging
Public Class RegClientLogger
    Inherits CR.Logging.FileLogger
    Private Shared _inst As RegClientLogger
    ''' <summary>
    ''' Starts empty so the first read of Directorypath builds and creates the folder; later reads
    ''' return this cached path.
    ''' </summary>
    Private _logFilePath As String = ""
    Public Sub New()
    End Sub
    Public Overloads Shared ReadOnly Property Inst As RegClientLogger
        Get
            If _inst Is Nothing Then
                _inst = New RegClientLogger
            End If
            Return _inst
        End Get
    End Property
    ''' <summary>
    ''' Every message goes to _del when one is set, whatever onlyindebug says. The file write is
    ''' skipped only for debug-only messages when ShouldLogDebug is false, and this class always
    ''' returns True there.
    ''' </summary>
    Public Overrides Sub LogMessage(msg As String, onlyindebug As Boolean)
        If Not _del Is Nothing Then
            _del.DelegateSub(msg)
        End If
        If Not onlyindebug OrElse ShouldLogDebug Then
            Dim filepath As String = ""
            Try
                ' The target path comes from GetChangingFileName with the current time. Its folder
                ' is created first so that a missing directory does not make LogtoFile fail.
                filepath = GetChangingFileName(Now(), "")
                Dim fi As New IO.FileInfo(filepath)
                IO.Directory.CreateDirectory(fi.DirectoryName)
                LogtoFile(filepath, msg)
            Catch ex As Exception
                ' A failed write is recorded in the application log instead of throwing, so
                ' logging never breaks the caller.
                My.Application.Log.WriteEntry("log fail filepath" & filepath & " " & ex.Message)
            End Try
        End If
    End Sub
    Public Overrides ReadOnly Property Directorypath As String
        Get
            Dim logDirectory As String = DirectoryPathInfo.UpgraderSettingsPath
            If _logFilePath = "" Then
                _logFilePath = IO.Path.Combine(logDirectory, "Logfiles")
                _logFilePath = IO.Path.Combine(_logFilePath, "Registration")
                IO.Directory.CreateDirectory(_logFilePath)
            End If
            Return _logFilePath
        End Get
    End Property

    Public Overrides ReadOnly Property GetfileNameNoex As String
        Get
            Return "RegistrationClientlog"
        End Get
    End Property

    Public Overrides ReadOnly Property ShouldLogDebug As Boolean
        Get
            Return True
        End Get
    End Property
End Class
Public Class UpgradeLogger
    Inherits CR.Logging.FileLogger
    Private Shared _inst As UpgradeLogger

    Public Overloads Shared ReadOnly Property Inst As UpgradeLogger
        Get
            If _inst Is Nothing Then
                _inst = New UpgradeLogger
            End If
            Return _inst
        End Get
    End Property
    ''' <summary>
    ''' Has no initializer, so it starts as Nothing; VB's = "" comparison treats Nothing as an empty
    ''' string, so the first read of Directorypath still builds the path.
    ''' </summary>
    Private _logFilePath As String
    Public Overrides ReadOnly Property Directorypath As String
        Get
            Dim logDirectory As String = DirectoryPathInfo.UpgraderSettingsPath
            If _logFilePath = "" Then
                _logFilePath = IO.Path.Combine(logDirectory, "Logfiles")
                IO.Directory.CreateDirectory(_logFilePath)
            End If
            Return _logFilePath
        End Get
    End Property

    Public Overrides ReadOnly Property GetfileNameNoex As String
        Get
            Return "Upgradelog"
        End Get
    End Property

    Public Overrides ReadOnly Property ShouldLogDebug As Boolean
        Get
            Return True
        End Get
    End Property
End Class
End Namespace
