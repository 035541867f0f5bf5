Imports System.IO
Imports CR.Bytes
Imports SULogic.Protocol
Imports Xunit

Public Class ProtocolTests
    Public Sub New()
        UseTestSettings()
    End Sub

    <Fact>
    Public Sub MessagesParseBackIntoTheirFields()
        Dim fi As New FileInfo(Path.Combine(NewFolder(), "Core.dll"))
        File.WriteAllBytes(fi.FullName, Enumerable.Repeat(CByte(255), 1000).ToArray())
        ' The send message carries the application, file name, file size, total upload size and
        ' last-file flag. The three appended bytes must come back unchanged as the message's extra
        ' data.
        Dim send = ProtocolBuilder.BuildFileSend(fi, True, 5000, "MyApp")
        send.Append(New Byte() {1, 44, 3})

        Dim pd As New ProtocolBuilder.protocoldata(send)
        Assert.Equal({"MyApp", "Core.dll", "1000", "5000", "True"}, {pd.Application, pd.FileName, pd.Filesize, pd.TotalUploadSize, pd.IsLastfile})
        ' 55000 is the same check value that the three check-byte routines below give for this
        ' 1000-byte file.
        Assert.True(pd.ByteCheckOk(55000))
        Assert.Equal(New Byte() {1, 44, 3}, pd.ExtraData(Of ByteAppender)().Buff)
        Assert.False(pd.IsUpgraderFiles)
        Assert.StartsWith("Sending_File", pd.ToString)

        Dim request As New ProtocolBuilder.protocoldata(ProtocolBuilder.Upgrader.BuildAreFilesReadyRequest(New BuilderArgs("Up") With {.version = "1.2.3.4", .filename = "Up.exe"}))
        Assert.Equal({"Up", "Up.exe", "1.2.3.4"}, {request.Application, request.FileName, request.FileVersion})
        Assert.True(request.IsUpgraderFiles)
        ' A request built without appended bytes has no extra data, so ExtraData gives Nothing
        ' rather than an empty buffer.
        Assert.Null(request.ExtraData(Of ByteAppender)())

        Dim basic As New ProtocolBuilder.protocoldata(ProtocolBuilder.BuildBasicReply(MSGTypes.Wrong_Client_Type))
        Assert.StartsWith("Wrong_Client_Type", basic.ToString)
        ' Two bytes are not enough to form a valid message.
        Assert.False(ProtocolBuilder.IsValidProtocol(New ByteAppender(New Byte() {0, 44})))
        ' GetCut is expected to return the 60 the data was built with, even though the buffer
        ' holds 100 bytes.
        Assert.Equal(60, New ProtocolBuilder.protocoldata(60).GetCut(New ByteAppender(New Byte(99) {})))
    End Sub

    <Fact>
    Public Sub FileCompareFindsDifferencesAndCheckBytes()
        Dim folder = NewFolder()
        Dim a = Path.Combine(folder, "a.bin")
        Dim b = Path.Combine(folder, "b.bin")
        File.WriteAllBytes(a, New Byte() {200, 100, 5})
        File.WriteAllBytes(b, New Byte() {200, 101, 5})

        Dim diffs As New ByteAndFileFunctions.Filediffs(a, b)
        diffs.GetResults()
        ' Files that differ only at index 1 give one error line holding both byte values. The
        ' check values 305 and 306 equal the byte sums 200+100+5 and 200+101+5.
        Assert.Equal(" error at 1 bt1 100 bt2 101" & vbCrLf, diffs.ErrorCompare)
        Assert.Equal({305L, 306L, 3L}, {diffs.checkbyts1, diffs.checkbyts2, CLng(diffs.FileSizeone)})
        File.WriteAllBytes(b, New Byte() {200, 101})
        Dim shorter As New ByteAndFileFunctions.Filediffs(a, b)
        shorter.GetResults()
        ' With b cut to two bytes the report is unchanged, so the third byte of a adds no error
        ' line.
        Assert.Equal(" error at 1 bt1 100 bt2 101" & vbCrLf, shorter.ErrorCompare)
        Assert.Equal(2, shorter.FileSizeTwo)

        Dim big = Path.Combine(folder, "big.bin")
        File.WriteAllBytes(big, Enumerable.Repeat(CByte(255), 1000).ToArray())
        ' Three separate check-byte routines must agree on the same file.
        Assert.Equal(55000, ByteAndFileFunctions.GetCheckBytes(New FileInfo(big)))
        Assert.Equal(55000, ProtocolBuilder.GetCheckBytes(New FileInfo(big)))
        Dim withCheck As New BaWITHBCC
        withCheck.Append(File.ReadAllBytes(big))
        Assert.Equal(55000, withCheck.GetByteCheck())
    End Sub

    <Fact>
    Public Sub LoggersWriteUnderTheSettingsLogfilesFolder()
        ' A fresh GUID makes the searched text unique, so log files left by earlier runs cannot
        ' satisfy the asserts.
        Dim marker = Guid.NewGuid().ToString()
        Logging.UpgradeLogger.Inst.LogAlways("upgrade " & marker)
        Logging.RegClientLogger.Inst.LogAlways("registration " & marker)

        Dim logs = Path.Combine(SettingsFolder, "Logfiles")
        Assert.Contains(Directory.GetFiles(logs, "Upgradelog*"), Function(f) File.ReadAllText(f).Contains("upgrade " & marker))
        Assert.Contains(Directory.GetFiles(Path.Combine(logs, "Registration")), Function(f) File.ReadAllText(f).Contains("registration " & marker))
    End Sub
End Class
