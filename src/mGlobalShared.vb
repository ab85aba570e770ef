''' <summary>
''' Settings, ST and Client are structures, so assigning one to a local variable copies it; only
''' writes to the module fields themselves change the shared values.
''' </summary>
Module mGlobalShared

    'Last Reviewed: Complete - 08/04/2019

    'Globals
    Public DevEnvironment As Boolean
    Public InternetDisconnected As Boolean = False
    Public SelfUpdate As Boolean = False
    Public SelfDestruct As Boolean = False

    'Constants
    Public Const vbNL As String = vbCrLf 'used for textboxes
    Public Const IniFileName As String = "config.ini"
    Public Const CryptKey As String = "CRYPT_KEY_PLACEHOLDER"
    Private Const DecryptKey As String = "DECRYPT_KEY_PLACEHOLDER"
    Public Const ContactUsMSG As String = "Please contact Contoso Tools about this issue."
    Public Const REGMainPath As String = "Software\Contoso Tools\Server Tool" 'REG_SZ \Data
    Public Const REGPPPath As String = "Software\BririFen 2" 'REG_SZ = \PPDb : \Data, Default = \BririFen2_Data.mdf
    Public Const REGUninstallPath As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\" 'REG_SZ - \InstallLocation = PPInstallPath - Manually set in generate client install package, changes for every client, everytime it's generated
    Public Const REGUninstallPathWow6432 As String = "Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\" 'REG_SZ - \InstallLocation = PPInstallPath - Manually set in generate client install package, changes for every client, everytime it's generated

    'Date/time formats
    Public Const DTFull As String = "ddd d MMM, h:mm tt" 'Used to display date and time
    ''' <summary>
    ''' Unlike DTFull, this format includes the year and seconds.
    ''' </summary>
    Public Const DTFull2 As String = "dd-MM-yyyy h:mm:ss tt" 'Used to display date and time
    Public Const DTDB As String = "yyyy-MM-dd" 'Format when inserting date into database
    ''' <summary>
    ''' HH is the 24-hour clock, so stored values carry no AM/PM marker and sort as text in time
    ''' order.
    ''' </summary>
    Public Const DTDBFull As String = "yyyy-MM-dd HH:mm:ss" 'Format when inserting date/time into database
    ''' <summary>
    ''' Dots replace colons in the time part because Windows does not allow colons in folder names.
    ''' </summary>
    Public Const DTBackup As String = "yy-MM-dd - HH.mm.ss" 'Format for backup folder name

    'Global structures
    Public Structure AppSettings 'Settings read from the configuration file
        Public IniVersion As Decimal
        Public LogAll As Boolean
        Public DebugMode As Boolean
        Public ManualConfig As Boolean
        Public PPPaths As String
        Public BackupEnabled As Boolean
        Public BackupDay As Dictionary(Of String, Boolean)
        Public BackupRetention As Integer
        Public BackupTime As DateTime
        Public UpdateCheckStartup As Boolean
        Public UpdateCheckTime As DateTime
        Public ProbeInterval As Integer
        Public PushToTrackPlusInterval As Integer
        Public QuotingSoftware As String
        Public QuotingSoftwareSyncPath As String
        Public QuotingSoftwareImagePath As String
    End Structure

    Public Structure ApplicationVariables 'Various application settings
        Dim AppPath As String
        Dim AppFile As String
        Dim AppVersion As Decimal
        Dim AppVersionString As String
        Dim BackupPath As String
        Dim ImagePlusPath As String
        Dim SetupPath As String
        Dim SetupFile As String
        Dim SetupZipFile As String
        Dim LastUpdateCheckDateTime As DateTime
        Dim LastImagePlusCheck As DateTime
        Dim LatestAppVersion As Decimal
    End Structure

    Public Enum StatusTypes As Integer 'Determines the color of the text displayed in the tabs
        Active = 0 'Black
        Passive = 1 'Grey
        Issue = 2 'Red
        Warning = 3 'Orange
    End Enum

    Public Enum CommPhoneLogType As Integer 'CommLog.MessageType
        SMS = 1
    End Enum

    'Structures
    Public Structure ClientVariables
        Public Code As String
        Public Password As String
        Public Hash As String
        Public Name As String
    End Structure

    Public Structure QS
        ''' <summary>
        ''' This one setting value covers three products, while QSCodes keeps a separate code for
        ''' each of them.
        ''' </summary>
        Public Const Audatex_CCC_Mitchell As String = "Audatex, CCC, Mitchell"
        Public Const AutoQuote As String = "AutoQuote"
        Public Const CarQuote As String = "CarQuote"
        Public Const CrashZone As String = "CrashZone"
        Public Const FlexiQuote As String = "FlexiQuote"
        Public Const FoxQuote As String = "FoxQuote"
        Public Const iBodyshop As String = "iBodyshop"
        Public Const BririFen As String = "BririFen"
        Public Const PNP As String = "PanelNPaint"
        Public Const PPG As String = "PPG"
        Public Const QCQ As String = "QCQ"
        Public Const QuotePlus As String = "QuotePlus"
        Public Const Quotimation As String = "Quotimation"
        Public Const UNIQ As String = "UNIQ"
        Public Const VQS As String = "VQS"
    End Structure

    Public Structure QSCodes 'Used for the TrackPlus app
        Public Const Audatex As String = "ADX"
        Public Const AutoQuote As String = "AQ"
        Public Const CarQuote As String = "CQ"
        Public Const CCC As String = "CCC"
        Public Const CrashZone As String = "CZ"
        Public Const FlexiQuote As String = "FQ"
        Public Const FoxQuote As String = "FOX"
        Public Const iBodyshop As String = "IBS"
        Public Const Mitchell As String = "MIT"
        Public Const PanelNPaint As String = "PNP"
        Public Const PPG As String = "PPG"
        Public Const QCQ As String = "QCQ"
        Public Const QuotePlus As String = "QP"
        Public Const Quotimation As String = "QM"
        Public Const UNIQ As String = "UNQ"
        Public Const VQS As String = "VQS"
    End Structure

    Public Structure URL
        Public Const LogEntry As String = "https://api.contoso.example/?request=logEntry"
        Public Const GetLatestVersions As String = "https://api.contoso.example/?request=getLatestVersions"
        Public Const SetupFileST As String = "https://contoso.example/servertool/stupdate.zip"
        Public Const SetupFilePP As String = "https://contoso.example/pp2/ppupdate.zip"
        Public Const DeleteImages As String = "https://imageplus.contoso.example/?request=deleteImages"
        Public Const ImageDownload As String = "https://imageplus.contoso.example/?request=downloadImages"
        Public Const ImagePlus As String = "https://imageplus.contoso.example/"
        Public Const PushDataToTrackPlus As String = "https://api.contoso.example/?request=pushDataToTrackPlus"
        Public Const SmsReplies As String = "https://api.contoso.example/?request=downloadSmsReplies"
        Public Const SyncCloudData As String = "https://api.contoso.example/?request=syncCloudData"
        Public Const UpdateFailed As String = "https://api.contoso.example/?request=notifyUpdateFailed"
        Public Const SendDatabase As String = "https://api.contoso.example/?request=sendDatabase"
        Public Const StatusCheck As String = "https://api.contoso.example/?request=checkSubscriptionStatus"
        Public Const UpdateSQL As String = "https://api.contoso.example/?request=getUpdateSQL"
    End Structure

    'Variables
    Public Settings As AppSettings
    Public ST As ApplicationVariables 'ST variables
    Public Client As ClientVariables 'Client variables
    Private TimeMeasures As New Dictionary(Of String, DateTime)
    Public TimeMilliseconds As New Dictionary(Of String, Long)
    ''' <summary>
    ''' Keyed by the normalised install path, which is how DetectPPInstances finds existing
    ''' instances and reuses them.
    ''' </summary>
    Public PPInstances As New Collection 'Keeps record of all BririFen instances


    'Functions/subs
    Public Sub DetectPPInstances()
        'last reviewed: complete

        Dim PPPathsCol As New Collection 'Collection of configured paths in registry
        Dim ActivePPPathsCol As New Collection 'Collection of active paths
        Dim sPPInstallPath As String

        ' Without configured paths, the native uninstall key is read first and the Wow6432Node key
        ' only if that gives an empty string.
        If Settings.PPPaths = "" Then
            'App folder not configured, use default functionality
            sPPInstallPath = ReadReg("InstallLocation", "", REGUninstallPath & "{0d9d7389-c05e-4960-9c26-8d4509cdaddd}", mFunctions.RegistryRootTypes.HKLM)
            If sPPInstallPath = "" Then sPPInstallPath = ReadReg("InstallLocation", "", REGUninstallPathWow6432 & "{0d9d7389-c05e-4960-9c26-8d4509cdaddd}", mFunctions.RegistryRootTypes.HKLM)
            ' The path is added even when both lookups returned an empty string; the loop below
            ' skips empty entries.
            PPPathsCol.Add(sPPInstallPath, sPPInstallPath)
        Else
            'Add PPPaths that are configured to a local PP paths collection
            CollectionFromString(PPPathsCol, Settings.PPPaths, ";", True)
        End If

        'Verify if PP instance is still active
        For Each vPPPath In PPPathsCol
            Dim sPPPath As String = vPPPath
            If sPPPath = "" Then Continue For 'skip if path empty
            ' The normalised path is the key in both ActivePPPathsCol and PPInstances, so the
            ' cleanup loop below compares like with like.
            sPPPath = GetAbsolutePath(sPPPath)
            ' Paths written in other forms, such as with a trailing separator, are one folder.
            If System.IO.Directory.Exists(sPPPath) And Not ActivePPPathsCol.Contains(sPPPath) Then
                'The path is populated and exists in the installed programs
                ActivePPPathsCol.Add(sPPPath, sPPPath)
                'Add a PP instance if it's new (also fixes issues when paths are manually added to the config.ini file)
                If PPInstances.Contains(sPPPath) = False Then
                    Dim PP As New cBririFen
                    PP.AppVar.AppPath = sPPPath
                    PPInstances.Add(PP, sPPPath)
                    AddHandler PP.OpenConnection_Completed, AddressOf BririFen_OpenConnection_Completed
                End If
            End If
        Next

        'Cleanup removed instances
        For Each iPP As cBririFen In PPInstances
            If Not ActivePPPathsCol.Contains(iPP.AppVar.AppPath) Then
                API_StatusUpdated("Removed PP instance for " & iPP.AppVar.AppPath, cAPI.StatusTypes.Warning, cAPI.StatusReferrers.CloudSync)
                RemoveHandler iPP.OpenConnection_Completed, AddressOf BririFen_OpenConnection_Completed
                iPP.Dispose()
                PPInstances.Remove(iPP.AppVar.AppPath)
            End If
        Next

        'Set active instance
        If PPInstances.Count > 0 Then
            ' Collection is 1-based, so every detection run makes the first stored instance the
            ' active one.
            SetActiveInstance(PPInstances.Item(1))
        End If

    End Sub

    Public Sub SetActiveInstance(ByVal PPInstance As cBririFen)
        'Last Reviewed: Complete

        'The active instance is the instance that can be used in other functions, e.g. BririFen.AppVar.AppPath
        'Multiple PP instances could be open at a time, but only one instance can be active.
        'The call to SetActiveInstance is used to set the current PP instance, without actually passing it around.
        BririFen = PPInstance
    End Sub

    ''' <summary>
    ''' Keys are "table.column". For example,
    ''' &lt;Config&gt;&lt;Settings&gt;&lt;LogAll&gt;1&lt;/LogAll&gt;&lt;/Settings&gt;&lt;/Config&gt;
    ''' gives "Settings.LogAll" = "1". A missing file or any error returns what was collected so
    ''' far, possibly an empty dictionary, and never throws.
    ''' </summary>
    Public Function ReadXMLFile(sFilePath As String) As Dictionary(Of String, String)
        'Version 1.0
        'last reviewed: complete - v2.26, 07/06/2019
        On Error GoTo ErrorHandler
        Dim dictXMLResults As New Dictionary(Of String, String)

        'Load file
        If Not System.IO.File.Exists(sFilePath) Then Return dictXMLResults
        Dim xml As New Xml.XmlDocument
        ' With no resolver, Load does not fetch external DTDs or entities.
        xml.XmlResolver = Nothing
        xml.Load(sFilePath)

        'Convert to xml dataset
        Dim ds As New DataSet
        Dim xmlr = New System.IO.StringReader(xml.InnerXml)
        ds.ReadXml(xmlr)

        'Add to xml dictionary
        For Each dt As DataTable In ds.Tables
            For Each dr As DataRow In dt.Rows
                For Each dc As DataColumn In dt.Columns
                    ' A later row with the same table and column overwrites the earlier value, so
                    ' only the last row's values remain.
                    dictXMLResults(dt.TableName & "." & dc.ColumnName) = dr(dc.ColumnName)
                Next
            Next
        Next

        xmlr.Close()
        Return dictXMLResults

