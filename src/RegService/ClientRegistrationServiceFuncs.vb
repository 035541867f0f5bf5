' Checks this client's registration with a server over a socket, keeps the last server reply in
' the registry or in a per-application-group file, and raises RegistrationException when the
' stored state is not acceptable. The periodic ThreadFunctions call asks DateHandler whether a
' reset period has passed; if so, SendRegcheck connects, sends a ClientStatusRequest and waits for
' the reply. ClientCon.TryReceiveData assembles the reply and passes it to UpdateRegistryCheck,
' which saves it and then runs Checkreg on what was stored. All these steps share DateHandler's
' registration date, which is only ever set to the later of the clock and a known date, or stepped
' forward. Init must run before the periodic calls, because it sets the first reset time and loads
' any saved reply. DecodedClientRequest parses the same byte layout that ClientStatusRequest
' builds.
Imports System.IO
Imports System.Net.Sockets
Imports CR
Imports CR.Bytes
Imports CR.Logging

Imports TComm
Imports TComm.ANewHope
Imports TComm.ANewHope.Client

Imports TComSettings
Imports TComSettings.Sock

Imports UpgraderApp
Imports UpgraderApp.Registration

Imports SULogic.Logging

Namespace RegService

''' <summary>
''' Ties together the connection, the stored-reply handling and the parent that receives status
''' updates; its nested classes reach into its private fields directly.
''' </summary>
Public Class ClientRegistrationServiceFuncs
    Inherits LoggingClass

    Private _RegDateUpdater As RegDateUpdater
    Private _con As ClientCon
    ''' <summary>
    ''' Registry store used by DataStorer and keyed by the application group name.
    ''' </summary>
    Private _registry As Reg
    ''' <summary>
    ''' Receives every status change through SetRegistrationStatus and supplies the site name and
    ''' application group used in requests and storage.
    ''' </summary>
    Private _parent As IRegGrandparent
    Private _Sitename As String


    ''' <summary>
    ''' Sets the store order for both saving and reading: True tries the registry first and falls
    ''' back to the file, False does the reverse.
    ''' </summary>
    Public Shared Property SAVETOREGFIRST As Boolean = True

    ''' <summary>
    ''' In test mode a check is due every 15 seconds, and the first reset is the current time
    ''' instead of a random point.
    ''' </summary>
    Public Shared Property ISTESTING As Boolean = False

    ''' <summary>
    ''' Removes only the file copy; any registry copy stays in place.
    ''' </summary>
    Public Sub DeleteStorageFile()
        _RegDateUpdater.DS.DeletFile()
    End Sub


    ''' <summary>
    ''' _con must exist before Logger is assigned, because the Logger setter writes to _con.Logger;
    ''' DateHandler also reads _con's settings later to get the reset period.
    ''' </summary>
    Public Sub New(parent As IRegGrandparent, Optional dategetter As IDateGetter = Nothing)

        Dim ups = ClientUploadsettings.Deserialise
        _con = New ClientCon(ups.GetRegClientSettings(),
                                 Me)
        _registry = New Reg
        _RegDateUpdater = New RegDateUpdater(Me, dategetter)
        _parent = parent
        _Sitename = parent.GetSiteName
        Logger = RegClientLogger.Inst
    End Sub

    ''' <summary>
    ''' With _lastInc still at Date.MinValue, the first IncToCurrent always advances the
    ''' registration date to at least the clock, before Init reads saved data. Either step may throw
    ''' RegistrationException.
    ''' </summary>
    Public Sub Init()
        _RegDateUpdater.IncToCurrent()
        _RegDateUpdater.Init()
    End Sub

    ''' <summary>
    ''' Uses the local clock, not the stored registration date, as the date sent to the server.
    ''' </summary>
    Public Sub TryRegister()
        SendRegcheck(Now)
    End Sub

    ''' <summary>
    ''' Clears the registry entry, resets the parent's status and deletes the file.
    ''' </summary>
    Public Sub Deregister()
        _RegDateUpdater.DS.Deregister()
    End Sub

    ''' <summary>
    ''' Kept in step with the connection so that socket logging goes to the same logger.
    ''' </summary>
    Public Overrides Property Logger As ALogBase
        Get
            Return MyBase.Logger
        End Get
        Set(Log As ALogBase)
            MyBase.Logger = Log
            _con.Logger = Log
        End Set
    End Property


    ''' <summary>
    ''' Tries to connect up to three times with a 10 second pause after each failure, so it can
    ''' block for about 30 seconds. Checkreg runs whether or not a connection was made, so the
    ''' stored data is always judged and an exception is thrown if nothing is stored.
    ''' </summary>
    Private Sub SendRegcheck(regcurdate As Date)
        Const RETRIES As Integer = 3
        For x As Integer = 0 To RETRIES - 1
            If _con.Connect Then
                Dim creq = New ClientStatusRequest(_Sitename,
                                               _parent.ApplicationGroup.ToString,
                                               regcurdate)

                ' Makes SendBuff read the reply at once; the reply is handled and saved before
                ' Close runs.
                creq.awaitreply = True
                Try
                    _con.SendBuff(creq)
                Finally
                    ' Close is in Finally because handling the reply can throw
                    ' RegistrationException out of SendBuff.
                    _con.Close()
                End Try
                Exit For
            Else
                System.Threading.Thread.Sleep(10000)
            End If
        Next

        _RegDateUpdater.Checkreg()

    End Sub


    ''' <summary>
    ''' Meant to be called repeatedly. When a period has passed it sends a check dated with the
    ''' registration date, or the clock if none is set; otherwise it only steps the registration
    ''' date forward.
    ''' </summary>
    Public Sub ThreadFunctions()
        Dim dt As Date
        If _RegDateUpdater.ShouldSendCheck(dt) Then
            SendRegcheck(dt)
        Else
            _RegDateUpdater.IncToCurrent()
        End If
    End Sub


