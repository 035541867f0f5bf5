' Stand-in for the outside CodeEx library: only the members SULogic calls.
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text

Namespace CodeEx.Splitters
    ''' <summary>Holds the end byte and count that split a byte stream into messages.</summary>
    Public Class EndCharSplitter
        Private ReadOnly _endByte As Byte
        Private ReadOnly _count As Integer

        Public Sub New(endByte As Byte, count As Integer)
            _endByte = endByte
            _count = count
        End Sub
    End Class
End Namespace

Namespace CodeEx.STypes
    Public Class Discover
        Public Shared Function GetWrapper(Of T)() As TypeWrapper(Of T)
            Return New TypeWrapper(Of T)
        End Function
    End Class

    ''' <summary>Sets a T's properties by name through reflection.</summary>
    Public Class TypeWrapper(Of T)
        ''' <summary>An unknown or read-only property is left alone; the value is converted to the property's type.</summary>
        Public Sub SetValue(propertyName As String, obj As T, value As Object)
            Dim prop = GetType(T).GetProperty(propertyName, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
            If prop Is Nothing OrElse Not prop.CanWrite Then Return
            prop.SetValue(obj, Convert.ChangeType(value, prop.PropertyType))
        End Sub
    End Class
End Namespace

Namespace CodeEx.Encryption
    ''' <summary>AES with a key derived from the given text; the random IV leads the bytes.</summary>
    Public Class FancyCrypt
        Private Shared ReadOnly Salt As Byte() = Encoding.UTF8.GetBytes("CodeEx.FancyCrypt")

        Private Shared Function CreateAes(key As String) As Aes
            Dim aes = System.Security.Cryptography.Aes.Create()
            aes.Key = New Rfc2898DeriveBytes(If(key, ""), Salt, 1000).GetBytes(32)
            Return aes
        End Function

        Public Shared Function EncryptStringToBytes(text As String, key As String) As Byte()
            Using aes = CreateAes(key), ms As New MemoryStream
                ms.Write(aes.IV, 0, aes.IV.Length)
                Using cs As New CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write)
                    Dim plain = Encoding.UTF8.GetBytes(text)
                    cs.Write(plain, 0, plain.Length)
                End Using
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>Throws CryptographicException when the bytes were not encrypted with this key.</summary>
        Public Shared Function DecryptAsString(bytes As Byte(), key As String) As String
            Using aes = CreateAes(key)
                Dim iv(15) As Byte
                Array.Copy(bytes, iv, 16)
                aes.IV = iv
                Dim plain = aes.CreateDecryptor().TransformFinalBlock(bytes, 16, bytes.Length - 16)
                Return Encoding.UTF8.GetString(plain)
            End Using
        End Function
    End Class
End Namespace
