' Builds and parses the comma-separated messages of a file transfer exchange. Each Build function
' writes one byte holding an MSGTypes value, followed by text fields ending in nine separating
' commas. BuildFileSend also adds a byte sum of the file, which the receiver checks with
' ByteCheckOk. protocoldata reverses the process: it finds the comma that ends the ByteCheck
' field, splits the text before it into string properties, and returns any bytes after it through
' ExtraData. The nested Upgrader class repeats the builders with the upgrader message types that
' IsUpgraderFiles recognises.
Namespace Protocol
Public Class ProtocolBuilder
    Public Const DATASIZE As Integer = 500
    Const ETX As Byte = 3
    ''' <summary>
    ''' Returns a new ByteAppender built from an empty string, with no type byte and no separators.
    ''' </summary>
    Public Shared Function GetEndofFile() As CR.Bytes.ByteAppender
        Dim b As New CR.Bytes.ByteAppender("")
        Return b
    End Function
    ''' <summary>
    ''' Adds every byte of the file and takes the running total modulo 100000 after each addition,
    ''' so the result stays between 0 and 99999. For example, a total of 99900 plus a byte of 200
    ''' gives 100100, which is stored as 100. An empty file gives 0.
    ''' </summary>
    Public Shared Function GetCheckBytes(fi As IO.FileInfo) As Integer
        ' The stream is closed when the BinaryReader's Using block ends, because disposing the
        ' reader disposes the stream it wraps.
        Dim fileStream As New IO.FileStream(fi.FullName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Dim byteCheck As Integer = 0
        Dim flen As Long = fileStream.Length
        Dim i As Long = 0
        Using reader As New IO.BinaryReader(fileStream)
            While (i < flen)
                byteCheck += reader.ReadByte()
                byteCheck = byteCheck Mod 100000
                i += 1
            End While
        End Using
        Return byteCheck
    End Function
    ''' <summary>
    ''' Only the type byte is set; all nine fields are empty, so a parsed reply has blank strings in
    ''' every property.
    ''' </summary>
    Public Shared Function BuildBasicReply(msgtype As MSGTypes) As CR.Bytes.ByteAppender
        Dim ba As New CR.Bytes.ByteAppender()
        ba.Append(CByte(msgtype))
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        Return ba
    End Function

    ''' <summary>
    ''' Same layout as a basic reply, but the first field names the application that has nothing to
    ''' send.
    ''' </summary>
    Public Shared Function BuildFilesNoFilesAvailableReply(Application As String) As CR.Bytes.ByteAppender
        Dim ba As New CR.Bytes.ByteAppender()
        ba.Append(CByte(MSGTypes.No_Files_Available))
        ba.Append(",")
        ba.Append(Application & ",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        Return ba
    End Function

    ''' <summary>
    ''' Only a zero type byte counts as invalid; a Nothing buffer is treated as valid.
    ''' </summary>
    Public Shared Function IsValidProtocol(ba As CR.Bytes.ByteAppender) As Boolean
        If Not ba Is Nothing Then
            Return ba.Buff(0) <> 0
        End If
        Return True
    End Function
    ''' <summary>
    ''' Applies the same zero-type-byte check to the buffer held in a SockBuff.
    ''' </summary>
    Public Shared Function IsValidProtocol(sb As TComm.SycroSocket.SockBuff) As Boolean
        If Not sb.ba Is Nothing Then
            Return sb.ba.Buff(0) <> 0
        End If
        Return True

    End Function
    ''' <summary>
    ''' Returns a BawithFileComplete so the caller also gets WasLastFile. That flag is kept on the
    ''' object only and is not written into the bytes. wasUpgraderFiles picks which acknowledgement
    ''' type goes into the first byte.
    ''' </summary>
    Public Shared Function BuildFileReceivedOK(filename As String, Application As String, Optional wasUpgraderFiles As Boolean = False, Optional waslastfile As Boolean = False) As BawithFileComplete
        Dim ba As New BawithFileComplete()
        ba.WasLastFile = waslastfile
        If Not wasUpgraderFiles Then
            ba.Append(CByte(MSGTypes.File_Received_OK))
        Else
            ba.Append(CByte(MSGTypes.UpgradeFile_Received_OK))
        End If
        ba.Append(",")
        ba.Append(Application & ",")
        ba.Append(filename & ",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        Return ba
    End Function

    ''' <summary>
    ''' Same field layout as BuildFileReceivedOK, but it signals failure and is returned as a plain
    ''' ByteAppender.
    ''' </summary>
    Public Shared Function BuildFileUploadFail(filename As String, Application As String) As CR.Bytes.ByteAppender
        Dim ba As New CR.Bytes.ByteAppender()
        ba.Append(CByte(MSGTypes.UploadFail))
        ba.Append(",")
        ba.Append(Application & ",")
        ba.Append(filename & ",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        Return ba
    End Function

    ''' <summary>
    ''' The fields are the file name, the file length, the total upload size, two blanks, the
    ''' last-file flag and the check sum. The receiver reads these back as FileName, Filesize,
    ''' TotalUploadSize, IsLastfile and ByteCheck.
    ''' </summary>
    Public Shared Function BuildFileSend(fi As IO.FileInfo, islastfile As Boolean, totalsize As Long, Application As String) As CR.Bytes.ByteAppender
        Dim ba As New CR.Bytes.ByteAppender()
        ba.Append(CByte(MSGTypes.Sending_File))
        ba.Append(",")
        ba.Append(Application & ",")
        ba.Append(fi.Name & ",")
        ba.Append(fi.Length & ",")
        ba.Append(totalsize & ",")
        ba.Append(",")
        ba.Append(",")
        ' Concatenating a Boolean writes "True" or "False", which the receiver gets back as text
        ' in IsLastfile.
        ba.Append(islastfile & ",")
        ' Reads the whole file again to sum its bytes, so building this message costs a full pass
        ' over the file.
        Dim checkbytes As String = GetCheckBytes(fi).ToString
        ba.Append(checkbytes)
        ba.Append(",")
        Return ba
    End Function

    ''' <summary>
    ''' The file name goes in the second field and the version in the fifth; the remaining fields
    ''' are blank.
    ''' </summary>
    Public Shared Function BuildAreFilesReadyRequest(args As BuilderArgs) As CR.Bytes.ByteAppender
        Dim ba As New CR.Bytes.ByteAppender()
        ba.Append(CByte(MSGTypes.Are_Files_Ready))
        ba.Append(",")
        ba.Append(args.Application & ",")
        ba.Append(args.filename & ",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(args.version & ",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        Return ba
    End Function

    ''' <summary>
    ''' The total upload size goes in the fourth field, the one the parser reads as TotalUploadSize.
    ''' </summary>
    Public Shared Function BuildFileAreReadyReply(totalUploadsize As Long, Application As String) As CR.Bytes.ByteAppender
        Dim ba As New CR.Bytes.ByteAppender()
        ba.Append(CByte(MSGTypes.Files_are_Ready))
        ba.Append(",")
        ba.Append(Application & ",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(totalUploadsize & ",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        Return ba
    End Function

    ''' <summary>
    ''' The version goes in the fifth field, as in the Are_Files_Ready request.
    ''' </summary>
    Public Shared Function BuildClientReadyReply(args As BuilderArgs) As CR.Bytes.ByteAppender
        Dim ba As New CR.Bytes.ByteAppender()
        ba.Append(CByte(MSGTypes.ClientReady))
        ba.Append(",")
        ba.Append(args.Application & ",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(args.version & ",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        Return ba
    End Function

    ''' <summary>
    ''' These builders match the outer ones field for field and differ only in the message type
    ''' byte, which is one of the upgrader types listed in IsUpgraderFiles.
    ''' </summary>
    Public Class Upgrader
        Public Shared Function BuildFileSend(fi As IO.FileInfo, islastfile As Boolean, totalsize As Long, Application As String) As CR.Bytes.ByteAppender
            Dim ba As New CR.Bytes.ByteAppender()
            ba.Append(CByte(MSGTypes.Sending_Upgrader_File))
            ba.Append(",")
            ba.Append(Application & ",")
            ba.Append(fi.Name & ",")
            ba.Append(fi.Length & ",")
            ba.Append(totalsize & ",")
            ba.Append(",")
            ba.Append(",")
            ba.Append(islastfile & ",")
            Dim checkbytes As String = ProtocolBuilder.GetCheckBytes(fi).ToString
            ba.Append(checkbytes)
            ba.Append(",")
            Return ba
        End Function

        Public Shared Function BuildAreFilesReadyRequest(args As BuilderArgs) As CR.Bytes.ByteAppender

            Dim ba As New CR.Bytes.ByteAppender()
            ba.Append(CByte(MSGTypes.Are_Upgrader_files_Ready))
            ba.Append(",")
            ba.Append(args.Application & ",")
            ba.Append(args.filename & ",")
            ba.Append(",")
            ba.Append(",")
            ba.Append(args.version & ",")
            ba.Append(",")
            ba.Append(",")
            ba.Append(",")
            Return ba
        End Function

        Public Shared Function BuildFileAreReadyReply(totalUploadsize As Long, Application As String) As CR.Bytes.ByteAppender
            Dim ba As New CR.Bytes.ByteAppender()
            ba.Append(CByte(MSGTypes.Upgrader_Files_Are_Ready))
            ba.Append(",")
            ba.Append(Application & ",")
            ba.Append(",")
            ba.Append(",")
            ba.Append(totalUploadsize & ",")
            ba.Append(",")
            ba.Append(",")
            ba.Append(",")
            ba.Append(",")
            Return ba
        End Function

        Public Shared Function BuildClientReadyReply(args As BuilderArgs) As CR.Bytes.ByteAppender
            Dim ba As New CR.Bytes.ByteAppender()
            ba.Append(CByte(MSGTypes.ClientReady_for_Upgrader))
            ba.Append(",")
            ba.Append(args.Application & ",")
            ba.Append(",")
            ba.Append(",")
            ba.Append(",")
            ba.Append(args.version & ",")
            ba.Append(",")
            ba.Append(",")
            ba.Append(",")
            Return ba
        End Function

        Public Shared Function BuildFilesNotReadyReply(Application As String) As CR.Bytes.ByteAppender
            Dim ba As New CR.Bytes.ByteAppender
            ba.Append(CByte(MSGTypes.Upgrade_Files_Not_Ready))
            ba.Append(",")
            ba.Append(Application & ",")
            ba.Append(",")
            ba.Append(",")
            ba.Append(",")
            ba.Append(",")
            ba.Append(",")
            ba.Append(",")
            ba.Append(",")
            Return ba
        End Function
    End Class

    ''' <summary>
    ''' Parsing happens inside the constructor, so the properties are filled as soon as this
    ''' returns.
    ''' </summary>
    Public Shared Function GetProtocolData(ba As CR.Bytes.ByteAppender) As protocoldata
        Return New protocoldata(ba)
    End Function
    ''' <summary>
    ''' Produces the same bytes as either BuildClientReadyReply overload that takes BuilderArgs;
    ''' isupgrader chooses the message type.
    ''' </summary>
    Public Shared Function BuildClientReadyReply(version As String, isupgrader As Boolean, Application As String) As CR.Bytes.ByteAppender
        Dim ba As New CR.Bytes.ByteAppender()
        If Not isupgrader Then
            ba.Append(CByte(MSGTypes.ClientReady))
        Else
            ba.Append(CByte(MSGTypes.ClientReady_for_Upgrader))
        End If
        ba.Append(",")
        ba.Append(Application & ",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(version & ",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")

        Return ba
    End Function


    ''' <summary>
    ''' Same layout as BuildFilesNoFilesAvailableReply, but uses the Files_Not_Ready type.
    ''' </summary>
    Public Shared Function BuildFilesNotReadyReply(Application As String) As CR.Bytes.ByteAppender
        Dim ba As New CR.Bytes.ByteAppender
        ba.Append(CByte(MSGTypes.Files_Not_Ready))
        ba.Append(",")
        ba.Append(Application & ",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")

        Return ba
    End Function
    ''' <summary>
    ''' Carries only the application name after the type byte.
    ''' </summary>
    Public Shared Function BuildShutDownRestart(Application As String) As CR.Bytes.ByteAppender
        Dim ba As New CR.Bytes.ByteAppender
        ba.Append(CByte(MSGTypes.ShutDown_Client_and_StartInstaller))
        ba.Append(",")
        ba.Append(Application & ",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")
        ba.Append(",")

        Return ba
    End Function
    ''' <summary>
    ''' Either parses a received header, or, through the filesize constructor, tracks how many file
    ''' bytes have arrived so far. Fields are split on every comma, so a field value that itself
    ''' holds a comma moves all later fields along by one.
    ''' </summary>
    Public Class protocoldata
        Private _ba As CR.Bytes.ByteAppender
        Private _lastCommapos As Integer
        ''' <summary>
        ''' Counts the file bytes received before the current chunk; IncTotalReceived adds each
        ''' chunk's size after it has been handled.
        ''' </summary>
        Public CurrentTotal As Long
        Public Sub IncTotalReceived(ds As Integer)
            CurrentTotal += ds
        End Sub
        ''' <summary>
        ''' The Integer is stored as text in the String Filesize property; GetCut converts it back
        ''' when doing arithmetic.
        ''' </summary>
        Public Sub New(filesize As Integer)
            Me.Filesize = filesize
        End Sub
        ''' <summary>
        ''' Returns how many bytes of this chunk still belong to the file, or -1 if the whole chunk
        ''' fits without reaching the end. For example, with Filesize "1000", CurrentTotal 900 and a
        ''' 150-byte chunk, inc is 50 and the result is 100. Call it before IncTotalReceived for the
        ''' same chunk, or the chunk is counted twice.
        ''' </summary>
        Public Function GetCut(ba As CR.Bytes.ByteAppender) As Integer
            Dim inc As Integer
            ' Filesize is a String here, so this relies on implicit conversion to a number.
            inc = CurrentTotal + ba.Length - Filesize
            If inc >= 0 Then
                Return ba.Length - inc
            End If
            Return -1
        End Function
        Public Sub New(ba As CR.Bytes.ByteAppender)
            _ba = ba
            setLastComma()
            splitBa()
        End Sub

        ''' <summary>
        ''' Counts commas from index 1, so a type byte that happens to equal a comma is not counted.
        ''' It records the position of the comma whose zero-based count equals
        ''' MsgPositions.ByteCheck. Commas in any data after that one push the count past ByteCheck
        ''' and are ignored. If the message has too few commas, _lastCommapos stays 0.
        ''' </summary>
        Private Sub setLastComma()
            Dim MP As MsgPositions = -1
            For i As Integer = 1 To _ba.Length - 1
                If Chr(_ba.Buff(i)) = "," Then
                    MP += 1
                    If MP = MsgPositions.ByteCheck Then
                        _lastCommapos = i
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Walks the pieces starting at MsgPositions.MsgType and skips the position whose value is
        ''' 0. Each other piece is set, through the CodeEx wrapper, into the property named by that
        ''' MsgPositions member. All values stay strings.
        ''' </summary>
        Private Sub splitBa()
            Dim MP As MsgPositions = -1

            Dim wrap = CodeEx.STypes.Discover.GetWrapper(Of protocoldata)
            MP = MsgPositions.MsgType
            ' Only text up to the ByteCheck comma is split, so binary data after it never reaches
            ' the properties.
            For Each spl As String In _ba.GetStringAt(0, _lastCommapos).Split(CChar(","))
                If MP <> 0 Then
                    wrap.SetValue(MP.ToString, Me, spl)
                End If
                MP += 1
            Next

        End Sub
        ''' <summary>
        ''' The first byte is read directly as the enum value; it is never part of the split fields.
        ''' </summary>
        Friend ReadOnly Property MsgType As MSGTypes
            Get
                Return _ba.Buff(0)
            End Get
        End Property
        Property Application As String
        Property FileName As String


        Property Filesize As String

        Property TotalUploadSize As String


        Property FileVersion As String
        Property ByteDataCount As String

        Property IsLastfile As String

        ''' <summary>
        ''' Starts empty so that a message with no check field fails ByteCheckOk instead of
        ''' matching.
        ''' </summary>
        Property ByteCheck As String = ""


        ''' <summary>
        ''' Copies the bytes after the ByteCheck comma into a new instance of t, such as
        ''' BawithFileComplete. It returns Nothing when there are no such bytes, or if copying
        ''' throws.
        ''' </summary>
        Public Function ExtraData(Of t As {New, CR.Bytes.ByteAppender}) _
                                                    () As t

            Try

                If _ba.Length > _lastCommapos + 1 Then
                    Dim b() As Byte = _ba.GetBuffendAt(_lastCommapos + 1)
                    Dim BytesAp As New t
                    BytesAp.Append(b)
                    Return BytesAp
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' True only for the six upgrader message types; every other type, including the shared
        ''' upload-fail and shut-down types, gives False.
        ''' </summary>
        Public ReadOnly Property IsUpgraderFiles As Boolean
            Get
                Select Case MsgType
                    Case MSGTypes.UpgradeFile_Received_OK
                        Return True
                    Case MSGTypes.Are_Upgrader_files_Ready
                        Return True
                    Case MSGTypes.Upgrader_Files_Are_Ready
                        Return True
                    Case MSGTypes.ClientReady_for_Upgrader
                        Return True
                    Case MSGTypes.Sending_Upgrader_File
                        Return True
                    Case MSGTypes.Upgrade_Files_Not_Ready
                        Return True
                End Select
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Shows the type name, then the header text, then any trailing bytes rendered by
        ''' GetCPlusPlusStringAt.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim str As String = MsgType.ToString
            ' The limit is capped at the buffer length, so a message cut short before its last
            ' comma still prints without reading past the end.
            Dim fi As Integer = Math.Min(_lastCommapos + 1, _ba.Length)
            str = str & " " & _ba.GetStringAt(1, fi - 1)
            If _ba.Length > fi Then
                str = str & " extra Data " & _ba.GetCPlusPlusStringAt(fi, _ba.Length - fi)
            End If
            Return str
        End Function

        ''' <summary>
        ''' A blank or non-numeric Filesize gives 0 rather than an exception.
        ''' </summary>
        Public ReadOnly Property FilesizeLong As Long
            Get
                If IsNumeric(Filesize) Then
                    Return CLng(Filesize)
                End If
                Return 0
            End Get
        End Property
        ''' <summary>
        ''' bcc is the sum the receiver computed over the saved file, normally with GetCheckBytes. A
        ''' missing or non-numeric ByteCheck always gives False.
        ''' </summary>
        Public Function ByteCheckOk(bcc As Integer) As Boolean
            If IsNumeric(ByteCheck) Then
                Return CInt(ByteCheck) = bcc
            End If
            Return False
        End Function
    End Class
    ''' <summary>
    ''' A ByteAppender that also carries a WasLastFile flag; the flag lives only on the object and
    ''' is never written into the bytes.
    ''' </summary>
    Public Class BawithFileComplete
        Inherits CR.Bytes.ByteAppender
        Public WasLastFile As Boolean
        Public Sub New()

        End Sub
        Public Sub New(buff() As Byte)
            MyBase.New(buff)
        End Sub
        Public Sub New(str As String)
            MyBase.New(str)
        End Sub
    End Class
End Class
End Namespace
