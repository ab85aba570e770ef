Imports Xunit

''' <summary>
''' Tests for loading BririFen instances, connecting to their database, backing it up and restoring
''' it, and the statements that cDatabase runs; each test builds a new install folder, so no test
''' depends on rows left by another.
''' </summary>
Public Class DatabaseTests

    <Fact>
    Public Sub InstancesComeFromPPPathsOrTheRegistryAndConnect()
        Dim sFolder As String = NewInstallFolder()
        Dim sKey As String = REGUninstallPath & "{0d9d7389-c05e-4960-9c26-8d4509cdaddd}"
        ' The folder is registered only as an uninstall key's InstallLocation, and LoadInstances
        ' gets an empty PPPaths, so the one instance asserted below can only have come from the
        ' registry.
        WriteReg("InstallLocation", sFolder, sKey, RegistryRootTypes.HKLM)
        Try
            LoadInstances("")
        Finally
            ' The key is deleted in Finally so that a failed load cannot leave it for later tests;
            ' the instance list is already built by then, so the asserts below still see it.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(sKey)
        End Try

        Assert.Equal(1, PPInstances.Count)
        ' PPInstances is indexed from 1, not 0.
        Dim oPP As cBririFen = PPInstances(1)
        Assert.Equal(sFolder, oPP.AppVar.AppPath)
        ' sql.xml holds the password encrypted, so this shows that loading decrypts it back to the
        ' plain value.
        Assert.Equal("secret", oPP.AppVar.SQL("Password"))
        Assert.True(oPP.AppVar.DB.ConnectedOk)
        Assert.Equal(2.5D, oPP.AppVar.DBVersion)
        Assert.Equal("BririFen", oPP.AppVar.QuotingSoftware)

        ' A folder taken out of PPPaths is no longer processed.
        Dim sOther As String = NewInstallFolder()
        ' The registry key is gone by now, so after the reload the single instance can only be the
        ' folder named in PPPaths.
        IniFile.WriteValue("Global", "PPPaths", sOther)
        SetAppVariables()
        Assert.Equal(1, PPInstances.Count)
        Assert.Equal(sOther, PPInstances(1).AppVar.AppPath)
    End Sub

    <Fact>
    Public Sub MissingSqlXmlOrDatabaseGivesTheMessages()
        Dim oPP As cBririFen = LoadInstance()
        ' Only the in-memory database name changes, so OpenConnection fails and returns the error
        ' text instead of throwing.
        oPP.AppVar.SQL("Database") = "Missing"
        Assert.StartsWith("Database connection failed with error:", oPP.OpenConnection())
        Assert.False(oPP.AppVar.DB.ConnectedOk)

        ' The connection check runs first because the failure asserted next needs sql.xml to be
        ' gone.
        IO.File.Delete(oPP.AppVar.SQLConnectionFile)
        Assert.StartsWith("Cannot connect to the database! SQL connection file was not found", oPP.SetVariables())
    End Sub

    <Fact>
    Public Sub RunBackupZipsTheDatabaseAndKeepsTheNewest()
        Dim oPP As cBririFen = LoadInstance()
        ' With a retention of 2, the third backup must remove the oldest zip.
        Settings.BackupRetention = 2

        For i = 1 To 3
            Assert.True(RunBackup(oPP.AppVar))
            ' Backup names carry the time only to the second, as the pattern below shows, so
            ' without this pause two backups could get the same name.
            Threading.Thread.Sleep(1100)
        Next

        Dim sZips() As String = IO.Directory.GetFiles(oPP.AppVar.BackupPath, "*.bak.zip")
        Assert.Equal(2, sZips.Length)
        ' The DBVersion of 2.5 is written with two decimals, as "(2.50)".
        Assert.Matches("BririFen \(2\.50\) \d\d-\d\d-\d\d - \d\d\.\d\d\.\d\d\.bak\.zip$", sZips(0))
        ' Within one run the greatest name is the latest backup, and the registry message must
        ' name that zip.
        Assert.Equal("Database successfully backed up to " & oPP.AppVar.BackupPath & GetFileNameOnly(sZips.Max()), ReadReg("LastBackupMessage", "", "Software\BririFen Software\Server Tool", RegistryRootTypes.HKLM))

        ' ExtractFile gives the extracted paths; the first is the .bak file, which opens as a
        ' database that still holds the three jobs.
        Dim sBak As String = ExtractFile(sZips(0), oPP.AppVar.BackupPath)(0)
        Assert.Equal(3, OpenDatabaseFile(sBak).RecordCount("Jobs"))
    End Sub

    <Fact>
    Public Sub RestoreDatabaseBringsBackTheBackupAndReconnects()
        Dim oPP As cBririFen = LoadInstance()
        RunBackup(oPP.AppVar)
        Dim sZip As String = IO.Directory.GetFiles(oPP.AppVar.BackupPath, "*.bak.zip")(0)
        ' Job 2 is deleted after the backup, so finding three jobs after the restore shows that
        ' the backup was used.
        oPP.AppVar.DB.ExecuteNonQuery("DELETE FROM Jobs WHERE ID=2")
        Dim oOldDB As cDatabase = oPP.AppVar.DB

        Assert.True(oOldDB.RestoreDatabase(sZip, "BririFen", False))

        ' A restore replaces AppVar.DB with a new cDatabase, so callers must not keep the old
        ' object.
        Assert.NotSame(oOldDB, oPP.AppVar.DB)
        Assert.True(oPP.AppVar.DB.ConnectedOk)
        Assert.Equal(3, oPP.AppVar.DB.RecordCount("Jobs"))
        ' The .bak extracted from the zip is removed, and only the zip stays.
        Assert.Empty(IO.Directory.GetFiles(oPP.AppVar.BackupPath, "*.bak"))

        ' A backup that the server cannot restore is reported, and the database stays in use.
        Assert.False(oPP.AppVar.DB.RestoreDatabase(oPP.AppVar.BackupPath & "missing.bak", "BririFen", False))
        ' A failed restore leaves the database that is in use, with its three jobs.
        Assert.Equal(3, oPP.AppVar.DB.RecordCount("Jobs"))
    End Sub

    <Fact>
    Public Sub SqlServerStatementsWorkThroughCDatabase()
        Dim oDB As cDatabase = LoadInstance().AppVar.DB

        ' The T-SQL TOP form runs against the SQLite file made by NewDatabase; the highest of the
        ' three job IDs is 3.
        Assert.Equal("3", oDB.ExecuteScalar("SELECT TOP 1 ID FROM Jobs ORDER BY ID DESC").ToString)

        ' Only the rows that the WHERE picks through the alias are locked.
        oDB.ExecuteNonQuery("INSERT INTO CloudQueue (TableName, RowID, Action) VALUES ('Jobs', '1', 'UPD'), ('Jobs', '2', 'UPD'), ('Jobs', '3', 'DEL')")
        ' ExecuteNonQuery gives the rows affected: IDs 1 and 2 of the three queued rows.
        Assert.Equal(2, oDB.ExecuteNonQuery("UPDATE CloudQueue SET IsProcessing=1 FROM CloudQueue [Q] WHERE Q.ID>=1 AND Q.ID<=2"))
        ' Row 3 is still not processing, so the conditional TRUNCATE must do nothing.
        oDB.ExecuteNonQuery("If (SELECT COUNT(*) FROM CloudQueue WHERE IsProcessing=0)=0 TRUNCATE TABLE CloudQueue;")
        Assert.Equal(3, oDB.RecordCount("CloudQueue"))
        oDB.ExecuteNonQuery("UPDATE CloudQueue SET IsProcessing=1")
        ' Now every row is processing, so the same statement empties the table.
        oDB.ExecuteNonQuery("If (SELECT COUNT(*) FROM CloudQueue WHERE IsProcessing=0)=0 TRUNCATE TABLE CloudQueue;")
        Assert.Equal(0, oDB.RecordCount("CloudQueue"))
        oDB.ExecuteNonQuery("INSERT INTO LoggedOn (UserID) VALUES (1)")
        oDB.ExecuteNonQuery("TRUNCATE TABLE LoggedOn")
        Assert.Equal(0, oDB.RecordCount("LoggedOn"))
    End Sub

    <Fact>
    Public Sub UpdateRSRowInsertsOrUpdatesAndGivesTheIdentity()
        Dim oDB As cDatabase = LoadInstance().AppVar.DB
        Dim dFields As New Dictionary(Of String, String) From {{"JobID", "2"}, {"Details", "It's new"}}

        ' A filter of ID=0 matches no row and inserts one, giving its identity of 1; the
        ' apostrophe in Details must be quoted.
        Assert.Equal(1L, oDB.UpdateRSRow("ID=0", "Notes", dFields))
        ' An empty filter also inserts, giving identity 2.
        Assert.Equal(2L, oDB.UpdateRSRow("", "Notes", dFields))
        dFields("Details") = "Changed"
        ' ID=2 matches a row, so that row is updated and its ID comes back.
        Assert.Equal(2L, oDB.UpdateRSRow("ID=2", "Notes", dFields))
        Assert.Equal("Changed", oDB.GetFieldValue("Details", "Notes", "ID=2"))
        ' A filter on an ID that does not exist neither inserts nor updates, and gives 0.
        Assert.Equal(0L, oDB.UpdateRSRow("ID=9", "Notes", dFields))
        ' A filter that is no single ID gives the rows updated, not the last identity.
        Assert.Equal(1L, oDB.UpdateRSRow("Details='Changed'", "Notes", dFields))

        ' Config has no identity column: the count of rows inserted comes back.
        Assert.Equal(1L, oDB.UpdateRSRow("", "Config", New Dictionary(Of String, String) From {{"Name", "Extra"}, {"Data", "1"}}))
    End Sub

    <Fact>
    Public Sub ConfigValueReadsAndWritesByName()
        Dim oDB As cDatabase = LoadInstance().AppVar.DB

        ' The indexer writes the Config row named by the first argument; the second argument is
        ' the value returned when there is no such row.
        oDB("ClientName", Nothing) = "O'Brien Panels"
        ' Names are matched without regard to case.
        Assert.Equal("O'Brien Panels", oDB("clientname", Nothing))
        ' A write also fills the Modified column.
        Assert.NotEqual("", oDB.GetFieldValue("Modified", "Config", "Name='ClientName'").ToString)
        Assert.Equal("fallback", oDB("NoSuchName", "fallback"))
    End Sub

End Class
