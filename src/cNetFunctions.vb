' Performs the application's HTTP work: GET and form POST requests, JSON posts, chunked PUT
' uploads and file downloads. Four of the request methods pass their URL through PrepareURL, which
' appends fixed query values for the referrer, computer name, dev flag, versions and client code
' unless told to skip them. Each public method first checks the shared InternetDisconnected flag
' and returns an empty result when it is set, and several refresh that flag after a failure. Long
' transfers raise DoApplicationEvents between steps. In debug mode with Referrer "srv", the target
' URL is reported through StatusUpdated.
Imports System.IO
Imports System.Net
Imports System.Text

Public Class cNetFunctions
	''' <summary>
	''' PrepareURL sends this as the referrer query value, and the value "srv" also turns on
	''' debug-mode URL reporting.
	''' </summary>
	Private _Referrer As String
	Property Referrer As String
		Get
			Return _Referrer
		End Get
		Set
			_Referrer = value
		End Set
	End Property

	Public Event DoApplicationEvents()
	Public Event StatusUpdated(message As String, statustype As cAPI.StatusTypes, referrer As cAPI.StatusReferrers)

	Public Sub New(referrerName As String)
		Referrer = referrerName
		' This setting is process-wide, so creating any instance also changes the protocol for
		' other HttpWebRequest and WebClient connections.
		ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
	End Sub

	Private Function PrepareURL(sURL As String, Optional dGET As Dictionary(Of String, String) = Nothing, Optional bIgnoreFixedGETParameters As Boolean = False) As String
		On Error GoTo ErrorHandler

		Dim dGETUrl As New Dictionary(Of String, String)
		Dim sGET As String = ""

		If Not bIgnoreFixedGETParameters Then
			dGETUrl.Item("referrer") = Referrer
			dGETUrl.Item("computername") = My.Computer.Name
			' IIf returns an Object, which becomes "1" or "0" when stored in the string
			' dictionary.
			dGETUrl.Item("dev") = IIf(DevEnvironment, 1, 0)
            dGETUrl.Item("stv") = ST.AppVersion
			' Without BririFen only the client code is sent, with no app or database versions.
			If BririFen IsNot Nothing Then
				dGETUrl.Item("clientcode") = BririFen.Client.Code
				dGETUrl.Item("ppv") = BririFen.AppVar.AppVersion
				dGETUrl.Item("ppdbv") = BririFen.AppVar.DBVersion
			Else
                dGETUrl.Item("clientcode") = Client.Code
			End If
		End If

		If dGET IsNot Nothing Then
			For Each oKeyValuePair As KeyValuePair(Of String, String) In dGET
				' These are applied after the fixed values, so a caller key such as "referrer"
				' overrides them.
				dGETUrl(oKeyValuePair.Key) = oKeyValuePair.Value
			Next
		End If

		For Each oKeyValuePair As KeyValuePair(Of String, String) In dGETUrl
			' Only values are escaped; keys are inserted as given.
			sGET &= oKeyValuePair.Key & "=" & Uri.EscapeDataString(ToStr(oKeyValuePair.Value)) & "&"
		Next

		TrimEnd(sGET, "&")
		If sGET <> "" Then sURL &= IIf(Not sURL.Contains("?") And sGET <> "", "?", "&") & sGET

		Return sURL

