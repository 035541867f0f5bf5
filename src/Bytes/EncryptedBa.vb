Imports System.Security.Cryptography
Imports CR.Bytes

Namespace Bytes
    ''' <summary>
    ''' File bytes as they cross the socket: AES over each 256-byte block on its own, so a block keeps
    ''' its length and can be decrypted as soon as its 256 bytes have arrived.
    ''' </summary>
    Public Class EncryptedBa
        Inherits ByteAppender
        Public Const BLOCKSIZE As Integer = 256
        Private Shared ReadOnly Key As Byte() = {&H53, &H55, &H4C, &H6F, &H67, &H69, &H63, &H20, &H66, &H69, &H6C, &H65, &H20, &H62, &H6C, &H6B}
        Private Shared ReadOnly IV As Byte() = {&H62, &H6C, &H6F, &H63, &H6B, &H73, &H20, &H6F, &H66, &H20, &H32, &H35, &H36, &H20, &H62, &H79}

        Public Sub New()
        End Sub
        Public Sub New(buff() As Byte)
            MyBase.New(buff)
        End Sub

        ''' <summary>Pads the bytes with zeros to whole blocks, then encrypts each block.</summary>
        Public Sub Encrypt()
            Dim padding = (BLOCKSIZE - Length Mod BLOCKSIZE) Mod BLOCKSIZE
            Append(New Byte(padding - 1) {})
            Transform(True)
        End Sub

        ''' <summary>Decrypts each whole block; the bytes are whole blocks, as Encrypt left them.</summary>
        Public Sub Decrypt()
            Transform(False)
        End Sub

        Private Sub Transform(encrypt As Boolean)
            Using aes = System.Security.Cryptography.Aes.Create()
                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.None
                Dim bytes = Buff
                For start = 0 To bytes.Length - BLOCKSIZE Step BLOCKSIZE
                    Using transformer = If(encrypt, aes.CreateEncryptor(Key, IV), aes.CreateDecryptor(Key, IV))
                        Array.Copy(transformer.TransformFinalBlock(bytes, start, BLOCKSIZE), 0, bytes, start, BLOCKSIZE)
                    End Using
                Next
            End Using
        End Sub
    End Class
End Namespace
