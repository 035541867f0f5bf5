' Reads and builds registration data for a site. ReplyData takes a raw reply buffer, splits off
' bytes past the declared reply length and reads the application group. When the reply's error
' byte is EncryptionErr, it passes the rest to Encryptedbase.Decryptencbytes. That method decrypts
' a pipe-separated string with the site name, fills the start date, day counts, forever flag and
' server date, and lets subclasses read more fields through UnpacSarrRemainder.
' ApplicationandRegdata adds an error code and a stored current date; GetApplicationRegBa writes
' that same seven-field layout, so DecryptapplicationBa can read it back, and GetRegStatus turns
' the fields into a status for a day.
Imports SULogic.RegService
Imports UpgraderApp.Registration
Imports COMMPRotocol.ClientServerMsgs
Imports CodeEx.Encryption
Imports CR
Imports CR.Bytes
Imports SyncProtocol.Enums

Namespace RegService
    Public Class ServerReply
        Inherits ByteAppender

        Public Const ETX As Byte = 3
        ''' <summary>
        ''' Offset where the variable part of a reply begins: the application group string starts
        ''' here and the encrypted block follows it.
        ''' </summary>
        Public Const NON_VARIABLE_LEN As Integer = 10


        Public Enum ReplyTypes
            ''' <summary>
            ''' Tied to the request number, so a reply type byte can be compared with the request
            ''' that produced it.
            ''' </summary>
            RegistrationStatus = RequestTypes.RegistrationStatus
        End Enum


        ''' <summary>
        ''' Holds the decrypted registration fields; they keep their defaults (zero, False,
        ''' 1/1/1900) when a field is absent.
        ''' </summary>
        Public Class Encryptedbase
            Public NumberofDays As Integer
            Public graceperiodDays As Integer
            Public isforever As Boolean
            Public ServerDate As Date = #1/1/1900#
            Public datestarted As Date = #1/1/1900#

            ''' <summary>
            ''' Set by any field that fails to parse, by a short field list or by any exception
            ''' during decryption; GetRegStatus then reports Decryption_Error.
            ''' </summary>
            Protected _DecrytionFail As Boolean
            Public Overridable Property Regserr() As RegErrors

            ''' <summary>
            ''' Set when there is nothing to decrypt; GetRegStatus reports NeverRegistered once the
            ''' server-date check has passed.
            ''' </summary>
            Protected NoData As Boolean

            ''' <summary>
            ''' Least number of pipe-separated fields a valid string must have; subclasses that read
            ''' more fields raise it.
            ''' </summary>
            Protected Overridable ReadOnly Property ExpectedArrayCount As Integer
                Get
                    Return 5
                End Get
            End Property


            ''' <summary>
            ''' Fields are read by position: 0 start date, 1 day count, 2 grace days, 3 forever
            ''' flag, 4 server date. A missing trailing field leaves its default, but the count
            ''' check at the end still flags it.
            ''' </summary>
            Public Overridable Sub Decryptencbytes(ba As ByteAppender, sitename As String, startPos As Integer)

                Try
                    If ba.Length = 0 Then
                        NoData = True
                        Exit Sub
                    End If
                    ' Only bytes from startPos on are decrypted, so a caller can skip a plain
                    ' header such as ReplyData's application group.
                    Dim decstr As String = FancyCrypt.DecryptAsString(ba.GetBuffendAt(startPos), sitename)
                    Dim sarr() As String = decstr.Split("|"c)
                    Dim ind As Integer = 0
                    If sarr.Length > ind Then
                        If Date.TryParseExact(sarr(ind), DateFMT.ShortDate, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, datestarted) = False Then _DecrytionFail = True
                    End If
                    ind += 1
                    If sarr.Length > ind Then
                        If IsNumeric(sarr(ind)) Then
                            NumberofDays = CInt(sarr(ind))
                        Else
                            _DecrytionFail = True
                        End If
                    End If
                    ind += 1
                    If sarr.Length > ind Then
                        If IsNumeric(sarr(ind)) Then
                            graceperiodDays = CInt(sarr(ind))
                        Else
                            _DecrytionFail = True
                        End If
                    End If
                    ind += 1
                    If sarr.Length > ind Then
                        ' Boolean.Parse throws on text other than True or False, and the catch
                        ' below turns that into a decryption failure.
                        isforever = Boolean.Parse(sarr(ind))
                    End If
                    ind += 1
                    If sarr.Length > ind Then
                        If Date.TryParseExact(sarr(ind), DateFMT.ShortDate, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ServerDate) = False Then _DecrytionFail = True
                    End If

                    ' ind is 4 here and is passed ByRef, so a subclass continues at the next
                    ' field.
                    UnpacSarrRemainder(sarr, ind)

                    If sarr.Length < ExpectedArrayCount Then _DecrytionFail = True

                Catch ex As System.Exception
                    _DecrytionFail = True
                End Try
            End Sub

            ''' <summary>
            ''' Base layout has no extra fields; overrides must advance lastindex before each read.
            ''' </summary>
            Protected Overridable Sub UnpacSarrRemainder(sarr() As String, ByRef lastindex As Integer)

            End Sub

            ''' <summary>
            ''' Reads the seven-field layout written by GetApplicationRegBa from offset 0 of a whole
            ''' encrypted buffer.
            ''' </summary>
            Public Shared Function DecryptapplicationBa(buff() As Byte, sitename As String) As ApplicationandRegdata
                Dim ba As New ByteAppender(buff)
                Dim erd As New ApplicationandRegdata
                erd.Decryptencbytes(ba, sitename, 0)
                Return erd
            End Function

            Public Overrides Function ToString() As String
                Return " RegError: " & Regserr.ToString & " Datestarted: " & Format(datestarted, DateFMT.ShortDate) & " NumberofDays: " & CStr(NumberofDays) & " GraceperiodDays: " & CStr(graceperiodDays) & " isforever: " & CStr(isforever) & " ServerDate: " & Format(ServerDate, DateFMT.ShortDate) & " DecrytionFail: " & CStr(_DecrytionFail)
            End Function


            Public Function GetApplicationRegBa(siteName As String, regcurrentdate As Date) As ByteAppender
                ' Field order and date formats must match Decryptencbytes plus
                ' ApplicationandRegdata.UnpacSarrRemainder, or reading it back sets the failure
                ' flag.
                Dim regstr As String = Format(datestarted, DateFMT.ShortDate) & "|" & CStr(NumberofDays) & "|" & CStr(graceperiodDays) & "|" & CStr(isforever) & "|" & Format(ServerDate, DateFMT.ShortDate) & "|" & Regserr.ToString & "|" & Format(regcurrentdate, DateFMT.LongDate)

                Dim encbuff() As Byte = CodeEx.Encryption.FancyCrypt.EncryptStringToBytes(regstr, siteName)
                Return New ByteAppender(encbuff)
            End Function


            ''' <summary>
            ''' Start date plus paid days plus grace days; for a start at day 0 with 30 days and 7
            ''' grace days this is day 37.
            ''' </summary>
            Public ReadOnly Property ExpiryDate() As Date
                Get
                    Return datestarted.AddDays(NumberofDays).AddDays(graceperiodDays)
                End Get
            End Property

            ''' <summary>
            ''' Start date plus paid days only; day 30 in the same example.
            ''' </summary>
            Public ReadOnly Property EndRegdate() As Date
                Get
                    Return datestarted.AddDays(NumberofDays)
                End Get
            End Property
            ''' <summary>
            ''' Default property, so obj(dt) returns this; CInt rounds the fractional day count to
            ''' the nearest integer, with halves going to the even number.
            ''' </summary>
            Default Public ReadOnly Property DaysToExpiry(dt As Date) As Integer
                Get
                    Return CInt((ExpiryDate - dt).TotalDays)
                End Get
            End Property

            Public ReadOnly Property DaysToRegEnd(dt As Date) As Integer
                Get
                    Return CInt((EndRegdate - dt).TotalDays)
                End Get
            End Property


            ''' <summary>
            ''' Order matters: a server date more than 30 days before dt wins over every other
            ''' status. After that, with a 30-day term and 7 grace days, day 30 is Registered, day
            ''' 31 is GracePeriod and day 38 is Expired.
            ''' </summary>
            Public Overridable Function GetRegStatus(dt As Date) As RegStatus
                If ServerDate.AddDays(30) < dt Then
                    Return RegStatus.Require_connection_to_website
                ElseIf NoData Then
                    Return RegStatus.NeverRegistered
                ElseIf _DecrytionFail Then
                    Return RegStatus.Decryption_Error
                ElseIf isforever Then
                    Return RegStatus.Registered
                End If

                Dim endofregistrationdate As Date = datestarted.AddDays(NumberofDays)
                If dt > endofregistrationdate.AddDays(graceperiodDays) Then
                    Return RegStatus.Expired
                ElseIf dt > endofregistrationdate Then
                    Return RegStatus.GracePeriod
                Else
                    Return RegStatus.Registered
                End If
            End Function

        End Class

        ''' <summary>
        ''' Registration record with two extra fields: the error code name and a current date in
        ''' long format.
        ''' </summary>
        Public Class ApplicationandRegdata
            Inherits Encryptedbase


            Public Property RegCurrentDate As Date = #1/1/1900#

            Protected Overrides ReadOnly Property ExpectedArrayCount As Integer
                Get
                    Return 7
                End Get
            End Property

            ''' <summary>
            ''' Reads field 5 as a RegErrors name and field 6 as the stored current date; a bad
            ''' value in either sets the failure flag.
            ''' </summary>
            Protected Overrides Sub UnpacSarrRemainder(sarr() As String, ByRef lastindex As Integer)
                lastindex += 1
                If sarr.Length > lastindex Then
                    Dim regError As String = sarr(lastindex)
                    If [Enum].TryParse(regError, Me.Regserr) = False Then
                        _DecrytionFail = True
                    End If
                End If

                lastindex += 1
                If sarr.Length > lastindex Then
                    If Date.TryParseExact(sarr(lastindex), DateFMT.LongDate, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, RegCurrentDate) = False Then
                        _DecrytionFail = True
                    End If
                End If


            End Sub


            ''' <summary>
            ''' A stored current date replaces the caller's date, so dt only counts when none was
            ''' decrypted.
            ''' </summary>
            Public Overrides Function GetRegStatus(dt As Date) As RegStatus
                If RegCurrentDate <> #1/1/1900# Then

                    Return MyBase.GetRegStatus(RegCurrentDate)
                End If

                Return MyBase.GetRegStatus(dt)
            End Function


            ''' <summary>
            ''' Same choice as GetRegStatus, but it falls back to the machine clock.
            ''' </summary>
            Private Function Getdate() As Date

                If RegCurrentDate <> #1/1/1900# Then
                    Return RegCurrentDate
                End If
                Return Now
            End Function


            Public Overrides Function ToString() As String
                Return MyBase.ToString & " RegCurrentDate: " & Format(RegCurrentDate, DateFMT.LongDate) & " DecrytionFail: " & CStr(_DecrytionFail) & " RegSerr: " & Regserr.ToString & " Status " & GetRegStatus(Now).ToString
            End Function

            ''' <summary>
            ''' Site-related errors return their text without touching rs; otherwise rs gets the
            ''' computed status. A status with no case here, such as Require_connection_to_website,
            ''' gives an empty string.
            ''' </summary>
            Public Function GetDisplayString(ByRef rs As RegStatus) As String
                Dim curdt As Date = Getdate()
                Select Case Regserr
                    Case RegErrors.Registration_No_Sitename_Record
                        Return "Registration. No site record"
                    Case RegErrors.Registration_No_Sitename_Stored
                        Return "Registration. No site name stored"
                    Case RegErrors.Registration_dont_contain_application
                        Return "Registration. No application group registerd"
                    Case RegErrors.Registration_SiteName_Changed
                        Return "Registration. Site name changed"
                    Case Else
                        rs = GetRegStatus(curdt)
                        Dim d As Integer
                        Select Case rs
                            Case RegStatus.GracePeriod
                                d = Me.DaysToExpiry(curdt)
                                ' Chooses the singular wording when exactly one day is left.
                                If d = 1 Then
                                    Return "Registration in grace period " & CStr(d) & " day to expiry "
                                Else
                                    Return "Registration in grace period " & CStr(d) & " days to expiry "
                                End If

                            Case RegStatus.Decryption_Error
                                Return "Registration decryption error contact Prirobex to re-register. "
                            Case RegStatus.Expired
                                Return "Registration expired. Contact Prirobex to re-register. "
                            Case RegStatus.Registered
                                d = Me.DaysToRegEnd(curdt)
                                If d = 1 Then
                                    Return "Registered. " & CStr(d) & " day to end of registration "
                                Else
                                    Return "Registered. " & CStr(d) & " days to end of registration "
                                End If
                            Case RegStatus.NeverRegistered
                                Return "Never registered. Contact Prirobex to register."
                        End Select
                        Return ""
                End Select
            End Function
        End Class


        ''' <summary>
        ''' One reply message parsed from a byte buffer; bytes beyond the declared reply length are
        ''' kept in RemainingBuff for the next message.
        ''' </summary>
        Public Class ReplyData
            Inherits Encryptedbase
            Public ReplyLen As Integer
            Public ReplyType As ReplyTypes
            Public RemainingBuff() As Byte
            Public IsComplete As Boolean
            Private _ba As ByteAppender

            Public ApplicationGroup As String

            Sub New(ba As ByteAppender, siteName As String)
                _ba = ba
                setdata(siteName)
            End Sub

            ''' <summary>
            ''' Needs at least 5 bytes to read the length. A buffer longer than ReplyLen is cut to
            ''' ReplyLen and its tail saved; an equal one is complete; a shorter one stays
            ''' incomplete, with RemainingBuff holding the whole buffer.
            ''' </summary>
            Protected Sub setdata(siteName As String)
                If _ba.Length > 1 Then
                    ReplyType = CType(_ba.Buff(MsgPositions.MsgType), ReplyTypes)
                    If _ba.Length > 4 Then
                        ReplyLen = _ba.GetIntAt(MsgPositions.Application)

                        If _ba.Length > ReplyLen Then
                            RemainingBuff = _ba.GetBuffendAt(ReplyLen)
                            _ba.Cut(ReplyLen)
                            IsComplete = True
                        ElseIf _ba.Length = ReplyLen Then
                            IsComplete = True
                        Else
                            RemainingBuff = _ba.Buff
                        End If
                    End If

                    If IsComplete Then
                        ' The application group length is an integer at offset 6; the name runs
                        ' from offset 10, and the encrypted block starts right after it.
                        Dim n_appLen As Integer = _ba.GetIntAt(6)
                        ' Strict test: at least one byte must follow the name. With 60 bytes and a
                        ' length of 8, 8 < 50, the name takes bytes 10 to 17 and decryption starts
                        ' at 18.
                        If n_appLen < _ba.Length - NON_VARIABLE_LEN Then
                            ApplicationGroup = _ba.GetStringAt(NON_VARIABLE_LEN, n_appLen)
                            ' Decryption only runs when the reply's error byte equals
                            ' EncryptionErr; any other code sets NoData.
                            If Regserr = RegErrors.EncryptionErr Then
                                Decryptencbytes(_ba, siteName, NON_VARIABLE_LEN + n_appLen)
                            Else
                                NoData = True
                            End If
                        Else
                            NoData = True
                        End If
                    End If
                End If

            End Sub

            ''' <summary>
            ''' Re-runs parsing on the buffer held since construction.
            ''' </summary>
            Public Sub Append(ba As ByteAppender, siteName As String)
                setdata(siteName)
            End Sub

            Public Overrides Function ToString() As String
                Return "Aplication Group: " & ApplicationGroup & " RegError: " & Regserr.ToString & " Datestarted: " & Format(datestarted, DateFMT.ShortDate) & " NumberofDays: " & CStr(NumberofDays) & " GraceperiodDays: " & CStr(graceperiodDays) & " isforever: " & CStr(isforever) & " ServerDate: " & Format(ServerDate, DateFMT.ShortDate)
            End Function


            ''' <summary>
            ''' The value always comes from one byte of the reply buffer, so assignments have no
            ''' effect.
            ''' </summary>
            Public Overrides Property Regserr As RegErrors
                Get
                    Return CType(_ba.Buff(MsgPositions.Filesize), RegErrors)
                End Get
                Set(value As RegErrors)
                End Set
            End Property

        End Class


    End Class
End Namespace
