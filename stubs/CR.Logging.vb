' Stand-in for the outside CR library's logging: only the members SULogic calls.
Imports System.IO

Namespace CR.Logging
    ''' <summary>Receives each message as it is logged, e.g. for a form's log window.</summary>
    Public Interface IFormLogger
        Sub DelegateSub(msg As String)
    End Interface

    Public MustInherit Class ALogBase
        Protected _del As IFormLogger

        Public MustOverride Sub LogMessage(msg As String, onlyindebug As Boolean)

        Public Overridable ReadOnly Property ShouldLogDebug As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub InitFormLogger(frm As IFormLogger)
            _del = frm
        End Sub
        Public Sub LogAlways(msg As String)
            LogMessage(msg, False)
        End Sub
        Public Sub Logindebug(msg As String)
            LogMessage(msg, True)
        End Sub
        Public Sub LogException(msg As String, ex As Exception)
            LogMessage(msg & " " & ex.ToString, False)
        End Sub
    End Class

    ''' <summary>Appends each message to a file under Directorypath that changes with the date.</summary>
    Public MustInherit Class FileLogger
        Inherits ALogBase
        Private Shared ReadOnly _lock As New Object

        Public MustOverride ReadOnly Property Directorypath As String
        Public MustOverride ReadOnly Property GetfileNameNoex As String

        Public Overrides Sub LogMessage(msg As String, onlyindebug As Boolean)
            If _del IsNot Nothing Then _del.DelegateSub(msg)
            If Not onlyindebug OrElse ShouldLogDebug Then LogtoFile(GetChangingFileName(Now, ".log"), msg)
        End Sub

        ''' <summary>Example: name "Upgradelog" on 16 Dec 2026 gives Directorypath\Upgradelog_20261216.log.</summary>
        Protected Function GetChangingFileName(dt As Date, ext As String) As String
            If ext = "" Then ext = ".log"
            Return Path.Combine(Directorypath, GetfileNameNoex & "_" & dt.ToString("yyyyMMdd") & ext)
        End Function

        Protected Sub LogtoFile(filepath As String, msg As String)
            SyncLock _lock
                File.AppendAllText(filepath, Now.ToString("HH:mm:ss.fff") & " " & msg & Environment.NewLine)
            End SyncLock
        End Sub
    End Class

    ''' <summary>Base for classes that log through a logger they are given; nothing is logged without one.</summary>
    Public Class LoggingClass
        Protected _logger As ALogBase

        Public Overridable Property Logger As ALogBase
            Get
                Return _logger
            End Get
            Set(value As ALogBase)
                _logger = value
            End Set
        End Property

        Public Sub LogInDebug(msg As String)
            If _logger IsNot Nothing Then _logger.Logindebug(msg)
        End Sub
        Public Sub LogAlways(msg As String)
            If _logger IsNot Nothing Then _logger.LogAlways(msg)
        End Sub
        Public Sub LogException(msg As String, ex As Exception)
            If _logger IsNot Nothing Then _logger.LogException(msg, ex)
        End Sub
    End Class
End Namespace
