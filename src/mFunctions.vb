Imports Microsoft.Win32

''' <summary>
''' General helpers shared by every part of the service: the event log, the registry, files and
''' folders, the connection to the maker's API and the service itself.
''' </summary>
Module mFunctions

    Public Enum RegistryRootTypes
        HKLM = RegistryHive.LocalMachine
    End Enum

    Public Enum FileOrderOptions
        FileName
        Creation
    End Enum

    ''' <summary>
    ''' Last known connection state of each BririFen database, so a change can be logged.
    ''' </summary>
    Private ConnectedStates As New Dictionary(Of cBririFen, Boolean)

    ''' <summary>
    ''' Writes to the service's event log, set up in OnStart. The source, when given, names the
    ''' step the message comes from and leads the entry.
    ''' </summary>
    Public Sub WriteEventLog(ByVal sMessage As String, ByVal eType As EventLogEntryType, ByVal sSource As String)
        If EventsLog Is Nothing Then Exit Sub
        If sSource <> "" Then sMessage = sSource & ": " & sMessage
        EventsLog.WriteEntry(sMessage, eType)
    End Sub

    ''' <summary>
    ''' Logs the error held in oErr, if any. Error handlers are also reached with no error, so
    ''' nothing is logged then. Err is left as it is for the caller.
    ''' </summary>
    Public Sub ShowError(ByVal oErr As ErrObject, Optional ByVal sText As String = "")
        If oErr.Number = 0 Then Exit Sub
        WriteEventLog("Error " & oErr.Number & ": " & oErr.Description & IIf(sText <> "", vbCrLf & sText, ""), EventLogEntryType.Error, "")
    End Sub

    Public Sub ShowException(ByVal ex As Exception)
        WriteEventLog(ex.Message, EventLogEntryType.Error, "")
    End Sub

    Public Function ReadReg(ByVal sName As String, ByVal oDefault As Object, ByVal sSubKey As String, ByVal eRoot As RegistryRootTypes) As String
        Using oKey As RegistryKey = RegistryKey.OpenBaseKey(eRoot, RegistryView.Default).OpenSubKey(sSubKey)
            If oKey IsNot Nothing Then Return ToStr(oKey.GetValue(sName, oDefault))
        End Using
        Return ToStr(oDefault)
    End Function

    Public Sub WriteReg(ByVal sName As String, ByVal oValue As Object, ByVal sSubKey As String, ByVal eRoot As RegistryRootTypes)
        Using oKey As RegistryKey = RegistryKey.OpenBaseKey(eRoot, RegistryView.Default).CreateSubKey(sSubKey)
            oKey.SetValue(sName, oValue)
        End Using
    End Sub

    ''' <summary>
    ''' Records the connection state of a BririFen database after each connect attempt, and logs
    ''' when a database that was connected is lost, or comes back.
    ''' </summary>
    Public Sub RefreshConnectedState(ByVal PPInstance As cBririFen, ByVal bConnected As Boolean)
        If PPInstance Is Nothing Then Exit Sub
        SyncLock ConnectedStates
            If ConnectedStates.ContainsKey(PPInstance) AndAlso ConnectedStates(PPInstance) <> bConnected Then
                WriteEventLog("Database of " & PPInstance.AppVar.AppPath & IIf(bConnected, " is connected again", " lost its connection"), IIf(bConnected, EventLogEntryType.Information, EventLogEntryType.Warning), "")
            End If
            ConnectedStates(PPInstance) = bConnected
        End SyncLock
    End Sub

#Region "Files and folders"

    ''' <summary>
    ''' The folder of a file path, ending with its separator, e.g. "C:\a\b.exe" gives "C:\a\".
    ''' </summary>
    Public Function GetPathOnly(ByVal sPath As String) As String
        Return Left(sPath, InStrRev(Replace(sPath, "/", "\"), "\"))
    End Function

    Public Function GetFileNameOnly(ByVal sPath As String) As String
        Return Mid(sPath, InStrRev(Replace(sPath, "/", "\"), "\") + 1)
    End Function

    ''' <summary>
    ''' The full path of a folder, ending with a separator as GetPathOnly gives it. A rooted path is
    ''' kept as written, so that it still equals the paths built from it by concatenation. "" stays "".
    ''' </summary>
    Public Function GetAbsolutePath(ByVal sPath As String) As String
        If sPath = "" Then Return ""
        If Not IO.Path.IsPathRooted(sPath) Then sPath = IO.Path.GetFullPath(sPath)
        If Not sPath.EndsWith("\") And Not sPath.EndsWith("/") Then sPath &= IO.Path.DirectorySeparatorChar
        Return sPath
    End Function

    Public Function GetFileSize(ByVal sFile As String) As Long
        If Not IO.File.Exists(sFile) Then Return 0
        Return New IO.FileInfo(sFile).Length
    End Function

    Public Function GetFileList(ByVal sFolder As String, ByVal sPattern As String, ByVal bFullPath As Boolean) As String()
        If Not IO.Directory.Exists(sFolder) Then Return New String() {}
        Dim sFiles() As String = IO.Directory.GetFiles(sFolder, sPattern)
        If Not bFullPath Then sFiles = Array.ConvertAll(sFiles, AddressOf GetFileNameOnly)
        Return sFiles
    End Function

    Public Function GetFileInfoList(ByVal sFolder As String, ByVal sPattern As String, ByVal eOrder As FileOrderOptions, ByVal bDescending As Boolean) As List(Of IO.FileInfo)
        Dim oFiles As New List(Of IO.FileInfo)
        If Not IO.Directory.Exists(sFolder) Then Return oFiles
        oFiles.AddRange(New IO.DirectoryInfo(sFolder).GetFiles(sPattern))
        If eOrder = FileOrderOptions.Creation Then
            oFiles.Sort(Function(a, b) a.CreationTime.CompareTo(b.CreationTime))
        Else
            oFiles.Sort(Function(a, b) String.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase))
        End If
        If bDescending Then oFiles.Reverse()
        Return oFiles
    End Function

#End Region

    Public Function EncodeURL(ByVal sValue As String) As String
        Return Uri.EscapeDataString(ToStr(sValue))
    End Function

    ''' <summary>
    ''' True when the maker's API does not answer. Any answer, an error page included, means the
    ''' connection is there.
    ''' </summary>
    Public Function CheckInternetDisconnected() As Boolean
        Try
            Dim wr As Net.HttpWebRequest = Net.WebRequest.Create("https://api.bririfen.com.au/")
            wr.Timeout = 10000
            wr.GetResponse().Close()
        Catch ex As Net.WebException
            Return ex.Response Is Nothing
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The same encryption as cAPI.AES_Encrypt.
    ''' </summary>
    Public Function Encrypt(ByVal sValue As String, ByVal sKey As String) As String
        Return API.AES_Encrypt(sValue, sKey)
    End Function

    ''' <summary>
    ''' Reverses Encrypt with the same key. A value that does not decrypt with it gives "".
    ''' </summary>
    Public Function Decrypt(ByVal sValue As String, ByVal sKey As String) As String
        If sValue = "" Then Return ""
        Try
            Dim Buffer As Byte() = Convert.FromBase64String(sValue)
            Return Text.Encoding.ASCII.GetString(API.AES_Cipher(sKey).CreateDecryptor.TransformFinalBlock(Buffer, 0, Buffer.Length))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Sub Sleep(ByVal iSeconds As Integer)
        Threading.Thread.Sleep(iSeconds * 1000)
    End Sub

    Public Sub LaunchFile(ByVal sCommand As String, ByVal eStyle As AppWinStyle, ByVal bWait As Boolean)
        Try
            Shell(sCommand, eStyle, bWait)
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the service control manager to stop this service, as Windows does for a service that
    ''' ends its own run. Mono has none: under mono-service the service is stopped as mono-service
    ''' stops it, by SIGTERM to its process. The caller waits until mono-service, after OnStop,
    ''' aborts this thread, and the process then ends, so the caller's work goes no further.
    ''' </summary>
    Public Sub StopService()
        Try
            If Environment.GetCommandLineArgs()(0).EndsWith("mono-service.exe") Then
                Process.Start("kill", "-TERM " & Process.GetCurrentProcess.Id)
                Try
                    Threading.Thread.Sleep(Threading.Timeout.Infinite)
                Finally
                    Environment.Exit(0)
                End Try
            End If
            Using oService As New ServiceProcess.ServiceController("VELLABEX Service")
                oService.Stop()
            End Using
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

End Module