' On any error the function ends after ShowError without a Return, so the caller gets Nothing
' instead of a URL.
ErrorHandler:
		ShowError(Err, sURL)
	End Function

    ''' <summary>
    ''' Sends a GET, or a form-encoded POST when dPOST is given, and returns the trimmed response
    ''' body. bExternalURL is passed as PrepareURL's skip flag, so external URLs get no fixed
    ''' parameters.
    ''' </summary>
    Public Function GetResponseFromURL(bLogIfDebugEnabled As Boolean, sURL As String, Optional bExternalURL As Boolean = False, Optional dGET As Dictionary(Of String, String) = Nothing, _
                                       Optional dPOST As Dictionary(Of String, String) = Nothing, Optional dHEADERS As Dictionary(Of String, String) = Nothing) As String

        If InternetDisconnected Then Return ""

        Dim hwResponse As HttpWebResponse = Nothing
        Dim oResponseStreamReader As StreamReader
        Dim sResponseData As String = ""

        sURL = PrepareURL(sURL, dGET, bExternalURL)

        If bLogIfDebugEnabled And Settings.DebugMode And Referrer = "srv" Then RaiseEvent StatusUpdated(sURL, cAPI.StatusTypes.Passive, cAPI.StatusReferrers.NetFunctions)

        Dim wr As HttpWebRequest = WebRequest.Create(sURL)
        wr.AutomaticDecompression = DecompressionMethods.Deflate + DecompressionMethods.GZip

        ' Headers go before the POST body, which sends the request.
        If dHEADERS IsNot Nothing Then
            For Each oKeyValuePair In dHEADERS
                wr.Headers.Add(oKeyValuePair.Key, oKeyValuePair.Value)
            Next
        End If

        If dPOST IsNot Nothing Then
            Dim sPostData = ""

            For Each oKeyValuePair In dPOST
                sPostData &= oKeyValuePair.Key & "=" & Uri.EscapeDataString(ToStr(oKeyValuePair.Value)) & "&"
            Next
            TrimEnd(sPostData, "&")

            Dim byteArray() As Byte = Encoding.UTF8.GetBytes(sPostData)

            wr.Method = "POST"
            wr.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength must match the bytes written and must be set before GetRequestStream
            ' is called.
            wr.ContentLength = byteArray.Length

            Dim datastream As Stream = wr.GetRequestStream()
            datastream.Write(byteArray, 0, byteArray.Length)
            datastream.Close()
        End If

        Try
            hwResponse = wr.GetResponse
            oResponseStreamReader = New StreamReader(hwResponse.GetResponseStream())
        Catch webEx As WebException
            ' Any WebException re-checks connectivity and updates the shared flag that the request
            ' methods test first.
            InternetDisconnected = CheckInternetDisconnected()
            If InternetDisconnected Or webEx.Response Is Nothing Then
                ShowException(webEx)
                Return ""
            Else
                ' An HTTP error status still carries a response, so its body is returned like a
                ' normal result.
                oResponseStreamReader = New StreamReader(webEx.Response.GetResponseStream())
            End If
        End Try

        sResponseData = Trim(oResponseStreamReader.ReadToEnd())

        oResponseStreamReader.Close()

        If hwResponse IsNot Nothing Then hwResponse.Close()

        Return sResponseData
    End Function

    ''' <summary>
    ''' Posts sJson as the raw body under a form-urlencoded content type and returns the trimmed
    ''' reply. An empty sJson returns "" before any network access.
    ''' </summary>
    Public Function SendJsonToUrl(bLogIfDebugEnabled As Boolean, sURL As String, sJson As String, Optional bExternalURL As Boolean = False) As String
        On Error GoTo ErrorHandler

        StartMeasuringTime("SendJsonToUrl")

        If sJson = "" Then Return ""
        If InternetDisconnected Then Return ""

        sURL = PrepareURL(sURL, Nothing, bExternalURL)

        If bLogIfDebugEnabled And Settings.DebugMode And Referrer = "srv" Then RaiseEvent StatusUpdated(sURL, cAPI.StatusTypes.Passive, cAPI.StatusReferrers.NetFunctions)

        'Serialize JSON to bytes array.
        Dim byteArray() As Byte = Encoding.UTF8.GetBytes(sJson)

        Dim request As WebRequest = WebRequest.Create(sURL)
        request.Method = "POST"
        request.ContentLength = byteArray.Length
        request.ContentType = "application/x-www-form-urlencoded"

        Dim dataStream As Stream = request.GetRequestStream()
        dataStream.Write(byteArray, 0, byteArray.Length)
        dataStream.Close()

        Dim response As WebResponse = request.GetResponse()
        Dim reader As New StreamReader(response.GetResponseStream())
        Dim serverResponse As String = Trim(reader.ReadToEnd())
        response.Close()
        reader.Dispose()

        StopMeasuringTime("SendJsonToUrl")

        Return serverResponse

' After an error the return value stays Nothing and InternetDisconnected is refreshed.
ErrorHandler:
        ShowError(Err, "")
        InternetDisconnected = CheckInternetDisconnected()
    End Function

	''' <summary>
	''' The argument depends on the caller: UploadJson passes the size of the chunk just written,
	''' and UploadFile passes the running total.
	''' </summary>
	Public Delegate Sub UploadFileCallback(lBytesUploaded As Long)
	''' <summary>
	''' PUTs sJson in chunks, always with the fixed query parameters, and returns the untrimmed
	''' server reply. The timeout of 300000 ms allows five minutes.
	''' </summary>
	Public Function UploadJson(bLogIfDebugEnabled As Boolean, sURL As String, sJson As String, Optional oCallbackFunction As UploadFileCallback = Nothing) As String
		On Error GoTo ErrorHandler

		StartMeasuringTime("UploadJson")

		If sJson = "" Then Return ""
		If InternetDisconnected Then Return ""

		sURL = PrepareURL(sURL)

		If bLogIfDebugEnabled And Settings.DebugMode And Referrer = "srv" Then RaiseEvent StatusUpdated(sURL, cAPI.StatusTypes.Passive, cAPI.StatusReferrers.NetFunctions)

		'Serialize JSON to bytes array.
		Dim byteArray() As Byte = Encoding.UTF8.GetBytes(sJson)

        Dim request As HttpWebRequest = WebRequest.Create(New Uri(sURL))
        request.Timeout = 300000
        request.Method = "PUT"
		request.ContentLength = byteArray.Length
		Dim dataStream As Stream = request.GetRequestStream()

		' Example: a 250000-byte payload is written as chunks of 102400, 102400 and 45200 bytes.
		' The check below shortens the last chunk so the write stays inside the array.
		Dim lChunkSize As Integer = 102400
		Dim lBytesToRead As Integer = lChunkSize
		Dim lBytesRead As Integer = 0

		Do While lBytesRead < byteArray.Length
			If lBytesRead + lChunkSize > byteArray.Length Then lBytesToRead = byteArray.Length - lBytesRead
			dataStream.Write(byteArray, lBytesRead, lBytesToRead)
			If oCallbackFunction IsNot Nothing Then oCallbackFunction(lBytesToRead)

			' This is raised after every chunk so that a handler can run between writes on this
			' thread.
			RaiseEvent DoApplicationEvents()

			lBytesRead += lBytesToRead
		Loop

		Dim response As WebResponse = request.GetResponse()
		Dim reader As New StreamReader(response.GetResponseStream())
		Dim sServerResponse As String = reader.ReadToEnd()
		reader.Close()
		response.Close()
		dataStream.Close()
		request = Nothing

		StopMeasuringTime("UploadJson")

		Return sServerResponse

ErrorHandler:
		ShowError(Err, "")
		InternetDisconnected = CheckInternetDisconnected()
	End Function

	''' <summary>
	''' Starts WebClient.DownloadFileAsync and loops on IsBusy, raising DoApplicationEvents on each
	''' pass, until the transfer ends. The URL is used as given, without PrepareURL.
	''' </summary>
	Public Function DownloadFile(url As String, savePath As String) As Boolean
		On Error GoTo ErrorHandler

		If InternetDisconnected Then Return False

		If Settings.DebugMode And Referrer = "srv" Then RaiseEvent StatusUpdated(url, cAPI.StatusTypes.Passive, cAPI.StatusReferrers.NetFunctions)

		Using webClient = New WebClient
			webClient.DownloadFileAsync(New Uri(url), savePath)

			While webClient.IsBusy
				RaiseEvent DoApplicationEvents()
			End While

			webClient.Dispose()
		End Using

		' Success means the saved file is larger than 1024 bytes, so a smaller file counts as
		' failure.
		Return (GetFileSize(savePath) > 1024)

ErrorHandler:
		ShowError(Err, "")
		InternetDisconnected = CheckInternetDisconnected()
	End Function

	''' <summary>
	''' Downloads synchronously without PrepareURL or an error handler, so WebClient exceptions
	''' reach the caller. The result only checks that a file exists at sFilePath afterwards.
	''' </summary>
	Public Function DownloadImage(sImageURL As String, sFilePath As String) As Boolean
		If InternetDisconnected Then Return False

		If Settings.DebugMode And Referrer = "srv" Then RaiseEvent StatusUpdated(sImageURL, cAPI.StatusTypes.Passive, cAPI.StatusReferrers.NetFunctions)

		Dim webClient As New WebClient
		webClient.DownloadFile(sImageURL, sFilePath)
		webClient.Dispose()

		Return File.Exists(sFilePath)
	End Function

	''' <summary>
	''' PUTs the file's bytes to the prepared URL in 4096-byte chunks, taking ContentLength from the
	''' file size. FileShare.ReadWrite allows the open even while other handles have the file open
	''' for reading or writing.
	''' </summary>
	Public Function UploadFile(url As String, filePath As String, Optional oFunction As UploadFileCallback = Nothing) As String
		On Error GoTo ErrorHandler

		If InternetDisconnected Then Return ""

		url = PrepareURL(url)

		If Settings.DebugMode And Referrer = "srv" Then RaiseEvent StatusUpdated(url, cAPI.StatusTypes.Passive, cAPI.StatusReferrers.NetFunctions)

        Dim request As HttpWebRequest = WebRequest.Create(New Uri(url))
        request.Timeout = 300000
        request.Method = "PUT"
		request.ContentLength = (New FileInfo(filePath)).Length
		Dim fileStream As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
		Dim dataStream As Stream = request.GetRequestStream()
		Dim chunk(4095) As Byte
		Dim chunkLen As Integer = 0
		Dim uploadedBytes As Long = 0

		chunkLen = fileStream.Read(chunk, 0, chunk.Length)
		Do While chunkLen <> 0
			dataStream.Write(chunk, 0, chunkLen)
			uploadedBytes += chunkLen
			' The next read happens before the callback, which receives the cumulative count.
			' Example: a 10000-byte file reports 4096, 8192 and 10000.
			chunkLen = fileStream.Read(chunk, 0, chunk.Length)

			If oFunction IsNot Nothing Then oFunction(uploadedBytes)

			RaiseEvent DoApplicationEvents()
		Loop

		Dim response As WebResponse = request.GetResponse()
		Dim reader As New StreamReader(response.GetResponseStream())
		Dim serverResponse As String = reader.ReadToEnd()
		reader.Close()
		response.Close()
		dataStream.Close()
		fileStream.Close()
		request = Nothing

		Return serverResponse

ErrorHandler:
		' fileStream is still Nothing if the failure came before it was opened. As in the other
		' handlers, the function then returns Nothing.
		If fileStream IsNot Nothing Then fileStream.Close()
		ShowError(Err, "")
		InternetDisconnected = CheckInternetDisconnected()
	End Function

End Class
