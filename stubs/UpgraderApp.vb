' Stand-in for the outside UpgraderApp library: only the members SULogic calls. Values live in the
' current user's registry under Software\UpgraderApp.
Imports Microsoft.Win32
Imports CR.Bytes

Namespace UpgraderApp
    Public Class Reg
        Private Const KEYPATH As String = "Software\UpgraderApp"
        Private _UpgraderSettingsPath As String

        Public Sub New()
            Using key = Registry.CurrentUser.OpenSubKey(KEYPATH)
                If key IsNot Nothing Then _UpgraderSettingsPath = CStr(key.GetValue("UpgraderSettingsPath", ""))
            End Using
        End Sub

        ''' <summary>"" when none is stored; setting it stores it at once.</summary>
        Public Property UpgraderSettingsPath As String
            Get
                Return If(_UpgraderSettingsPath, "")
            End Get
            Set(value As String)
                _UpgraderSettingsPath = value
                WriteAll()
            End Set
        End Property

        Public Sub WriteAll()
            Using key = Registry.CurrentUser.CreateSubKey(KEYPATH)
                key.SetValue("UpgraderSettingsPath", UpgraderSettingsPath)
            End Using
        End Sub

        ''' <summary>Keeps the group's last reply, replacing the one before.</summary>
        Public Sub SaveLastReceivedData(group As String, ba As ByteAppender)
            Using key = Registry.CurrentUser.CreateSubKey(KEYPATH & "\LastReceived")
                key.SetValue(group, ba.Buff, RegistryValueKind.Binary)
            End Using
        End Sub

        ''' <summary>Nothing, with msg saying why, when the group has no reply stored.</summary>
        Public Function GetLastReceived(group As String, ByRef msg As String) As Byte()
            Using key = Registry.CurrentUser.OpenSubKey(KEYPATH & "\LastReceived")
                Dim value = If(key Is Nothing, Nothing, TryCast(key.GetValue(group), Byte()))
                If value Is Nothing Then msg = "no data received for " & group
                Return value
            End Using
        End Function

        ''' <summary>Removes the group's stored reply.</summary>
        Public Sub ClearData(group As String)
            Using key = Registry.CurrentUser.CreateSubKey(KEYPATH & "\LastReceived")
                key.DeleteValue(group, False)
            End Using
        End Sub
    End Class
End Namespace

Namespace UpgraderApp.Registration
    Public Enum RegStatus
        UnknownRegStatus
        Registered
        GracePeriod
        Expired
        NeverRegistered
        Decryption_Error
        Require_connection_to_website
        HostNotRegistered
        NoRegValue
        OutOfTrial
        InTimedTrial
        Anyexception
    End Enum

    Public Enum RegErrors
        noerror
        EncryptionErr
        Registration_No_Sitename_Record
        Registration_No_Sitename_Stored
        Registration_dont_contain_application
        Registration_SiteName_Changed
    End Enum

    Public Class RegistrationException
        Inherits Exception

        Public Sub New(msg As String, stat As RegStatus)
            MyBase.New(msg & " " & stat.ToString)
        End Sub

        Public Shared Function Buidexception(msg As String, stat As RegStatus, err As RegErrors) As RegistrationException
            Return New RegistrationException(msg & " " & err.ToString, stat)
        End Function
    End Class

    ''' <summary>Gives the date the registration check works with.</summary>
    Public Interface IDateGetter
        Function getdate() As Date
    End Interface
End Namespace
