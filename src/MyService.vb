Imports System.IO

''' <summary>
''' Windows service driven by two self-rescheduling timers. One handles settings, update checks and
''' backups, the other handles cloud sync.
''' </summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class MyService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Cleared when the ini changes. Cloud ticks do nothing until it is set again.
    ''' </summary>
    Private VariablesSet As Boolean = False
    Private FirstTimeRunning As Boolean = True
    ''' <summary>
    ''' Skips a tick while the previous one is still running, since Timers.Timer raises Elapsed on
    ''' pool threads.
    ''' </summary>
    Private EventTimerRunning As Boolean
    Private CloudTimerRunning As Boolean

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Only the events timer starts here. The cloud timer starts once the first events tick has
    ''' loaded settings.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.

        EventsLog = New EventLog
        ' Must match the Source that ProjectInstaller registers.
        EventsLog.Source = "VELLABEX Service"    ' Event log name specified in the installer

        WriteEventLog("VELLABEX Service Started", EventLogEntryType.Warning, "")

        BindEvents()

        ' The first tick comes after 10 s, and later ticks every 20 s.
        TimerEvents = New Timers.Timer(10000)   ' One every 10 seconds initially
        AddHandler TimerEvents.Elapsed, AddressOf DoEvents

        TimerCloud = New Timers.Timer(15000)   ' One every 15 seconds initially
        AddHandler TimerCloud.Elapsed, AddressOf DoCloudEvents
        TimerEvents.Start() ' So it runs the first time

    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        WriteEventLog("VELLABEX Service Stopped", EventLogEntryType.Warning, "")
        TimerEvents.Stop()
        TimerCloud.Stop()

    End Sub

    Protected Overrides Sub OnCustomCommand(ByVal command As Integer)
        MyBase.OnCustomCommand(command)

        WriteEventLog(String.Concat("Received command ", command), EventLogEntryType.Information, "")

    End Sub

    ''' <summary>
    ''' Applies ProbeInterval in seconds, e.g. 10 gives 10000 ms. The timer stays stopped when the
    ''' value is not positive.
    ''' </summary>
    Public Sub SetCloudTimerIntervals()

        TimerCloud.Stop()

        If Settings.ProbeInterval > 0 Then
            TimerCloud.Interval = (Settings.ProbeInterval * 1000)
            TimerCloud.Start()
        End If

    End Sub

    ''' <summary>
    ''' A failing step is logged and ends the tick at EndEvents, so the flag reset and timer restart
    ''' at the end are still reached.
    ''' </summary>
    Private Sub DoEvents(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        On Error GoTo ErrPtr

        If EventTimerRunning Then Exit Sub
        EventTimerRunning = True

        ' Stopped while working, so the next tick counts from the end of this one.
        TimerEvents.Stop()

        ' First check to see if anything has changed in the config. Before the first load there is
        ' no ini path yet, and the settings load anyway.
        If VariablesSet AndAlso File.GetLastWriteTime(IniFile.IniFilePath) <> IniFile.LastModified Then
            ' If has been used by something, then show the event
            If IniFile.LastModified <> DateTime.MinValue Then WriteEventLog("Config file modified", EventLogEntryType.Warning, "")
            VariablesSet = False

        End If

        If Not VariablesSet Then
            ' Stopped so the reload runs without cloud ticks. SetCloudTimerIntervals restarts it
            ' with the new interval.
            TimerCloud.Stop()
            SetAppVariables()
            SetCloudTimerIntervals()

            VariablesSet = True
        End If

        Dim _pp As cBririFen

        ' Loop through all PP instances found on this server
        If InternetDisconnected Then
            InternetDisconnected = CheckInternetDisconnected()
            If InternetDisconnected Then
                WriteEventLog("No internet connection", EventLogEntryType.Warning, "")
                GoTo RunEvents
            Else
                For i = 1 To PPInstances.Count
                    SetActiveInstance(PPInstances(i))
                    _pp = PPInstances(i)
                    With _pp
                        .Client.SubscriptionStatus = .GetSubscriptionDetails(.Client.Code, .Client.SubscriptionKey)
                    End With
                Next
            End If
        End If

        ' Don't check for an update too frequently!
        If FirstTimeRunning Or DateDiff(DateInterval.Hour, ST.LastUpdateCheckDateTime, Now) >= 2 Then
            ' Runs on the first tick, otherwise only when ST.LastUpdateCheckDateTime is two or
            ' more hours old. Once SelfUpdate is set, the remaining instances skip it.
            For i = 1 To PPInstances.Count
                SetActiveInstance(PPInstances(i))
                If Not SelfUpdate Then RunSelfUpdate(False)
            Next
        End If

RunEvents:
        If PPInstances.Count > 0 Then
            For i = 1 To PPInstances.Count
                SetActiveInstance(PPInstances(i))
                _pp = PPInstances(i)
                ' A lost connection is retried on every tick.
                If Not _pp.AppVar.DB.ConnectedOk Then _pp.OpenConnection()
            Next
        End If

        ' Process the queues!!!!!
        If Not SelfUpdate And PPInstances.Count > 0 Then
            For i = 1 To PPInstances.Count
                SetActiveInstance(PPInstances(i))
                _pp = PPInstances(i)
                With _pp
                    If .AppVar.DB.ConnectedOk Then
                        If Settings.BackupEnabled Then
                            ' This is today's backup slot. With BackupTime 17:00 and the last
                            ' backup yesterday, the first tick at or after 17:00 runs it, if today
                            ' is enabled.
                            Dim _d As Date = New Date(Now.Year, Now.Month, Now.Day, Settings.BackupTime.Hour, Settings.BackupTime.Minute, 0)

                            If .AppVar.LastBackupDateTime < _d And Now >= _d Then
                                If Settings.BackupDay(ToDateStr(Now, "ddd", "en-US")) Then
                                    RunBackup(.AppVar)
                                End If
                            End If
                        End If

                        If Not InternetDisconnected Then
                            Dim _d As Date = New Date(Now.Year, Now.Month, Now.Day, Settings.UpdateCheckTime.Hour, Settings.UpdateCheckTime.Minute, 0)
                            Dim _run As Boolean = False

                            ' An unset time counts as yesterday, which is still before today's
                            ' slot.
                            If .AppVar.LastUpdateCheckDateTime = DateTime.MinValue Then .AppVar.LastUpdateCheckDateTime = Now.AddDays(-1)

                            ' On the first tick, UpdateCheckStartup runs the check whatever the
                            ' time.
                            If FirstTimeRunning And Settings.UpdateCheckStartup Then
                                _run = True
                            ElseIf .AppVar.LastUpdateCheckDateTime < _d And Now >= _d Then
                                _run = True
                            End If

                            If _run Then
                                RunUpdate(_pp, .AppVar)
                            End If
                        End If
                    Else
                        WriteEventLog(String.Concat("Database for instance ", i, " is not connected"), EventLogEntryType.Warning, "")
                    End If

                End With

            Next
        End If

EndEvents:
        If FirstTimeRunning Then TimerEvents.Interval = 20000

        FirstTimeRunning = False

        ' Cleared before Start so the next tick is not skipped.
        EventTimerRunning = False
        TimerEvents.Start()
        Exit Sub

ErrPtr:
        ShowError(Err)
        Resume EndEvents

    End Sub

    ''' <summary>
    ''' Parameterless handler. Relaxed delegate conversion lets it bind to Elapsed.
    ''' </summary>
    Private Sub DoCloudEvents()
        On Error GoTo ErrPtr

        ' Returns before the guard and Stop, so the timer keeps firing until settings load.
        If Not VariablesSet Then Exit Sub

        If CloudTimerRunning Then Exit Sub
        CloudTimerRunning = True

        TimerCloud.Stop()

        ' Loop through all PP instances found on this server
        If InternetDisconnected Then
            InternetDisconnected = CheckInternetDisconnected()
            If InternetDisconnected Then
                ' Logged only with LogAll, because this repeats every probe interval while
                ' offline.
                If Settings.LogAll Then WriteEventLog("No internet connection", EventLogEntryType.Warning, "")
                GoTo EndEvents
            End If
        End If

        If PPInstances.Count > 0 Then
            Dim _pp As cBririFen

            For i = 1 To PPInstances.Count
                SetActiveInstance(PPInstances(i))
                _pp = PPInstances(i)

                With _pp
                    If .AppVar.DB.ConnectedOk Then

                        ' Collect any new valid responses
                        API.GetSmsReplies(_pp, .AppVar)

                        API.SyncDataToCloud(_pp, .AppVar)

                        ImagePlus.DownloadImages(_pp)

                        If Settings.PushToTrackPlusInterval > 0 Then
                            ' Counts whole minutes since the last push. For example, a push at
                            ' 10:02 and now 10:07 gives 5, which meets an interval of 5.
                            If DateDiff(DateInterval.Minute, .AppVar.LastTrackPlusPushDateTime, Now) >= Settings.PushToTrackPlusInterval Then API.PushDataToTrackPlus(_pp, .AppVar, DateTime.MinValue)

                        End If

                    Else
                        WriteEventLog(String.Concat("Database for instance ", i, " is not connected"), EventLogEntryType.Warning, "")
                    End If

                End With
            Next

        Else
            WriteEventLog("No PP instances detected", EventLogEntryType.Warning, "")
        End If

' Reached on every path, including offline and a failing step, so the guard is always cleared
' and the timer restarted.
EndEvents:
        CloudTimerRunning = False
        TimerCloud.Start()
        Exit Sub

ErrPtr:
        ShowError(Err)
        Resume EndEvents

    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' The main entry point for the process
    ''' </summary>
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New MyService, New MySecondService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New MyService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'MyService
        '
        Me.CanShutdown = True
        Me.ServiceName = "VELLABEX Service"

    End Sub

End Class
