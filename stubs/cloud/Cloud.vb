' Stand-in for the maker's cloud, which cannot be reached here: api.bririfen.com.au,
' api.vendor.example, images.example, updates.example, api.updates.example and
' api.contoso.example, answered over https on 127.0.0.1:443 (stubs/cloud/start maps the names
' there and makes the certificate). Its state is a folder, given as the first argument:
'   serve/    what it is told to serve: versions.json (getLatestVersions), update.sql
'             (getUpdateSQL), sms/ID.json (SMS replies waiting), syncCloudData.json,
'             pushDataToTrackPlus-check.json and pushDataToTrackPlus.json (queries to send back,
'             [{"query": "plain SQL", ...}], sent encrypted), enabled/FEATURE/CLIENT (an empty
'             file enables syncCloudData or pushDataToTrackPlus for a client code, or
'             downloadImages for a client hash), images/HASH/FIELDTYPE/VALUE/FILE (images waiting)
'             and any file that a GET of its path fetches (servertool/stupdate.zip, ...).
'   received/ what it was sent: requests.log, logEntry.log, notifyUpdateFailed.log and each
'             upload as REQUEST-N.json.
' The licence server (checkSubscriptionStatus) refuses every client.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Serves each connection on its own thread-pool thread. Each request goes through a TLS 1.2
''' handshake with tls/server.pfx, reads the head byte by byte up to the blank line, then reads the
''' body to its Content-Length, and gets one answer before the connection closes. Answer runs under
''' StateLock, so concurrent requests never interleave their reads and writes of the state folder. A
''' failure inside Answer, such as a served query file that does not parse, is only printed, and the
''' connection closes with no response written.
''' </summary>
Module Cloud

    Private State As String
    Private Certificate As X509Certificate2
    Private ReadOnly StateLock As New Object

    Sub Main(ByVal args() As String)
        State = Path.GetFullPath(args(0)).TrimEnd("/"c) & "/"
        Directory.CreateDirectory(State & "serve")
        Directory.CreateDirectory(State & "received")
        Certificate = New X509Certificate2(State & "tls/server.pfx", "vellabex")
        Dim oListener As New TcpListener(IPAddress.Loopback, 443)
        oListener.Start()
        Console.WriteLine("Cloud stand-in listening on 127.0.0.1:443, state in " & State)
        Do
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(oClient))
        Loop
    End Sub

    Private Sub Serve(ByVal oClient As TcpClient)
        Try
            Using oStream As New SslStream(oClient.GetStream())
                oStream.AuthenticateAsServer(Certificate, False, System.Security.Authentication.SslProtocols.Tls12, False)
                Dim sLines() As String = ReadHead(oStream).Split(New String() {vbCrLf}, StringSplitOptions.None)
                Dim sRequest() As String = sLines(0).Split(" "c)
                Dim dHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each sLine As String In sLines.Skip(1)
                    If sLine.Contains(":") Then dHeaders(sLine.Substring(0, sLine.IndexOf(":"c))) = sLine.Substring(sLine.IndexOf(":"c) + 1).Trim()
                Next
                If dHeaders.ContainsKey("Expect") Then Write(oStream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                Dim bBody(If(dHeaders.ContainsKey("Content-Length"), CInt(dHeaders("Content-Length")), 0) - 1) As Byte
                Dim iRead As Integer = 0
                While iRead < bBody.Length
                    iRead += oStream.Read(bBody, iRead, bBody.Length - iRead)
                End While
                Dim iStatus As Integer = 200
                Dim bAnswer() As Byte
                SyncLock StateLock
                    bAnswer = Answer(sRequest(0), dHeaders("Host").Split(":"c)(0), sRequest(1), Encoding.UTF8.GetString(bBody), iStatus)
                End SyncLock
                Write(oStream, "HTTP/1.1 " & iStatus & If(iStatus = 200, " OK", " Not Found") & vbCrLf & "Content-Length: " & bAnswer.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                oStream.Write(bAnswer, 0, bAnswer.Length)
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        Finally
            oClient.Close()
        End Try
    End Sub

    Private Function ReadHead(ByVal oStream As Stream) As String
        Dim oHead As New StringBuilder
        Do Until oHead.ToString.EndsWith(vbCrLf & vbCrLf)
            Dim iByte As Integer = oStream.ReadByte()
            If iByte < 0 Then Exit Do
            oHead.Append(ChrW(iByte))
        Loop
        Return oHead.ToString.TrimEnd()
    End Function

    Private Sub Write(ByVal oStream As Stream, ByVal sText As String)
        Dim bText() As Byte = Encoding.ASCII.GetBytes(sText)
        oStream.Write(bText, 0, bText.Length)
    End Sub

    ''' <summary>What a request gets back, worked out from the state and the request.</summary>
    Private Function Answer(ByVal sMethod As String, ByVal sHost As String, ByVal sTarget As String, ByVal sBody As String, ByRef iStatus As Integer) As Byte()
        Record("requests.log", sMethod & " https://" & sHost & sTarget)
        Dim dQuery As Dictionary(Of String, String) = ParseForm(If(sTarget.Contains("?"), sTarget.Substring(sTarget.IndexOf("?"c) + 1), ""))
        Dim sRequest As String = If(dQuery.ContainsKey("request"), dQuery("request"), "")
        Dim sClient As String = If(dQuery.ContainsKey("clientcode"), dQuery("clientcode"), "")
        Select Case sRequest
            Case "checkSubscriptionStatus"
                Return Text(New JObject From {{"result", "FALSE"}, {"msg", "No active subscription was found for client " & sClient}})
            Case "getLatestVersions"
                Return Text(ReadServed("versions.json"))
            Case "getUpdateSQL"
                Return Text(ReadServed("update.sql"))
            Case "logEntry"
                Record("logEntry.log", ParseForm(sBody)("log"))
                Return Text("")
            Case "notifyUpdateFailed"
                Record("notifyUpdateFailed.log", dQuery("msg"))
                Return Text("")
            Case "downloadSmsReplies"
                Return Text(SmsReplies(dQuery))
            Case "syncCloudData", "pushDataToTrackPlus"
                If Not File.Exists(State & "serve/enabled/" & sRequest & "/" & sClient) Then
                    Return Text(New JObject From {{"result", False}, {"message", sRequest & " is not enabled for client " & sClient}})
                End If
                If dQuery.ContainsKey("check") Then
                    If sRequest = "syncCloudData" Then Return Text(New JObject From {{"result", True}})
                    Return Text(New JObject From {{"result", True}, {"queries", Queries(sRequest & "-check.json")}})
                End If
                Dim sUpload As String = State & "received/" & sRequest & "-" & (Directory.GetFiles(State & "received", sRequest & "-*.json").Length + 1) & ".json"
                File.WriteAllText(sUpload, sBody)
                If sRequest = "syncCloudData" Then Return Text(New JObject From {{"result", True}, {"queries", Queries("syncCloudData.json")}})
                Dim iRows As Integer = JObject.Parse(sBody).Properties.Sum(Function(p) p.Value.Count())
                Return Text(New JObject From {{"result", "success"}, {"msg", "TrackPlus received " & iRows & " rows"}, {"queries", Queries("pushDataToTrackPlus.json")}})
            Case "downloadImages"
                Dim sHash As String = If(dQuery.ContainsKey("client_hash"), dQuery("client_hash"), "")
                Dim bEnabled As Boolean = sHash <> "" AndAlso File.Exists(State & "serve/enabled/downloadImages/" & sHash)
                If dQuery.ContainsKey("check") Then Return Text(If(bEnabled, "true", "false"))
                Return Text(If(bEnabled, WaitingImages(sHash), "[]"))
            Case "deleteImages"
                Dim sFolder As String = Path.GetFullPath(State & "serve/images/" & dQuery("client_hash")) & "/"
                For Each oUrl As JToken In JArray.Parse(sBody.Substring(sBody.IndexOf("="c) + 1))
                    Dim sFile As String = Path.GetFullPath(State & "serve/" & New Uri(oUrl.ToString).AbsolutePath.TrimStart("/"c))
                    If sFile.StartsWith(sFolder) Then File.Delete(sFile)
                Next
                Return Text("")
        End Select
        Dim sServed As String = Path.GetFullPath(State & "serve/" & Uri.UnescapeDataString(sTarget.Split("?"c)(0)).TrimStart("/"c))
        If sServed.StartsWith(State & "serve/") AndAlso File.Exists(sServed) Then Return File.ReadAllBytes(sServed)
        If sTarget.Split("?"c)(0) <> "/" Then iStatus = 404
        Return Text("")
    End Function

    ''' <summary>The replies waiting, keyed by id; those that "received" names are dropped first.</summary>
    Private Function SmsReplies(ByVal dQuery As Dictionary(Of String, String)) As String
        Dim sFolder As String = State & "serve/sms/"
        If dQuery.ContainsKey("received") Then
            For Each sID As String In dQuery("received").Split(","c)
                If IsNumeric(sID) Then File.Delete(sFolder & CLng(sID) & ".json")
            Next
        End If
        Dim sFiles() As String = If(Directory.Exists(sFolder), Directory.GetFiles(sFolder, "*.json"), New String() {})
        If sFiles.Length = 0 Then Return "[]"
        ' Each reply goes out as it is held, with its id added.
        Return "{" & String.Join(",", sFiles.Select(Function(f) SmsReply(Path.GetFileNameWithoutExtension(f), File.ReadAllText(f).Trim()))) & "}"
    End Function

    Private Function SmsReply(ByVal sID As String, ByVal sReply As String) As String
        Return """" & sID & """: " & If(sReply.StartsWith("{"), "{""id"": " & sID & ", " & sReply.Substring(1), sReply)
    End Function

    ''' <summary>Field type, then field value, then the paths of the images waiting for a client.</summary>
    Private Function WaitingImages(ByVal sHash As String) As String
        Dim sFolder As String = State & "serve/images/" & sHash & "/"
        Dim oTypes As New JObject
        If Directory.Exists(sFolder) Then
            For Each sType As String In Directory.GetDirectories(sFolder)
                Dim oValues As New JObject
                For Each sValue As String In Directory.GetDirectories(sType)
                    oValues(Path.GetFileName(sValue)) = New JArray(Directory.GetFiles(sValue).OrderBy(Function(f) f).Select(Function(f) "images/" & sHash & "/" & Path.GetFileName(sType) & "/" & Path.GetFileName(sValue) & "/" & Path.GetFileName(f)))
                Next
                If oValues.Count > 0 Then oTypes(Path.GetFileName(sType)) = oValues
            Next
        End If
        Return If(oTypes.Count = 0, "[]", oTypes.ToString)
    End Function

    ''' <summary>The queries held in serve/NAME, each "query" encrypted as cAPI.AESDecrypt reads it.</summary>
    Private Function Queries(ByVal sName As String) As JArray
        Dim oQueries As New JArray
        If File.Exists(State & "serve/" & sName) Then oQueries = JArray.Parse(File.ReadAllText(State & "serve/" & sName))
        For Each oQuery As JObject In oQueries
            oQuery("query") = Encrypt(oQuery("query").ToString)
        Next
        Return oQueries
    End Function

    ''' <summary>Rijndael, 256-bit block, CBC, zero padding, Base64: the cloud's query encoding.</summary>
    Private Function Encrypt(ByVal sQuery As String) As String
        Dim oRijndael As New RijndaelManaged With {.Padding = PaddingMode.Zeros, .Mode = CipherMode.CBC, .KeySize = 256, .BlockSize = 256}
        Dim bQuery() As Byte = Encoding.ASCII.GetBytes(sQuery)
        Dim oEncryptor As ICryptoTransform = oRijndael.CreateEncryptor(Encoding.ASCII.GetBytes("KEY-PLACEHOLDER-KEY-PLACEHOLDER-"), Encoding.ASCII.GetBytes("IV--PLACEHOLDER-IV--PLACEHOLDER-"))
        Return Convert.ToBase64String(oEncryptor.TransformFinalBlock(bQuery, 0, bQuery.Length))
    End Function

    Private Function ParseForm(ByVal sForm As String) As Dictionary(Of String, String)
        Dim dForm As New Dictionary(Of String, String)
        For Each sPair As String In sForm.Split("&"c).Where(Function(p) p <> "")
            Dim sParts() As String = sPair.Split(New Char() {"="c}, 2)
            dForm(Uri.UnescapeDataString(sParts(0))) = Uri.UnescapeDataString(If(sParts.Length > 1, sParts(1), "").Replace("+", " "))
        Next
        Return dForm
    End Function

    Private Function ReadServed(ByVal sName As String) As String
        Return If(File.Exists(State & "serve/" & sName), File.ReadAllText(State & "serve/" & sName), "")
    End Function

    Private Sub Record(ByVal sName As String, ByVal sLine As String)
        File.AppendAllText(State & "received/" & sName, sLine & vbLf)
    End Sub

    Private Function Text(ByVal oAnswer As Object) As Byte()
        Return Encoding.UTF8.GetBytes(oAnswer.ToString)
    End Function

End Module
