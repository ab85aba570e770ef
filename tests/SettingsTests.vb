Imports Xunit

' The service keeps its state in modules, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class SettingsTests

    <Fact>
    Public Sub SetAppVariablesWritesTheDefaultIniAndReadsEditsBack()
        ' The ini file sits beside the assembly; deleting it forces the defaults to be written
        ' again.
        Dim sIniFile As String = GetPathOnly(GetType(cIniFile).Assembly.Location) & "config.ini"
        IO.File.Delete(sIniFile)

        SetAppVariables()

        Dim sIni As String = IO.File.ReadAllText(sIniFile)
        Assert.Contains("[Global]" & vbCrLf & "Server=", sIni)
        Assert.Contains("[Server Tool]" & vbCrLf & "UpdateCheckStartup=True" & vbCrLf & "UpdateCheckTime=18:00" & vbCrLf & "BackupTime=17:00" & vbCrLf & "BackupRetention=7" & vbCrLf & "ProbeInterval=10" & vbCrLf & "PushTrackerDataInterval=5", sIni)
        Assert.Equal(10, Settings.ProbeInterval)
        ' Only the time part of BackupTime matters, on a fixed date of 1 January 2000.
        Assert.Equal(New Date(2000, 1, 1, 17, 0, 0), Settings.BackupTime)
        Assert.Equal(7, Settings.BackupRetention)
        Assert.False(Settings.LogAll)

        ' Edits keep their place whatever the case of their names, and the minimums still hold.
        IniFile.WriteValue("server tool", "probeinterval", "30")
        IniFile.WriteValue("SERVER TOOL", "LogAll", "1")
        IniFile.WriteValue("Server Tool", "PushTrackerDataInterval", "2")
        SetAppVariables()
        Assert.Equal(30, Settings.ProbeInterval)
        Assert.True(Settings.LogAll)
        ' 2 is below the minimum, so the setting is raised to 5 while the file keeps 2.
        Assert.Equal(5, Settings.PushToTrackPlusInterval)
        Assert.Contains("probeinterval=30" & vbCrLf & "PushTrackerDataInterval=2", IO.File.ReadAllText(sIniFile))

        IniFile.WriteValue("Server Tool", "ProbeInterval", "3")
        SetAppVariables()
        ' 3 is below the minimum of 10, so the setting falls back to 10.
        Assert.Equal(10, Settings.ProbeInterval)
    End Sub

End Class
