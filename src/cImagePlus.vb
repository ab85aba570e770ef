' Downloads job images listed by a remote service into local folders grouped by field type and
' folder name, asks the service to delete the files it fetched, and then files the local images
' into jobs of a quoting system. DownloadImages guards a single pass. DoDownloadImages sets the
' shared image path and the QuotingSoftware settings, fetches and saves the images, then calls
' MoveLocalImages and CleanDownloadImagesFolder in that order. MoveLocalImages hands off to a
' per-system routine. Each such routine reads the folders through GetLocalImages, looks up or
' creates the matching job, and builds a source-to-destination map that DoMoveLocalImages carries
' out. Progress and failures are reported through the StatusUpdated event.
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Public Class cImagePlus
    ''' <summary>
    ''' Field types the service may list, and the names of the first folder level under the image
    ''' path. The order here sets the order in which GetLocalImages and CleanDownloadImagesFolder
    ''' walk the folders. A "new" folder holds an info.xml describing a job to create rather than a
    ''' key to an existing job.
    ''' </summary>
    Private FieldTypes() As String = {"estnum", "jobnum", "rego", "new"}
    ''' <summary>
    ''' Set for the length of one DoDownloadImages call, so a DownloadImages call that arrives
    ''' before it returns does nothing. Such a call could come, for example, from a StatusUpdated
    ''' handler.
    ''' </summary>
    Private InProgress As Boolean

    ''' <summary>
    ''' DoDownloadImages overwrites these three once its connection check passes, from the
    ''' instance's AppVar or from the global settings. The move routines then read them, so values
    ''' set from outside do not survive into a pass.
    ''' </summary>
    Public Property QuotingSoftware As String
    Public Property QuotingSoftwareImagePath As String
    Public Property QuotingSoftwareSyncPath As String
    ''' <summary>
    ''' Prepended to most status messages; a few job-lookup messages are raised without it.
    ''' </summary>
    Public Property StatusPrefix As String

    Public Event StatusUpdated(ByVal message As String, ByVal statustype As cAPI.StatusTypes)
    ''' <summary>
    ''' Raised only when a pass reaches the end of DoDownloadImages. Early exits skip it: missing
    ''' settings, no connection, a disabled account, or any error caught by its handler.
    ''' </summary>
    Public Event DownloadImages_Completed()

    ''' <summary>
    ''' Runs a pass only when no instance is given or the instance's ImagePlus feature is on. With
    ''' an instance, paths and settings come from that instance; without one, they come from the
    ''' global settings.
    ''' </summary>
    Protected Friend Sub DownloadImages(ByRef PPInstance As cBririFen)
        If PPInstance Is Nothing OrElse PPInstance.Features.ImagePlus = True Then
            ' The flag is cleared after DoDownloadImages returns. That method traps its own errors
            ' with On Error, so it returns rather than leaving the flag set.
            If Me.InProgress = False Then
                Me.InProgress = True
                Me.DoDownloadImages(PPInstance)
                Me.InProgress = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Performs one pass. It checks the connection and settings, asks the service whether the
    ''' account is enabled, and downloads the listed files into ImagePlusPath\fieldtype\folder\. It
    ''' then reports the downloaded ones back for deletion and files whatever local images exist.
    ''' Each failed precondition ends the pass with at most a warning, and the move step is skipped
    ''' in those cases.
    ''' </summary>
    Private Sub DoDownloadImages(ByRef PPInstance As cBririFen)
        ' Any runtime error jumps to ErrorHandler, which reports the error number and text. The
        ' pass then ends without moving images or raising DownloadImages_Completed.
        On Error GoTo ErrorHandler
        Dim sClientHash As String
        Dim sURL As String
        Dim sResponse As String
        Dim sFieldType As String
        Dim sFieldValue As String
        Dim dFields As Dictionary(Of String, Dictionary(Of String, Collection))
        ' Checked first, so no path or setting is changed while offline.
        If mGlobalShared.InternetDisconnected = True Then
            RaiseEvent StatusUpdated(Me.StatusPrefix & "No internet connection", cAPI.StatusTypes.Warning)
            Exit Sub
        End If

        If Not PPInstance Is Nothing Then
            ' ImagePlusPath is shared state read by the download loop, GetLocalImages, the move
            ' routines and the clean-up, so it has to be set before any of them. With more than
            ' one instance each client gets its own folder: client code "ABC" gives AppPath &
            ' "ImagePlus\Images-ABC\". A single instance uses the plain Images folder.
            If mGlobalShared.PPInstances.Count > 1 Then
                mGlobalShared.ST.ImagePlusPath = mGlobalShared.ST.AppPath & "ImagePlus\Images-" & PPInstance.Client.Code & "\"
            Else
                mGlobalShared.ST.ImagePlusPath = mGlobalShared.ST.AppPath & "ImagePlus\Images\"
            End If
            sClientHash = PPInstance.Client.Hash
            ' The call comes before the three AppVar reads below, so whatever it sets is what gets
            ' copied.
            Call PPInstance.SetQSVariables()
            QuotingSoftware = PPInstance.AppVar.QuotingSoftware
            QuotingSoftwareImagePath = PPInstance.AppVar.QuotingSoftwareImagePath
            QuotingSoftwareSyncPath = PPInstance.AppVar.QuotingSoftwareSyncPath
        Else
            ' Without an instance, the shared Images folder and the global client hash and
            ' settings are used, whatever the instance count.
            mGlobalShared.ST.ImagePlusPath = mGlobalShared.ST.AppPath & "ImagePlus\Images\"
            sClientHash = mGlobalShared.Client.Hash
            QuotingSoftware = mGlobalShared.Settings.QuotingSoftware
            QuotingSoftwareImagePath = mGlobalShared.Settings.QuotingSoftwareImagePath
            QuotingSoftwareSyncPath = mGlobalShared.Settings.QuotingSoftwareSyncPath
        End If

        ' An empty hash ends the pass. The warning only appears with LogAll on, as with the other
        ' setting checks below.
        If sClientHash = "" Then
            If mGlobalShared.Settings.LogAll = True Then
                RaiseEvent StatusUpdated(Me.StatusPrefix & "Client hash not set", cAPI.StatusTypes.Warning)
            End If
            Exit Sub
        End If

        ' Empty quoting software stops the pass only when an instance is given. In global mode it
        ' is allowed, and the next two checks do not apply because each tests QuotingSoftware <>
        ' "" first. MoveLocalImages then matches no Case and files nothing.
        If QuotingSoftware = "" And Not PPInstance Is Nothing Then
            If mGlobalShared.Settings.LogAll = True Then
                RaiseEvent StatusUpdated(Me.StatusPrefix & "Quoting software not set", cAPI.StatusTypes.Warning)
            End If
            Exit Sub
        End If

        ' BririFen and Quotimation need no sync path. Any other named quoting software does.
        If QuotingSoftware <> "" And (QuotingSoftware <> QS.BririFen And QuotingSoftware <> QS.Quotimation) And QuotingSoftwareSyncPath = "" Then
            If mGlobalShared.Settings.LogAll = True Then
                RaiseEvent StatusUpdated(Me.StatusPrefix & "Quoting software sync path not set", cAPI.StatusTypes.Warning)
            End If
            Exit Sub
        End If

        ' Every named quoting software except QS.Quotimation needs an image path. For example,
        ' QS.BririFen with no sync path passes the previous check but still stops here if the
        ' image path is empty.
        If QuotingSoftware <> "" And QuotingSoftware <> QS.Quotimation And QuotingSoftwareImagePath = "" Then
            If mGlobalShared.Settings.LogAll = True Then
                RaiseEvent StatusUpdated(Me.StatusPrefix & "Quoting software image path not set", cAPI.StatusTypes.Warning)
            End If
            Exit Sub
        End If

        ' The first request is a capability check. The hash is URL-encoded before being placed in
        ' the query string.
        sURL = "https://images.example/?request=downloadImages&check=1&client_hash=" & mFunctions.EncodeURL(sClientHash)
        sResponse = mGlobal.NetClient.GetResponseFromURL(mGlobalShared.Settings.LogAll, sURL, False, Nothing, Nothing, Nothing)
        ' Anything other than the exact text "true", including an empty response, ends the pass
        ' before any folder is touched.
        If sResponse <> "true" Then
            If mGlobalShared.Settings.LogAll = True Then
                RaiseEvent StatusUpdated(Me.StatusPrefix & "Not enabled for this account", cAPI.StatusTypes.Warning)
            End If
            Exit Sub
        End If

        If mGlobalShared.Settings.LogAll = True Then
            RaiseEvent StatusUpdated(Me.StatusPrefix & "Checking for images", cAPI.StatusTypes.Passive)
        End If
        ' The second request returns the listing. As read below, it is an object keyed by field
        ' type. Each value is an object keyed by folder name, holding an array of file paths
        ' relative to the service host.
        sURL = "https://images.example/?request=downloadImages&client_hash=" & mFunctions.EncodeURL(sClientHash)
        sResponse = mGlobal.NetClient.GetResponseFromURL(mGlobalShared.Settings.LogAll, sURL, False, Nothing, Nothing, Nothing)
        ' Trim strips every leading and trailing square bracket. An empty array "[]" becomes ""
        ' and is reported as no images; an object starting with "{" is left alone.
        sResponse = sResponse.Trim(New Char() {"["c, "]"c})
        If sResponse = "" Then
            If mGlobalShared.Settings.LogAll = True Then
                RaiseEvent StatusUpdated(Me.StatusPrefix & "No images found", cAPI.StatusTypes.Active)
            End If
        Else
            ' JObject.Parse needs an object here; any other text raises an error that goes to
            ' ErrorHandler. The children are the top-level properties, one per field type.
            Dim JO As List(Of JToken) = JObject.Parse(sResponse).Children().ToList()
            Dim sImageURL As String = ""
            Dim iImageURLCount As Integer = 0
            dFields = New Dictionary(Of String, Dictionary(Of String, Collection))

            ' Each JSON level becomes a dictionary level: type, then folder name, then a
            ' Collection of full URLs.
            For Each item As JProperty In JO
                sFieldType = mCyvezaConverter.ToStr(item.Name)
                ' Keys not in FieldTypes are skipped and never get a local folder.
                If FieldTypes.Contains(sFieldType) Then
                    dFields(sFieldType) = New Dictionary(Of String, Collection)
                    For Each itemb As JProperty In item.Value
                        sFieldValue = mCyvezaConverter.ToStr(itemb.Name)
                        ' Folder names rejected by IsFolderName, such as ".." or one containing
                        ' "\", are dropped along with their files and are not counted.
                        If Not IsFolderName(sFieldValue) Then
                            Continue For
                        End If
                        dFields(sFieldType)(sFieldValue) = New Collection
                        For Each itemc As JToken In itemb.Value
                            ' The relative path from the listing becomes an absolute URL. That
                            ' full URL is what is downloaded and later sent back for deletion.
                            sImageURL = "https://images.example/" & mCyvezaConverter.ToStr(itemc)
                            dFields(sFieldType)(sFieldValue).Add(sImageURL)
                            iImageURLCount += 1
                        Next
                    Next
                End If
            Next

            ' Zero is possible even with a non-empty listing, for example when every key is
            ' unknown or every folder name is rejected.
            If iImageURLCount = 0 Then
                If mGlobalShared.Settings.LogAll = True Then
                    RaiseEvent StatusUpdated(Me.StatusPrefix & "No images found", cAPI.StatusTypes.Active)
                End If
            Else
                Dim iImageNumber As Integer = 0
                ' Collects the URLs that downloaded successfully, in download order; these are the
                ' ones the service is asked to delete.
                Dim cDeletedImage As New Collection

                ' With LogAll off, only this one summary is raised. With it on, the per-image
                ' messages below take its place.
                If mGlobalShared.Settings.LogAll = False Then
                    RaiseEvent StatusUpdated(Me.StatusPrefix & "Starting download of " & iImageURLCount & " images", cAPI.StatusTypes.Active)
                End If
                ' Downloads in listing order. iImageNumber counts across all field types and
                ' folders, so progress reads as, for example, "3 of 7".
                For Each kvp As KeyValuePair(Of String, Dictionary(Of String, Collection)) In dFields
                    sFieldType = kvp.Key
                    For Each kvpb As KeyValuePair(Of String, Collection) In kvp.Value
                        sFieldValue = kvpb.Key
                        For Each sImageName As String In kvpb.Value
                            iImageNumber += 1
                            If mGlobalShared.Settings.LogAll = True Then
                                RaiseEvent StatusUpdated(Me.StatusPrefix & "Downloading image " & iImageNumber & " of " & iImageURLCount, cAPI.StatusTypes.Passive)
                            End If
                            Dim sLocalPath As String
                            Dim sLocalFileName As String
                            ' The type comes from the last three characters, lower-cased, so
                            ' "A.XML" is treated as XML. Any non-XML file is saved under a .jpg
                            ' name whatever its real format.
                            Dim sFileType As String = Right(sImageName, 3).ToLower
                            If sFileType = "xml" Then
                                ' Each folder keeps one info.xml name. A second XML listed for the
                                ' same folder targets the same file name.
                                sLocalFileName = "info.xml"
                            Else
                                ' A millisecond timestamp gives each image a name that sorts in
                                ' download order. The name is kept when the image is moved into
                                ' BririFen.
                                sLocalFileName = Date.Now.ToString("yyyyMMddHHmmssfff") & ".jpg"
                            End If

                            ' Field type and folder name become two directory levels, for example
                            ' ImagePlusPath & "rego\ABC123\". These are the folders GetLocalImages
                            ' later reads.
                            sLocalPath = mGlobalShared.ST.ImagePlusPath & sFieldType & "\" & sFieldValue & "\"

                            If Not System.IO.Directory.Exists(sLocalPath) Then
                                System.IO.Directory.CreateDirectory(sLocalPath)
                            End If
                            ' Only files whose download reports success are queued for deletion on
                            ' the server; failed ones are not sent.
                            If mGlobal.NetClient.DownloadImage(sImageName, sLocalPath & sLocalFileName) = True Then
                                cDeletedImage.Add(sImageName)
                            End If
                        Next
                    Next
                Next

                ' Raised whatever LogAll is. The count is successful downloads, which can be lower
                ' than iImageURLCount.
                RaiseEvent StatusUpdated(Me.StatusPrefix & "Downloaded " & cDeletedImage.Count & " images", cAPI.StatusTypes.Active)

                If cDeletedImage.Count > 0 Then
                    ' The successful URLs go as a compact JSON array in a single form field, for
                    ' example imagesToDelete=["<url1>","<url2>"].
                    Dim sPostData As String = "imagesToDelete=" & JsonConvert.SerializeObject(cDeletedImage, Formatting.None)
                    sURL = "https://images.example/?request=deleteImages&client_hash=" & mFunctions.EncodeURL(sClientHash)

                    sResponse = mGlobal.NetClient.SendJsonToUrl(mGlobalShared.Settings.LogAll, sURL, sPostData, False)
                    ' An empty reply is treated as success; any other text is shown as a warning.
                    ' Either way the pass continues to the move step.
                    If sResponse <> "" Then
                        If mGlobalShared.Settings.LogAll = True Then
                            RaiseEvent StatusUpdated(Me.StatusPrefix & sResponse, cAPI.StatusTypes.Warning)
                        End If
                    Else
                        If mGlobalShared.Settings.LogAll = True Then
                            RaiseEvent StatusUpdated(Me.StatusPrefix & "Deleted images from server", cAPI.StatusTypes.Passive)
                        End If
                    End If
                End If
            End If
        End If

        If mGlobalShared.Settings.LogAll = True Then
            RaiseEvent StatusUpdated(Me.StatusPrefix & "Checking For local images", cAPI.StatusTypes.Passive)
        End If
        ' Runs even when nothing was downloaded, so images left from an earlier pass are still
        ' filed.
        Call MoveLocalImages(PPInstance)
        ' Cleaning comes after the move, so folders emptied by it can be removed in the same pass.
        Call Me.CleanDownloadImagesFolder()

        RaiseEvent DownloadImages_Completed()
        Exit Sub
' Reached only through On Error; the Exit Sub above keeps the normal path from running it.
ErrorHandler:
        RaiseEvent StatusUpdated(Me.StatusPrefix & "Error (" & Err.Number & ") " & Err.Description, cAPI.StatusTypes.Warning)
    End Sub

    ''' <summary>
    ''' Accepts a name that still has content after trimming spaces and dots, and that contains no
    ''' character invalid in a file name. "ABC 123" passes; "", " . " and ".." fail; "a\b" fails on
    ''' the separator. Only the emptiness test uses the trimmed value.
    ''' </summary>
    Private Function IsFolderName(ByVal sName As String) As Boolean
        Return sName.Trim(" "c, "."c) <> "" AndAlso sName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) < 0
    End Function

    ''' <summary>
    ''' Removes download folders that no longer hold .jpg files, such as a folder whose images were
    ''' just moved or a "new" folder left with only its info.xml. Folders created less than five
    ''' minutes ago are kept, which protects one that a download has just made.
    ''' </summary>
    Private Sub CleanDownloadImagesFolder()
        Dim sFieldTypePath As String = ""

        For Each sFieldType As String In Me.FieldTypes
            sFieldTypePath = mGlobalShared.ST.ImagePlusPath & sFieldType
            If System.IO.Directory.Exists(sFieldTypePath) Then
                Dim di As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(sFieldTypePath)
                For Each diFolder As System.IO.DirectoryInfo In di.GetDirectories()
                    If mFunctions.GetFileList(diFolder.FullName, "*.jpg", True).Length = 0 And Not DateDiff(DateInterval.Minute, diFolder.CreationTime, Now) < 5 Then
                        Try
                            ' A failed delete, such as one blocked by a locked file, is ignored.
                            ' The folder is tried again on the next pass if it still qualifies.
                            My.Computer.FileSystem.DeleteDirectory(diFolder.FullName, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Chooses where local images go. The return value comes only from MoveLocalImages_PP, so with
    ''' no instance it is False even when an external system took images.
    ''' </summary>
    Private Function MoveLocalImages(ByRef PPInstance As cBririFen) As Boolean
        On Error GoTo ErrorHandler

        ' When BririFen keeps its own images, only BririFen is used. Otherwise the
        ' external quoting software takes what it can match first, and BririFen then gets
        ' whatever is still left in the local folders.
        If Not PPInstance Is Nothing AndAlso PPInstance.UsingInternalImages("") Then
            Return Me.MoveLocalImages_PP(PPInstance, PPInstance.AppVar)
        Else
            ' Values other than QS.AutoQuote and QS.FlexiQuote, including QS.BririFen and
            ' QS.Quotimation, go straight to the instance step.
            Select Case Me.QuotingSoftware
                Case QS.AutoQuote
                    Call Me.MoveLocalImages_AutoQuote()
                Case QS.FlexiQuote
                    Call Me.MoveLocalImages_FlexiQuote()
            End Select
            If Not PPInstance Is Nothing Then
                Return Me.MoveLocalImages_PP(PPInstance, PPInstance.AppVar)
            End If
        End If

        Exit Function
' The called routines have their own handlers, so this message covers errors raised in the
' selection itself.
ErrorHandler:
        RaiseEvent StatusUpdated(Me.StatusPrefix & "Failed to move local images", cAPI.StatusTypes.Warning)

    End Function

    ''' <summary>
    ''' Carries out a map from source file path to destination file path. A destination that already
    ''' exists is reported, and its source is left in place so the next pass sees it again. Returns
    ''' True only when at least one file moved; with none moved, or after an error, the result is
    ''' False.
    ''' </summary>
    Private Function DoMoveLocalImages(ByRef dImageList As Dictionary(Of String, String)) As Boolean
        On Error GoTo ErrorHandler

        Dim iImagesMoved As Integer
        Dim sImageFolder As String

        If dImageList.Count > 0 Then
            iImagesMoved = 0
            For Each kvp As KeyValuePair(Of String, String) In dImageList
                ' The destination folder is created on demand, for example a job's
                ' Images\JobNum-ID\ folder on the instance route.
                sImageFolder = mFunctions.GetPathOnly(kvp.Value)
                If Not System.IO.Directory.Exists(sImageFolder) Then
                    System.IO.Directory.CreateDirectory(sImageFolder)
                End If
                If Not System.IO.File.Exists(kvp.Value) Then
                    System.IO.File.Move(kvp.Key, kvp.Value)
                    iImagesMoved += 1
                Else
                    RaiseEvent StatusUpdated(Me.StatusPrefix & "File already exists " & kvp.Value, cAPI.StatusTypes.Issue)
                End If
            Next
            If iImagesMoved > 0 Then
                RaiseEvent StatusUpdated(Me.StatusPrefix & "Successfully moved " & iImagesMoved & " images", cAPI.StatusTypes.Active)
                Return True
            Else
                If mGlobalShared.Settings.LogAll Then
                    RaiseEvent StatusUpdated(Me.StatusPrefix & "Could not move " & dImageList.Count & " images", cAPI.StatusTypes.Issue)
                    Return False
                End If
            End If
        End If

        Exit Function
' An error stops the remaining moves. Files already moved stay moved, and the rest remain in the
' download folders.
ErrorHandler:
        RaiseEvent StatusUpdated(Me.StatusPrefix & Err.Description, cAPI.StatusTypes.Warning)

    End Function

    ''' <summary>
    ''' Reads ImagePlusPath into a nested map: field type, then folder name, then a collection of
    ''' .jpg file names without their path. Every entry of FieldTypes gets a key even when its
    ''' folder is missing, holding an empty inner map. iImageCount is added to, not reset, so
    ''' callers start it at zero.
    ''' </summary>
    Private Function GetLocalImages(ByRef iImageCount As Integer) As Dictionary(Of String, Dictionary(Of String, Collection))
        Dim dImageList As New Dictionary(Of String, Dictionary(Of String, Collection))
        Dim cImages As Collection
        Dim dFields As New Dictionary(Of String, Collection)
        Dim sPath As String
        Dim cImageList() As String

        For Each fld As String In FieldTypes
            ' A fresh inner map per field type, so folders of one type never appear under another.
            dFields = New Dictionary(Of String, Collection)
            sPath = mGlobalShared.ST.ImagePlusPath & fld
            If System.IO.Directory.Exists(sPath) Then
                Dim di As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(sPath)
                For Each diFolder As System.IO.DirectoryInfo In di.GetDirectories()
                    cImages = New Collection
                    ' Only .jpg files are listed; info.xml is read separately by the move
                    ' routines.
                    cImageList = mFunctions.GetFileList(diFolder.FullName, "*.jpg", True)
                    If Not cImageList Is Nothing Then
                        For Each sFile As String In cImageList
                            cImages.Add(mFunctions.GetFileNameOnly(sFile))
                            iImageCount += 1
                        Next
                        ' A folder whose list comes back as Nothing is left out of the map
                        ' entirely.
                        dFields(diFolder.Name) = cImages
                    End If
                Next
            End If
            dImageList(fld) = dFields
        Next

        If mGlobalShared.Settings.LogAll Then
            If iImageCount = 0 Then
                RaiseEvent StatusUpdated(Me.StatusPrefix & "No local images found", cAPI.StatusTypes.Active)
            Else
                RaiseEvent StatusUpdated(Me.StatusPrefix & "Found " & iImageCount & " local images", cAPI.StatusTypes.Passive)
            End If
        End If

        Return dImageList
    End Function

    ''' <summary>
    ''' Files local images into the system tied to QS.AutoQuote. For each folder it finds the
    ''' estimate number in table ovd of AqQte.mdb, or creates one for a "new" folder. Each image is
    ''' then named EstNum.Inn, numbered after the highest index already in the image folder. Returns
    ''' the DoMoveLocalImages result, or False on any early exit.
    ''' </summary>
    Private Function MoveLocalImages_AutoQuote() As Boolean
        On Error GoTo ErrorHandler

        Dim sAppFolderAQ As String
        Dim iImageCount As Integer
        Dim dImageList As Dictionary(Of String, Dictionary(Of String, Collection))
        Dim dbAQ As cDatabase
        Dim dbAQNotes As cDatabase
        Dim sFieldType, sFieldValue As String
        Dim dImageInsert As Dictionary(Of String, String)
        Dim dJobInfo As Dictionary(Of String, String)
        Dim dRecordInsert As Dictionary(Of String, String)
        Dim sEstNumSQL As String
        Dim sEstNum As String
        Dim sSourceImagePath As String
        Dim sSourceImage As String
        Dim sDestImagePath As String
        Dim sDestImage As String
        Dim sImageIndex As String
        Dim iImageNumber As Integer
        Dim iHighestImage As Integer
        Dim iSuffix As Long

        ' Both paths are needed: the sync path locates the database files, and the image path
        ' receives the renamed images.
        If QuotingSoftwareSyncPath = "" Or QuotingSoftwareImagePath = "" Then
            If mGlobalShared.Settings.LogAll = True Then
                RaiseEvent StatusUpdated(Me.StatusPrefix & "AQ paths not Set", cAPI.StatusTypes.Warning)
            End If
            Exit Function
        End If

        If Not System.IO.Directory.Exists(QuotingSoftwareImagePath) Then
            If mGlobalShared.Settings.LogAll = True Then RaiseEvent StatusUpdated(Me.StatusPrefix & "AQ image path does not exist", cAPI.StatusTypes.Warning)
            Exit Function
        End If

        ' The database file names are appended directly to this value, so it needs to end with a
        ' separator for those paths to resolve.
        sAppFolderAQ = mFunctions.GetAbsolutePath(QuotingSoftwareSyncPath)

        iImageCount = 0
        ' Local images are counted before any database is opened, so an empty download folder
        ' costs no connection.
        dImageList = Me.GetLocalImages(iImageCount)
        If iImageCount = 0 Then Exit Function

        If Not System.IO.File.Exists(sAppFolderAQ & "AqQte.mdb") Then
            If mGlobalShared.Settings.LogAll = True Then RaiseEvent StatusUpdated(Me.StatusPrefix & "Unable To find quotes database", cAPI.StatusTypes.Warning)
            Exit Function
        End If

        dbAQ = New cDatabase(False, Nothing)
        dbAQ.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sAppFolderAQ & "AqQte.mdb;"
        Call dbAQ.Connect(False, False)

        If Not dbAQ.ConnectedOk Then
            RaiseEvent StatusUpdated(Me.StatusPrefix & "Could not connect to " & sAppFolderAQ & "AqQte.mdb", cAPI.StatusTypes.Warning)
            Exit Function
        End If

        dbAQNotes = New cDatabase(False, Nothing)
        If dImageList.ContainsKey("new") Then
            dbAQNotes.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sAppFolderAQ & "AqNotes.mdb;"
            Call dbAQNotes.Connect(False, False)
            If Not dbAQNotes.ConnectedOk Then
                RaiseEvent StatusUpdated(Me.StatusPrefix & "Could not connect to " & sAppFolderAQ & "AqNotes.mdb", cAPI.StatusTypes.Warning)
            End If
        End If

        If mGlobalShared.Settings.LogAll = True Then
            RaiseEvent StatusUpdated(Me.StatusPrefix & "Attempting to move images to AutoQuote", cAPI.StatusTypes.Passive)
        End If

        dImageInsert = New Dictionary(Of String, String)
        For Each kvp As KeyValuePair(Of String, Dictionary(Of String, Collection)) In dImageList
            If Not kvp.Value Is Nothing Then
                If kvp.Value.Count <> 0 Then
                    sFieldType = kvp.Key
                    For Each kvpb As KeyValuePair(Of String, Collection) In kvp.Value
                        If Not kvpb.Value Is Nothing Then
                            sFieldValue = kvpb.Key
                            sSourceImagePath = mGlobalShared.ST.ImagePlusPath & sFieldType & "\" & sFieldValue & "\"

                            sEstNumSQL = ""
                            If sFieldType = "new" Then
                                ' The info.xml keys read below are JobDetails.Customer,
                                ' VehicleMake, VehicleModel, Rego and Notes. A missing key raises
                                ' an error that ends the whole routine through ErrorHandler; an
                                ' empty result skips the folder.
                                dJobInfo = mGlobalShared.ReadXMLFile(mGlobalShared.ST.ImagePlusPath & "new\" & sFieldValue & "\info.xml")
                                If dJobInfo.Count > 0 Then
                                    ' The new estimate number is one more than the current
                                    ' maximum, so a maximum of 1520 gives Est_no 1521. If the
                                    ' maximum does not convert to a positive number, no record is
                                    ' created and the folder's images stay local.
                                    iSuffix = mCyvezaConverter.ToLng(dbAQ.ExecuteScalar("SELECT MAX(Est_no) FROM ovd", True, True))
                                    If iSuffix > 0 Then
                                        dRecordInsert = New Dictionary(Of String, String)
                                        iSuffix += 1
                                        dRecordInsert("Job_status") = "O"
                                        dRecordInsert("Est_no") = iSuffix
                                        dRecordInsert("Owner") = dJobInfo("JobDetails.Customer")
                                        dRecordInsert("Vehicle") = dJobInfo("JobDetails.VehicleMake")
                                        dRecordInsert("Model") = dJobInfo("JobDetails.VehicleModel")
                                        dRecordInsert("Rego") = dJobInfo("JobDetails.Rego")
                                        dRecordInsert("Remarks") = dJobInfo("JobDetails.Notes")
                                        ' Only a return of exactly 1 counts as success. The lookup
                                        ' then reads back the new Est_no, which feeds the same
                                        ' naming code as an existing job.
                                        If dbAQ.UpdateRSRow("", "ovd", dRecordInsert) = 1 Then
                                            sEstNumSQL = "SELECT Est_no FROM ovd WHERE Est_no=" & iSuffix
                                        End If
                                    End If
                                End If
                            Else
                                ' Estimate and job numbers must be digits and spaces only, because
                                ' they go into the query unquoted or inside LIKE. A folder such as
                                ' "12A" is skipped, and its images stay local.
                                If (sFieldType = "estnum" Or sFieldType = "jobnum") AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(sFieldValue, "^[0-9 ]+$") Then
                                    GoTo NextField
                                End If
                                sEstNumSQL = "SELECT Est_no FROM ovd WHERE "
                                Select Case sFieldType
                                    Case "estnum"
                                        sEstNumSQL &= " Est_no=" & sFieldValue
                                    Case "jobnum"
                                        ' With digits and spaces only, this LIKE has no wildcards
                                        ' and matches the text exactly.
                                        sEstNumSQL &= " Job_no LIKE '" & sFieldValue & "'"
                                    Case "rego"
                                        ' Single quotes are doubled so a rego such as O'NE stays
                                        ' inside the string literal.
                                        sEstNumSQL &= " Rego LIKE '" & Replace(sFieldValue, "'", "''") & "'"
                                    Case Else
                                        sEstNumSQL &= " 1=0"
                                End Select
                                ' When several jobs match, the highest Est_no comes first.
                                sEstNumSQL &= " ORDER BY Est_no DESC"
                            End If

                            If sEstNumSQL <> "" Then
                                ' An empty result means no matching job. The folder is reported
                                ' only with LogAll on, and its images stay for a later pass.
                                sEstNum = mCyvezaConverter.ToStr(dbAQ.ExecuteScalar(sEstNumSQL, True, True))
                                If sEstNum = "" Then
                                    If mGlobalShared.Settings.LogAll Then RaiseEvent StatusUpdated("Failed to find job for " & sFieldType & " " & sFieldValue, cAPI.StatusTypes.Issue)
                                Else
                                    ' Lists the existing images for this estimate, named like
                                    ' 1234.I01, so numbering can continue after the highest.
                                    Dim oImageFiles As List(Of System.IO.FileInfo) = mFunctions.GetFileInfoList(QuotingSoftwareImagePath, sEstNum & ".I*", mFunctions.FileOrderOptions.FileName, False)
                                    sImageIndex = ""
                                    iHighestImage = 0
                                    For Each fi As System.IO.FileInfo In oImageFiles
                                        sImageIndex = fi.Extension
                                        ' The extension of 1234.I07 is ".I07"; removing two
                                        ' characters leaves "07", which converts to 7. With files
                                        ' .I01 and .I07 the highest is 7, and new images start at
                                        ' .I08.
                                        sImageIndex = sImageIndex.Remove(0, 2)
                                        If mCyvezaConverter.ToInt(sImageIndex) > iHighestImage Then
                                            iHighestImage = mCyvezaConverter.ToInt(sImageIndex)
                                        End If
                                    Next
                                    iImageNumber = iHighestImage + 1
                                    For Each sImage As String In kvpb.Value
                                        sSourceImage = sSourceImagePath & sImage
                                        ' PadLeft(2) gives .I08, .I09, .I10; above 99 the index
                                        ' simply grows to three digits, for example .I100.
                                        sDestImage = sEstNum & ".I" & iImageNumber.ToString.PadLeft(2, "0"c)
                                        sDestImagePath = QuotingSoftwareImagePath & sDestImage
                                        ' Keys are full source paths, so each image appears once.
                                        ' Images are numbered in the order their collection lists
                                        ' them.
                                        dImageInsert(sSourceImage) = sDestImagePath
                                        iImageNumber += 1
                                    Next
                                End If
                            End If
                        End If
NextField:
                    Next
                End If
            End If
        Next
        ' Both connections are closed before the files move.
        dbAQ.Disconnect()
        dbAQNotes.Disconnect()
        Return Me.DoMoveLocalImages(dImageInsert)

' Reached only through On Error, since the Return above leaves first.
ErrorHandler:
        If dbAQ IsNot Nothing Then dbAQ.Disconnect()
        If dbAQNotes IsNot Nothing Then dbAQNotes.Disconnect()
        RaiseEvent StatusUpdated(Me.StatusPrefix & Err.Description, cAPI.StatusTypes.Warning)

    End Function

    ''' <summary>
    ''' Files local images into the system tied to QS.FlexiQuote, reached through a server
    ''' connection described by the sync path. Each folder resolves to a quote number, optionally
    ''' with a sub-quote. Images are named QTNNO_S plus a three-digit index after the highest
    ''' already present. A "new" folder creates a quote with its customer, model and car records,
    ''' and deletes what it created if that chain is incomplete.
    ''' </summary>
    Private Function MoveLocalImages_FlexiQuote() As Boolean
        On Error GoTo ErrorHandler

        Dim iImageCount As Integer
        Dim dImageList As Dictionary(Of String, Dictionary(Of String, Collection))
        Dim sFieldType, sFieldValue As String
        Dim dImageInsert As Dictionary(Of String, String)
        Dim dJobInfo As Dictionary(Of String, String)
        Dim dRecordInsert As Dictionary(Of String, String)
        Dim sEstNumSQL As String
        Dim sServerString As String
        Dim sServerArray() As String
        Dim sError As String
        Dim dbFQ As cDatabase
        Dim sEstNum As String
        Dim sSourceImagePath As String
        Dim sSourceImage As String
        Dim sDestImagePath As String
        Dim sDestImage As String
        Dim iImageNumber As Integer

        If QuotingSoftwareSyncPath = "" Or QuotingSoftwareImagePath = "" Then
            If mGlobalShared.Settings.LogAll = True Then
                RaiseEvent StatusUpdated(Me.StatusPrefix & "FQ paths not set", cAPI.StatusTypes.Warning)
            End If
            Exit Function
        End If

        If Not System.IO.Directory.Exists(QuotingSoftwareImagePath) Then
            If mGlobalShared.Settings.LogAll = True Then
                RaiseEvent StatusUpdated(Me.StatusPrefix & "FQ image path does not exist", cAPI.StatusTypes.Warning)
            End If
            Exit Function
        End If

        iImageCount = 0
        dImageList = Me.GetLocalImages(iImageCount)
        If iImageCount = 0 Then Exit Function

        sServerString = QuotingSoftwareSyncPath
        ' Here the sync path holds seven "|"-separated parts, taken in order as provider, address,
        ' port, instance, database name, user name and password. Any other count ends the routine.
        ' Empty parts still count, so "a||c|d|e|f|g" has seven.
        sServerArray = Split(sServerString, "|")
        If sServerArray.Length <> 7 Then
            RaiseEvent StatusUpdated(Me.StatusPrefix & "The server string is not in a correct format", cAPI.StatusTypes.Warning)
            Exit Function
        End If

        If mGlobalShared.Settings.LogAll Then
            RaiseEvent StatusUpdated(Me.StatusPrefix & "Connecting to FQ DB... please wait", cAPI.StatusTypes.Passive)
        End If

        dbFQ = New cDatabase(False, Nothing)
        dbFQ.ServerProvider = sServerArray(0)
        dbFQ.ServerAddress = sServerArray(1)
        dbFQ.ServerPort = sServerArray(2)
        dbFQ.ServerInstance = sServerArray(3)
        dbFQ.ServerDatabaseName = sServerArray(4)
        dbFQ.ServerUsername = sServerArray(5)
        dbFQ.ServerPassword = sServerArray(6)
        ' Connect returns error text; an empty string means connected.
        sError = dbFQ.Connect(False, False)
        If sError <> "" Then
            If mGlobalShared.Settings.LogAll Then
                RaiseEvent StatusUpdated(Me.StatusPrefix & sError, cAPI.StatusTypes.Warning)
            End If
            Exit Function
        End If

        If mGlobalShared.Settings.LogAll Then
            RaiseEvent StatusUpdated(Me.StatusPrefix & "Attempting to move images to FlexiQuote", cAPI.StatusTypes.Passive)
        End If

        dImageInsert = New Dictionary(Of String, String)
        For Each kvp As KeyValuePair(Of String, Dictionary(Of String, Collection)) In dImageList
            If Not kvp.Value Is Nothing Then
                If kvp.Value.Count <> 0 Then
                    sFieldType = kvp.Key
                    For Each kvpb As KeyValuePair(Of String, Collection) In kvp.Value
                        If Not kvpb.Value Is Nothing Then
                            sFieldValue = kvpb.Key
                            sSourceImagePath = mGlobalShared.ST.ImagePlusPath & sFieldType & "\" & sFieldValue & "\"

                            sEstNumSQL = ""
                            Dim iSubQuote As Integer = 0
                            If sFieldType = "new" Then
                                dJobInfo = mGlobalShared.ReadXMLFile(mGlobalShared.ST.ImagePlusPath & "new\" & sFieldValue & "\info.xml")
                                If dJobInfo.Count > 0 Then
                                    ' QTNNO is cast to int so the maximum is numeric. A maximum
                                    ' that does not convert above zero stops the new quote with a
                                    ' warning.
                                    Dim iSuffix As Long = mCyvezaConverter.ToLng(dbFQ.ExecuteScalar("SELECT MAX(CAST(QTNNO AS int)) FROM QUOTE1", True, True))
                                    If iSuffix > 0 Then
                                        dRecordInsert = New Dictionary(Of String, String)
                                        Dim iRecQ1 As Long = 0
                                        Dim iRecQ3 As Long = 0

                                        Dim iCustID As Long = 0
                                        Dim iUnModelID As Long = 0
                                        Dim iCarID As Long = 0
                                        iSuffix += 1
                                        ' Apart from QTNNO, QTNDATE and REGO, the fields set below
                                        ' are fixed defaults.
                                        dRecordInsert("QTNNO") = iSuffix
                                        dRecordInsert("SUBQUOTE") = 0
                                        dRecordInsert("QTNDATE") = mCyvezaConverter.ToDateStr(Now, DTDB, "")
                                        dRecordInsert("REGO") = dJobInfo("JobDetails.Rego")
                                        dRecordInsert("JOB_STAGE") = 0
                                        dRecordInsert("INSURER_ID") = 1
                                        dRecordInsert("QUOTER") = "-"
                                        dRecordInsert("INVOICED") = 0
                                        dRecordInsert("ContactId") = 0
                                        dRecordInsert("QuoteChanged") = 0
                                        dRecordInsert("Type") = ""
                                        dRecordInsert("CLAIM") = ""
                                        dRecordInsert("EXCESS_GST") = 1
                                        dRecordInsert("EXCESS") = 0
                                        dRecordInsert("CONTRI") = 0
                                        dRecordInsert("OVERRIDE") = 0
                                        dRecordInsert("RR_OVERRIDE") = 0
                                        dRecordInsert("RA_OVERRIDE") = 0
                                        dRecordInsert("PAINT_OVERRIDE") = 0
                                        ' The result is used as the new row's rec_id in the lookup
                                        ' below.
                                        iRecQ1 = dbFQ.UpdateRSRow("", "QUOTE1", dRecordInsert)
                                        If iRecQ1 > 1 Then
                                            ' The lookup is set as soon as QUOTE1 is written. If a
                                            ' later record fails and the rows are deleted, this
                                            ' lookup finds nothing and the folder's images stay
                                            ' local.
                                            sEstNumSQL = "SELECT QTNNO FROM QUOTE1 WHERE rec_id=" & iRecQ1
                                            If dJobInfo("JobDetails.Notes") <> "" Then
                                                dRecordInsert = New Dictionary(Of String, String)
                                                dRecordInsert("QTNNO") = iSuffix
                                                dRecordInsert("SUBQUOTE") = 0
                                                dRecordInsert("REMARKS") = dJobInfo("JobDetails.Notes")
                                                iRecQ3 = dbFQ.UpdateRSRow("", "QUOTE3", dRecordInsert)
                                            End If

                                            dRecordInsert = New Dictionary(Of String, String)
                                            dRecordInsert("FIRSTNAME") = ""
                                            dRecordInsert("NAME") = dJobInfo("JobDetails.Customer")
                                            dRecordInsert("SALUTATION") = ""
                                            dRecordInsert("ACCOUNT") = 0
                                            ' Each step runs only when the one before returned an
                                            ' identifier. The car row links the customer and model
                                            ' identifiers created here.
                                            iCustID = dbFQ.UpdateRSRow("", "CUSTOMER", dRecordInsert)
                                            If iCustID > 1 Then
                                                dRecordInsert = New Dictionary(Of String, String)
                                                dRecordInsert("MAKE") = dJobInfo("JobDetails.VehicleMake")
                                                dRecordInsert("MODEL") = IIf(dJobInfo("JobDetails.VehicleModel") = "", "-", dJobInfo("JobDetails.VehicleModel"))
                                                dRecordInsert("MODEL_ID1") = ""
                                                dRecordInsert("BODIES") = "O"
                                                iUnModelID = dbFQ.UpdateRSRow("", "UNMODEL", dRecordInsert)
                                                If iUnModelID > 0 Then
                                                    dRecordInsert = New Dictionary(Of String, String)
                                                    dRecordInsert("REGO") = dJobInfo("JobDetails.Rego")
                                                    dRecordInsert("MODEL_ID") = iUnModelID
                                                    dRecordInsert("CUST_ID") = iCustID
                                                    dRecordInsert("Year") = ""
                                                    dRecordInsert("BODY_ID") = "O"
                                                    dRecordInsert("BODY_ID2") = "O1"
                                                    dRecordInsert("COLOUR") = "-"
                                                    dRecordInsert("XMISSION") = "Automatic"
                                                    dRecordInsert("PAINT_GP") = "S1"
                                                    iCarID = dbFQ.UpdateRSRow("", "CAR", dRecordInsert)
                                                End If
                                            End If
                                        End If
                                        ' A zero car identifier means the chain stopped somewhere.
                                        ' Every record that reported an identifier is then
                                        ' deleted: QUOTE1 and QUOTE3 by quote number, the others
                                        ' by their own id.
                                        If iCarID = 0 Then
                                            If mGlobalShared.Settings.LogAll Then
                                                RaiseEvent StatusUpdated("New Quote: Failed to create all records for quote " & iSuffix, cAPI.StatusTypes.Warning)
                                            End If
                                            If iRecQ1 > 0 Then
                                                dbFQ.ExecuteNonQuery("DELETE FROM QUOTE1 WHERE QTNNO=" & iSuffix, True, True)
                                            End If
                                            If iRecQ3 > 0 Then
                                                dbFQ.ExecuteNonQuery("DELETE FROM QUOTE3 WHERE QTNNO=" & iSuffix, True, True)
                                            End If
                                            If iCustID > 0 Then
                                                dbFQ.ExecuteNonQuery("DELETE FROM CUSTOMER WHERE CUST_ID=" & iCustID, True, True)
                                            End If
                                            If iUnModelID > 0 Then
                                                dbFQ.ExecuteNonQuery("DELETE FROM UNMODEL WHERE MODEL_ID=" & iUnModelID, True, True)
                                            End If
                                        End If
                                    Else
                                        If mGlobalShared.Settings.LogAll Then
                                            RaiseEvent StatusUpdated("New Quote: Failed to get latest estimate number", cAPI.StatusTypes.Warning)
                                        End If
                                    End If
                                End If
                            Else
                                ' Estimate numbers must be digits and hyphens; other field types
                                ' skip this test and go straight to the split.
                                If (sFieldType = "estnum") AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(sFieldValue, "^[0-9-]+$") Then
                                    GoTo NextField
                                End If
                                ' A hyphen separates a sub-quote. "1234-2" looks up 1234 with
                                ' sub-quote 2; "1234-5" falls back to sub-quote 0 because only 0
                                ' to 3 are kept; "1-2-3" is skipped. The split applies to rego and
                                ' job folders as well.
                                Dim aFieldValue() As String = sFieldValue.Split("-"c)
                                If Not aFieldValue Is Nothing And aFieldValue.Length > 1 Then
                                    If aFieldValue.Length <> 2 Then
                                        GoTo NextField
                                    Else
                                        sFieldValue = aFieldValue(0)
                                        iSubQuote = mCyvezaConverter.ToInt(aFieldValue(1))
                                        If iSubQuote < 0 Or iSubQuote > 3 Then
                                            iSubQuote = 0
                                        End If
                                    End If
                                End If
                                ' QTNNO is text, so the cast keeps "1000" above "999".
                                sEstNumSQL = "SELECT MAX(CAST(QTNNO AS int)) FROM QUOTE1 WHERE "
                                Select Case sFieldType
                                    Case "estnum"
                                        sEstNumSQL &= "QTNNO='" & sFieldValue & "'"
                                    Case "jobnum"
                                        sEstNumSQL &= "QTNNO='" & Replace(sFieldValue, "'", "''") & "'"
                                    Case "rego"
                                        ' Spaces are removed from the stored rego before
                                        ' comparing, so a folder named "ABC123" matches a stored
                                        ' "ABC 123".
                                        sEstNumSQL &= "REPLACE(REGO, ' ', '') LIKE '" & Replace(sFieldValue, "'", "''") & "'"
                                    Case Else
                                        sEstNumSQL &= " 1=0"
                                End Select
                            End If

                            If sEstNumSQL <> "" Then
                                ' The selected value is the numeric quote number, which becomes
                                ' the prefix of every image name.
                                sEstNum = mCyvezaConverter.ToStr(dbFQ.ExecuteScalar(sEstNumSQL, True, True))
                                If sEstNum = "" Then
                                    If mGlobalShared.Settings.LogAll Then RaiseEvent StatusUpdated("Failed to find job for " & sFieldType & " " & sFieldValue, cAPI.StatusTypes.Issue)
                                Else
                                    'NOTE: the destimage number gets incremented in FlexiQuote by FQ when they import them so we can't reliably guarantee
                                    'the next one.  We need to search for the highest one already in the folder and then import the rest at the index after it.
                                    Dim sSuffix As String = sEstNum & "_" & iSubQuote & "*.jpg"
                                    Dim iHighestImage As Integer = 0
                                    Dim sImageIndex As String = ""
                                    ' For quote 500 with sub-quote 0 the pattern is "500_0*.jpg".
                                    Dim oImageFiles = mFunctions.GetFileInfoList(QuotingSoftwareImagePath, sSuffix, mFunctions.FileOrderOptions.FileName, False)
                                    If oImageFiles IsNot Nothing Then
                                        Dim iImageIndex As Integer = 0
                                        For Each fi As System.IO.FileInfo In oImageFiles
                                            sImageIndex = fi.Name
                                            ' Stripping the prefix and extension leaves the index:
                                            ' "500_0012.jpg" becomes "012", which is 12, so new
                                            ' images start at 13.
                                            sImageIndex = sImageIndex.Replace(sEstNum & "_" & iSubQuote, "")
                                            sImageIndex = sImageIndex.Replace(".jpg", "")
                                            iImageIndex = mCyvezaConverter.ToInt(sImageIndex)

                                            'Added this bit so FQ images are always added at the end of the list
                                            If iImageIndex > iHighestImage Then
                                                iHighestImage = iImageIndex
                                            End If
                                        Next
                                    End If
                                    iImageNumber = iHighestImage + 1
                                    For Each sImage As String In kvpb.Value
                                        'The image number is appended as the last 3 digits as FQ do not programatically
                                        'guarantee that its a unique number that has not yet been used.
                                        sSourceImage = sSourceImagePath & sImage
                                        ' D3 pads to at least three digits: quote 500, sub-quote 0
                                        ' and index 13 give "500_0013.jpg".
                                        sDestImage = sEstNum & "_" & iSubQuote & iImageNumber.ToString("D3") & ".jpg"
                                        sDestImagePath = QuotingSoftwareImagePath & sDestImage
                                        dImageInsert(sSourceImage) = sDestImagePath
                                        iImageNumber += 1
                                    Next
                                End If
                            End If
                        End If
NextField:
                    Next
                End If
            End If
        Next

        ' The connection is closed before the files move.
        dbFQ.Disconnect()
        Return Me.DoMoveLocalImages(dImageInsert)

ErrorHandler:
        If dbFQ IsNot Nothing Then dbFQ.Disconnect()
        RaiseEvent StatusUpdated(Me.StatusPrefix & Err.Description, cAPI.StatusTypes.Warning)

    End Function

    ''' <summary>
    ''' Files local images into the instance's own job folders. Each folder resolves to a job ID and
    ''' JobNum, and the images keep their downloaded names under AppPath\Images\JobNum-ID\.
    ''' </summary>
    Private Function MoveLocalImages_PP(ByRef PPInstance As cBririFen, ByRef PP As cBririFen.ApplicationVariables) As Boolean
        On Error GoTo ErrorHandler

        If PPInstance Is Nothing Then
            Exit Function
        End If

        Dim iImageCount As Integer = 0
        Dim dImageList As Dictionary(Of String, Dictionary(Of String, Collection))
        Dim sFieldType, sFieldValue As String
        Dim sEstNumSQL As String
        Dim sSourceImage As String
        Dim sDestImage As String
        Dim sDestImagePath As String
        Dim dsJob As DataTable
        Dim dImageInsert As Dictionary(Of String, String)
        Dim dJobInfo As Dictionary(Of String, String)
        Dim dRecordInsert As Dictionary(Of String, String)
        Dim sEstNumID As String
        Dim sJobNum As String

        dImageList = Me.GetLocalImages(iImageCount)
        If iImageCount = 0 Then Exit Function

        If mGlobalShared.Settings.LogAll = True Then
            RaiseEvent StatusUpdated(Me.StatusPrefix & "Attempting to move images to BririFen", cAPI.StatusTypes.Passive)
        End If
        ' A connection is attempted only when not already connected. The second check stops the
        ' routine, before any job lookup, if that attempt failed.
        If Not PP.DB.ConnectedOk Then
            PP.DB.Connect(False, False)
        End If
        If Not PP.DB.ConnectedOk Then
            RaiseEvent StatusUpdated(Me.StatusPrefix & "Unable to open the BririFen DB", cAPI.StatusTypes.Warning)
            Exit Function
        End If

        dImageInsert = New Dictionary(Of String, String)
        For Each kvp As KeyValuePair(Of String, Dictionary(Of String, Collection)) In dImageList
            sFieldType = kvp.Key
            If Not kvp.Value Is Nothing Then
                For Each kvpb As KeyValuePair(Of String, Collection) In kvp.Value
                    sFieldValue = kvpb.Key

                    sEstNumSQL = ""
                    If sFieldType = "new" Then
                        ' A "new" job is created here only when BririFen keeps its own
                        ' images. Otherwise the folder is skipped and its images stay local.
                        If PPInstance.UsingInternalImages("") Then
                            dJobInfo = mGlobalShared.ReadXMLFile(mGlobalShared.ST.ImagePlusPath & "new\" & sFieldValue & "\info.xml")
                            If dJobInfo.Count > 0 Then
                                dRecordInsert = New Dictionary(Of String, String)
                                dRecordInsert("Status") = "O"
                                ' EstNum and JobNum are each one above the current maximum among
                                ' unlocked jobs; maxima of 812 and 4005 give 813 and 4006.
                                dRecordInsert("EstNum") = mCyvezaConverter.ToLng(PP.DB.ExecuteScalar("SELECT MAX(EstNum) FROM Jobs WHERE IsLocked=0", True, True)) + 1
                                dRecordInsert("JobNum") = mCyvezaConverter.ToLng(PP.DB.ExecuteScalar("SELECT MAX(JobNum) FROM Jobs WHERE IsLocked=0", True, True)) + 1
                                dRecordInsert("Customer") = dJobInfo("JobDetails.Customer")
                                dRecordInsert("Vehicle") = dJobInfo("JobDetails.VehicleMake")
                                dRecordInsert("Model") = dJobInfo("JobDetails.VehicleModel")
                                dRecordInsert("Rego") = dJobInfo("JobDetails.Rego")
                                ' A positive return is taken as the new job's ID, used for the
                                ' lookup and the note below.
                                Dim lJobID As Long = PP.DB.UpdateRSRow("ID=0", "Jobs", dRecordInsert)
                                If lJobID > 0 Then
                                    sEstNumSQL = "SELECT ID,JobNum FROM Jobs WHERE ID=" & lJobID
                                    If dJobInfo("JobDetails.Notes") <> "" Then
                                        dRecordInsert = New Dictionary(Of String, String)
                                        dRecordInsert("Created") = mCyvezaConverter.ToDateStr(Now, DTDBFull, "")
                                        dRecordInsert("JobID") = lJobID
                                        dRecordInsert("Details") = dJobInfo("JobDetails.Notes")
                                        Call PP.DB.UpdateRSRow("ID=0", "Notes", dRecordInsert)
                                    End If
                                End If
                            End If
                        Else
                            Continue For
                        End If
                    Else
                        ' Estimate numbers are limited to digits and spaces; job numbers and regos
                        ' go in with their quotes doubled instead.
                        If sFieldType = "estnum" AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(sFieldValue, "^[0-9 ]+$") Then
                            GoTo NextField
                        End If
                        ' A job is eligible when it is unlocked, or when it is locked but has one
                        ' of the listed OriginEMS values.
                        sEstNumSQL = "SELECT TOP 1 ID,JobNum FROM Jobs WHERE (IsLocked=0 OR OriginEMS='ADX' OR OriginEMS='CCC' OR OriginEMS='MIT' OR OriginEMS='CZ') "
                        Select Case sFieldType
                            Case "estnum"
                                sEstNumSQL &= " AND EstNum='" & sFieldValue & "'"
                            Case "jobnum"
                                sEstNumSQL &= " AND JobNum LIKE '" & Replace(sFieldValue, "'", "''") & "'"
                            Case "rego"
                                sEstNumSQL &= " AND REPLACE(Rego, ' ', '') LIKE '" & Replace(sFieldValue, "'", "''") & "'"
                            Case Else
                                sEstNumSQL &= " AND 1=0"
                        End Select
                        ' TOP 1 with ID descending picks the matching job with the highest ID when
                        ' several share a number or rego.
                        sEstNumSQL &= " ORDER BY ID DESC"
                    End If

                    If sEstNumSQL <> "" Then
                        dsJob = PP.DB.FillDataTable(sEstNumSQL, "Jobs")
                        If dsJob.Rows.Count = 0 Then
                            If mGlobalShared.Settings.LogAll Then RaiseEvent StatusUpdated("Failed to find job for " & sFieldType & " " & sFieldValue, cAPI.StatusTypes.Issue)
                        Else
                            ' Both values are needed for the folder name. An empty one, such as a
                            ' null JobNum, skips the folder.
                            sJobNum = dsJob.Rows(0).Item("JobNum").ToString
                            sEstNumID = dsJob.Rows(0).Item("ID").ToString
                            If sJobNum = "" Or sEstNumID = "" Then
                                If mGlobalShared.Settings.LogAll Then RaiseEvent StatusUpdated("Failed to find job for " & sFieldType & " " & sFieldValue, cAPI.StatusTypes.Issue)
                            Else
                                For Each sImage As String In kvpb.Value
                                    sSourceImage = mGlobalShared.ST.ImagePlusPath & sFieldType & "\" & sFieldValue & "\" & sImage
                                    ' The image keeps its timestamp name. With JobNum 4006 and ID
                                    ' 77 the destination is AppPath & "Images\4006-77\" & name; if
                                    ' a file of that name already exists, DoMoveLocalImages
                                    ' reports it.
                                    sDestImage = sJobNum & "-" & sEstNumID & "\" & sImage
                                    sDestImagePath = PP.AppPath & "Images\" & sDestImage
                                    dImageInsert(sSourceImage) = sDestImagePath
                                Next
                            End If
                        End If
                    End If
NextField:
                Next
            End If
        Next

        ' The result is True only when at least one file moved.
        Return Me.DoMoveLocalImages(dImageInsert)

ErrorHandler:
        RaiseEvent StatusUpdated(Me.StatusPrefix & Err.Description, cAPI.StatusTypes.Warning)

    End Function

End Class
