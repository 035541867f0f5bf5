''' <summary>
''' Adds string extensions that print a line, return the text between two characters, or return the
''' last piece after a split.
''' </summary>
Module StringExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Sub Print(ByVal aString As String)
        Console.WriteLine(aString)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function FindBetween(ByVal aString As String, ByVal chrfrom As Char, ByVal chrto As Char) As String
        Dim mnIndex As Integer
        mnIndex = aString.IndexOf(chrfrom)
        If (mnIndex > -1) Then
            mnIndex = mnIndex + 1 'bump over the from character'

            ' Keeps only the text after the first chrfrom, so chrto is searched past it; "a(bc)d"
            ' with '(' and ')' gives "bc".
            aString = aString.Substring(mnIndex, aString.Length - mnIndex)
            mnIndex = aString.IndexOf(chrto)
            If (mnIndex > -1) Then
                Return aString.Substring(0, mnIndex)
            End If

        End If
        ' Returned when either character is missing.
        Return ""
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetLastSplit(ByVal aString As String, Optional ByVal chr As Char = "."c) As String
        Dim mparts = aString.Split(chr)
        ' Split yields at least one element, so with no separator the whole string returns.
        Return mparts(mparts.Length - 1)

    End Function

End Module