#Region "ClientCon"

    ''' <summary>
    ''' A socket client used as plain request and reply: CommenceReadOnStartup is False, so reading
    ''' happens only inside SendBuff after a send that awaits a reply.
    ''' </summary>
    Private Class ClientCon
        Inherits SocClient
        Private _parent As ClientRegistrationServiceFuncs
        ''' <summary>
        ''' Holds a partly received reply between reads within a single TryReceiveData call.
        ''' </summary>
        Dim LastRd As ServerReply.ReplyData

        Public Sub New(settings As IClientSettings, parent As ClientRegistrationServiceFuncs)
            MyBase.New(settings)
            _parent = parent
            CommenceReadOnStartup = False
        End Sub


        Public Overrides Function OnReceiveBytes(ba As BawithSoc) As BawithSoc
            Return Nothing
        End Function

        ''' <summary>
        ''' Is Nothing when the settings are not RegclientSettings, and the reset period lookups
        ''' would then fail.
        ''' </summary>
        Public ReadOnly Property RegClientSttings As ClientUploadsettings.RegclientSettings
            Get
                Return TryCast(_settings, ClientUploadsettings.RegclientSettings)
            End Get
        End Property

        ''' <summary>
        ''' Makes one timed read into a buffer of GetReceiveBufflen bytes. It returns Nothing on
        ''' timeout, on zero bytes read or on a logged exception; only RegistrationException is
        ''' passed on to the caller.
        ''' </summary>
        Private Function TryReceive(soc As Socket) As BawithSoc
            Dim ba = New BawithSoc(GetReceiveBufflen)
            ba.Soc = soc
            Try
                Dim mar = ba.Soc.BeginReceive(ba.Buff, 0, ba.Length, SocketFlags.None, Nothing, Nothing)
                ' Waits at most TimeoutMS for data, as SendBuff does for the send.
                If mar.AsyncWaitHandle.WaitOne(_settings.TimeoutMS, False) Then
                    ' Reading zero bytes means the remote side closed the connection.
                    If (ba.EndReceive(mar) = 0) Then
                        Handlefail(ba, "TryReceiveData")
                        Return Nothing
                    End If
                    If LogReadandWrite Then
                        LogMe("received " & ba.GetMixedByteString)
                    End If

                    Return ba
                Else
                    ba.Result = ResultType.TimeOut
                    Handlefail(ba, "TryReceiveData")
                    Return Nothing
                End If
            Catch ex As RegistrationException
                Throw ex
            Catch ex As Exception
                Logex("TryReceiveData", ex, ba)
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' The loop runs from 0 to RETRIES, so up to four reads. For example, a reply split over
        ''' two reads first builds an incomplete ReplyData kept in LastRd, and the second read
        ''' appends to it and completes it. The result is given through UpdateRegistryCheck, and
        ''' this method always returns Nothing.
        ''' </summary>
        Public Overrides Function TryReceiveData(soc As Socket) As BawithSoc
            Const RETRIES As Integer = 3
            For x As Integer = 0 To RETRIES

                Dim ba = TryReceive(soc)
                If ba Is Nothing Then
                    Exit For
                End If
                Dim rd As ServerReply.ReplyData
                If LastRd IsNot Nothing Then
                    rd = LastRd
                    rd.Append(ba, _parent._Sitename)
                Else
                    rd = New ServerReply.ReplyData(ba, _parent._Sitename)
                End If
                If rd.IsComplete Then
                    ' Cleared before the update call, so an exception thrown there leaves no
                    ' fragment behind.
                    LastRd = Nothing
                    ' A RegistrationException thrown here goes up through SendBuff, which rethrows
                    ' it, to SendRegcheck.
                    _parent._RegDateUpdater.UpdateRegistryCheck(rd)
                    'receive now has a value reflecting
                    'the date the register client is allowed to reset
                    'to DateTime.MinValue if we are no out of timed trial or should re-register
                    ' other things being equal
                    Exit For

                Else
                    LastRd = rd
                End If

            Next
            ' A reply still incomplete here is dropped, so the next connection starts afresh.
            LastRd = Nothing
            Return Nothing
        End Function


        ''' <summary>
        ''' Opens its own connection to report an error status, sends it without waiting for a reply
        ''' and closes. If the connect fails it returns quietly and nothing is reported.
        ''' </summary>
        Public Sub SendServiceExceptionOpenClose(regcurdate As Date,
                                             stat As RegStatus,
                                             Regserr As RegErrors)

            If Connect() = False Then

                Return
            End If
            Dim ee As New ClientServiceException(_parent._Sitename,
                                                  _parent._parent.ApplicationGroup.ToString,
                                              regcurdate, stat, Regserr)

            ee.awaitreply = False
            SendBuff(ee)
            Close()
        End Sub

        ''' <summary>
        ''' Waits at most TimeoutMS for the send. When a reply is awaited it returns
        ''' TryReceiveData's result, which is Nothing. Otherwise it returns ba even after a timeout
        ''' or a logged exception, so the caller has to look at Result and ReadWritelen to tell
        ''' whether the send worked.
        ''' </summary>
        Public Overrides Function SendBuff(ba As BawithSoc) As BawithSoc
            If SetSocketFromtp(ba) = False Then
                Return Nothing
            End If
            Dim mar As IAsyncResult

            With ba
                Try
                    mar = .Soc.BeginSend(ba.Buff, 0, ba.Length, SocketFlags.None, Nothing, Nothing)
                    If mar.AsyncWaitHandle.WaitOne(_settings.TimeoutMS, False) Then
                        .ReadWritelen = .Soc.EndSend(mar)
                        ' A send of zero bytes or fewer skips logging and reading and falls
                        ' through to return ba.
                        If .ReadWritelen <= 0 Then
                            Exit Try
                        End If
                        If LogReadandWrite Then
                            LogMe("sent " & ba.GetMixedByteString)
                        End If

                        If CommenceReadOnStartup = False AndAlso
                           ba.awaitreply Then
                            Return TryReceiveData(.Soc)
                        End If
                    Else
                        .Result = ResultType.TimeOut
                        Handlefail(ba, "SendBuff")

                    End If

                Catch ex As RegistrationException
                    Throw ex

                Catch ex As Exception
                    Logex("SendBuff", ex, ba)
                End Try
            End With
            Return ba


        End Function
    End Class

