Imports VELLABEX.mFunctions

Module mEvents

#Region "Service Events"

    ''' <summary>
    ''' Asks the API for the latest tool version, which comes back through the ByRef argument. If a
    ''' newer version exists, it downloads the setup file, sets SelfUpdate and stops the service. A
    ''' latest version of -1 sets SelfDestruct instead. Because of On Error Resume Next, a failing
    ''' step moves on to the next line, so the check time at the end is recorded on every path.
    ''' </summary>
    Public Sub RunSelfUpdate(Optional bManual As Boolean = False)
        On Error Resume Next
        mFunctions.WriteEventLog("Checking for Server Tool updates", EventLogEntryType.Information, "")
        Dim response As String, latestVersion As Decimal
        response = API.CheckForSelfUpdates(latestVersion)
        ' A non-empty response is an error message from the check; latestVersion is only used when
        ' the response is empty.
        If response <> "" Then
            mFunctions.WriteEventLog(response, EventLogEntryType.Error, "")
            Dim strInstances = ""
            ' The loop runs over indexes 1 to Count and builds a comma-separated list of client
            ' codes for the error log.
            For a = 1 To PPInstances.Count
                strInstances &= PPInstances(a).Client.Code & ", "
            Next
            TrimEnd(strInstances, ", ")
            mFunctions.WriteEventLog(PPInstances.Count & " PP instances, codes (" & strInstances & ")", EventLogEntryType.Error, "")
        Else
            If latestVersion > ST.AppVersion Then
                mFunctions.WriteEventLog("Downloading update for Server Tool (version " & latestVersion & ")", EventLogEntryType.Information, "")
                If API.DownloadSetupFile("https://updates.example/servertool/stupdate.zip", ST.SetupPath, ST.SetupFile, ST.SetupZipFile) Then
                    ' The flag is set before StopService is called, so it is already in place when
                    ' the stop is requested.
                    SelfUpdate = True
                    mFunctions.StopService()
                Else
                    mFunctions.WriteEventLog("Failed to download the latest ServerTool setup file", EventLogEntryType.Error, "")
                End If
            ElseIf ST.LatestAppVersion = -1 Then
                SelfUpdate = False
                SelfDestruct = True
                mFunctions.StopService()
            Else
                mFunctions.WriteEventLog("Running latest Server Tool (" & ST.AppVersionString & ")", EventLogEntryType.Information, "")
            End If
        End If
        ST.LastUpdateCheckDateTime = Now
    End Sub

    ''' <summary>
    ''' An application update and a database update are never applied in the same run: the
    ''' application path jumps to PPUpdated and skips the database block. PPUpdated refreshes the
    ''' version info, removes the kill marker and compares versions to choose a success log or a
    ''' failure message. Failure messages are logged and posted to the update service. The finish
    ''' block then records the check time and refreshes the subscription.
    ''' </summary>
    Public Sub RunUpdate(ByRef PPInstance As cBririFen, ByRef PP As cBririFen.ApplicationVariables)
        Dim bNewAppVersion As Boolean, bNewDBVersion As Boolean
        ' Because of On Error Resume Next, a failing step does not abort the method, so the finish
        ' block still runs.
        On Error Resume Next
        Dim response As String = API.CheckForUpdates(PPInstance, bNewAppVersion, bNewDBVersion)
        If response <> "" Then
            mFunctions.WriteEventLog("Failed to check for updates: " & response, EventLogEntryType.Error, "")
        Else
            If Not bNewAppVersion And Not bNewDBVersion Then
                If System.IO.File.Exists(PP.AppFile) Then
                    mFunctions.WriteEventLog("Running latest BririFen (" & PP.AppVersionString & ")", EventLogEntryType.Information, "")
                    GoTo finish
                Else
                    ' When nothing newer exists but the application file is missing, this is
                    ' treated as an application update, which forces a reinstall.
                    bNewAppVersion = True
                End If
            End If
            If bNewAppVersion Then
                mFunctions.WriteEventLog("Downloading update for BririFen (version " & PP.LatestAppVersion & ")", EventLogEntryType.Information, "")
                If API.DownloadSetupFile("https://updates.example/pp2/ppupdate.zip", PP.SetupPath, PP.SetupFile, PP.SetupZipFile) Then
                    ' An empty "kill" file is created in the application folder and is deleted
                    ' again at PPUpdated.
                    System.IO.File.Create(PP.AppPath & "kill").Close()

                    ' Rows in LoggedOn mean workstations are connected; the table is truncated and
                    ' the code pauses before lingering processes are killed.
                    Dim blnConnected As Boolean = PP.DB.RecordCount("LoggedOn", "", True) > 0
                    If blnConnected Then
                        mFunctions.WriteEventLog("Closing PP on workstations, waiting 10 seconds", EventLogEntryType.Warning, "")
                        PP.DB.ExecuteNonQuery("TRUNCATE TABLE LoggedOn", True, True)
                        Sleep(10)
                    End If

                    Dim appProcess() As Process
                    ' Any process still named BririFen is killed, followed by a short pause before
                    ' setup runs.
                    appProcess = System.Diagnostics.Process.GetProcessesByName("BririFen")
                    If Not appProcess Is Nothing AndAlso appProcess.Count > 0 Then
                        mFunctions.WriteEventLog("BririFen.exe process still running, killing it now", EventLogEntryType.Warning, "")
                        For Each proc As Process In appProcess
                            proc.Kill()
                        Next
                        mFunctions.Sleep(2)
                    End If

                    Dim strCmd As String
                    ' Up to three attempts are made. Example: local version 5.1 with 5.2
                    ' available; if the version still reads 5.1 after setup, the loop repeats.
                    ' After the third attempt it continues anyway, and the check below reports the
                    ' failure.
                    For t = 1 To 3
                        mFunctions.WriteEventLog("Launching setup and waiting for install to complete", EventLogEntryType.Information, "")
                        ' Each path is wrapped in double quotes, because "" inside a VB string
                        ' gives one quote, so paths containing spaces reach setup intact.
                        strCmd = """" & PP.SetupFile & """ /S /D """ & PP.AppPath & """ /P """ & PP.AppPath & """"
                        mFunctions.LaunchFile(strCmd, AppWinStyle.NormalFocus, True)
                        mFunctions.Sleep(2)
                        PPInstance.UpdateVersionInfo(False)
                        If PP.AppVersion < PP.LatestAppVersion Then
                            ' PP not updated yet, repeat version check until setup clears
                        Else
                            Exit For
                        End If
                    Next
                    GoTo PPUpdated
                Else
                    mFunctions.WriteEventLog("Download failed. Disable any anti-virus software and try again", EventLogEntryType.Error, "")
                    GoTo PPUpdated
                End If
            End If
            If bNewDBVersion Then
                mFunctions.WriteEventLog("Downloading database update", EventLogEntryType.Information, "")
                ' The update SQL is requested for the current database version; an empty string
                ' means none could be obtained.
                Dim strSQL As String = API.GetUpdateSQL(PP.DBVersionString)
                If strSQL <> "" Then
                    mFunctions.WriteEventLog("Backing up database", EventLogEntryType.Information, "")
                    ' A backup must succeed before the SQL runs; if it fails, the code goes
                    ' straight to PPUpdated without touching the schema.
                    If RunBackup(PPInstance.AppVar) Then
                        mFunctions.WriteEventLog("Executing SQL update queries", EventLogEntryType.Information, "")
                        PP.DB.ExecuteNonQuery(strSQL, True, True)
                        mFunctions.WriteEventLog("Update queries have been executed", EventLogEntryType.Information, "")
                    Else
                        mFunctions.WriteEventLog("Database update failed", EventLogEntryType.Error, "")
                        GoTo PPUpdated
                    End If
                Else
                    mFunctions.WriteEventLog("Could not obtain SQL updates", EventLogEntryType.Error, "")
                    GoTo PPUpdated
                End If
            End If
PPUpdated:
            PPInstance.UpdateVersionInfo(True)
            ' The response is cleared so that from here it holds only the outcome message of this
            ' update.
            response = ""
            System.IO.File.Delete(PP.AppPath & "kill")
            If bNewAppVersion Then
                ' Success also requires LatestAppVersion > 0. Example: local 5.2 with latest 5.2
                ' succeeds, but a latest version of 0 falls through to the file check.
                If PP.AppVersion >= PP.LatestAppVersion And PP.LatestAppVersion > 0 Then
                    mFunctions.WriteEventLog("BririFen was successfully updated to " & PP.AppVersionString, EventLogEntryType.Information, "")
                ElseIf System.IO.File.Exists(PP.AppFile) = False Then
                    response = PP.AppFile & " wasn't found after update. Disable any anti-virus software and try again"
                Else
                    response = "BririFen could not be updated. Local version is " & PP.AppVersionString
                End If
            ElseIf bNewDBVersion Then
                If PP.DBVersion >= PP.LatestDBVersion Then
                    mFunctions.WriteEventLog("BririFen database was successfully updated to " & PP.DBVersion, EventLogEntryType.Information, "")
                Else
                    response = "Database updated failed. Local version is " & PP.DBVersion
                End If
            End If
            ' The update check runs again after updating; its return value is not used.
            API.CheckForUpdates(PPInstance, False, False)
            If response <> "" Then
                mFunctions.WriteEventLog(response, EventLogEntryType.Error, "")
                ' The failure text is sent to the update service as the "msg" argument.
                Dim args = New Dictionary(Of String, String)
                args.Add("msg", response)
                NetClient.GetResponseFromURL(True, "https://api.updates.example/?request=notifyUpdateFailed", False, args, Nothing, Nothing)
            End If
        End If
finish:
        ' Every path reaches this point, including the early GoTo when the application is already
        ' current.
        PP.LastUpdateCheckDateTime = Now
        mFunctions.WriteReg("LastUpdateCheckDateTime", ToDateStr(PP.LastUpdateCheckDateTime, DTDBFull, ""), "Software\BririFen Software\Server Tool", mFunctions.RegistryRootTypes.HKLM)
        PPInstance.Client.SubscriptionStatus = PPInstance.GetSubscriptionDetails(PPInstance.Client.Code, PPInstance.Client.SubscriptionKey)
    End Sub

    ''' <summary>
    ''' Does nothing and returns False when BackupPath is empty. Otherwise it writes
    ''' "&lt;database&gt; (&lt;db version&gt;) &lt;timestamp&gt;.bak", compresses it to .bak.zip and
    ''' prunes old backups. It returns True if either the zip or the raw .bak exists at the end.
    ''' </summary>
    Public Function RunBackup(ByRef PP As cBririFen.ApplicationVariables) As Boolean
        If PP.BackupPath <> "" Then
            RunBackup = False
            Dim backupFile As String = PP.SQL("Database") & " (" & PP.DBVersionString & ") " & ToDateStr(Now(), DTBackup, "") & ".bak"
            Dim backupDest As String = PP.BackupPath & backupFile
            Dim backupFileZip As String = backupDest & ".zip"
            Try
                If Not System.IO.Directory.Exists(PP.BackupPath) Then
                    MkDir(PP.BackupPath) ' Try creating the path
                End If
                If Not System.IO.Directory.Exists(PP.BackupPath) Then
                    mFunctions.WriteEventLog("The backup path could not be created:" & vbNewLine & PP.BackupPath, EventLogEntryType.Error, "")
                End If
                ' Leftover files with the same name are removed, so the existence checks
                ' afterwards reflect only this run.
                If System.IO.File.Exists(backupDest) Then System.IO.File.Delete(backupDest)
                If System.IO.File.Exists(backupFileZip) Then System.IO.File.Delete(backupFileZip)
                mFunctions.WriteEventLog("Creating database backup file to " & backupDest, EventLogEntryType.Information, "")
                ' The database name escapes ] as ]] and the path escapes ' as '', so those
                ' characters stay inside the T-SQL identifier and literal.
                PP.DB.ExecuteNonQuery("BACKUP DATABASE [" & Replace(PP.SQL("Database"), "]", "]]") & "] TO DISK='" & Replace(backupDest, "'", "''") & "'", True, True)
                If System.IO.File.Exists(backupDest) Then
                    If mCompression.CompressFile(backupDest, backupFileZip) Then
                        mFunctions.WriteEventLog("Database successfully backed up to " & backupFileZip, EventLogEntryType.Information, "")
                        ' Once compression succeeds the raw .bak is deleted, so only the .zip
                        ' remains.
                        System.IO.File.Delete(backupDest)
                        ' delete older files:
                        Dim Files = mFunctions.GetFileInfoList(PP.BackupPath, "*.bak*", mFunctions.FileOrderOptions.Creation, True)
                        Dim a = 0
                        For Each file As IO.FileInfo In Files
                            ' The first BackupRetention files in the returned order are kept.
                            ' Example: with a retention of 3 and five files, the files at
                            ' positions 3 and 4 are deleted.
                            If a >= Settings.BackupRetention Then System.IO.File.Delete(file.FullName)
                            a += 1
                        Next
                    Else
                        mFunctions.WriteEventLog("File compression failed", EventLogEntryType.Error, "")
                    End If
                Else
                    mFunctions.WriteEventLog("Failed to create database backup file", EventLogEntryType.Error, "")
                    LogToAPI("Database backup failed")
                End If
            Catch ex As Exception
                mFunctions.ShowException(ex)
                ' The file checks below still run after an exception, so a backup file left on
                ' disk can still make the result True.
                RunBackup = False
            End Try
            ' The in-memory time is set on every attempt, but the registry date is written only
            ' when a backup file exists.
            PP.LastBackupDateTime = Now
            ' The zip is checked first; the raw .bak covers the case where compression failed.
            If System.IO.File.Exists(backupFileZip) Then
                mFunctions.WriteReg("LastBackupDateTime", ToDateStr(PP.LastBackupDateTime, DTDBFull, ""), "Software\BririFen Software\Server Tool", mFunctions.RegistryRootTypes.HKLM)
                mFunctions.WriteReg("LastBackupMessage", "Database successfully backed up to " & backupFileZip, "Software\BririFen Software\Server Tool", mFunctions.RegistryRootTypes.HKLM)
                LogToAPI("Database backup (.bak.zip) successful")
                RunBackup = True
            ElseIf System.IO.File.Exists(backupDest) Then
                mFunctions.WriteReg("LastBackupDateTime", ToDateStr(PP.LastBackupDateTime, DTDBFull, ""), "Software\BririFen Software\Server Tool", mFunctions.RegistryRootTypes.HKLM)
                mFunctions.WriteReg("LastBackupMessage", "Database successfully backed up to " & backupDest, "Software\BririFen Software\Server Tool", mFunctions.RegistryRootTypes.HKLM)
                LogToAPI("Database backup (.bak) successful")
                RunBackup = True
            Else
                mFunctions.WriteReg("LastBackupMessage", "Failed to backup database to " & backupFileZip, "Software\BririFen Software\Server Tool", mFunctions.RegistryRootTypes.HKLM)
                LogToAPI("Database backup failed")
            End If
        End If
    End Function

#End Region
End Module
