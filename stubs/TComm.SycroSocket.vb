' Stand-in for the outside TComm library's synchronous socket client: only the members SULogic calls.
Imports System.Net.Sockets
Imports CR.Bytes
Imports CR.Logging
Imports TComSettings.SycroSocket

Namespace TComm.SycroSocket
    ''' <summary>The bytes of the last receive, and whether the client's loop goes on receiving.</summary>
    Public Class SockBuff
        Public ba As ByteAppender
        Public TryReceive As Boolean = True

        Public Function GetBa(Of T As {New, ByteAppender})() As T
            Dim result As New T
            If ba IsNot Nothing Then result.Append(ba)
            Return result
        End Function

        ''' <summary>Nothing when start lies past the bytes held.</summary>
        Public Function GetBaAt(Of T As {New, ByteAppender})(start As Integer, count As Integer) As T
            If ba Is Nothing OrElse start >= ba.Length Then Return Nothing
            Dim result As New T
            Dim bytes = ba.GetBuffendAt(start)
            If bytes.Length > count Then ReDim Preserve bytes(count - 1)
            result.Append(bytes)
            Return result
        End Function
    End Class

    ''' <summary>
    ''' A TCP client whose SendReceive connects to the settings' IPAddress and Port, sends, then receives,
    ''' hands each receive to HandleReceive and sends its reply, while the SockBuff's TryReceive holds.
    ''' </summary>
    Public Class Client
        Inherits LoggingClass
        Protected _settings As ISettings
        Private _soc As Socket
        Private _sb As SockBuff

        Public Property AsyncReceive As Boolean

        Public Sub Init(settings As ISettings, logger As ALogBase)
            _settings = settings
            _logger = logger
        End Sub

        ''' <summary>Returns the last bytes received, or Nothing when the connection failed.</summary>
        Public Function SendReceive(Of T As {New, ByteAppender})(ba As ByteAppender) As T
            _sb = New SockBuff
            Try
                _soc = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                _soc.Connect(_settings.IPAddress, _settings.Port)
            Catch ex As Exception
                LogException("connect to " & _settings.IPAddress & ":" & _settings.Port, ex)
                CloseandShutdown()
                OnConnectfail(ex, _sb)
                Return Nothing
            End Try
            Dim normalclose As Boolean
            Try
                Send(ba)
                Do While Receive(Of ByteAppender)(_settings.Receivebuflen) IsNot Nothing
                    Dim reply = HandleReceive(_sb)
                    If reply IsNot Nothing Then Send(reply)
                    If Not _sb.TryReceive Then
                        normalclose = True
                        Exit Do
                    End If
                Loop
            Catch ex As Exception
                LogException("SendReceive", ex)
            End Try
            CloseandShutdown()
            If normalclose Then AfterSocketNormalClose()
            Return _sb.GetBa(Of T)()
        End Function

        Private Sub Send(ba As ByteAppender)
            _soc.Send(ba.Buff, 0, ba.Length, SocketFlags.None)
        End Sub

        ''' <summary>
        ''' Receives at most count bytes into the SockBuff of the running SendReceive and returns it;
        ''' Nothing when the connection closed or failed.
        ''' </summary>
        Public Function Receive(Of T As {New, ByteAppender})(count As Integer) As SockBuff
            Try
                Dim buffer(Math.Max(count, 1) - 1) As Byte
                Dim n = _soc.Receive(buffer, 0, buffer.Length, SocketFlags.None)
                If n = 0 Then Return Nothing
                ReDim Preserve buffer(n - 1)
                Dim received As New T
                received.Append(buffer)
                _sb.ba = received
                Return _sb
            Catch ex As Exception
                LogException("Receive", ex)
                Return Nothing
            End Try
        End Function

        Public Sub CloseandShutdown()
            Dim soc = _soc
            If soc Is Nothing Then Return
            Try
                If soc.Connected Then soc.Shutdown(SocketShutdown.Both)
            Catch ex As SocketException
            End Try
            soc.Close()
        End Sub

        Public Overridable Function HandleReceive(sb As SockBuff) As ByteAppender
            Return Nothing
        End Function

        Protected Overridable Sub AfterSocketNormalClose()
        End Sub

        Protected Overridable Sub OnConnectfail(ex As Exception, sock As SockBuff)
        End Sub
    End Class
End Namespace
