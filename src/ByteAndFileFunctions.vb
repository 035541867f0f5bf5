' Compares two files byte by byte and computes a simple additive checksum for each. A Filediffs
' object carries the two file names in. Comparetwofiles reads them through its fi and fiother
' properties and writes mismatch text, sizes and checksums back into that same object. GetResults
' is the shortcut that runs this comparison on itself. Each property setter reports its name
' through OnValueChanged, so one comparison raises several change notifications.
Imports System.IO

Public Class ByteAndFileFunctions 

 

       
    ''' <summary>
    ''' Adds every byte and takes the total modulo 100000 after each addition, so the Integer never
    ''' overflows. For example, bytes 200 and 100 give 300, and an empty file gives 0. The reader's
    ''' Using block also closes the file stream.
    ''' </summary>
    Public Shared Function GetCheckBytes(fi As FileInfo) As Integer
        Dim stream1 As New FileStream(fi.FullName, FileMode.Open, FileAccess.Read, FileShare.Read)

        Dim sum As Integer
        Using r1 = New BinaryReader(stream1)
            Do While r1.BaseStream.Position < r1.BaseStream.Length


                sum += r1.ReadByte


                sum = sum Mod 100000
            Loop
        End Using
        Return sum
    End Function
    ''' <summary>
    ''' Compares byte by byte over the shorter file's length and stops after the 21st mismatch. The
    ''' same fd is filled in and returned; ErrorCompare is appended to, not reset.
    ''' </summary>
    Public Shared Function Comparetwofiles(fd As Filediffs) As  Filediffs


        ' Both files must exist, because fi and fiother return Nothing for a missing name. Both
        ' files are opened read-only with shared read access.
        Dim stream1 As New FileStream(fd.fi.FullName, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim bt1 As Byte
        Dim bt2 As Byte
        Dim count As Integer
        Dim errorcount As Integer

        Using r1 = New BinaryReader(stream1)
            Dim stream2 As New FileStream(fd.fiother.FullName, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using r2 = New BinaryReader(stream2)
                ' The shorter file bounds the loop; the sizes below show any difference in length.
                Do While r1.BaseStream.Position <
                        r1.BaseStream.Length AndAlso r2.BaseStream.Position < r2.BaseStream.Length

                    bt1 = r1.ReadByte
                    bt2 = r2.ReadByte
                    If bt1 <> bt2 Then
                        errorcount += 1

                        ' count is the zero-based offset, so a difference at the sixth byte is
                        ' recorded as " error at 5 bt1 65 bt2 66".
                        fd.ErrorCompare &=
                        " error at " & count & " bt1 " & bt1 & " bt2 " & bt2 & vbCrLf
                        If errorcount > 20 Then Exit Do
                    End If
                    count += 1
                Loop
            End Using

        End Using
        ' Lengths come from FileInfo rather than from the read loop, so they are full sizes even
        ' when the comparison stopped early. CInt throws for files above Integer.MaxValue bytes.
        fd.FileSizeone = CInt(fd.fi.Length)
        fd.FileSizeTwo = CInt(fd.fiother.Length)

        ' Each checksum reopens its file and reads all of it, regardless of where the comparison
        ' stopped.
        fd.checkbyts1 = GetCheckBytes(fd.fi)
        fd.checkbyts2 = GetCheckBytes(fd.fiother)
        Return fd


   
    End Function


    Class Filediffs
        Inherits CR.ValidatingObject
        Private _ErrorCompare  As String
        Public Property ErrorCompare() As String
            Get
                Return _ErrorCompare
            End Get
            Set
                _ErrorCompare = Value
                OnValueChanged("ErrorCompare")
            End Set
        End Property 


        Private _FileSizeone  As Integer
        Public Property FileSizeone() As Integer
            Get
                Return _FileSizeone
            End Get
            Set
                _FileSizeone = Value
                OnValueChanged("FileSizeone")
            End Set
        End Property 

        Private _FileName1  As String
        Private _FileName2  As String
        Private _FileSizeTwo As Integer


        Private _checkbyts1 As Long
        Public Property checkbyts1() As Long
            Get
                Return _checkbyts1
            End Get
            Set
                _checkbyts1 = Value
                OnValueChanged("checkbyts1")
            End Set
        End Property
        Private _checkbyts2 As Long
        Public Property checkbyts2() As Long
            Get
                Return _checkbyts2
            End Get
            Set
                _checkbyts2 = Value
                OnValueChanged("checkbyts2")
            End Set
        End Property
        Public Property FileSizeTwo() As Integer
            Get
                Return _FileSizeTwo
            End Get
            Set
                _FileSizeTwo = Value
                OnValueChanged("FileSizeTwo")
            End Set
        End Property
        Public Property FileName1() As String
            Get
                Return _FileName1
            End Get
            Set
                _FileName1 = Value
                OnValueChanged("FileName1")
            End Set
        End Property
        Public Property FileName2() As String
            Get
                Return _FileName2
            End Get
            Set
                _FileName2 = Value
                OnValueChanged("FileName2")
            End Set
        End Property

        Public Sub New()

        End Sub

        Public Sub New(fileName1 As String, fileName2 As String)
            Me.FileName1 = fileName1
            Me.FileName2 = fileName2
        End Sub

        ''' <summary>
        ''' A new FileInfo is built on every read, and the result is Nothing when the name is unset
        ''' or no file exists there, so each access re-checks the disk.
        ''' </summary>
        Public ReadOnly Property fi() As FileInfo
            Get
                If File.Exists(FileName1) Then
                    Return New FileInfo(FileName1)
                End If
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property fiother() As FileInfo
            Get
                If File.Exists(FileName2) Then
                    Return New FileInfo(FileName2)
                End If
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' The returned object is this same instance, so discarding it loses nothing.
        ''' </summary>
        Public Sub GetResults()
            Comparetwofiles(Me)
        End Sub
    End Class

End Class