#End Region

#Region "RegDateUpdater"
    ''' <summary>
    ''' Owns the date state and the storage, turns server and stored replies into status calls on
    ''' the parent, and throws RegistrationException when the registration is not valid.
    ''' </summary>
    Public Class RegDateUpdater

        Private _DataStorer As DataStorer
        Private _DateHandler As New DateHandler(Me)

        Friend ReadOnly Property DS As DataStorer
            Get
                Return _DataStorer
            End Get
        End Property

        Public Property Dategetter As IDateGetter


        ''' <summary>
        ''' Step size in minutes for advancing the registration date, and also the least time
        ''' between two advances.
        ''' </summary>
        Public Property IncMinutes As Integer = 1
        ''' <summary>
        ''' Date.MinValue, so the first increment always goes ahead.
        ''' </summary>
        Private _lastInc As Date = Nothing
        Private _parent As ClientRegistrationServiceFuncs

        Public Sub New(parent As ClientRegistrationServiceFuncs, Optional dategetter As IDateGetter = Nothing)
            _parent = parent
            Me.Dategetter = dategetter
            _DataStorer = New DataStorer(Me, parent)
        End Sub


        Private ReadOnly Property ResetPeriodminutes As Integer
            Get
                Return _parent._con.RegClientSttings.UploadMinutes
            End Get
        End Property
        Public Function ShouldSendCheck(ByRef CurrentDate As Date) As Boolean
            Return _DateHandler.ShouldSendCheck(CurrentDate)
        End Function

        ''' <summary>
        ''' The registration date is first set to the later of the clock and the server date. For
        ''' example, with the clock at 10:00 and the server at 10:05 it becomes 10:05, so a client
        ''' clock set back cannot pull it behind the server. A server error is reported and thrown
        ''' before saving, so error replies are never stored; Checkreg then judges the newly saved
        ''' data.
        ''' </summary>
        Public Sub UpdateRegistryCheck(rd As ServerReply.ReplyData)
            With _DateHandler
                _parent.LogInDebug("received ReplyData " & rd.ToString)

                'always update this because the client date may be out of time
                'we must reset to the server date if this is the least

                _DateHandler.CheckCurrentDateSetReg(rd.ServerDate)
                If rd IsNot Nothing Then
                    Dim stat = rd.GetRegStatus(.RegCurrentDate)
                    Dim ba = rd.GetApplicationRegBa(_parent._Sitename, .RegCurrentDate)
                    If rd.Regserr <> RegErrors.noerror Then
                        _parent._parent.SetRegistrationStatus(stat, ba)
                        Throw RegistrationException.Buidexception("Checkreg", RegStatus.Anyexception, rd.Regserr)
                    Else
                        HandleRegStatus(stat, ba)
                        _DataStorer.SavReplydata(rd)
                    End If
                End If
            End With
            Checkreg()
        End Sub

        ''' <summary>
        ''' HostNotRegistered and NoRegValue go to HandleRegException, which throws. OutOfTrial and
        ''' InTimedTrial are passed to the parent, and Registered or any other value does nothing.
        ''' </summary>
        Private Sub HandleRegStatus(stat As RegStatus, ba As ByteAppender)
            With _parent
                Select Case stat
                    Case RegStatus.HostNotRegistered
                        HandleRegException(stat, ba, RegErrors.noerror)
                    Case RegStatus.NoRegValue
                        HandleRegException(stat, ba, RegErrors.noerror)
                    Case RegStatus.OutOfTrial
                        ._parent.SetRegistrationStatus(RegStatus.OutOfTrial, ba)
                    Case RegStatus.InTimedTrial
                        ._parent.SetRegistrationStatus(RegStatus.InTimedTrial, ba)
                    Case RegStatus.Registered
                        'ok do nothing
                End Select
            End With
        End Sub
        ''' <summary>
        ''' _lastInc is passed ByRef so DateHandler can record when the last step was taken.
        ''' </summary>
        Public Sub IncToCurrent()
            _DateHandler.IncToCurrent(_lastInc)
        End Sub

        ''' <summary>
        ''' Always throws, after logging, telling the server on a separate connection, and giving
        ''' the parent the error code.
        ''' </summary>
        Private Sub HandleRegException(stat As RegStatus, ba As ByteAppender, Regserr As RegErrors)
            Dim rex = RegistrationException.Buidexception("Checkreg", stat, Regserr)
            With _parent
                .LogException("HandleRegException", rex)
                ._con.SendServiceExceptionOpenClose(_DateHandler.RegCurrentDate, stat, Regserr)
                ._parent.SetRegistrationStatus(Regserr, ba)
                Throw rex
            End With
        End Sub

        ''' <summary>
        ''' Sets the first reset time and then judges any saved reply. With nothing saved, it uses
        ''' the clock as the registration date and asks the server, and Checkreg throws
        ''' UnknownRegStatus if nothing is stored even then. With saved data, the registration date
        ''' becomes the later of the clock and the saved date.
        ''' </summary>
        Public Sub Init(Optional bcheckforfail As Boolean = True)

            With _DateHandler
                .InitLastReset()
                Dim ba = _DataStorer.GetSavedData


                If ba IsNot Nothing Then
                    ' An empty saved array skips every check and sends nothing.
                    If ba.Length > 0 Then

                        Dim ad = New ServerReply.ApplicationandRegdata
                        Dim x As New ByteAppender(ba)
                        ad.Decryptencbytes(x, _parent._Sitename, 0)
                        .CheckCurrentDateSetReg(ad.RegCurrentDate)
                        Dim stat = ad.GetRegStatus(.RegCurrentDate)
                        If stat = RegStatus.OutOfTrial OrElse
                                ad.Regserr <> RegErrors.noerror Then

                            ' A bad saved state is refreshed from the server only when it is more
                            ' than an hour old. For example, with a saved date of 09:00 and a
                            ' registration date of 10:30, 10:00 is before 10:30, so a check is
                            ' sent.
                            If ad.RegCurrentDate.AddHours(1) < .RegCurrentDate Then
                                _parent.SendRegcheck(.RegCurrentDate)
                            End If
                            If bcheckforfail Then
                                If ad.Regserr <> RegErrors.noerror Then
                                    HandleRegException(stat, x, ad.Regserr)
                                Else
                                    ' The trial runs out when the registration date is more than
                                    ' 30 days after the last server date that was saved.
                                    If _DateHandler.RegCurrentDate > ad.ServerDate.AddDays(30) Then
                                        HandleRegException(RegStatus.OutOfTrial, x, ad.Regserr)
                                    End If
                                    'end of server trial
                                End If
                            End If
                        End If
                    End If

                Else
                    .CheckCurrentDateSetReg()
                    _parent.SendRegcheck(.RegCurrentDate)
                End If
            End With
        End Sub

        ''' <summary>
        ''' Judges what was actually stored, not the reply in hand. A saved error throws, and so
        ''' does a registration date more than 30 days after the stored server date; that means the
        ''' client needs a fresh server reply at least every 30 days. HandleRegStatus may itself
        ''' throw first.
        ''' </summary>
        Public Sub Checkreg()
            With _parent
                Dim ba = _DataStorer.GetSavedData

                If ba Is Nothing Then
                    ._parent.SetRegistrationStatus(RegStatus.UnknownRegStatus, Nothing)
                    Throw New RegistrationException("Checkreg", RegStatus.UnknownRegStatus)
                Else

                    Dim ad = New ServerReply.ApplicationandRegdata
                    Dim x As New ByteAppender(ba)
                    ad.Decryptencbytes(x, _parent._Sitename, 0)
                    Dim stat = ad.GetRegStatus(_DateHandler.RegCurrentDate)
                    HandleRegStatus(stat, x)
                    If ad.Regserr <> RegErrors.noerror Then
                        HandleRegException(stat, x, ad.Regserr)
                    Else
                        If _DateHandler.RegCurrentDate > ad.ServerDate.AddDays(30) Then
                            HandleRegException(RegStatus.OutOfTrial, x, ad.Regserr)
                        End If
                    End If
                End If
            End With
        End Sub

        ''' <summary>
        ''' Saves and reads the reply bytes built by GetApplicationRegBa for the site name and the
        ''' current registration date; readers decode them with Decryptencbytes under the same site
        ''' name.
        ''' </summary>
        Public Class DataStorer
            Private _grandparent As ClientRegistrationServiceFuncs
            Private _parent As RegDateUpdater
            Public Sub New(parent As RegDateUpdater, grandparent As ClientRegistrationServiceFuncs)
                _parent = parent
                _grandparent = grandparent

            End Sub


            ''' <summary>
            ''' The second store is written only when the first one fails, so the store not used can
            ''' keep older data.
            ''' </summary>
            Friend Sub SavReplydata(rd As ServerReply.ReplyData)
                If SAVETOREGFIRST Then
                    If SaveReceiveDatatoreg(rd) Then

                    Else
                        SavetoFile(rd)
                    End If
                Else
                    If SavetoFile(rd) Then

                    Else

                        SaveReceiveDatatoreg(rd)
                    End If

                End If
            End Sub

            Private Function SaveReceiveDatatoreg(rd As ServerReply.ReplyData) As Boolean
                Try
                    _grandparent._registry.SaveLastReceivedData(rd.ApplicationGroup,
                                                                rd.GetApplicationRegBa(_grandparent._Sitename,
                                                                                       _parent._DateHandler.RegCurrentDate))
                    Return True
                Catch ex As Exception
                    Dim x = ex.GetType.Name
                    _grandparent.LogException("Error saving replydata to registry " & x, ex)
                End Try

                Return False
            End Function

            ''' <summary>
            ''' Reads the whole file in one call and returns Nothing if it is missing or cannot be
            ''' read.
            ''' </summary>
            Private Function ReteiveFromFile() As Byte()
                Dim bar As Byte() = Nothing
                Try
                    ' Read bytes from the file


                    Dim fn = New FileInfo($"{_grandparent._parent.ApplicationGroup.ToString}.ngo").GetApplicationFile("PrirobexUpgrader")
                    If File.Exists(fn) Then

                        Using f As New FileStream(fn, FileMode.Open)
                            Using br As New BinaryReader(f)

                                Dim bytes = br.ReadBytes(CInt(f.Length))
                                bar = bytes
                            End Using
                        End Using

                    Else
                        _grandparent.LogAlways(fn & " " & " does not exist why not ?")
                    End If
                Catch ex As Exception
                    _grandparent.LogException("Error  retrieving encrypted data from file ", ex)
                End Try

                Return bar
            End Function

            Private Function SavetoFile(rd As ServerReply.ReplyData) As Boolean

                Try
                    Dim fn = New FileInfo($"{_grandparent._parent.ApplicationGroup.ToString}.ngo").GetApplicationFile("PrirobexUpgrader")
                    Using fs As FileStream = New FileStream(fn, FileMode.OpenOrCreate)
                        Using bw As BinaryWriter = New BinaryWriter(fs)
                            bw.Write(rd.GetApplicationRegBa(_grandparent._Sitename, _parent._DateHandler.RegCurrentDate).Buff)
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    _grandparent.LogException("Error saving replydata to file  ", ex)
                End Try
                Return False
            End Function

            ''' <summary>
            ''' Returns Nothing only when neither store gives data, and Checkreg turns that into
            ''' UnknownRegStatus.
            ''' </summary>
            Friend Function GetSavedData() As Byte()
                Dim ba As Byte()
                If SAVETOREGFIRST Then

                    Dim msg = ""
                    ba = _grandparent._registry.GetLastReceived(_grandparent._parent.ApplicationGroup.ToString, msg)
                    If ba Is Nothing Then
                        _grandparent.LogAlways(msg)
                        ba = ReteiveFromFile()
                    End If

                Else
                    ba = ReteiveFromFile()
                    If ba Is Nothing Then

                        Dim msg = ""
                        ba = _grandparent._registry.GetLastReceived(_grandparent._parent.ApplicationGroup.ToString, msg)


                    End If
                End If
                Return ba
            End Function

            Public Sub DeletFile()
                Try
                    Dim fn = New FileInfo($"{_grandparent._parent.ApplicationGroup.ToString}.ngo").GetApplicationFile("PrirobexUpgrader")
                    If File.Exists(fn) Then
                        File.Delete(fn)
                        _grandparent.LogAlways("trydelete file " & fn & " " & "Deleted")
                    Else
                        _grandparent.LogAlways("trydelete file " & fn & " " & "not found")
                    End If
                Catch ex As Exception
                    _grandparent.LogException("trydelete file ", ex)
                End Try

            End Sub

            ''' <summary>
            ''' The file is deleted even when clearing the registry fails.
            ''' </summary>
            Public Sub Deregister()
                Try
                    _grandparent._registry.ClearData(_grandparent._parent.ApplicationGroup.ToString)
                    _grandparent._parent.SetRegistrationStatus(RegStatus.UnknownRegStatus, Nothing)
                Catch ex As Exception
                    _grandparent.LogException("trying to update registry to empty buffer ", ex)
                End Try

                DeletFile()
            End Sub
        End Class

        ''' <summary>
        ''' _RegCurrentDate is set from the later of the clock and a known date, or stepped forward
        ''' by IncMinutes. _LastReset marks when the last check was judged due.
        ''' </summary>
        Private Class DateHandler


            ''' <summary>
            ''' Nothing for a Date is Date.MinValue, so the "&lt;&gt; Nothing" tests below check for
            ''' MinValue.
            ''' </summary>
            Private _RegCurrentDate As Date = Nothing
            Private _LastReset As Date = Nothing

            Private _parent As RegDateUpdater

            Public Sub New(parent As RegDateUpdater)
                _parent = parent
            End Sub

            ''' <summary>
            ''' Sets the last reset a random amount into the past, so clients do not all check at
            ''' the same moment. For example, with a 60 minute period and rsec of 600, _LastReset is
            ''' now plus 10 minutes minus 60 minutes, so the first check falls due 10 minutes from
            ''' now.
            ''' </summary>
            Friend Sub InitLastReset()
                If ISTESTING = False Then
                    _LastReset = ResetTimefinder.GetRandomResetTime(ResetPeriodminutes)

                    _parent._parent.LogInDebug("first  reset time to be " & DateFMT.GetLongDate(_LastReset.AddMinutes(ResetPeriodminutes)))
                Else
                    Dim dt = ResetTimefinder.GetRandomResetTime(ResetPeriodminutes)
                    _parent._parent.LogInDebug("first reset time to be not really but notionally cause we are in test mode " & DateFMT.GetLongDate(dt.AddMinutes(ResetPeriodminutes)))
                    _LastReset = Getdate()
                End If
            End Sub


            ''' <summary>
            ''' An injected IDateGetter replaces the system clock, which lets tests control time.
            ''' </summary>
            Friend Function Getdate() As Date
                If _parent.Dategetter IsNot Nothing Then
                    Return _parent.Dategetter.getdate
                Else
                    Return Now
                End If

            End Function

            Private ReadOnly Property ResetPeriodminutes As Integer
                Get
                    Return _parent._parent._con.RegClientSttings.UploadMinutes
                End Get
            End Property

            Friend ReadOnly Property RegCurrentDate As Date
                Get
                    Return _RegCurrentDate
                End Get
            End Property

            ''' <summary>
            ''' CurrentDate comes back as the registration date, or as the clock if none is set. For
            ''' example, with a 60 minute period, a last reset at 10:00 and a clock at 11:00, it
            ''' returns True and moves the last reset to 11:00.
            ''' </summary>
            Public Function ShouldSendCheck(ByRef CurrentDate As Date) As Boolean
                Dim dt = Getdate()
                If _RegCurrentDate <> Nothing Then
                    CurrentDate = _RegCurrentDate
                Else
                    CurrentDate = dt
                End If

                If ISTESTING Then

                    If _LastReset.AddSeconds(15) <= dt Then
                        _LastReset = dt
                        Return True
                    Else
                        Return False
                    End If

                Else
                    If _LastReset.AddMinutes(ResetPeriodminutes) <= dt Then

                        _LastReset = dt
                        Return True
                    Else
                        Return False
                    End If

                End If

            End Function

            ''' <summary>
            ''' Takes the later of the clock and dt. Called with no date, it takes the clock even if
            ''' the stored value was later.
            ''' </summary>
            Public Sub CheckCurrentDateSetReg(Optional dt As Date = Nothing)
                Dim cd = Getdate()
                If dt <> Nothing Then

                    If cd > dt Then
                        _RegCurrentDate = cd

                    Else

                        _RegCurrentDate = dt

                    End If
                Else
                    _RegCurrentDate = cd
                End If
            End Sub

            ''' <summary>
            ''' True only when more than IncMinutes have passed since lastinc, which it then sets to
            ''' the clock.
            ''' </summary>
            Private Function Shouldincrement(ByRef lastinc As Date) As Boolean
                Dim dt = Getdate()
                If dt > lastinc.AddMinutes(_parent.IncMinutes) Then
                    lastinc = Getdate()
                    Return True
                Else
                    Return False
                End If
            End Function

            ''' <summary>
            ''' For example, with IncMinutes at 1: a registration date of 10:00 and a clock of 10:05
            ''' gives 10:05, while a registration date of 10:10 and a clock of 10:05 gives 10:11. So
            ''' the date keeps moving forward even when the clock is behind it.
            ''' </summary>
            Public Sub IncToCurrent(ByRef lastinc As Date)
                If Shouldincrement(lastinc) Then
                    Dim dt = Getdate()
                    If dt > _RegCurrentDate.AddMinutes(_parent.IncMinutes) Then
                        _RegCurrentDate = dt
                    Else
                        _RegCurrentDate = _RegCurrentDate.AddMinutes(_parent.IncMinutes)
                    End If
                End If
            End Sub

            Private Class ResetTimefinder

                ''' <summary>
                ''' get a random reset time reset time should be within the next reset minutes
                ''' </summary>
                ''' <param name="ResetPeriodminutes"></param>
                ''' <returns></returns>
                Public Shared Function GetRandomResetTime(ResetPeriodminutes As Integer) As Date

                    Dim r = New Random
                    ' The upper bound is exclusive, so the random offset stays below
                    ' ResetPeriodminutes times 59 seconds; for 60 minutes that is under 3540
                    ' seconds.
                    Dim rsec = r.Next(ResetPeriodminutes * 59)
                    Dim dt = Now
                    dt = dt.AddSeconds(rsec)
                    Return dt.AddMinutes(-ResetPeriodminutes)

                End Function
            End Class
        End Class
    End Class

#End Region

End Class

''' <summary>
''' Builds one request byte, the site name, "|", the application group, "|", the date in
''' DateFMT.LongDate, and ETX. The constructor calls GetRequestType, so a derived class can change
''' only the first byte.
''' </summary>
Public Class ClientStatusRequest
    Inherits BawithSoc
    Public Const ETX As Byte = 3
    Protected Overridable Function GetRequestType() As RequestTypes
        Return RequestTypes.RegistrationStatus
    End Function


    Public Sub New(siteName As String, ApplicationGroup As String, dtreg As Date)
        MyBase.New()
        Dim bRequestType = GetRequestType()
        Append(CByte(bRequestType))
        Append(siteName)
        Append("|")
        Append(ApplicationGroup)
        Append("|")
        Append(Format(dtreg, DateFMT.LongDate))
        Append(CByte(ETX))
    End Sub

