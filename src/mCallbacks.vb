''' <summary>
''' Routes database messages, logged URL responses and API or ImagePlus status updates into the
''' Windows event log, mapping each status type to an entry severity. After an image download
''' completes, it saves the completion time to the registry. When a connection opens, it refreshes
''' the instance's subscription status and logs it.
''' </summary>
Module mCallbacks

    Public Sub Database_Message(ByVal message As String, isError As Boolean)
        mFunctions.WriteEventLog(message, IIf(isError, EventLogEntryType.Error, EventLogEntryType.Information), "")
    End Sub
    Public Sub ResponseReceived(url As String, response As String)
        ' Request and response pairs are logged only when Settings.LogAll is on.
        If Settings.LogAll Then mFunctions.WriteEventLog("URL: " & url & vbNewLine & "Response: " & response, EventLogEntryType.Information, "")
    End Sub
    Public Sub API_StatusUpdated(ByVal message As String, statustype As cAPI.StatusTypes, referrer As cAPI.StatusReferrers)
        ' Warning maps to Warning and Issue maps to Error; every other status type stays
        ' Information.
        Dim etype = EventLogEntryType.Information
        If statustype = cAPI.StatusTypes.Warning Then etype = EventLogEntryType.Warning
        If statustype = cAPI.StatusTypes.Issue Then etype = EventLogEntryType.Error
        mFunctions.WriteEventLog(message, etype, "")
    End Sub
    Public Sub ImagePlus_StatusUpdated(ByVal message As String, statustype As cAPI.StatusTypes)
        ' Reuses the API handler with the ImagePlus referrer, which that handler does not use when
        ' logging.
        API_StatusUpdated(message, statustype, cAPI.StatusReferrers.ImagePlus)
    End Sub
    Public Sub ImagePlus_DownloadImages_Completed()
        ST.LastImagePlusCheck = Now
        mFunctions.WriteReg("LastImagePlusCheck", ToDateStr(ST.LastImagePlusCheck, DTDBFull, ""), "Software\BririFen Software\Server Tool", mFunctions.RegistryRootTypes.HKLM)
    End Sub
    Public Sub BririFen_OpenConnection_Completed(ByRef PPInstance As cBririFen)
        ' An empty subscription status is logged as "Active", and the entry's severity follows the
        ' database connection state, not the subscription.
        PPInstance.Client.SubscriptionStatus = PPInstance.GetSubscriptionDetails("", "")
        PPInstance.SetQSVariables()
        mFunctions.WriteEventLog("Client subscription status: " & IIf(PPInstance.Client.SubscriptionStatus = "", "Active", PPInstance.Client.SubscriptionStatus), IIf(PPInstance.AppVar.DB.ConnectedOk, EventLogEntryType.Information, EventLogEntryType.Error), "")
    End Sub
End Module
