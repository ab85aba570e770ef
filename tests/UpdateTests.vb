Imports Xunit

Public Class UpdateTests

    ''' <summary>
    ''' Built programs, keyed by project and version, so that each is built only once per run.
    ''' </summary>
    Private Shared ReadOnly StandIns As New Dictionary(Of String, String)

    ''' <summary>A stand-in program from stubs/, built once a run for each version.</summary>
    Private Shared Function StandIn(ByVal sProject As String, Optional ByVal sVersion As String = "1.0.0") As String
        If Not StandIns.ContainsKey(sProject & sVersion) Then
            Dim sFolder As String = NewTempFolder()
            ' The version is set at build time so that the update code can read it back from the
            ' program.
            Process.Start(New ProcessStartInfo("dotnet", "build """ & Stubs & sProject & """ -c Release -p:Version=" & sVersion & " -o """ & sFolder & """") With {.UseShellExecute = False}).WaitForExit()
            StandIns(sProject & sVersion) = sFolder & sProject & ".exe"
        End If
        Return StandIns(sProject & sVersion)
    End Function

    ''' <summary>A zip on the stand-in at that path, holding these files.</summary>
    Private Shared Sub ServeZip(ByVal sPath As String, ParamArray sFiles() As String)
        ' Serve makes the folders for the path, and then the zip replaces its empty file.
        Serve(sPath, "")
        Using oZip As New Ionic.Zip.ZipFile
            For Each sFile As String In sFiles
                ' An empty directory name puts each file at the root of the zip.
                oZip.AddFile(sFile, "")
            Next
            oZip.Save(CloudState & "serve/" & sPath)
        End Using
    End Sub

    Private Shared Function NewFile(ByVal sName As String, ByVal iBytes As Integer) As String
        ' Each file gets its own new folder, so the same name can be used again.
        Dim sFile As String = NewTempFolder() & sName
        Dim bBytes(iBytes - 1) As Byte
        Call New Random().NextBytes(bBytes)
        IO.File.WriteAllBytes(sFile, bBytes)
        Return sFile
    End Function

    <Fact>
    Public Sub RunSelfUpdateDownloadsANewerServerTool()
        LoadCloudInstance()
        Serve("versions.json", "{""ST"": ""9.99""}")
        ServeZip("servertool/stupdate.zip", NewFile("stupdate.exe", 4096))
        Try
            ' ST 9.99 is higher than the running version, so the 4096-byte stupdate.exe is
            ' downloaded.
            RunSelfUpdate()

            Assert.True(SelfUpdate)
            Assert.Equal(4096, GetFileSize(ST.AppPath & "stupdate.exe"))
            Assert.Contains("Downloading update for Server Tool (version 9.99)", EventLogText())
        Finally
            ' SelfUpdate is module state and the file sits in the shared application folder, so
            ' both are reset even when an assert fails.
            SelfUpdate = False
            IO.File.Delete(ST.AppPath & "stupdate.exe")
        End Try
    End Sub

    <Fact>
    Public Sub RunSelfUpdateOnTheSameVersionNoneOrNoAnswer()
        LoadCloudInstance()
        Serve("versions.json", "{""ST"": """ & ST.AppVersionString & """}")
        RunSelfUpdate()
        Assert.Contains("Running latest Server Tool (" & ST.AppVersionString & ")", EventLogText())

        Serve("versions.json", "{""ST"": ""9.99""}")
        ServeZip("servertool/stupdate.zip", NewFile("stupdate.exe", 1000))
        RunSelfUpdate()
        ' The 1000-byte file is reported as a failed download, while the 4096-byte one above was
        ' accepted.
        Assert.Contains("Failed to download the latest ServerTool setup file", EventLogText())
        Assert.False(SelfUpdate)

        ' A version of -1 sets SelfDestruct, which is reset so that later tests are not affected.
        Serve("versions.json", "{""ST"": -1}")
        RunSelfUpdate()
        Assert.True(SelfDestruct)
        SelfDestruct = False

        IO.File.Delete(CloudState & "serve/versions.json")
        RunSelfUpdate()
        Assert.Contains("Failed to read the update file - no response", EventLogText())
        ' With no versions.json served, the failure is logged along with the count of instances
        ' and their codes.
        Assert.Contains("1 PP instances, codes (C1", EventLogText())
    End Sub

    <Fact>
    Public Sub RunUpdateInstallsANewerBririFen()
        Dim oPP As cBririFen = LoadCloudInstance()
        IO.File.Copy(StandIn("BririFen", "2.5.0"), oPP.AppVar.AppFile)
        ' The update must clear LoggedOn, as asserted below.
        oPP.AppVar.DB.ExecuteNonQuery("INSERT INTO LoggedOn (UserID) VALUES (1)")
        Serve("versions.json", "{""ST"": ""1.00"", ""PP"": ""2.53"", ""PPDB"": ""2.50""}")
        ServeZip("pp2/ppupdate.zip", StandIn("ppsetup"), StandIn("BririFen", "2.5.3"))

        RunUpdate(oPP, oPP.AppVar)

        ' The file version 2.5.3 is read as 2.53.
        Assert.Equal(2.53D, oPP.AppVar.AppVersion)
        Assert.Contains("BririFen was successfully updated to 2.5.3", EventLogText())
        Assert.Equal(0, oPP.AppVar.DB.RecordCount("LoggedOn"))
        Assert.False(IO.File.Exists(oPP.AppVar.AppPath & "kill"))
        ' The time of the update check is also stored in the registry.
        Assert.Equal(ToDateStr(oPP.AppVar.LastUpdateCheckDateTime, DTDBFull), ReadReg("LastUpdateCheckDateTime", "", "Software\BririFen Software\Server Tool", RegistryRootTypes.HKLM))
    End Sub

    <Fact>
    Public Sub RunUpdateReportsASetupThatInstallsNothing()
        Dim oPP As cBririFen = LoadCloudInstance()
        Serve("versions.json", "{""ST"": ""1.00"", ""PP"": ""2.53"", ""PPDB"": ""2.50""}")
        ServeZip("pp2/ppupdate.zip", StandIn("ppsetup"))

        RunUpdate(oPP, oPP.AppVar)

        Assert.Contains("Launching setup and waiting for install to complete", EventLogText())
        ' The setup runs but leaves no BririFen program, so the update is logged as failed and the
        ' failure is sent to the server.
        Dim sFailure As String = oPP.AppVar.AppFile & " wasn't found after update. Disable any anti-virus software and try again"
        Assert.Contains(sFailure, EventLogText())
        Assert.Contains(sFailure, Received("notifyUpdateFailed.log"))

        IO.File.Copy(StandIn("BririFen", "2.5.3"), oPP.AppVar.AppFile)
        RunUpdate(oPP, oPP.AppVar)
        ' Once the program is at 2.5.3, the same call finds no update to do.
        Assert.Contains("Running latest BririFen (2.5.3)", EventLogText())
    End Sub

    <Fact>
    Public Sub RunUpdateBacksUpAndUpdatesTheDatabase()
        Dim oPP As cBririFen = LoadCloudInstance()
        IO.File.Copy(StandIn("BririFen", "2.5.0"), oPP.AppVar.AppFile)
        Serve("versions.json", "{""ST"": ""1.00"", ""PP"": ""2.50"", ""PPDB"": ""2.51""}")
        ' PPDB 2.51 is higher than the database's 2.50, so the database is backed up and then
        ' update.sql is run.
        Serve("update.sql", "UPDATE Config SET Data='2.51' WHERE Name='DBVersion';")

        RunUpdate(oPP, oPP.AppVar)

        Assert.Single(IO.Directory.GetFiles(oPP.AppVar.BackupPath, "*.bak.zip"))
        Assert.Equal("2.51", oPP.AppVar.DB("DBVersion", Nothing))
        Assert.Contains("BririFen database was successfully updated to 2.51", EventLogText())

        Serve("versions.json", "{""ST"": ""1.00"", ""PP"": ""2.50"", ""PPDB"": ""2.52""}")
        ' update.sql still sets 2.51, so the database never reaches 2.52 and the failure is sent
        ' to the server with the local version.
        RunUpdate(oPP, oPP.AppVar)
        Assert.Contains("Database updated failed. Local version is 2.51", Received("notifyUpdateFailed.log"))
    End Sub

End Class
