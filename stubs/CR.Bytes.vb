' Stand-in for the outside CR library's byte buffer: only the members SULogic calls.
Imports System.Text

Namespace CR.Bytes
    ''' <summary>
    ''' A growable byte buffer. Strings are UTF-8; GetIntAt reads two bytes, low byte first.
    ''' </summary>
    Public Class ByteAppender
        Protected _buff As Byte() = New Byte() {}
        Private _len As Integer

        Public Sub New()
        End Sub
        Public Sub New(str As String)
            Append(str)
        End Sub
        Public Sub New(buff As Byte())
            Append(buff)
        End Sub

        ''' <summary>The bytes held, exactly Length long.</summary>
        Public ReadOnly Property Buff As Byte()
            Get
                If _buff.Length <> _len Then ReDim Preserve _buff(_len - 1)
                Return _buff
            End Get
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return _len
            End Get
        End Property

        Public Sub Append(b As Byte)
            Append(New Byte() {b})
        End Sub
        Public Sub Append(str As String)
            Append(Encoding.UTF8.GetBytes(If(str, "")))
        End Sub
        Public Sub Append(ba As ByteAppender)
            Append(ba.Buff)
        End Sub
        Public Sub Append(bytes As Byte())
            If bytes Is Nothing OrElse bytes.Length = 0 Then Return
            If _len + bytes.Length > _buff.Length Then ReDim Preserve _buff(Math.Max(_len + bytes.Length, _buff.Length * 2) - 1)
            Array.Copy(bytes, 0, _buff, _len, bytes.Length)
            _len += bytes.Length
        End Sub

        Public Function GetStringAt(start As Integer, count As Integer) As String
            Return Encoding.UTF8.GetString(_buff, start, count)
        End Function

        ''' <summary>The text up to the first zero byte within count.</summary>
        Public Function GetCPlusPlusStringAt(start As Integer, count As Integer) As String
            Dim zero = Array.IndexOf(_buff, CByte(0), start, count)
            Return GetStringAt(start, If(zero < 0, count, zero - start))
        End Function

        Public Function GetBuffendAt(start As Integer) As Byte()
            Dim result(_len - start - 1) As Byte
            Array.Copy(_buff, start, result, 0, result.Length)
            Return result
        End Function

        Public Function GetIntAt(pos As Integer) As Integer
            Return _buff(pos) Or (CInt(_buff(pos + 1)) << 8)
        End Function

        ''' <summary>Keeps the first length bytes.</summary>
        Public Sub Cut(length As Integer)
            _len = Math.Min(_len, length)
        End Sub

        ''' <summary>Takes the first count bytes out of this buffer and returns them.</summary>
        Public Function RemoveStart1(Of T As {New, ByteAppender})(count As Integer) As T
            Dim taken As New T
            Dim rest = GetBuffendAt(count)
            Cut(count)
            taken.Append(Buff)
            _len = 0
            Append(rest)
            Return taken
        End Function

        Public Overrides Function ToString() As String
            Return GetMixedByteString()
        End Function

        ''' <summary>Printable bytes as text, the others as [n].</summary>
        Public Function GetMixedByteString() As String
            Dim sb As New StringBuilder
            For i = 0 To _len - 1
                If _buff(i) >= 32 AndAlso _buff(i) < 127 Then sb.Append(ChrW(_buff(i))) Else sb.Append("[" & _buff(i) & "]")
            Next
            Return sb.ToString
        End Function
    End Class
End Namespace
