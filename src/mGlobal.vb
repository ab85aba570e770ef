Imports System.IO

''' <summary>
''' Shared state for the whole service. One module-level instance of each helper serves every
''' BririFen instance, so per-instance work calls SetActiveInstance first.
''' </summary>
Module mGlobal

    Public EventsLog As EventLog

    Public API As New cAPI
    Public BririFen As cBririFen
    Public NetClient As New cNetFunctions("srv")
    Public IniFile As New cIniFile
    Public ImagePlus As New cImagePlus

    Public TimerEvents As System.Timers.Timer
    Public TimerCloud As System.Timers.Timer

    ''' <summary>
    ''' Network and API status both go to the same handler. Call this once per start, because a
    ''' second call would attach every handler again.
    ''' </summary>
    Public Sub BindEvents()
        AddHandler NetClient.StatusUpdated, AddressOf API_StatusUpdated
        AddHandler API.StatusUpdated, AddressOf API_StatusUpdated

        AddHandler ImagePlus.StatusUpdated, AddressOf ImagePlus_StatusUpdated
        AddHandler ImagePlus.DownloadImages_Completed, AddressOf ImagePlus_DownloadImages_Completed
    End Sub

    ''' <summary>
    ''' Reloads all settings and reconnects every instance. With On Error Resume Next a failing
    ''' statement is skipped and the rest still runs, so a bad value leaves the earlier setting in
    ''' place.
    ''' </summary>
    Public Sub SetAppVariables()
        On Error Resume Next

        Dim _versionParts() As String

        _versionParts = Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString().Split("."c)
        ' The minor part is padded to two digits so versions compare as decimals. For example, 3.7
        ' becomes 3.07 and sorts below 3.10. This holds only while the minor number stays below
        ' 100.
        ST.AppVersion = ToDec(String.Concat(_versionParts(0), ".", _versionParts(1).PadLeft(2, "0"c)), 3)
        ST.AppVersionString = String.Concat(_versionParts(0), ".", _versionParts(1).PadLeft(2, "0"c))

        ST.AppPath = GetPathOnly(Reflection.Assembly.GetExecutingAssembly().Location)

        ' InStr returns the match position, or zero when there is no match. Binary makes the match
        ' case-sensitive.
        If InStr(ST.AppPath, "\Project Files\bin\Debug", CompareMethod.Binary) Then
            ' Running in dev environment
            DevEnvironment = True
            ' Every path below is built by plain concatenation, so AppPath must end with a
            ' backslash.
            ST.AppPath = "C:\VELLABEX\Server Tool\"
        Else
            ' Test for a file called "dev" to keep it running in dev mode. Needed because this dll file is registered, and can't have post build events in debug mode
            If File.Exists(String.Concat(ST.AppPath, "dev")) Then DevEnvironment = True
        End If

        ST.SetupPath = ST.AppPath
        ST.SetupZipFile = String.Concat(ST.AppPath, "stupdate.zip")
        ST.SetupFile = String.Concat(ST.AppPath, "stupdate.exe")

        ST.ImagePlusPath = String.Concat(ST.AppPath, "ImagePlus\Images\")

        'so we can check that its loaded correctly later
        IniFile.IniFilePath = String.Concat(ST.AppPath, IniFileName)

        ' On first run the ini is seeded from the registry, using the defaults given here.
        If Not File.Exists(IniFile.IniFilePath) Then
            ' Fresh install, no registry keys are set, nor an ini file. So create the ini, so that the config tool knows more or less what to show
            IniFile.WriteValue("Global", "Server", My.Computer.Name)
            IniFile.WriteValue("Global", "ManualConfig", False)
            IniFile.WriteValue("Server Tool", "UpdateCheckStartup", ToBool(ReadReg("UpdateCheckStartup", True, "Software\BririFen Software\Server Tool", RegistryRootTypes.HKLM)))
            IniFile.WriteValue("Server Tool", "UpdateCheckTime", ReadReg("UpdateCheckTime", "18:00", "Software\BririFen Software\Server Tool", RegistryRootTypes.HKLM))
            IniFile.WriteValue("Server Tool", "BackupTime", ReadReg("BackupTime", "17:00", "Software\BririFen Software\Server Tool", RegistryRootTypes.HKLM))
            IniFile.WriteValue("Server Tool", "BackupRetention", ReadReg("BackupRetention", 7, "Software\BririFen Software\Server Tool", RegistryRootTypes.HKLM))
        End If

        ' Set defaults for booleans
        Settings.LogAll = ToBool(IniFile.GetValue("Server Tool", "LogAll", False))
        Settings.DebugMode = ToBool(IniFile.GetValue("Server Tool", "DebugMode", False))
        Settings.ManualConfig = ToBool(IniFile.GetValue("Global", "ManualConfig", False))

        Settings.PPPaths = IniFile.GetValue("Global", "PPPaths", "")
        Settings.IniVersion = ToDec(IniFile.GetValue("Server Tool", "Version", 0), -1)

        ' A file with no Version key reads as 0 and gets the newer interval keys written.
        If Settings.IniVersion = 0 Then
            ' Initialise newly added ini variables
            IniFile.WriteValue("Server Tool", "ProbeInterval", 10)
            IniFile.WriteValue("Server Tool", "PushTrackerDataInterval", 5)
            ' Recorded so these defaults are written once, and later edits of them are kept.
            IniFile.WriteValue("Server Tool", "Version", ST.AppVersion)

        End If

        Settings.UpdateCheckStartup = ToBool(IniFile.GetValue("Server Tool", "UpdateCheckStartup", True))
        ' Only the hour and minute of these times are used later. The fixed date just makes the
        ' string parseable.
        Settings.UpdateCheckTime = ToDate(String.Concat("2000-01-01", " ", IniFile.GetValue("Server Tool", "UpdateCheckTime", "18:00")), "")

        Settings.BackupEnabled = ToBool(IniFile.GetValue("Server Tool", "BackupEnabled", True))
        ' These keys must match what ToDateStr(Now, "ddd", "en-US") returns in DoEvents, or the
        ' lookup there fails.
        Settings.BackupDay = New Dictionary(Of String, Boolean)
        Settings.BackupDay("Mon") = ToBool(IniFile.GetValue("Server Tool", "BackupMon", True))
        Settings.BackupDay("Tue") = ToBool(IniFile.GetValue("Server Tool", "BackupTue", True))
        Settings.BackupDay("Wed") = ToBool(IniFile.GetValue("Server Tool", "BackupWed", True))
        Settings.BackupDay("Thu") = ToBool(IniFile.GetValue("Server Tool", "BackupThu", True))
        Settings.BackupDay("Fri") = ToBool(IniFile.GetValue("Server Tool", "BackupFri", True))
        Settings.BackupDay("Sat") = ToBool(IniFile.GetValue("Server Tool", "BackupSat", True))
        Settings.BackupDay("Sun") = ToBool(IniFile.GetValue("Server Tool", "BackupSun", True))

        Settings.BackupTime = ToDate(String.Concat("2000-01-01", " ", IniFile.GetValue("Server Tool", "BackupTime", "17:00")), "")
        Settings.BackupRetention = ToInt(IniFile.GetValue("Server Tool", "BackupRetention", 7))

        ' In seconds. This becomes the cloud timer interval.
        Settings.ProbeInterval = IniFile.GetValue("Server Tool", "ProbeInterval", 10)
        ' Don't want to do polling more often than every 10 seconds.
        If Settings.ProbeInterval < 10 Then Settings.ProbeInterval = 10

        ' In minutes between tracker pushes in DoCloudEvents.
        Settings.PushToTrackPlusInterval = IniFile.GetValue("Server Tool", "PushTrackerDataInterval", 5)
        ' Don't want to do this outside of new versions of TrackPlus, server only. Pointless pushing that often otherwise
        If Settings.PushToTrackPlusInterval < 5 Then Settings.PushToTrackPlusInterval = 5

        ' Look for running instances of PP
        DetectPPInstances()

        WriteEventLog(String.Concat("LogAll = ",
                                    Settings.LogAll, vbCrLf,
                                    "PPInstances = ",
                                    PPInstances.Count, vbCrLf,
                                    "ProbeInterval = ",
                                    Settings.ProbeInterval, " seconds", vbCrLf,
                                    "PushTrackerDataInterval = ",
                                    Settings.PushToTrackPlusInterval, " minutes"),
                                      EventLogEntryType.Information, "")

        If PPInstances.Count > 0 Then
            Dim _s As String

            ' PPInstances is 1-based. Each instance is made active before its own calls.
            For i = 1 To PPInstances.Count
                SetActiveInstance(PPInstances(i))

                _s = PPInstances(i).SetVariables()
                WriteEventLog(_s, EventLogEntryType.Information, "SetPPVariables")

                _s = PPInstances(i).OpenConnection()
                WriteEventLog(_s, EventLogEntryType.Information, "OpenConnection")
                ' Version info is refreshed only for a connection that reported "OK".
                If _s = "OK" Then PPInstances(i).UpdateVersionInfo(True)
            Next
        End If

        ImagePlus.StatusPrefix = "Image Plus - "

        ' So config tool can grab latest paths, even when it isn't running
        IniFile.WriteValue("BririFen", "PPInstances", PPInstances.Count)
        ' Only the first instance's install path is published.
        If PPInstances.Count > 0 Then IniFile.WriteValue("BririFen", "InstallPath", PPInstances(1).AppVar.AppPath)
        If IniFile.GetValue("BririFen", "NetworkPath", "") = "" Then IniFile.WriteValue("BririFen", "NetworkPath", String.Concat("\\", My.Computer.Name, "\pp2\BririFen.exe"))

        ' Must stay last. Recording the write time after this method's own ini writes keeps
        ' DoEvents from treating them as an outside change and reloading again.
        IniFile.LastModified = File.GetLastWriteTime(IniFile.IniFilePath)

    End Sub
End Module
