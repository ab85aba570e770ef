Imports Xunit

Public Class ServiceTests

    ''' <summary>The service as mono-service runs it: OnStart, its timers' ticks, OnStop.</summary>
    Private Class Service
        Inherits MyService

        ''' <summary>
        ''' Exposes the protected OnStart and OnStop so that the test can run the service as
        ''' mono-service does.
        ''' </summary>
        Public Sub Start()
            OnStart(New String() {})
        End Sub

        Public Sub Shutdown()
            OnStop()
        End Sub

    End Class

    <Fact>
    Public Sub TheServiceTicksAndLogsAFailingCloudStep()
        Dim oPP As cBririFen = LoadCloudInstance()
        Enable("syncCloudData", "C1")
        ' A NULL TableName makes the cloud sync step fail when the value is converted to a string.
        oPP.AppVar.DB.ExecuteNonQuery("INSERT INTO CloudQueue (TableName, RowID, Action) VALUES (NULL, '1', 'UPD')")
        Dim oService As New Service

        oService.Start()
        Dim dEnd As Date = Now.AddSeconds(60)
        ' Polls the log every 500 ms for up to 60 seconds until the timer tick has logged the
        ' error.
        Do Until EventLogText().Contains("Error 13: Conversion from type 'DBNull'") Or Now > dEnd
            Threading.Thread.Sleep(500)
        Loop
        ' Gives the tick time to finish logging before the service stops.
        Threading.Thread.Sleep(500)
        oService.Shutdown()

        Assert.Contains("OpenConnection: OK", EventLogText())
        Assert.Contains("Error 13: Conversion from type 'DBNull' to type 'String' is not valid.", EventLogText())
        Assert.Contains("VELLABEX Service Stopped", EventLogText())
    End Sub

End Class
