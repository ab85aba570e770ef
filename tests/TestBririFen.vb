''' <summary>
''' BririFen installs for the tests: a folder with sql.xml that points at a stand-in SQL server
''' folder, whose BririFen.db is made from the stand-in's schema and holds three jobs.
''' </summary>
Module TestBririFen

    ''' <summary>A new empty folder under the temp folder, ending with "/".</summary>
    Public Function NewTempFolder() As String
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "vellabex-" & Guid.NewGuid.ToString("N")) & "/"
        IO.Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    Public Function NewInstallFolder() As String
        Dim sRoot As String = NewTempFolder()
        IO.Directory.CreateDirectory(sRoot & "app")
        IO.Directory.CreateDirectory(sRoot & "sql")
        NewDatabase(sRoot & "sql/BririFen.db", "bririfen.sql", "INSERT INTO Jobs (EstNum, JobNum, Status, Rego) VALUES (1, 1, 'O', 'ABC 123'), (2, 2, 'O', 'XYZ1'), (3, 3, 'O', 'QQ22');").Disconnect()
        IO.File.WriteAllText(sRoot & "app/sql.xml", "<SQL><Client>SQLOLEDB</Client><Address>" & sRoot & "sql</Address><Database>BririFen</Database><Password>" & Encrypt("secret", "<ENCRYPTION_KEY>") & "</Password></SQL>")
        Return sRoot & "app/"
    End Function

    ''' <summary>
    ''' Loads the service's settings with these BririFen folders in PPPaths, as a start does.
    ''' </summary>
    Public Sub LoadInstances(ByVal sPPPaths As String)
        ' Offline: the cloud is not needed here.
        InternetDisconnected = True
        SetAppVariables()
        IniFile.WriteValue("Global", "PPPaths", sPPPaths)
        SetAppVariables()
    End Sub

    Public Function LoadInstance() As cBririFen
        LoadInstances(NewInstallFolder())
        Return PPInstances(1)
    End Function

    ''' <summary>A new SQLite file made from one of the stand-in's schemas, with these rows.</summary>
    Public Function NewDatabase(ByVal sFile As String, ByVal sSchema As String, ByVal sRows As String) As cDatabase
        IO.File.WriteAllBytes(sFile, New Byte() {})
        Dim oDB As cDatabase = OpenDatabaseFile(sFile)
        oDB.ExecuteNonQuery(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sSchema)) & sRows, False, False)
        Return oDB
    End Function

    ''' <summary>A SQLite file opened the way cDatabase opens AutoQuote's Jet files.</summary>
    Public Function OpenDatabaseFile(ByVal sFile As String) As cDatabase
        Dim oDB As New cDatabase With {.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sFile}
        oDB.Connect(False, False)
        Return oDB
    End Function

End Module
