' Stand-in for the registration server, a licence server that is not rebuilt here. It listens on
' 127.0.0.1 at the registration port (the first argument, 9789 by default, as
' ClientUploadsettings.RegistrationPort) and refuses every request: the reply carries
' Registration_No_Sitename_Record, an empty group name and no registration data.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports SULogic.RegService
Imports UpgraderApp.Registration

Public Class RefusingRegistrationServer
    Public Const DEFAULTPORT As Integer = 9789
    Private Const ETX As Byte = 3
    Private ReadOnly _listener As TcpListener

    Public Sub New(port As Integer)
        _listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    Public Shared Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), DEFAULTPORT)
        Dim server As New RefusingRegistrationServer(port)
        server.Start()
        Console.WriteLine("registration server stand-in on 127.0.0.1:" & port & ", refusing every request; Ctrl+C stops it")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim accept As New Thread(AddressOf AcceptRequests) With {.IsBackground = True}
        accept.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Stop()
    End Sub

    ''' <summary>
    ''' The reply as ServerReply.ReplyData reads it: type, length (two bytes from 1), error byte at 3,
    ''' group name length (two bytes from 6) and the name from 10.
    ''' </summary>
    Public Shared Function Refusal() As Byte()
        Dim reply(ServerReply.NON_VARIABLE_LEN - 1) As Byte
        reply(0) = ServerReply.ReplyTypes.RegistrationStatus
        reply(1) = CByte(reply.Length)
        reply(3) = RegErrors.Registration_No_Sitename_Record
        Return reply
    End Function

    Private Shared Sub Refuse(stream As NetworkStream)
        Dim buffer(1999) As Byte
        Dim n As Integer
        Do
            Dim read = stream.Read(buffer, n, buffer.Length - n)
            If read = 0 Then Exit Do
            n += read
        Loop Until buffer(n - 1) = ETX OrElse n = buffer.Length
        If n = 0 Then Return
        Console.WriteLine("refused request type " & CType(buffer(0), RequestTypes).ToString)
        Dim reply = Refusal()
        stream.Write(reply, 0, reply.Length)
    End Sub

    Private Sub AcceptRequests()
        Try
            Do
                Dim client = _listener.AcceptTcpClient()
                Try
                    Refuse(client.GetStream())
                Catch ex As IO.IOException
                    ' The client closed without reading the refusal.
                End Try
                client.Close()
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            ' Stopped.
        End Try
    End Sub
End Class