End Class

''' <summary>
''' Byte 1 holds the status and byte 2 the error code, so the text fields start at byte 3. The base
''' constructor uses this StartingLength override when it parses.
''' </summary>
Public Class DecodedServiceException
    Inherits DecodedClientRequest

    Protected Overrides ReadOnly Property StartingLength As Integer
        Get
            Return 3
        End Get
    End Property


    Public Sub New(ba As ByteAppender)
        MyBase.New(ba)

    End Sub

    Public ReadOnly Property Regstat As RegStatus
        Get
            Return CType(_ba.Buff(1), RegStatus)
        End Get
    End Property

    Public ReadOnly Property Regserr As RegErrors
        Get
            Return CType(_ba.Buff(2), RegErrors)
        End Get
    End Property
End Class

''' <summary>
''' Byte 0 is the request type. A trailing ETX is left out of the text, which is split on "|", and
''' any field not present stays as it was. For example, a buffer holding the type, "S|G|D" and ETX
''' is 7 bytes, so bytesleft is 5 and the fields are S, G and D.
''' </summary>
Public Class DecodedClientRequest

    Public RequestType As RequestTypes
    Public SiteName As String = ""
    Public ApplicationGroup As String = ""
    Private _ClientDateOnRequest As String
    Private _StartingLength As Integer = 1
    Protected _ba As ByteAppender
    Protected Overridable ReadOnly Property StartingLength As Integer
        Get
            Return _StartingLength
        End Get
    End Property


    Public Sub New(ba As ByteAppender)
        _ba = ba
        RequestType = CType(ba.Buff(0), RequestTypes)
        Dim bytesleft As Integer
        If ba.Buff(ba.Length - 1) = ClientStatusRequest.ETX Then
            bytesleft = ba.Length - (StartingLength + 1)
        Else
            bytesleft = ba.Length - StartingLength
        End If
        Dim arr = ba.GetStringAt(StartingLength, bytesleft).Split(CType("|", Char))
        If arr.Length > 0 Then
            SiteName = arr(0)
        End If
        If arr.Length > 1 Then
            ApplicationGroup = arr(1)
        End If
        If arr.Length > 2 Then
            _ClientDateOnRequest = arr(2)
        End If
    End Sub

    ''' <summary>
    ''' If parsing fails, TryParseExact leaves dt as Date.MinValue, and that value is returned.
    ''' </summary>
    Public ReadOnly Property ClientDateOnRequest As Date
        Get
            Dim dt As New Date
            Date.TryParseExact(_ClientDateOnRequest, DateFMT.LongDate, System.Globalization.CultureInfo.InvariantCulture,
                           Globalization.DateTimeStyles.None, dt)
            Return dt

        End Get
    End Property
End Class

End Namespace