ErrorHandler:
        Return dictXMLResults
    End Function


    ''' <summary>
    ''' Returns Nothing for empty text, for invalid JSON, and for valid JSON whose root is not an
    ''' object (an array such as "[1]" fails to parse as JObject). Callers must check for Nothing.
    ''' Also called as sText.ToJson.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ToJson(ByVal sJson As String) As Newtonsoft.Json.Linq.JObject
        'last reviewed: complete - v2.26, 07/06/2019
        If sJson = "" Then Return Nothing

        Try
            Return Newtonsoft.Json.Linq.JObject.Parse(sJson)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub LogToAPI(ByVal sLog As String)
        'Last Reviewed: Complete - 08/04/2019

        Dim dictFields As New Dictionary(Of String, String)
        ' The text goes to URL.LogEntry as the single field "log".
        dictFields("log") = sLog
        NetClient.GetResponseFromURL(True, URL.LogEntry, False, Nothing, dictFields, Nothing)
    End Sub

    Public Sub StartMeasuringTime(ByVal sFunctionName As String)
        ' A second start with the same name replaces the earlier start time. Now follows the
        ' system clock, so a clock change before the stop skews the result.
        TimeMeasures.Item(sFunctionName) = Now()
    End Sub

    Public Sub StopMeasuringTime(ByVal sFunctionName As String)
        If TimeMeasures.ContainsKey(sFunctionName) = True Then
            ' A stop with no matching start does nothing. The start entry is kept, so a second
            ' stop measures from the same start. For example, a start at 0.000 s and a stop at
            ' 1.2504 s store 1250, because the fractional milliseconds are rounded when the value
            ' becomes a Long.
            Dim lMS As Long = (Now() - TimeMeasures.Item(sFunctionName)).TotalMilliseconds
            TimeMilliseconds.Item(sFunctionName) = lMS
        End If
    End Sub

End Module
