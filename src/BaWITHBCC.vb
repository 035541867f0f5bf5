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
        Dim sum As Integer

        For Each bt As Byte In _buff
            sum += bt
            sum = sum Mod 100000
        Next
        Return sum

    End Function


End Class
