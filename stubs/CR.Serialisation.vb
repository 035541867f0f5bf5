' Stand-in for the outside CR library's XML serialiser: only the members SULogic calls.
Imports System.IO
Imports System.Xml.Serialization

Namespace CR.Serialisation
    Public Class XMLSerialise
        Public Property Path As String
        ''' <summary>The error of the last Serialise, or "".</summary>
        Public serr As String = ""

        Public Sub New()
        End Sub
        Public Sub New(path As String)
            Me.Path = path
        End Sub

        Public Sub Serialise(obj As Object)
            serr = ""
            Try
                Using writer As New StreamWriter(Path)
                    Dim ser As New XmlSerializer(obj.GetType)
                    ser.Serialize(writer, obj)
                End Using
            Catch ex As Exception
                serr = ex.Message
            End Try
        End Sub

        ''' <summary>Nothing when the file is missing or cannot be read as a T.</summary>
        Public Function Deserialise(Of T)() As T
            If Not File.Exists(Path) Then Return Nothing
            Try
                Using reader As New StreamReader(Path)
                    Return CType(New XmlSerializer(GetType(T)).Deserialize(reader), T)
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
