' Keeps a persisted XML catalogue of upgradable applications: each DirectoryFiles entry describes
' one application folder and its versioned file, and one extra entry describes the upgrader
' itself. Deserialise reads the catalogue from the settings folder named in the registry, then
' links every entry back to its DirectoryPathInfo so entries can save the catalogue themselves.
' Callers look up an entry by application name or by the upgrader flag. From that entry they get
' file lists, sizes, versions, service names and request or installer arguments. Methods that
' change entries, such as exclusion updates or client-flag clean-up, write the whole catalogue
' back through Serialise. DirectoryBase holds the folder, version-file and filter logic that
' DirectoryFiles extends with a remembered list of excluded file names.
Imports System.IO
Imports CR
Imports CR.Serialisation
Imports CR.Reg
Imports CR.Logging

''' <summary>
''' has its own file , to store information about different applications that may be upgraded in different directories
'''  retrieves Manageing application
''' its nother way to store the shut down path
''' </summary>
Public Class DirectoryPathInfo

    Public Const DEFAULTPATH = "D:\Program Files (x86)\PrirobexUpgrader"

    Protected Shared _UpgraderSettingsPath As String


    ''' <summary>
    ''' Default entry for the upgrader, rooted at DEFAULTPATH; it is replaced by the Upgrader
    ''' property when a saved catalogue is read back.
    ''' </summary>
    Protected _Upgrader As New DirectoryFiles(DEFAULTPATH, "Prirobex Upgrader.exe")

    Private _DirectoryList As List(Of DirectoryFiles)

    Private _OtherfilePaths As List(Of ApplicationandPath)

    ''' <summary>
    ''' Shared by every instance and shared method; its Path is reassigned right before each read or
    ''' write, so the target file is whatever the last caller set.
    ''' </summary>
    Protected Shared _ser As New CR.Serialisation.XMLSerialise

    ''' <summary>
    ''' Both lists start empty, so a new catalogue has no application entries until they are added
    ''' or deserialised.
    ''' </summary>
    Public Sub New()
        DirectoryList = New List(Of DirectoryFiles)

        OtherfilePaths = New List(Of ApplicationandPath)

    End Sub


    ''' <summary>
    ''' A DirectoryList entry whose Name equals applicationname overrides the upgrader choice even
    ''' when isupgraderfiles is True. The catalogue is saved, and True returned, only when the entry
    ''' accepts the file name as a new exclusion.
    ''' </summary>
    Public Function AddToExcludedFiles(isupgraderfiles As Boolean, applicationname As String, filename As String) As Boolean
        Dim df As DirectoryFiles = Nothing
        If isupgraderfiles Then df = _Upgrader
        For Each d In DirectoryList
            If d.Name = applicationname Then
                df = d
                Exit For
            End If
        Next
        If df IsNot Nothing Then
            If df.AddToExcludedFiles(filename) Then
                Dim serr = ""
                Serialise(serr)
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the first entry whose Name matches exactly (case-sensitive), or Nothing; the
    ''' overload further down does the same with its parameters in the opposite order.
    ''' </summary>
    Public Function GetDf(isupgrader As Boolean, application As String) As DirectoryFiles
        If isupgrader Then
            Return _Upgrader
        Else
            For Each d In DirectoryList
                If d.Name = application Then
                    Return d
                End If
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns False when no entry matches; otherwise it uses the entry's case-sensitive prefix
    ''' test.
    ''' </summary>
    Public Function IsExcludedByStartname(isupgrader As Boolean, filename As String, application As String) As Boolean
        Dim df = GetDf(isupgrader, application)
        If df Is Nothing Then
            Return False
        Else
            Return df.IsExcludedByStartname(filename)
        End If
    End Function
    ''' <summary>
    ''' For an application, builds FileDirectory plus ApplicationToShutDown plus ".exe", e.g. "Svc"
    ''' gives FileDirectory\Svc.exe. serr is set to " apptoshutdownblank" when the name is empty, or
    ''' to " no application found" when no entry matches; both cases return Nothing. For upgrader
    ''' files, the upgrader's version file itself is returned.
    ''' </summary>
    Public Function GetFileInfoApplicationToShutDown(applicationName As String, isupgraderFiles As String, ByRef serr As String) As FileInfo
        If isupgraderFiles Then
            Return _Upgrader.FileWithVersionFileInfo
        Else
            For Each d In DirectoryList
                If applicationName = d.Name Then
                    Dim appname As String = d.ApplicationToShutDown
                    If appname <> "" Then
                        Dim path = System.IO.Path.Combine(d.FileDirectory, appname & ".exe")
                        Return New FileInfo(path)
                    Else
                        serr = " apptoshutdownblank"
                        Return Nothing
                    End If
                End If
            Next

        End If
        serr = " no application found"
        Return Nothing
    End Function
    ''' <summary>
    ''' the applicationname is the application with the file name of the version file to be updated for 
    ''' </summary>
    ''' <param name="ApplicationName"></param>
    ''' <param name="isupgraderFiles">if exe starts with 'SULogic.... then true</param>
    Public Function GetApplicationToShutDown(ApplicationName As String, isupgraderFiles As Boolean)
        ' When an entry is found, its Name is returned, which equals the ApplicationName passed
        ' in; "" signals no match.
        If isupgraderFiles Then
            Return _Upgrader.Name
        Else
            For Each d In DirectoryList
                If ApplicationName = d.Name Then Return d.Name
            Next
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Every entry with a matching name is reverted, not only the first one, and errors come back
    ''' through serr.
    ''' </summary>
    Public Sub RevertToPrevious(isupgrader As Boolean, appname As String, ByRef serr As String)
        If isupgrader Then
            _Upgrader.RevertToPrevious(serr)
        Else
            For Each d In DirectoryList
                If d.Name = appname Then
                    d.RevertToPrevious(serr)
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Names come back in DirectoryList order; duplicates are kept.
    ''' </summary>
    Public Function GetAllAplicationNames() As List(Of String)
        Dim lst As New List(Of String)
        For Each d In DirectoryList
            lst.Add(d.Name)
        Next
        Return lst
    End Function

    Public Function GetUpgraderServicename() As String
        Return _Upgrader.ServiceToRestartName
    End Function
    ''' <summary>
    ''' Returns Nothing rather than "" when no entry has this name.
    ''' </summary>
    Public Function GetServiceName(appname As String) As String
        For Each d In DirectoryList
            If d.Name = appname Then
                Return d.ServiceToRestartName
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads the folder from the registry on each call. When the registry value is blank, the
    ''' getter creates the default folder, stores it in the registry, writes an empty catalogue
    ''' there and returns DEFAULTPATH, so the first read on a new machine has side effects.
    ''' </summary>
    Public Shared Property UpgraderSettingsPath As String
        Get
            Dim reg As New UpgraderApp.Reg
            If reg.UpgraderSettingsPath = "" Then
                CreateDirectoryInfoandreg()
                Return DEFAULTPATH
            End If
            Return reg.UpgraderSettingsPath
        End Get
        Set(value As String)
            Dim reg As New UpgraderApp.Reg
            reg.UpgraderSettingsPath = value
        End Set
    End Property
    ''' <summary>
    ''' Writes an empty catalogue named UpgraderDirectorySettings.xml under DEFAULTPATH. The new
    ''' DirectoryPathInfo does not read UpgraderSettingsPath, so building it here does not re-enter
    ''' the property getter.
    ''' </summary>
    Public Shared Sub CreateDirectoryInfoandreg()
        Dim reg As New UpgraderApp.Reg
        Directory.CreateDirectory(DEFAULTPATH)
        reg.UpgraderSettingsPath = DEFAULTPATH
        reg.WriteAll()
        Dim dp As New DirectoryPathInfo
        Dim file As System.IO.FileInfo = New FileInfo("UpgraderDirectorySettings.xml").Combine(DEFAULTPATH)
        _ser.Path = file.FullName
        _ser.Serialise(dp)

    End Sub
    Public Property Upgrader As DirectoryFiles
        Get
            Return _Upgrader
        End Get
        Set(value As DirectoryFiles)
            _Upgrader = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps the first entry flagged as an upgrade client and clears the flag on later ones.
    ''' Example: with A, B and C all flagged, count reaches 1 at A (kept), 2 at B (cleared) and 3 at
    ''' C (cleared). Because the final count is greater than 1, the catalogue is saved. When at most
    ''' one entry is flagged, nothing changes and nothing is written.
    ''' </summary>
    Public Sub SetOnlyOneMaxToactasClient()
        Dim count As Integer
        For Each df In DirectoryList
            If df.ServiceRunsasUpgradeClient Then
                count += 1
                If count > 1 Then
                    df.ServiceRunsasUpgradeClient = False


                End If
            End If
        Next

        If count > 1 Then
            Dim serr = ""
            Serialise(serr) 'save
        End If
    End Sub
    ''' <summary>
    ''' Clears the client flag on every entry except the named one, and saves only when at least one
    ''' flag was actually changed.
    ''' </summary>
    Private Sub SetOtherApplicationsNotToRunasClient(application As String)
        Dim saveneeded As Boolean
        For Each df In DirectoryList
            If df.Name <> application Then
                If df.ServiceRunsasUpgradeClient Then
                    df.ServiceRunsasUpgradeClient = False

                    saveneeded = True
                End If
            End If
        Next

        If saveneeded Then
            Dim serr = ""
            Serialise(serr) 'save
        End If
    End Sub

    ''' <summary>
    ''' Service names are compared case-insensitively. The flag of the first matching entry is
    ''' returned, and each comparison is written to the debug log. When nothing matches, the result
    ''' is False.
    ''' </summary>
    Public Function ServicetoRunsasUpgraderUpgrader(serviceName As String, logger As CR.Logging.ALogBase) As Boolean
        For Each df In DirectoryList
            logger.Logindebug(" Check " & df.ServiceToRestartName & " against " & serviceName)
            If df.ServiceToRestartName.ToUpper = serviceName.ToUpper Then
                logger.Logindebug("ServicetoRunsasUpgraderUpgrader  found correct df runas client = " & df.ServiceRunsasUpgradeClient)

                Return df.ServiceRunsasUpgradeClient

            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Matches on the application name, not the service name, and returns False when no entry
    ''' matches.
    ''' </summary>
    Public Function ServiceRunsasUpgradeServer(application As String) As Boolean
        For Each df In DirectoryList
            If df.Name = application Then


                Return df.ServiceRunsasUpgradeServer

            End If
        Next
        Return False
    End Function
    Public Property DirectoryList As List(Of DirectoryFiles)
        Get
            Return _DirectoryList
        End Get
        Set(value As List(Of DirectoryFiles))
            _DirectoryList = value

        End Set
    End Property
    ''' <summary>
    ''' has its own file  so individual ones can be updated at will
    ''' </summary>
    Public Property OtherfilePaths As List(Of ApplicationandPath)
        Get
            Return _OtherfilePaths
        End Get
        Set(value As List(Of ApplicationandPath))
            _OtherfilePaths = value
        End Set
    End Property
    ''' <summary>
    ''' The upgrader flag takes priority over the name; an unknown application name yields False.
    ''' </summary>
    Public Function VersionFileIsSendable(application As String, isupgrader As Boolean) As Boolean
        If Not isupgrader Then
            For Each d In DirectoryList
                If d.Name = application Then
                    Return d.VersionFileIsSendable
                End If
            Next
        Else
            Return Upgrader.VersionFileIsSendable
        End If
        Return False ' shouldnt get here
    End Function
    ''' <summary>
    ''' Returns Nothing both for an unknown application and for an entry whose version file does not
    ''' exist.
    ''' </summary>
    Public Function GetFileVersion(application As String, isupgrader As Boolean) As FileVersionInfo
        If Not isupgrader Then
            For Each d In DirectoryList
                If d.Name = application Then

                    Return d.GetFileVersion()
                End If
            Next
        Else
            Return Upgrader.GetFileVersion()
        End If
        Return Nothing ' shouldnt get here
    End Function

    ''' <summary>
    ''' Gives "" for an unknown application as well as for a missing version file.
    ''' </summary>
    Public Function GetVersionstring(application As String, isupgrader As Boolean) As String
        If Not isupgrader Then
            For Each d In DirectoryList
                If d.Name = application Then

                    Return d.VersionString
                End If
            Next
        Else
            Return Upgrader.VersionString
        End If
        Return "" ' shouldnt get here
    End Function
    ''' <summary>
    ''' Keeps the result of the last matching entry. totsize is passed straight to that entry's
    ''' Getfiles, so the caller's starting value may be added to. An unknown name returns an empty
    ''' list with totsize untouched.
    ''' </summary>
    Public Function GetallFiles(applicationName As String, ByRef totsize As Long) As List(Of FileInfo)
        Dim lst As New List(Of FileInfo)
        For Each d In DirectoryList
            If d.Name = applicationName Then

                lst = d.Getfiles(totsize)
            End If
        Next

        Return lst
    End Function
    Public Function GetAllUpgraderFiles(ByRef totsize As Long) As List(Of FileInfo)
        Return Upgrader.Getfiles(totsize)
    End Function
    ''' <summary>
    ''' Unlike Getfiles, sizes every file in the folder regardless of Extensions. It skips names
    ''' that exactly equal an ExclusionList item (not a prefix match) or equal the running
    ''' assembly's name. The upgrader branch adds up every file without any filtering.
    ''' </summary>
    Public Function GetfileTotalsize(applicationName As String, isupgrader As Boolean) As Long
        Dim totsize As Long
        If Not isupgrader Then
            For Each d In DirectoryList
                If d.Name = applicationName Then
                    Dim di As New DirectoryInfo(d.FileDirectory)
                    For Each f In di.GetFiles
                        If Not d.ExclusionList.Contains(f.Name) Then
                            If f.Name <> My.Application.Info.AssemblyName Then
                                totsize += f.Length
                            End If

                        End If
                    Next
                End If
            Next
        Else
            Dim di As New DirectoryInfo(Upgrader.FileDirectory)
            For Each f In di.GetFiles
                totsize += f.Length
            Next
        End If

        Return totsize
    End Function

    ''' <summary>
    ''' When isupgraderapp is False, an OtherfilePaths entry for the application whose file name
    ''' equals filename wins. Example: an entry for "A" with Path "dir\cfg.xml" makes GetPath(False,
    ''' "cfg.xml", "A") return "dir\cfg.xml". Otherwise the application's folder plus filename is
    ''' returned, or Nothing when nothing matches. The upgrader branch uses the test folder when
    ''' istest is set, which creates that folder.
    ''' </summary>
    Public Function GetPath(isupgraderapp As Boolean, filename As String, applicationName As String, Optional istest As Boolean = False) As String
        If isupgraderapp = False Then
            ' can still be an upgrader app as upgrader fileds can be stored as other paths 
            For Each asp In OtherfilePaths
                If asp.Application = applicationName Then
                    Dim fi As New FileInfo(asp.Path)
                    If fi.Name = filename Then
                        Return Path.Combine(fi.Directory.FullName, filename)
                    End If
                End If
            Next

            For Each d In DirectoryList
                If d.Name = applicationName Then
                    Return Path.Combine(d.FileDirectory, filename)
                End If

            Next
        Else

            If istest Then

                Return Path.Combine(Upgrader.TestDirectoryPath, filename)
            Else
                Return Path.Combine(Upgrader.FileDirectory, filename)
            End If
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Each entry needs Parent set so that its Getfiles can save the catalogue after building its
    ''' exclusion list; Deserialise calls this for that reason.
    ''' </summary>
    Private Sub InitDFList()
        For Each d In DirectoryList
            d.Parent = Me
        Next

    End Sub
    ''' <summary>
    ''' The settings path comes from UpgraderSettingsPath, which can create a default folder and
    ''' catalogue first. When nothing can be read, bcreatenewifcantfind decides between an empty
    ''' catalogue and an ArgumentNullException. A catalogue that was read has its client flags
    ''' reduced to at most one.
    ''' </summary>
    Public Shared Function Deserialise(Optional ByVal IsUpgradeStartup As Boolean = False, Optional bcreatenewifcantfind As Boolean = False) As DirectoryPathInfo
        'set the path to the pth settings folder
        Dim file As FileInfo = New FileInfo("UpgraderDirectorySettings.xml").Combine(DirectoryPathInfo.UpgraderSettingsPath)
        _ser.Path = file.FullName
        'do this is as too many dependants
        Dim dp As DirectoryPathInfo = _ser.Deserialise(Of DirectoryPathInfo)
        If dp Is Nothing Then
            If IsUpgradeStartup Then
                dp = New DirectoryPathInfo

            End If
            If bcreatenewifcantfind Then
                dp = New DirectoryPathInfo ' careful , could not find it !!!
            Else
                Throw New ArgumentNullException("cannot find DirectoryPathInfo")
            End If

        Else
            dp.SetOnlyOneMaxToactasClient() ' if array inits incorrectly
        End If
        If dp IsNot Nothing Then
            dp.InitDFList()
        End If
        Return dp

    End Function

    ''' <summary>
    ''' Always overwrites the catalogue file in the current settings folder; serr receives the
    ''' serializer's error text, which the serializer fills in.
    ''' </summary>
    Public Overridable Sub Serialise(ByRef serr As String)


        Dim file As FileInfo = New FileInfo("UpgraderDirectorySettings.xml").Combine(DirectoryPathInfo.UpgraderSettingsPath)
        _ser.Path = file.FullName
        _ser.Serialise(Me)
        serr = _ser.serr

    End Sub
    ''' <summary>
    ''' StartupArguments are set only when an entry matches, and the service name is passed only
    ''' while a service is being stopped. InstallerPath always points at the upgrader's version
    ''' file, whether or not a match was found.
    ''' </summary>
    Public Function GetInstallerArguments(ApplicationName As String, showdialog As Boolean, isstoppingService As Boolean) As ProcessStarter.InstallArguments
        Dim args As New ProcessStarter.InstallArguments
        For Each d In DirectoryList
            If d.Name = ApplicationName Then
                If isstoppingService Then
                    args.StartupArguments = New ProcessStarter.StartupArguments(ApplicationName, showdialog, d.ServiceToRestartName)
                Else
                    args.StartupArguments = New ProcessStarter.StartupArguments(ApplicationName, showdialog, "")
                End If
            End If
        Next
        args.InstallerPath = Upgrader.FileWithVersionPath

        Return args
    End Function
    ''' <summary>
    ''' Request arguments for the upgrader's own version file; testdirpath, when not blank, is the
    ''' folder whose file version is reported.
    ''' </summary>
    Public Function GetUpgraderRequestArgs(Optional testdirpath As String = "") As SULogic.Protocol.BuilderArgs

        Return _Upgrader.GetFileRequestArgs(testdirpath)


    End Function


    ''' <summary>
    ''' Returns Nothing when the list is Nothing or has no entry with this name.
    ''' </summary>
    Public Function GetFileRequestArgs(applicationName As String, Optional testDirectoryPath As String = "") As SULogic.Protocol.BuilderArgs
        If Not Me.DirectoryList Is Nothing Then
            For Each d In Me.DirectoryList
                If d.Name = applicationName Then

                    Return d.GetFileRequestArgs(testDirectoryPath)


                End If
            Next
        End If
        Return Nothing
    End Function
    Public Function GetDf(appname As String, isupgraderfiles As Boolean) As DirectoryFiles
        If isupgraderfiles Then
            Return Me.Upgrader
        Else
            For Each df In Me.DirectoryList
                If df.Name = appname Then
                    Return df

                End If
            Next

        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns "" rather than Nothing for an unknown application.
    ''' </summary>
    Public Function GetApplicationDirectory(appname As String) As String
        For Each df In Me.DirectoryList
            If df.Name = appname Then
                Return df.FileDirectory

            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Holds one folder, the name of the file whose version identifies the application, file-name
    ''' prefixes to skip and extensions to include; every file query below runs on FileDirectory
    ''' with these filters.
    ''' </summary>
    Public Class DirectoryBase
        Inherits ValidatingObject
        Protected _ExclusionStartNameList As New List(Of String)
        Protected _FileWithVersionName As String = ""

        Protected _FileDirectory As String = ""
        Private _Extensions As New List(Of String) ' file extensions to look for
        Private _TestDirectoryPath As String
        ''' <summary>
        ''' The setter refills an empty list with one default prefix, so a list cleared in a saved
        ''' catalogue comes back non-empty. A newly constructed object keeps the empty initial list,
        ''' because the default is applied only when the setter runs.
        ''' </summary>
        Public Overridable Property ExclusionList As List(Of String)
            Get
                Return _ExclusionStartNameList
            End Get
            Set(value As List(Of String))
                _ExclusionStartNameList = value

                If _ExclusionStartNameList.Count = 0 Then
                    _ExclusionStartNameList.Add("DevExpress")
                End If

            End Set
        End Property


        ''' <summary>
        ''' Case-sensitive prefix test, unlike the case-insensitive tests in GetFirstTimeFiles and
        ''' VersionFileIsSendable. Example: prefix "Abc" excludes "abcX.dll" there, but not here.
        ''' </summary>
        Public Function IsExcludedByStartname(filename As String) As Boolean

            For Each excl In _ExclusionStartNameList
                If filename.StartsWith(excl) Then
                    Return True
                End If
            Next

            Return False
        End Function

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Both values go through the property setters, so OnValueChanged fires; in DirectoryFiles
        ''' the overridden FileWithVersionName setter also runs.
        ''' </summary>
        Public Sub New(dir As String, FileWithVersionName As String)

            Me.FileDirectory = dir
            Me.FileWithVersionName = FileWithVersionName


        End Sub
        ''' <summary>
        ''' The getter creates the folder it returns. When unset, the folder from
        ''' GetAppendedDirectory("UpgradeTest") on FileDirectory is created and returned; with
        ''' FileDirectory blank, "" is returned and nothing is created.
        ''' </summary>
        Public Property TestDirectoryPath As String
            Get
                If _TestDirectoryPath = "" Then
                    If _FileDirectory <> "" Then

                        Dim newdir = New DirectoryInfo(_FileDirectory).GetAppendedDirectory("UpgradeTest")
                        newdir.Create()
                        Return newdir.FullName
                    Else
                        Return ""
                    End If

                Else
                    Directory.CreateDirectory(_TestDirectoryPath)
                    Return _TestDirectoryPath
                End If
            End Get
            Set(value As String)
                _TestDirectoryPath = value
                OnValueChanged("TestDirectoryPath")
            End Set
        End Property
        ''' <summary>
        ''' An empty list is replaced by ".dll" and ".exe" only when this setter runs; the field
        ''' starts empty, so GetFilescorrectextension finds nothing until Extensions is assigned.
        ''' </summary>
        Public Property Extensions As List(Of String)
            Get
                Return _Extensions
            End Get
            Set(value As List(Of String))
                _Extensions = value
                If _Extensions.Count = 0 Then
                    _Extensions.Add(".dll")
                    _Extensions.Add(".exe")
                End If

            End Set
        End Property

        ''' <summary>
        ''' Turns each extension into a wildcard pattern, e.g. ".dll" becomes "*.dll", and
        ''' concatenates the top-level file paths found for each pattern in extension order. A file
        ''' can appear twice if two patterns match it.
        ''' </summary>
        Protected Function GetFilescorrectextension() As String()
            Dim astr(Extensions.Count - 1) As String
            For i = 0 To Extensions.Count - 1

                astr(i) = "*" & Extensions(i)
            Next
            Return astr.SelectMany(Function(filter) Directory.GetFiles(_FileDirectory, filter)).ToArray

        End Function
        ''' <summary>
        ''' Adds the size of every kept file to totsize without resetting it first, so the caller
        ''' should pass 0. A file is dropped when its name starts with any ExclusionList prefix,
        ''' ignoring case.
        ''' </summary>
        Protected Overridable Function GetFirstTimeFiles(ByRef totsize As Long) As List(Of FileInfo)

            Dim astr = GetFilescorrectextension()
            Dim allfiles As New List(Of FileInfo)

            For Each str As String In astr

                allfiles.Add(New FileInfo(str))
            Next
            Dim retlist As New List(Of FileInfo)
            Dim bexcluded As Boolean

            'if in exclude file list  then ignore 
            For Each fileinf In allfiles

                bexcluded = False

                For Each excl In ExclusionList
                    If fileinf.Name.ToUpper.StartsWith(excl.ToUpper) Then
                        bexcluded = True
                    End If
                Next
                If Not bexcluded Then
                    totsize += fileinf.Length
                    retlist.Add(fileinf)
                End If
            Next
            Return retlist

        End Function
        ''' <summary>
        ''' The base version is a plain first-time scan; DirectoryFiles overrides it to reuse a
        ''' stored list of excluded names.
        ''' </summary>
        Public Overridable Function Getfiles(ByRef totsize As Long) As List(Of FileInfo)

            Return GetFirstTimeFiles(totsize)
        End Function
        Public Property FileDirectory As String
            Get
                Return _FileDirectory
            End Get
            Set(value As String)
                _FileDirectory = value
                OnValueChanged("FileDirectory")
            End Set
        End Property
        ''' <summary>
        ''' Built from the stored version-file name and FileDirectory; no check is made that the
        ''' file exists.
        ''' </summary>
        Public Overridable ReadOnly Property FileWithVersionFileInfo As FileInfo
            Get
                Dim fi As New FileInfo(_FileWithVersionName)
                Return fi.Combine(_FileDirectory)
            End Get
        End Property
        ''' <summary>
        ''' The setter stores the given string as the file name itself; only the getter joins it
        ''' with FileDirectory.
        ''' </summary>
        Public Overridable Property FileWithVersionFullPath As String
            Get
                Dim fi As New FileInfo(_FileWithVersionName)
                Return fi.Combine(_FileDirectory).FullName
            End Get
            Set(value As String)
                _FileWithVersionName = value
                OnValueChanged("FileWithVersionFullPath")

            End Set
        End Property
        Public Overridable Property FileWithVersionName As String
            Get
                Return _FileWithVersionName
            End Get
            Set(value As String)

                _FileWithVersionName = value
                OnValueChanged("FileWithVersionName")

            End Set
        End Property

        Public ReadOnly Property FileWithVersionPath As String
            Get
                Return Path.Combine(FileDirectory, FileWithVersionName)
            End Get

        End Property
        ''' <summary>
        ''' Splits a full path into its two parts: "dir\app.exe" gives FileWithVersionName "app.exe"
        ''' and FileDirectory "dir". In DirectoryFiles this may also set Name.
        ''' </summary>
        Public Sub SetFilwithversion(path As String)
            Dim file As New FileInfo(path)
            FileWithVersionName = file.Name
            FileDirectory = file.DirectoryName
        End Sub
        ''' <summary>
        ''' Joins the prefixes with commas and no spaces, e.g. ["a","b"] gives "a,b"; an empty list
        ''' gives "".
        ''' </summary>
        Public ReadOnly Property ExclusionFiles As String
            Get
                Dim comma As Integer
                Dim esstr = ""
                For Each str As String In ExclusionList
                    If comma = 0 Then
                        esstr &= str
                    Else
                        esstr &= "," & str
                    End If
                    comma += 1
                Next
                Return esstr
            End Get
        End Property
        ''' <summary>
        ''' Same comma joining as ExclusionFiles, e.g. [".dll",".exe"] gives ".dll,.exe".
        ''' </summary>
        Public ReadOnly Property ExtensionsString As String
            Get
                Dim comma As Integer
                Dim esstr = ""
                For Each str As String In Extensions
                    If comma = 0 Then
                        esstr &= str
                    Else
                        esstr &= "," & str
                    End If
                    comma += 1
                Next
                Return esstr
            End Get
        End Property

        Public Function GetExluxionfilewrappers() As List(Of StringWrapper)
            Return StringWrapper.CreateList(Me._ExclusionStartNameList)
        End Function

        ''' <summary>
        ''' A non-blank dirpath replaces FileDirectory as the folder to look in. Nothing is returned
        ''' when the version file is absent there, so callers must check for Nothing.
        ''' </summary>
        Public Function GetFileVersion(Optional ByVal dirpath As String = "") As FileVersionInfo
            Dim path As String
            If dirpath = "" Then
                path = System.IO.Path.Combine(FileDirectory, FileWithVersionName)
            Else
                path = System.IO.Path.Combine(dirpath, FileWithVersionName)
            End If
            If File.Exists(path) Then
                Return System.Diagnostics.FileVersionInfo.GetVersionInfo(path)
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' 'cant send version files of exluded files
        ''' </summary>
        Public ReadOnly Property VersionFileIsSendable As Boolean ' cant send version files of exluded files
            Get
                ' Exclusion is checked first, so a version file whose name starts with an excluded
                ' prefix is never sendable, whatever its extension.
                For Each exstr In ExclusionList
                    If Me.FileWithVersionName.ToUpper.StartsWith(exstr.ToUpper) Then
                        Return False
                    End If
                Next
                ' Extensions are compared ignoring case, e.g. "Tool.EXE" with ".exe" in Extensions
                ' returns True; any extension not listed returns False.
                Dim verfile As New FileInfo(FileWithVersionFullPath)
                For Each ext In Me.Extensions
                    If ext.ToUpper = verfile.Extension.ToUpper Then Return True
                Next
                Return False

            End Get

        End Property
        ''' <summary>
        ''' Returns "" when the version file is missing; otherwise it returns the file's
        ''' FileVersion.
        ''' </summary>
        Public ReadOnly Property VersionString As String
            Get

                Dim vi = GetFileVersion()
                If vi IsNot Nothing Then
                    Return vi.FileVersion
                Else
                    Return ""
                End If
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Adds an application name, service settings and a remembered list of exact file names to
    ''' leave out. After the first scan, that list replaces prefix matching in Getfiles.
    ''' </summary>
    Public Class DirectoryFiles


        Inherits DirectoryBase
        Implements INameObject
        ''' <summary>
        ''' Exact file names, not prefixes. It is built by BuildAllExclusionList and extended by
        ''' AddToExcludedFiles.
        ''' </summary>
        Private _AllExcludeFilesList As List(Of String)
        Protected _ApplicationName As String
        ''' <summary>
        ''' Adds a file only when it is not already listed and its name starts with one of the
        ''' prefixes, ignoring case; True means the list grew, which the caller uses to decide
        ''' whether to save.
        ''' </summary>
        Friend Function AddToExcludedFiles(filename As String) As Boolean
            If Not _AllExcludeFilesList.Contains(filename) Then
                For Each ex In _ExclusionStartNameList
                    If filename.ToUpper.StartsWith(ex.ToUpper) Then
                        _AllExcludeFilesList.Add(filename)
                        Return True
                    End If
                Next
            End If
            Return False
        End Function
        Public Sub ClearExcludedfFilesList()
            If _AllExcludeFilesList IsNot Nothing Then _AllExcludeFilesList.Clear()
        End Sub
        Public Property AllExcludeFilesList As List(Of String)
            Get
                Return _AllExcludeFilesList

            End Get
            Set(value As List(Of String))
                _AllExcludeFilesList = value

            End Set
        End Property

        Public Overrides Property ExclusionList As List(Of String)
            Get
                Return _ExclusionStartNameList
            End Get
            Set(value As List(Of String))
                _ExclusionStartNameList = value

                If _ExclusionStartNameList.Count = 0 Then
                    _ExclusionStartNameList.Add("DevExpress")

                End If

            End Set
        End Property

        ''' <summary>
        ''' Same prefix filtering and totsize accumulation as the base implementation.
        ''' </summary>
        Protected Overrides Function GetFirstTimeFiles(ByRef totsize As Long) As List(Of FileInfo)

            Dim astr = GetFilescorrectextension()
            Dim allfiles As New List(Of FileInfo)

            For Each str As String In astr

                allfiles.Add(New FileInfo(str))
            Next
            Dim retlist As New List(Of FileInfo)
            Dim bexcluded As Boolean

            'if in exclude file list  then ignore 
            For Each fileinf In allfiles

                bexcluded = False

                For Each excl In ExclusionList
                    If fileinf.Name.ToUpper.StartsWith(excl.ToUpper) Then
                        bexcluded = True
                    End If
                Next
                If Not bexcluded Then
                    totsize += fileinf.Length
                    retlist.Add(fileinf)
                End If
            Next
            Return retlist

        End Function

        ''' <summary>
        ''' Returns a separate list, so callers can change it without touching the stored
        ''' exclusions.
        ''' </summary>
        Public Function CloneExluedFilesList() As List(Of String)
            Dim lst As New List(Of String)
            For Each str As String In _AllExcludeFilesList
                lst.Add(str)
            Next
            Return lst
        End Function
        ''' <summary>
        ''' Filters by exact name against the stored exclusions, not by prefix, and adds the size of
        ''' each kept file to totsize.
        ''' </summary>
        Public Function GetFilesNotInAllExclusion(ByRef totsize As Long) As List(Of FileInfo)
            Dim astr = GetFilescorrectextension()


            Dim allfiles As New List(Of FileInfo)
            Dim fi As FileInfo
            For Each str As String In astr

                fi = New FileInfo(str)
                If Not Me._AllExcludeFilesList.Contains(fi.Name) Then
                    allfiles.Add(fi)
                    totsize += fi.Length
                End If

            Next
            Return allfiles

        End Function
        ''' <summary>
        ''' modifies _AllExcludeList , to exclude  the files not in the allexclude list
        ''' </summary>
        ''' <param name="lst"></param>
        Private Sub BuildAllExclusionList(lst As List(Of FileInfo))
            ' A new list replaces the old one, so earlier exclusions, including those added by
            ' AddToExcludedFiles, are discarded. The result is every extension-matched file whose
            ' name is absent from lst.
            _AllExcludeFilesList = New List(Of String) ' clear

            Dim dir As New DirectoryInfo(_FileDirectory)
            Dim strlist As New List(Of String)
            For Each fi In lst
                strlist.Add(fi.Name)
            Next
            Dim afiles = GetFilescorrectextension()

            Dim fileinf As FileInfo
            For Each f In afiles
                fileinf = New FileInfo(f)

                If strlist.Contains(fileinf.Name) Then
                    Continue For
                Else
                    _AllExcludeFilesList.Add(fileinf.Name)
                End If
            Next


        End Sub
        ''' <summary>
        ''' Set by DirectoryPathInfo.InitDFList; while it is Nothing, Getfiles cannot save the
        ''' rebuilt exclusion list.
        ''' </summary>
        Friend Property Parent As DirectoryPathInfo
        Public Sub New()
        End Sub

        Public Sub New(dir As String, FileWithVersionName As String)

            MyBase.New(dir, FileWithVersionName)

            ' Only the upgrader's own executable name gets a default service name here; other
            ' entries keep "" unless one is assigned.
            If FileWithVersionName = "Prirobex Upgrader.exe" Then
                Me.ServiceToRestartName = "Prirobex Upgrader Service"
            End If

        End Sub

        Public Property ApplicationToShutDown As String
        Public Property ServiceRunsasUpgradeClient As Boolean

        ''' <summary>
        ''' Once a non-empty exclusion list exists, files are filtered by exact name. Otherwise the
        ''' folder is scanned with prefixes, the files that were skipped are recorded as exclusions
        ''' and the catalogue is saved through Parent. totsize is then reset and recounted, so the
        ''' first-run sizes are not counted twice. If no file was skipped, the list stays empty and
        ''' the next call scans again.
        ''' </summary>
        Public Overloads Overrides Function Getfiles(ByRef totsize As Long) As List(Of FileInfo)
            If _AllExcludeFilesList IsNot Nothing AndAlso _AllExcludeFilesList.Count <> 0 Then
                Return GetFilesNotInAllExclusion(totsize)

            Else
                Dim firstrun = GetFirstTimeFiles(totsize)

                BuildAllExclusionList(firstrun)
                Dim serr = ""
                If Me.Parent IsNot Nothing Then Me.Parent.Serialise(serr)
                totsize = 0
                Return GetFilesNotInAllExclusion(totsize)
            End If


        End Function
        Public Overrides Property FileWithVersionName As String
            Get
                Return _FileWithVersionName
            End Get
            ' if setting a file version then set the application to shutdownname , as this shuts down the file 
            Set(value As String)

                _FileWithVersionName = value
                OnValueChanged("FileWithVersionName")
                ' Only fills Name when it currently reads as blank; OnValueChanged is raised under
                ' "ApplicationName", the name NameProperty reports.
                If Name = "" AndAlso value <> "" Then
                    Dim fi As New FileInfo(value)
                    Name = fi.NameNoExtension
                    OnValueChanged("ApplicationName")
                End If

            End Set
        End Property

        ''' <summary>
        ''' The getter falls back to the version file name without its extension, e.g. "Tool.exe"
        ''' gives "Tool". Lookups in DirectoryPathInfo match on this value, so without an explicit
        ''' name, changing the version file changes which application an entry answers to.
        ''' </summary>
        Public Overridable Property Name As String Implements INameObject.Name
            Get
                If _ApplicationName <> "" Then
                    Return _ApplicationName
                ElseIf _FileWithVersionName <> "" Then
                    Return New FileInfo(_FileWithVersionName).NameNoExtension
                Else
                    Return ""
                End If

            End Get

            Set(value As String)
                _ApplicationName = value
            End Set
        End Property

        Public ReadOnly Property NameProperty As String Implements INameObject.NameProperty
            Get
                Return "ApplicationName"
            End Get
        End Property

        Public ReadOnly Property Caption As String Implements INameObject.Caption
            Get
                Return "Application Directory"
            End Get

        End Property
        ''' <summary>
        ''' Entries with the same Name compare equal, so list searches such as Contains treat them
        ''' as the same application.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim df As DirectoryFiles = TryCast(obj, DirectoryFiles)
            If df IsNot Nothing Then
                Return df.Name = Me.Name
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' A non-blank testDirectoryPath makes the reported version come from that folder. When the
        ''' version file is missing, version is left unset, while filename and Application are
        ''' always filled.
        ''' </summary>
        Public Function GetFileRequestArgs(Optional testDirectoryPath As String = "") As SULogic.Protocol.BuilderArgs
            Dim args As New SULogic.Protocol.BuilderArgs(Name)

            Dim vi = Me.GetFileVersion(testDirectoryPath)
            If vi IsNot Nothing Then

                args.version = vi.FileVersion
            End If
            args.filename = FileWithVersionName
            args.Application = Name
            Return args
        End Function
        ''' <summary>
        ''' The previous version must exist in the LastVersion subfolder, read by its version file;
        ''' otherwise serr is set and nothing is copied. Each file is copied over the live folder
        ''' separately, so one failure does not stop the rest, and serr keeps only the last error
        ''' message.
        ''' </summary>
        Public Sub RevertToPrevious(ByRef serr As String)
            Dim lastversiondir = System.IO.Path.Combine(FileDirectory, "LastVersion")
            Dim vi = Me.GetFileVersion(lastversiondir)

            If vi Is Nothing Then
                serr = "Cannot find previous version info"
                Exit Sub
            End If
            Dim di As New DirectoryInfo(lastversiondir) ' get last version
            If di.Exists Then
                For Each f In di.GetFiles()
                    Try
                        f.CopyToDirOverwrite(New DirectoryInfo(FileDirectory))
                    Catch ex As Exception
                        serr = ex.Message
                    End Try

                Next
            End If
        End Sub
        Public Property ServiceToRestartName As String
            Get
                ' With no name stored, the upgrader's executable still reports its default service
                ' name, including for entries read from an older catalogue.
                If _ServiceToRestartName = "" AndAlso Me.FileWithVersionName = "Prirobex Upgrader.exe" Then
                    Return "Prirobex Upgrader Service"
                End If
                Return _ServiceToRestartName
            End Get
            Set(value As String)
                _ServiceToRestartName = value
            End Set
        End Property
        ''' <summary>
        ''' Defaults to True, so new entries act as upgrade servers unless this is turned off.
        ''' </summary>
        Public Property ServiceRunsasUpgradeServer As Boolean = True
        Private _ServiceToRestartName As String = ""

    End Class
    ''' <summary>
    ''' refereces to other applications
    ''' </summary>
    Public Class ApplicationandPath
        Implements INameObject
        Public Sub New()
        End Sub
        Public Sub New(path As String, application As String)
            Me.Path = path
            Me.Application = application

        End Sub
        Public Property Path As String
        Public Property Application As String

        ''' <summary>
        ''' Derived from Path, so it is the file name with its extension; the setter ignores values,
        ''' which keeps Name tied to Path.
        ''' </summary>
        Public Property Name As String Implements INameObject.Name
            Get
                Return New FileInfo(Path).Name
            End Get
            Set(value As String)
            End Set
        End Property

        Public ReadOnly Property NameProperty As String Implements INameObject.NameProperty
            Get
                ' Returns "Name", the property that holds the display name.
                Return NameOf(Name)
            End Get
        End Property

        Public ReadOnly Property Caption As String Implements INameObject.Caption
            Get
                Return "Other File Paths"
            End Get
        End Property
    End Class

End Class
