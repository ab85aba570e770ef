Imports Xunit

''' <summary>
''' Runs the service's cloud calls against the Cloud module's HTTPS server and sets each case up
''' through its state folder. Enable files go under serve/enabled, replies and query lists go under
''' serve, and what was sent is read back from received. Each test loads an instance whose client
''' code is C1, seeds its database and makes one or two API calls. It then checks the database, the
''' event log and the received files. The outcomes rest on Cloud's answers: checkSubscriptionStatus
''' always refuses, a feature with no enable file gets result false, and served queries go back
''' encrypted.
''' </summary>
Public Class CloudTests

    <Fact>
    Public Sub TheLicenceServerRefusesAndNothingIsStored()
        Dim oPP As cBririFen = LoadCloudInstance()

        oPP.OpenConnection()

        ' Cloud answers checkSubscriptionStatus with result FALSE for every client, so only its
        ' msg reaches the log and neither ClientHash nor ClientName gets a value.
        Assert.Contains("Client subscription status: No active subscription was found for client C1! Please contact", EventLogText())
        Assert.Equal("", oPP.AppVar.DB("ClientHash", Nothing))
        Assert.Equal("", oPP.AppVar.DB("ClientName", Nothing))
    End Sub

    <Fact>
    Public Sub AStoppedCloudReadsAsOfflineUntilItIsBack()
        Dim oPP As cBririFen = LoadCloudInstance()
        Enable("syncCloudData", "C1")
        oPP.AppVar.DB.ExecuteNonQuery("INSERT INTO CloudQueue (TableName, RowID, Action) VALUES ('Jobs', '1', 'UPD')")

        ' While the cloud is stopped a request gets no response at all, which
        ' CheckInternetDisconnected reads as disconnected. The Finally restarts it even when an
        ' assertion fails.
        RunCloudScript("stop")
        Try
            API.SyncDataToCloud(oPP, oPP.AppVar)
            Assert.True(InternetDisconnected)
            Assert.True(CheckInternetDisconnected())
        Finally
            RunCloudScript("start")
        End Try

        ' No queued row is left marked IsProcessing after the failed attempt, so a later run can
        ' take it again.
        Assert.Equal(0, oPP.AppVar.DB.RecordCount("CloudQueue", "IsProcessing=1"))
        ' With the cloud back, a GET of / falls through every request case to a 200 with an empty
        ' body, which counts as connected.
        Assert.False(CheckInternetDisconnected())
    End Sub

    <Fact>
    Public Sub SyncDataToCloudUploadsTheQueueAndRunsTheQueries()
        Dim oPP As cBririFen = LoadCloudInstance()
        Enable("syncCloudData", "C1")
        Serve("syncCloudData.json", "[{""query"": ""UPDATE Jobs SET Status='S' WHERE ID=1"", ""report_affected"": true}]")
        ' The five entries cover INS, UPD, DEL and SDEL, and the last one updates a Jobs row (99)
        ' that the table does not hold.
        oPP.AppVar.DB.ExecuteNonQuery("INSERT INTO CloudQueue (TableName, RowID, Action) VALUES ('Jobs', '1', 'INS'), ('Config', 'DBVersion', 'UPD'), ('Jobs', '3', 'DEL'), ('Notes', '4', 'SDEL'), ('Jobs', '99', 'UPD')")
        oPP.AppVar.DB.ExecuteNonQuery("UPDATE Config SET Modified='2026-12-01 15:30:00' WHERE Name='DBVersion'")

        API.SyncDataToCloud(oPP, oPP.AppVar)

        ' Cloud numbers an upload by the count of that request's files already received plus one,
        ' so -1 is the first upload in this state folder.
        Dim oUpload As Newtonsoft.Json.Linq.JObject = ToJson(Received("syncCloudData-1.json"))
        ' DEL and SDEL are sent as TableName and RowIDs, while INS and UPD carry the row's fields
        ' grouped by table.
        Assert.Equal("Jobs", oUpload("DEL")("Data")(0)("TableName").ToString)
        Assert.Equal("3", oUpload("DEL")("Data")(0)("RowIDs").ToString)
        Assert.Equal("4", oUpload("SDEL")("Data")(0)("RowIDs").ToString)
        Assert.Equal("ABC 123", oUpload("INS")("Jobs")(0)("Rego").ToString)
        Assert.Equal("2.50", oUpload("UPD")("Config")(0)("Data").ToString)
        Assert.Equal("2026-12-01 15:30:00", oUpload("UPD")("Config")(0)("Modified").ToString)
        ' A queued row that its table no longer holds is left out.
        Assert.Empty(oUpload("UPD")("Jobs"))
        ' The served UPDATE comes back encrypted and runs after the upload, and report_affected
        ' puts its one row into the logged count.
        Assert.Equal("S", oPP.AppVar.DB.GetFieldValue("Status", "Jobs", "ID=1"))
        Assert.Equal(0, oPP.AppVar.DB.RecordCount("CloudQueue"))
        Assert.Contains("Executed 1 finishing queries affecting 1 rows", EventLogText())
    End Sub

    <Fact>
    Public Sub SyncDataToCloudNotEnabledOrFailingLeavesTheQueue()
        Dim oPP As cBririFen = LoadCloudInstance()
        oPP.AppVar.DB.ExecuteNonQuery("INSERT INTO CloudQueue (TableName, RowID, Action) VALUES ('Jobs', '1', 'INS')")

        API.SyncDataToCloud(oPP, oPP.AppVar)

        Assert.Contains("syncCloudData is not enabled for client C1", EventLogText())
        Assert.Equal(1, oPP.AppVar.DB.RecordCount("CloudQueue", "IsProcessing=0"))

        ' The cloud fails the upload: the row waits for the next run.
        Enable("syncCloudData", "C1")
        Serve("syncCloudData.json", "not a list")
        ' Cloud writes the upload before it parses "not a list", and that parse throws inside
        ' Answer. No response is written, so the call fails and the row stays at IsProcessing=0.
        API.SyncDataToCloud(oPP, oPP.AppVar)
        Assert.Single(IO.Directory.GetFiles(CloudState & "received", "syncCloudData-*.json"))
        Assert.Equal(1, oPP.AppVar.DB.RecordCount("CloudQueue", "IsProcessing=0"))
    End Sub

    <Fact>
    Public Sub SmsRepliesAreStoredOnceAndAcknowledged()
        Dim oPP As cBririFen = LoadCloudInstance()
        oPP.Features.SMSReplies = True
        oPP.AppVar.DB.ExecuteNonQuery("INSERT INTO Messages (ID, SenderID, RecipientID, Message) VALUES (5, 10, 20, 'Ready?')")
        oPP.AppVar.DB.ExecuteNonQuery("INSERT INTO CommLog (UserID, JobID, MessageID, SmsID, IsInbound) VALUES (3, 1, 5, 77, 0)")
        ' Reply 11 cites sms_log_id 77, the CommLog entry of message 5, so it is stored as a
        ' message from 20 back to 10. Reply 12 has id 0, so it becomes an inbound unread SMS
        ' entry.
        Serve("sms/11.json", "{""sms_log_id"": 77, ""date_received"": ""2026-12-01 09:30:00"", ""sender"": ""0400111222"", ""body"": ""Yes it's ready""}")
        Serve("sms/12.json", "{""sms_log_id"": 0, ""date_received"": ""2026-12-01 09:31:00"", ""sender"": ""0400333444"", ""body"": ""Who is this?""}")

        API.GetSmsReplies(oPP, oPP.AppVar)
        ' The second call must not store the replies again. Ids sent back as received make Cloud
        ' delete their files, which the empty sms folder shows.
        API.GetSmsReplies(oPP, oPP.AppVar)

        Dim oReply As DataRow = oPP.AppVar.DB.OpenTable("*", "Messages", "ID<>5").Rows(0)
        Assert.Equal(20L, oReply("SenderID"))
        Assert.Equal(10L, oReply("RecipientID"))
        Assert.Equal("Yes it's ready", oReply("Message"))
        Assert.Equal(New Date(2026, 12, 1, 9, 30, 0), oReply("SendDate"))
        Dim oInbound As DataRow = oPP.AppVar.DB.OpenTable("*", "CommLog", "IsInbound=1").Rows(0)
        Assert.Equal("0400333444", oInbound("Sender"))
        Assert.Equal(CLng(CommPhoneLogType.SMS), oInbound("MessageType"))
        Assert.Equal(True, oInbound("IsUnread"))
        Assert.Equal(1, oPP.AppVar.DB.RecordCount("CommLog", "IsInbound=1"))
        Assert.Empty(IO.Directory.GetFiles(CloudState & "serve/sms"))
    End Sub

    <Fact>
    Public Sub AnEmptyOrUndecodableReplyListStoresNothing()
        Dim oPP As cBririFen = LoadCloudInstance()
        oPP.Features.SMSReplies = True
        oPP.AppVar.DB.ExecuteNonQuery("DELETE FROM CommLog")

        ' With no files Cloud answers [], so nothing is stored. It then sends the cut-off 13.json
        ' with only its id added, and the whole list fails to decode. Unacknowledged, the file
        ' remains.
        API.GetSmsReplies(oPP, oPP.AppVar)
        Serve("sms/13.json", "{""sms_log_id"": 0, ""body"": ""cut off")
        API.GetSmsReplies(oPP, oPP.AppVar)

        Assert.Contains("Failed to decode SMS data", EventLogText())
        Assert.Equal(0, oPP.AppVar.DB.RecordCount("CommLog"))
        Assert.True(IO.File.Exists(CloudState & "serve/sms/13.json"))
    End Sub

    <Fact>
    Public Sub PushDataToTrackPlusUploadsThePushBackRows()
        Dim oPP As cBririFen = LoadCloudInstance()
        oPP.Features.TrackPlus = True
        Enable("pushDataToTrackPlus", "C1")
        ' The check answer runs its two queries in order: job 2 is set to T without being pushed
        ' back, then the SELECT is pushed back under the key jobs.
        Serve("pushDataToTrackPlus-check.json", "[{""query"": ""UPDATE Jobs SET Status='T' WHERE ID=2"", ""push_back"": false, ""report_affected"": true}, {""query"": ""SELECT ID, Rego, Status FROM Jobs"", ""push_back"": true, ""table"": ""jobs""}]")
        Serve("pushDataToTrackPlus.json", "[{""query"": ""UPDATE Jobs SET Status='P' WHERE ID=3"", ""report_affected"": true}]")

        API.PushDataToTrackPlus(oPP, oPP.AppVar, DateTime.MinValue)

        Dim oPush As Newtonsoft.Json.Linq.JObject = ToJson(Received("pushDataToTrackPlus-1.json"))
        ' All three jobs are pushed and the second shows T, so the check UPDATE ran before the
        ' SELECT. Cloud sums the entries under each key, giving 3 rows.
        Assert.Equal(3, oPush("jobs").Count)
        Assert.Equal("T", oPush("jobs")(1)("Status").ToString)
        Assert.Equal("P", oPP.AppVar.DB.GetFieldValue("Status", "Jobs", "ID=3"))
        Assert.Contains("TrackPlus received 3 rows", EventLogText())
        Assert.Equal(ToDateStr(oPP.AppVar.LastTrackPlusPushDateTime, DTDBFull), ReadReg("LastTrackerPushDateTime", "", "Software\BririFen Software\Server Tool", RegistryRootTypes.HKLM))
    End Sub

    <Fact>
    Public Sub PushDataToTrackPlusNotEnabledPushesNothing()
        Dim oPP As cBririFen = LoadCloudInstance()
        oPP.Features.TrackPlus = True

        API.PushDataToTrackPlus(oPP, oPP.AppVar, DateTime.MinValue)

        ' This text is not Cloud's refusal message, so the log line is the service's own. Cloud
        ' refuses before writing any upload.
        Assert.Contains("This feature has not been enabled for this account", EventLogText())
        Assert.False(IO.File.Exists(CloudState & "received/pushDataToTrackPlus-1.json"))
    End Sub

End Class
