' Loads the program's settings and its link to the database, then fills in the client's
' subscription and quoting-software details. SetVariables must run first: it builds the file
' paths, reads timestamps from the registry and reads the SQL connection file into AppVar.SQL.
' OpenConnection uses that dictionary to create AppVar.DB. The subscription, version and
' quoting-software methods all read from or write to AppVar.DB. AppVar, Client and Features are
' public structures, so callers see each value as soon as it is set.
Imports System.Xml

Public Class cBririFen
    Implements IDisposable

    ''' <summary>
    ''' Raised by OpenConnection whether or not the connection succeeded, so handlers should check
    ''' the database state themselves.
    ''' </summary>
    Public Event OpenConnection_Completed(ByRef PPInstance As cBririFen)

    Public AppVar As ApplicationVariables
    Public Client As ClientVariables
    Public Features As SubscriptionFeatures
    Private disposedValue As Boolean

    ''' <summary>
    ''' File paths in here are built by plain string concatenation, so AppPath must already end with
    ''' a directory separator before SetVariables runs.
    ''' </summary>
    Public Structure ApplicationVariables
        Public AppPath As String
        Public AppFile As String
        Public AppVersion As Decimal
        Public AppVersionString As String
        Public BackupPath As String
        Public SetupPath As String
        Public SetupFile As String
        Public SetupZipFile As String
        Public SQLConnectionFile As String
        Public DB As cDatabase
        Public DBVersion As Decimal
        Public DBVersionString As String
        ''' <summary>
        ''' Connection settings keyed by element name from the SQL connection file (Client, Address,
        ''' Port, Instance, Database, Username, Password).
        ''' </summary>
        Public SQL As Dictionary(Of String, String)

        Public LastUpdateCheckDateTime As Date
        Public LastBackupDateTime As Date
        Public LastCloudSyncDateTime As Date
        Public LastSmsCheckDateTime As Date
        Public LastTrackPlusPushDateTime As Date

        Public LatestAppVersion As Decimal
        Public LatestDBVersion As Decimal

        Public QuotingSoftware As String
        Public QuotingSoftwareSyncPath As String
        Public QuotingSoftwareImagePath As String
    End Structure

    Public Structure ClientVariables
        Public Password As String
        Public Code As String
        Public Hash As String
        Public Name As String
        Public BN As String
        Public Country As String
        Public SubscriptionKey As String
        Public SubscriptionStatus As String
        Public Workstations As Integer
    End Structure

    Public Structure SubscriptionFeatures
        Public RawJson As String
        Public eForms As Boolean
        Public ImagePlus As Boolean
        Public SMSReplies As Boolean
        Public TrackMyCar As Boolean
        ''' <summary>
        ''' All flags stay False when the stored feature JSON cannot be parsed, because
        ''' SetSubscriptionVariables then resets the whole structure.
        ''' </summary>
        Public TrackPlus As Boolean
    End Structure

    ''' <summary>
    ''' Returns "OK", or a message when the connection file is missing. Because of On Error Resume
    ''' Next, a failing line is skipped and "OK" can still be returned.
    ''' </summary>
    Public Function SetVariables() As String
        On Error Resume Next

        ' Set the application variables
        AppVar.AppFile = AppVar.AppPath & "BririFen.exe"
        AppVar.BackupPath = AppVar.AppPath & "Backups\"
        AppVar.SetupPath = AppVar.AppPath & "Setups\"
        AppVar.SetupZipFile = AppVar.SetupPath & "ppupdate.zip"
        AppVar.SetupFile = AppVar.SetupPath & "ppsetup.exe"

        ' Must come after AppFile is set, because UpdateVersionInfo reads the version from that
        ' file. False skips the database part, since no connection exists yet.
        Call UpdateVersionInfo(False)

        AppVar.SQLConnectionFile = AppVar.AppPath & "sql.xml"

        Dim sLastBackupDateTime As String = ReadReg("LastBackupDateTime", Nothing, "Software\BririFen Software\Server Tool", mFunctions.RegistryRootTypes.HKLM)
        ' An empty registry value leaves the date at Nothing, the default Date, and does not parse
        ' it.
        AppVar.LastBackupDateTime = IIf(sLastBackupDateTime = "", Nothing, ToDate(sLastBackupDateTime, DTDBFull))
        Dim sLastUpdateCheckDateTime As String = ReadReg("LastUpdateCheckDateTime", Nothing, "Software\BririFen Software\Server Tool", mFunctions.RegistryRootTypes.HKLM)
        AppVar.LastUpdateCheckDateTime = IIf(sLastUpdateCheckDateTime = "", Nothing, ToDate(sLastUpdateCheckDateTime, DTDBFull))
        Dim sLastCloudSyncDateTime As String = mFunctions.ReadReg("LastCloudSyncDateTime", Nothing, "Software\BririFen Software\Server Tool", mFunctions.RegistryRootTypes.HKLM)
        AppVar.LastCloudSyncDateTime = IIf(sLastCloudSyncDateTime = "", Nothing, ToDate(sLastCloudSyncDateTime, DTDBFull))
        Dim sLastSmsCheckDateTime As String = mFunctions.ReadReg("LastSmsCheckDateTime", Nothing, "Software\BririFen Software\Server Tool", mFunctions.RegistryRootTypes.HKLM)
        AppVar.LastSmsCheckDateTime = IIf(sLastSmsCheckDateTime = "", Nothing, ToDate(sLastSmsCheckDateTime, DTDBFull))
        ' The registry value name differs from the field name; keep "LastTrackerPushDateTime" so
        ' existing stored values are still found.
        Dim sLastTrackPlusPushDateTime As String = ReadReg("LastTrackerPushDateTime", Nothing, "Software\BririFen Software\Server Tool", mFunctions.RegistryRootTypes.HKLM)
        AppVar.LastTrackPlusPushDateTime = IIf(sLastTrackPlusPushDateTime = "", Nothing, ToDate(sLastTrackPlusPushDateTime, DTDBFull))

        ' Every key is seeded with "" so the lookups in OpenConnection do not fail when the file
        ' lacks an element or is missing.
        AppVar.SQL = New Dictionary(Of String, String)
        AppVar.SQL("Client") = ""
        AppVar.SQL("Address") = ""
        AppVar.SQL("Port") = ""
        AppVar.SQL("Instance") = ""
        AppVar.SQL("Database") = ""
        AppVar.SQL("Username") = ""
        AppVar.SQL("Password") = ""
        If System.IO.File.Exists(AppVar.SQLConnectionFile) Then
            Dim sqlXmlReader As New XmlTextReader(AppVar.SQLConnectionFile)
            ' Setting XmlResolver to Nothing stops the reader from fetching external resources
            ' that the file refers to.
            sqlXmlReader.XmlResolver = Nothing
            Dim sLastElement As String = ""

            sqlXmlReader.MoveToContent()
            While sqlXmlReader.Read()
                Select Case sqlXmlReader.NodeType
                    Case XmlNodeType.Element
                        sLastElement = sqlXmlReader.Name
                    Case XmlNodeType.Text
                        ' Each text node is stored under the most recent element name. Elements
                        ' with other names add new keys, and nested text goes to the innermost
                        ' element.
                        If sLastElement <> "" Then AppVar.SQL(sLastElement) = sqlXmlReader.Value
                End Select
            End While
            sqlXmlReader.Close()
            ' The password is stored encrypted in the file and is decrypted only after the whole
            ' file has been read.
            AppVar.SQL("Password") = Decrypt(AppVar.SQL("Password"), "<ENCRYPTION_KEY>")
        Else : Return "Cannot connect to the database! SQL connection file was not found:" & ControlChars.NewLine & ControlChars.NewLine & AppVar.SQLConnectionFile
        End If

        Return "OK"
    End Function

    ''' <summary>
    ''' Needs SetVariables to have filled AppVar.SQL first. Each call replaces AppVar.DB with a new
    ''' cDatabase. Returns "OK" when Connect gives an empty string, and otherwise returns its error
    ''' text.
    ''' </summary>
    Public Function OpenConnection() As String
        AppVar.DB = New cDatabase(True, Me)
        ' Add database message handler
        AddHandler AppVar.DB.Database_Message, AddressOf mCallbacks.Database_Message
        AppVar.DB.ServerProvider = AppVar.SQL("Client")
        AppVar.DB.ServerAddress = AppVar.SQL("Address")
        AppVar.DB.ServerPort = AppVar.SQL("Port")
        AppVar.DB.ServerInstance = AppVar.SQL("Instance")
        AppVar.DB.ServerDatabaseName = AppVar.SQL("Database")
        AppVar.DB.ServerUsername = AppVar.SQL("Username")
        AppVar.DB.ServerPassword = AppVar.SQL("Password")

        Dim sError = AppVar.DB.Connect(False, False)

        ' Databases older than 2.49 get the ClientHash and Features Config rows, which the
        ' subscription code reads and writes.
        If AppVar.DB.IsOpen() And AppVar.DB.Version < 2.49 Then
            AppVar.DB.ExecuteNonQuery("INSERT INTO Config (Name, Data) VALUES ('ClientHash','')", False, True)
            AppVar.DB.ExecuteNonQuery("INSERT INTO Config (Name, Data) VALUES ('Features','')", False, True)
        End If

        RaiseEvent OpenConnection_Completed(Me)

        Return IIf(sError = "", "OK", sError)
    End Function

    Public Sub UpdateVersionInfo(Optional bUpdateDBVersion As Boolean = False)
        ' Set app variables
        If System.IO.File.Exists(AppVar.AppFile) Then
            With System.Diagnostics.FileVersionInfo.GetVersionInfo(AppVar.AppFile)
                AppVar.AppVersionString = .FileMajorPart & "." & .FileMinorPart & "." & .FileBuildPart
                ' The minor and build parts are joined without a dot, so file version 2.4.9 gives
                ' "2.49" for the decimal, while the string is "2.4.9".
                AppVar.AppVersion = ToDec(.FileMajorPart & "." & .FileMinorPart & .FileBuildPart, -1)
            End With
        Else
            AppVar.AppVersionString = "?"
            AppVar.AppVersion = 0
        End If

        ' Passing True needs AppVar.DB to exist, because ConnectedOk is read on it.
        If bUpdateDBVersion Then
            ' Populate database version number
            If AppVar.DB.ConnectedOk Then
                AppVar.DB.Version = ToDec(AppVar.DB("DBVersion", Nothing), -1)
                AppVar.DBVersion = AppVar.DB.Version
                AppVar.DBVersionString = AppVar.DB.VersionAsString
            Else
                AppVar.DBVersion = 0
                AppVar.DBVersionString = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Client.Code must be loaded before the two decrypts below, because it is part of their key.
    ''' Under On Error Resume Next, a failing line leaves that field at its old value.
    ''' </summary>
    Public Sub SetSubscriptionVariables()
        On Error Resume Next

        ' Populate the subscription variables
        Client.SubscriptionKey = AppVar.DB("SubscriptionKey", "")
        Client.Code = AppVar.DB("ClientCode", "")
        Client.Hash = AppVar.DB("ClientHash", "")
        Client.Name = AppVar.DB("ClientName", "")
        Client.BN = AppVar.DB("ClientBN", "")
        Client.Country = AppVar.DB("ClientCountry", "")
        Client.Workstations = ToInt(Decrypt(AppVar.DB("ClientWorkstations", 0), "<ENCRYPTION_KEY>" & Client.Code))

        Dim sJson = Decrypt(AppVar.DB("Features", ""), "<ENCRYPTION_KEY>" & Client.Code)
        Dim oJsonParsed = sJson.ToJson
        ' If the decrypted text is not valid JSON, all feature flags are cleared instead of
        ' keeping stale values.
        If oJsonParsed IsNot Nothing Then
            Features.RawJson = Replace(sJson, ControlChars.NewLine, "")
            Features.SMSReplies = ToBool(oJsonParsed.Item("smsreplies"))
            Features.eForms = ToBool(oJsonParsed.Item("eforms"))
            Features.ImagePlus = ToBool(oJsonParsed.Item("imageplus"))
            Features.TrackMyCar = ToBool(oJsonParsed.Item("trackmycar"))
            Features.TrackPlus = ToBool(oJsonParsed.Item("trackplus"))
        Else : Features = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Checks a client code and subscription key with the remote service and, on success, saves the
    ''' returned details into the database. Returns "" on success and a message otherwise. Either
    ''' argument that is left empty is taken from the stored settings.
    ''' </summary>
    Public Function GetSubscriptionDetails(Optional sClientCode As String = "", Optional sSubscriptionKey As String = "") As String
        On Error GoTo Err_Handler

        ' Make sure we're connected to the database
        If AppVar.DB.ConnectedOk = False Then Return "Not connected to the database"

        If sClientCode = "" Or sSubscriptionKey = "" Then
            ' No client code or subscription key specified

            ' Get saved client code and subscription key
            SetSubscriptionVariables()

            If sClientCode = "" Then sClientCode = Client.Code
            If sSubscriptionKey = "" Then sSubscriptionKey = Client.SubscriptionKey

            ' If we don't have a client code or subscription key... then exit
            If sClientCode = "" Or sSubscriptionKey = "" Then Return "The client code and/or subscription key has not been set"
        End If

        ' Check if subscription key needs to be updated
        Dim oParamList As New Dictionary(Of String, String)
        oParamList("clientcode") = sClientCode
        oParamList("subscriptionkey") = sSubscriptionKey

        Dim sResult As String = NetClient.GetResponseFromURL(True, "https://api.vendor.example/?request=checkSubscriptionStatus", False, oParamList, Nothing, Nothing)
        Dim oParsed As Newtonsoft.Json.Linq.JObject = sResult.ToJson
        ' Checked after the request, so the flag reflects that call.
        If InternetDisconnected Then Return "No internet connection"
        If oParsed IsNot Nothing Then
            Dim sResultCode = oParsed("result").ToString
            If sResultCode = "TRUE" Then
                AppVar.DB("ClientCode", Nothing) = sClientCode
                AppVar.DB("SubscriptionKey", Nothing) = sSubscriptionKey

                IniFile.WriteValue("Client", "Hash", oParsed("clienthash").ToString)
                AppVar.DB("ClientHash", Nothing) = oParsed("clienthash").ToString
                AppVar.DB("ClientName", Nothing) = oParsed("name").ToString
                AppVar.DB("ClientBN", Nothing) = oParsed("bn").ToString
                AppVar.DB("ClientCountry", Nothing) = oParsed("country").ToString
                ' The encryption key includes the client code from the response;
                ' SetSubscriptionVariables decrypts with the stored Client.Code.
                AppVar.DB("ClientWorkstations", Nothing) = Encrypt(oParsed("workstations").ToString, "<ENCRYPTION_KEY>" & oParsed("clientcode").ToString)
                AppVar.DB("Features", Nothing) = Encrypt(oParsed("features").ToString, "<ENCRYPTION_KEY>" & oParsed("clientcode").ToString)

                ' Update the subscription variables
                SetSubscriptionVariables()

                Return ""
            Else : Return oParsed("msg").ToString & "! Please contact Northwind Support about this issue."
            End If
        Else : Return "Subscription check failed: " & sResult
        End If

' Every normal path returns earlier, so this is reached only after a runtime error. The message is
' returned through the function name.
Err_Handler:
        If Err.Number Then
            Call ShowError(Err, "")
            GetSubscriptionDetails = "Subscription check failed: Error " & Err.Number & ", " & Err.Description
        End If
    End Function

    ''' <summary>
    ''' When connected, an empty QuotingSoftware setting falls back to QS.BririFen with images under
    ''' AppPath "Images\". When not connected, the software and image path are cleared, but SyncPath
    ''' is left unchanged.
    ''' </summary>
    Public Sub SetQSVariables()
        On Error Resume Next

        If AppVar.DB.ConnectedOk Then
            AppVar.QuotingSoftware = AppVar.DB("QuotingSoftware", Nothing)
            AppVar.QuotingSoftwareSyncPath = AppVar.DB("SyncPath", Nothing)
            AppVar.QuotingSoftwareImagePath = GetAbsolutePath(AppVar.DB("ImagePath", Nothing))

            If AppVar.QuotingSoftware = "" Then
                AppVar.QuotingSoftware = QS.BririFen
                AppVar.QuotingSoftwareImagePath = AppVar.AppPath & "Images\"
            End If
        Else
            AppVar.QuotingSoftware = ""
            AppVar.QuotingSoftwareImagePath = ""
        End If
    End Sub

    ''' <summary>
    ''' With a code, true only for the Audatex, CCC, Mitchell and CrashZone codes. Without one, the
    ''' decision uses the current quoting-software setting or an image path of "Internal".
    ''' </summary>
    Public Function UsingInternalImages(Optional sQSCode As String = "") As Boolean
        If sQSCode <> "" Then
            Return (sQSCode = QSCodes.Audatex Or sQSCode = QSCodes.CCC Or sQSCode = QSCodes.Mitchell Or sQSCode = QSCodes.CrashZone)
        Else : Return (AppVar.QuotingSoftware = QS.BririFen Or AppVar.QuotingSoftware = QS.Audatex_CCC_Mitchell Or AppVar.QuotingSoftware = QS.CrashZone Or AppVar.QuotingSoftwareImagePath = "Internal")
        End If
    End Function

#Region "IDisposable Support"
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region
End Class
