' Stand-in for the outside TComm library's asynchronous socket client: only the members SULogic calls.
Imports System.Net.Sockets
Imports CR.Bytes
Imports CR.Logging
Imports TComSettings.Sock

Namespace TComm.ANewHope
    Public Enum ResultType
        TimeOut = 1
    End Enum

    ''' <summary>A buffer with the socket it is sent on or received from.</summary>
    Public Class BawithSoc
        Inherits ByteAppender
        Public Soc As Socket
        Public Result As ResultType
        Public ReadWritelen As Integer
        ''' <summary>When set, SendBuff reads the reply after sending.</summary>
        Public awaitreply As Boolean

        Public Sub New()
        End Sub
        ''' <summary>A zeroed buffer of length bytes to receive into.</summary>
        Public Sub New(length As Integer)
            MyBase.New(New Byte(length - 1) {})
        End Sub

        ''' <summary>Ends a receive begun on Buff, cuts the buffer to the bytes read and returns their count.</summary>
        Public Function EndReceive(ar As IAsyncResult) As Integer
            ReadWritelen = Soc.EndReceive(ar)
            Cut(ReadWritelen)
            Return ReadWritelen
        End Function
    End Class
End Namespace

Namespace TComm.ANewHope.Client
    ''' <summary>A TCP client for the settings' IPAddress and RemotePort.</summary>
    Public Class SocClient
        Inherits LoggingClass
        Protected _settings As IClientSettings
        Private _soc As Socket

        Public Property CommenceReadOnStartup As Boolean
        Protected Property LogReadandWrite As Boolean = True

        Public Sub New(settings As IClientSettings)
            _settings = settings
        End Sub

        ''' <summary>False when no connection is made within TimeoutMS.</summary>
        Public Function Connect() As Boolean
            Close()
            _soc = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Try
                Dim ar = _soc.BeginConnect(_settings.IPAddress, _settings.RemotePort, Nothing, Nothing)
                If ar.AsyncWaitHandle.WaitOne(_settings.TimeoutMS) Then
                    _soc.EndConnect(ar)
                    Return True
                End If
                LogAlways(_settings.Name & " connect timed out")
            Catch ex As Exception
                LogException(_settings.Name & " connect", ex)
            End Try
            Close()
            Return False
        End Function

        Public Sub Close()
            If _soc Is Nothing Then Return
            _soc.Close()
            _soc = Nothing
        End Sub

        Public Overridable Function OnReceiveBytes(ba As BawithSoc) As BawithSoc
            Return Nothing
        End Function

        ''' <summary>One receive, handed to OnReceiveBytes.</summary>
        Public Overridable Function TryReceiveData(soc As Socket) As BawithSoc
            Dim ba As New BawithSoc(GetReceiveBufflen) With {.Soc = soc}
            ba.EndReceive(soc.BeginReceive(ba.Buff, 0, ba.Length, SocketFlags.None, Nothing, Nothing))
            Return OnReceiveBytes(ba)
        End Function

        Public Overridable Function SendBuff(ba As BawithSoc) As BawithSoc
            If Not SetSocketFromtp(ba) Then Return Nothing
            ba.ReadWritelen = ba.Soc.Send(ba.Buff, 0, ba.Length, SocketFlags.None)
            If ba.awaitreply Then Return TryReceiveData(ba.Soc)
            Return ba
        End Function

        Protected Function GetReceiveBufflen() As Integer
            Return _settings.ReceiveBuffLen
        End Function

        ''' <summary>Gives ba the connected socket; False when there is none.</summary>
        Protected Function SetSocketFromtp(ba As BawithSoc) As Boolean
            ba.Soc = _soc
            Return _soc IsNot Nothing AndAlso _soc.Connected
        End Function

        Protected Sub LogMe(msg As String)
            LogInDebug(_settings.Name & " " & msg)
        End Sub

        Protected Sub Handlefail(ba As BawithSoc, where As String)
            LogAlways(_settings.Name & " " & where & " failed " & ba.Result.ToString & " after " & ba.ReadWritelen & " bytes")
        End Sub

        Protected Sub Logex(where As String, ex As Exception, ba As BawithSoc)
            LogException(_settings.Name & " " & where & " " & ba.GetMixedByteString, ex)
        End Sub
    End Class
End Namespace
