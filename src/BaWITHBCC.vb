Imports CR.Bytes
Imports FileClient

''' <summary>
''' This add a check byte
''' </summary>
Public Class BaWITHBCC


    Inherits ByteAppender
    ''' <summary>
    ''' Same mod 100000 byte sum as GetCheckBytes, taken over _buff.
    ''' </summary>
    Public Function GetByteCheck() As Integer
        Dim [tO] As Integer

        For Each bt As Byte In _buff
            [tO] += bt
            [tO] = [tO] Mod 100000
        Next
        Return [tO]

    End Function


End Class
