Imports CR.Bytes
Imports SULogic.RegService
Imports UpgraderApp.Registration
Imports Xunit

Public Class RegistrationTests
    Private Const SITE As String = "Test Site"
    ''' <summary>
    ''' A new group name per test instance keeps registration data stored under one test's group out
    ''' of another test's reads.
    ''' </summary>
    Private ReadOnly _group As String = "Group" & Guid.NewGuid().ToString("N")

    Public Sub New()
        UseTestSettings()
    End Sub

    ''' <summary>
    ''' Stands in for the application that owns the registration client. It supplies the fixed site
    ''' name and the test's group, and it records every status it is given, in order, for the
    ''' asserts.
    ''' </summary>
    Private Class RegistrationHost
        Implements IRegGrandparent
        Public ReadOnly Statuses As New List(Of String)
        Public Property Group As String

        Public Function GetSiteName() As String Implements IRegGrandparent.GetSiteName
            Return SITE
        End Function
        Public ReadOnly Property ApplicationGroup As String Implements IRegGrandparent.ApplicationGroup
            Get
                Return Group
            End Get
        End Property
        Public Sub SetRegistrationStatus(stat As RegStatus, ba As ByteAppender) Implements IRegGrandparent.SetRegistrationStatus
            Statuses.Add(stat.ToString)
        End Sub
    End Class

    Private Function NewChecker(registrationPort As Integer, host As RegistrationHost) As ClientRegistrationServiceFuncs
        ' The settings are saved before the checker is built, pointing it at the loopback address
        ' and the given registration port.
        Dim settings As New ClientUploadsettings With {.IPAddress = "127.0.0.1", .RegistrationPort = registrationPort}
        settings.Serialise()
        host.Group = _group
        Return New ClientRegistrationServiceFuncs(host)
    End Function

    <Fact>
    Public Sub RegistrationServerRefusesAndNothingIsStored()
        Dim port = FreePort()
        Dim server As New RefusingRegistrationServer(port)
        server.Start()
        Dim host As New RegistrationHost
        Try
            Dim checker = NewChecker(port, host)
            ' Init and TryRegister must both throw, and both must carry the same message: the
            ' refusal naming a missing site record.
            Dim initRefused = Assert.Throws(Of RegistrationException)(Sub() checker.Init())
            Dim refused = Assert.Throws(Of RegistrationException)(Sub() checker.TryRegister())
            Assert.Contains("Registration_No_Sitename_Record", refused.Message)
            Assert.Equal(initRefused.Message, refused.Message)
        Finally
            server.Stop()
        End Try

        ' Each refused attempt reports Require_connection_to_website once, and no reply data is
        ' left stored for the group.
        Assert.Equal({"Require_connection_to_website", "Require_connection_to_website"}, host.Statuses)
        Dim msg = ""
        Assert.Null(New UpgraderApp.Reg().GetLastReceived(_group, msg))
    End Sub

    ''' <summary>The server's first connection gets part of a reply, its second none, its third the refusal.</summary>
    <Fact>
    Public Sub PartOfAReplyOrNoneLeavesTheNextReplyWhole()
        Dim port = FreePort()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
        listener.Start()
        ' The server answers three connections in order. The first gets only the first five bytes
        ' of the refusal. The second gets nothing while the server keeps reading until the client
        ' closes. The third gets the whole refusal.
        Dim server = Task.Run(Sub()
                                  For Each reply In {RefusingRegistrationServer.Refusal().Take(5).ToArray(), Nothing, RefusingRegistrationServer.Refusal()}
                                      Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                                          Dim request(1999) As Byte
                                          stream.Read(request, 0, request.Length)
                                          ' Reading again instead of replying holds the connection
                                          ' open without data, so the client's own timeout has to
                                          ' end that attempt.
                                          If reply Is Nothing Then stream.Read(request, 0, request.Length) Else stream.Write(reply, 0, reply.Length)
                                      End Using
                                  Next
                              End Sub)
        Dim host As New RegistrationHost
        Dim checker = NewChecker(port, host)
        ' The three checks run on a task, so a check that never gives up fails the 60 second wait
        ' instead of hanging the test.
        Dim checks = Task.Run(Sub()
                                  For i = 1 To 3
                                      Assert.Throws(Of RegistrationException)(Sub() checker.TryRegister())
                                  Next
                              End Sub)
        Try
            Assert.True(checks.Wait(60000), "a silent server held the check")
        Finally
            listener.Stop()
        End Try

        ' A partial or missing reply gives UnknownRegStatus, and the third, whole refusal is still
        ' read correctly, so nothing from the earlier attempts spoils it.
        Assert.Equal({"UnknownRegStatus", "UnknownRegStatus", "Require_connection_to_website"}, host.Statuses)
    End Sub

    <Fact>
    Public Sub CheckregWithNothingStoredReportsUnknownAndDeregisterClears()
        Dim host As New RegistrationHost
        Dim checker = NewChecker(FreePort(), host)
        Dim updater As New ClientRegistrationServiceFuncs.RegDateUpdater(checker)
        ' With nothing stored for the group, Checkreg throws and reports UnknownRegStatus.
        Assert.Throws(Of RegistrationException)(Sub() updater.Checkreg())
        Assert.Equal({"UnknownRegStatus"}, host.Statuses)

        Dim reg As New UpgraderApp.Reg
        ' Data is stored for the group so Deregister has something to clear. Afterwards
        ' GetLastReceived gives Nothing, and a second UnknownRegStatus is reported.
        reg.SaveLastReceivedData(_group, New ByteAppender(New Byte() {1, 2, 3}))
        checker.Deregister()
        Dim msg = ""
        Assert.Null(reg.GetLastReceived(_group, msg))
        Assert.Equal({"UnknownRegStatus", "UnknownRegStatus"}, host.Statuses)
    End Sub

    <Fact>
    Public Sub RequestsDecodeBackIntoTheirFields()
        Dim requested = New Date(2026, 12, 16, 10, 30, 15)
        ' Each request is encoded and then decoded. Request type, site, group and the client's
        ' request date must all survive, the date to the second.
        Dim status As New DecodedClientRequest(New ClientStatusRequest(SITE, "Group", requested))
        Assert.Equal({"RegistrationStatus", SITE, "Group"}, {status.RequestType.ToString, status.SiteName, status.ApplicationGroup})
        Assert.Equal(requested, status.ClientDateOnRequest)

        ' The exception report also carries a status and an error, which must come back as the
        ' same enum values.
        Dim report As New DecodedServiceException(New ClientServiceException(SITE, "Group", requested, RegStatus.OutOfTrial, RegErrors.Registration_SiteName_Changed))
        Assert.Equal({"ServiceException", SITE, "Group", "OutOfTrial", "Registration_SiteName_Changed"},
                     {report.RequestType.ToString, report.SiteName, report.ApplicationGroup, report.Regstat.ToString, report.Regserr.ToString})
        Assert.Equal(requested, report.ClientDateOnRequest)
    End Sub

    ''' <summary>Registration data as the client stores it, encrypted and decrypted in memory only.</summary>
    Private Shared Function RoundTrip(started As Date, days As Integer, forever As Boolean, serverDate As Date, recorded As Date, Optional err As RegErrors = RegErrors.noerror, Optional readingSite As String = SITE) As ServerReply.ApplicationandRegdata
        ' Grace is fixed at 30 days in every record built here.
        Dim data As New ServerReply.ApplicationandRegdata With {.datestarted = started, .NumberofDays = days, .graceperiodDays = 30, .isforever = forever, .ServerDate = serverDate, .Regserr = err}
        ' readingSite lets a test decrypt under a different site name from the one the data was
        ' encrypted with.
        Return ServerReply.Encryptedbase.DecryptapplicationBa(data.GetApplicationRegBa(SITE, recorded).Buff, readingSite)
    End Function

    <Fact>
    Public Sub StoredRegistrationStatusFollowsItsDates()
        Dim today = New Date(2026, 6, 1)
        Dim rs As RegStatus
        ' The registration started 10 days ago with 365 days, so 365 - 10 leaves the 355 days in
        ' the display text. Registered is expected even with Date.MaxValue passed in.
        Dim registered = RoundTrip(today.AddDays(-10), 365, False, today.AddDays(-1), today)
        Assert.Equal(RegStatus.Registered, registered.GetRegStatus(Date.MaxValue))
        Assert.Equal("Registered. 355 days to end of registration ", registered.GetDisplayString(rs))
        ' Started 370 days ago is 5 days past the 365, so 30 - 5 leaves 25 grace days.
        Dim grace = RoundTrip(today.AddDays(-370), 365, False, today.AddDays(-1), today)
        Assert.Equal("Registration in grace period 25 days to expiry ", grace.GetDisplayString(rs))
        Assert.Equal(RegStatus.GracePeriod, rs)
        ' Started 400 days ago is 35 days past the end, beyond the 30 grace days, so the status is
        ' Expired.
        Assert.Equal(RegStatus.Expired, RoundTrip(today.AddDays(-400), 365, False, today.AddDays(-1), today).GetRegStatus(today))
        ' A forever registration stays Registered however old its start date is.
        Assert.Equal(RegStatus.Registered, RoundTrip(today.AddDays(-4000), 365, True, today.AddDays(-1), today).GetRegStatus(today))
        ' Even a forever registration requires a connection once its server date is 31 days old.
        Assert.Equal(RegStatus.Require_connection_to_website, RoundTrip(today.AddDays(-10), 365, True, today.AddDays(-31), today).GetRegStatus(today))
        ' Decrypting under another site name gives Require_connection_to_website rather than a
        ' registration status.
        Assert.Equal(RegStatus.Require_connection_to_website, RoundTrip(today.AddDays(-10), 365, False, today.AddDays(-1), today, readingSite:="Other Site").GetRegStatus(today))
        Dim fiveFields As New ServerReply.ApplicationandRegdata
        ' The hand-built text has only five fields and is encrypted directly, and it must decode
        ' to Decryption_Error.
        Dim text = Format(today.AddDays(-10), CR.DateFMT.ShortDate) & "|365|30|False|" & Format(today.AddDays(-1), CR.DateFMT.ShortDate)
        fiveFields.Decryptencbytes(New ByteAppender(CodeEx.Encryption.FancyCrypt.EncryptStringToBytes(text, SITE)), SITE, 0)
        Assert.Equal(RegStatus.Decryption_Error, fiveFields.GetRegStatus(today))

        ' rs is preset to Anyexception. A record carrying a registration error must show the error
        ' text and leave rs at Anyexception.
        rs = RegStatus.Anyexception
        Dim refused = RoundTrip(today.AddDays(-10), 365, False, today.AddDays(-1), today, RegErrors.Registration_No_Sitename_Record)
        Assert.Equal("Registration. No site record", refused.GetDisplayString(rs))
        Assert.Equal(RegStatus.Anyexception, rs)
    End Sub
End Class
