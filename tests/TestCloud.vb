''' <summary>
''' The cloud stand-in's state folder (stubs/cloud, started by .ci/run), and the service's event
''' log kept in a folder as under mono-service.
''' </summary>
Module TestCloud

    Public ReadOnly CloudState As String = If(Environment.GetEnvironmentVariable("VELLABEX_CLOUD"), "/tmp/vellabex-cloud") & "/"
    Public ReadOnly Stubs As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs")) & "/"
    Private EventLogFolder As String
    Private EventsBound As Boolean

    ''' <summary>
    ''' A BririFen instance whose client code C1 and key were saved by the config tool, online,
    ''' with an empty store on the stand-in and a new event log.
    ''' </summary>
    Public Function LoadCloudInstance() As cBririFen
        Dim oPP As cBririFen = LoadInstance()
        oPP.AppVar.DB("ClientCode", Nothing) = "C1"
        oPP.AppVar.DB("SubscriptionKey", Nothing) = "K1"
        InternetDisconnected = False
        oPP.SetSubscriptionVariables()
        For Each sFolder As String In {"serve", "received"}
            If IO.Directory.Exists(CloudState & sFolder) Then IO.Directory.Delete(CloudState & sFolder, True)
            IO.Directory.CreateDirectory(CloudState & sFolder)
        Next
        EventLogFolder = NewTempFolder()
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & EventLogFolder)
        EventsLog = New EventLog With {.Source = "VELLABEX Service"}
        If Not EventsBound Then BindEvents()
        EventsBound = True
        Return oPP
    End Function

    Public Sub Serve(ByVal sName As String, ByVal sContent As String)
        IO.Directory.CreateDirectory(GetPathOnly(CloudState & "serve/" & sName))
        IO.File.WriteAllText(CloudState & "serve/" & sName, sContent)
    End Sub

    ''' <summary>What a test's own call enables on the stand-in for a client code or hash.</summary>
    Public Sub Enable(ByVal sFeature As String, ByVal sClient As String)
        Serve("enabled/" & sFeature & "/" & sClient, "")
    End Sub

    Public Function Received(ByVal sName As String) As String
        Return IO.File.ReadAllText(CloudState & "received/" & sName)
    End Function

    Public Function EventLogText() As String
        If Not IO.Directory.Exists(EventLogFolder) Then Return ""
        Return String.Join(vbLf, IO.Directory.GetFiles(EventLogFolder, "*.log", IO.SearchOption.AllDirectories).Select(Function(f) IO.File.ReadAllText(f)))
    End Function

    Public Sub RunCloudScript(ByVal sName As String)
        Process.Start(New ProcessStartInfo("bash", Stubs & "cloud/" & sName) With {.UseShellExecute = False}).WaitForExit()
    End Sub

End Module
