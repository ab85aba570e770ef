Imports Xunit

''' <summary>
''' Tests ImagePlus.DownloadImages: files served under images/H1/&lt;type&gt;/&lt;key&gt;/ are filed
''' into BririFen, AutoQuote or FlexiQuote jobs found by rego or estimate number, or into new jobs
''' made from an info.xml under "new", and whatever cannot be filed stays in the local ImagePlus
''' folder.
''' </summary>
Public Class ImagePlusTests

    ''' <summary>
    ''' Job details for a "new" folder; the customer, rego and notes show up in the job that gets
    ''' created.
    ''' </summary>
    Private Const Info As String = "<Job><JobDetails><Customer>Jo Bloggs</Customer><VehicleMake>Mazda</VehicleMake><VehicleModel>3</VehicleModel><Rego>NEW 1</Rego><Notes>Rear bumper</Notes></JobDetails></Job>"

    ''' <summary>
    ''' An instance with ImagePlus on and its hash H1 enabled on the stand-in, filing into the
    ''' quoting software named, with no local images left from before.
    ''' </summary>
    Private Function LoadImagePlusInstance(ByVal sQuotingSoftware As String, Optional ByVal sSyncPath As String = "", Optional ByVal sImagePath As String = "") As cBririFen
        Dim oPP As cBririFen = LoadCloudInstance()
        ' These Config values are written first and then read back by SetSubscriptionVariables, so
        ' this order matters.
        oPP.AppVar.DB("ClientHash", Nothing) = "H1"
        oPP.AppVar.DB("QuotingSoftware", Nothing) = sQuotingSoftware
        oPP.AppVar.DB("SyncPath", Nothing) = sSyncPath
        oPP.AppVar.DB("ImagePath", Nothing) = sImagePath
        oPP.SetSubscriptionVariables()
        oPP.Features.ImagePlus = True
        Enable("downloadImages", "H1")
        ' Images left locally by an earlier test would otherwise be filed again in this run.
        If IO.Directory.Exists(ST.AppPath & "ImagePlus") Then IO.Directory.Delete(ST.AppPath & "ImagePlus", True)
        Return oPP
    End Function

    Private Sub ServeImage(ByVal sPath As String, Optional ByVal sContent As String = "jpeg")
        ' Served images sit under the client hash H1.
        Serve("images/H1/" & sPath, sContent)
    End Sub

    Private Function Waiting(ByVal sFieldType As String) As String()
        ' Files still served for a field type, meaning those the download did not remove from the
        ' server.
        Return IO.Directory.GetFiles(CloudState & "serve/images/H1/" & sFieldType, "*", IO.SearchOption.AllDirectories)
    End Function

    <Fact>
    Public Sub ImagesAreDownloadedAndFiledIntoBririFenJobs()
        Dim oPP As cBririFen = LoadImagePlusInstance("")
        ' Job 1 has rego "ABC 123", so the key matches without the space.
        ServeImage("rego/ABC123/1.jpg")
        ServeImage("rego/ABC123/2.jpg")
        ServeImage("estnum/2/1.jpg")
        ServeImage("new/n1/info.xml", Info)
        ServeImage("new/n1/1.jpg")
        ' "..." cannot be used as a folder name, so this image must not be taken.
        ServeImage("rego/.../1.jpg")

        ImagePlus.DownloadImages(oPP)

        ' Images are filed into Images/<EstNum>-<JobNum>.
        Assert.Equal(2, IO.Directory.GetFiles(oPP.AppVar.AppPath & "Images/1-1", "*.jpg").Length)
        Assert.Single(IO.Directory.GetFiles(oPP.AppVar.AppPath & "Images/2-2", "*.jpg"))
        Dim oJob As DataRow = oPP.AppVar.DB.OpenTable("*", "Jobs", "ID=4").Rows(0)
        ' The new job takes the next number after the three existing jobs.
        Assert.Equal(4L, oJob("EstNum"))
        Assert.Equal("NEW 1", oJob("Rego"))
        Assert.Equal("Rear bumper", oPP.AppVar.DB.GetFieldValue("Details", "Notes", "JobID=4"))
        Assert.Single(IO.Directory.GetFiles(oPP.AppVar.AppPath & "Images/4-4", "*.jpg"))
        ' Only the value that is no folder name stays on the stand-in.
        Assert.Equal({"1.jpg"}, Waiting("rego").Select(Function(f) IO.Path.GetFileName(f)).ToArray)

        ' A second run finds nothing new, and the server is asked only once in all to delete
        ' images.
        ImagePlus.DownloadImages(oPP)

        Assert.Equal(2, IO.Directory.GetFiles(oPP.AppVar.AppPath & "Images/1-1", "*.jpg").Length)
        Assert.Equal(1, Received("requests.log").Split(vbLf).Count(Function(l) l.Contains("request=deleteImages")))
    End Sub

    <Fact>
    Public Sub ImagesAreFiledIntoAutoQuote()
        Dim sFolder As String = NewInstallFolder()
        IO.Directory.CreateDirectory(sFolder & "aq/images")
        ' ovd has estimate 5120 with rego ABC123, and estimate 5121.
        NewDatabase(sFolder & "aq/AqQte.mdb", "autoquote.sql", "INSERT INTO ovd (Est_no, Job_no, Rego) VALUES (5120, '77', 'ABC123'), (5121, '78', 'XYZ9');").Disconnect()
        IO.File.WriteAllBytes(sFolder & "aq/AqNotes.mdb", New Byte() {})
        ' An existing I03 makes the images for 5121 continue at I04.
        IO.File.WriteAllText(sFolder & "aq/images/5121.I03", "")
        Dim oPP As cBririFen = LoadImagePlusInstance("AutoQuote", sFolder & "aq", sFolder & "aq/images")
        ServeImage("rego/ABC123/1.jpg")
        ServeImage("estnum/5121/1.jpg")
        ServeImage("estnum/5121/2.jpg")
        ServeImage("new/n1/info.xml", Info)
        ServeImage("new/n1/1.jpg")

        ImagePlus.DownloadImages(oPP)

        Dim sImages() As String = IO.Directory.GetFiles(sFolder & "aq/images").Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f).ToArray
        ' 5120.I01 comes from the rego, I04 and I05 from estnum 5121, and 5122.I01 from the new
        ' job, which takes the next estimate number.
        Assert.Equal({"5120.I01", "5121.I03", "5121.I04", "5121.I05", "5122.I01"}, sImages)
        Dim oAQ As cDatabase = OpenDatabaseFile(sFolder & "aq/AqQte.mdb")
        Assert.Equal("Jo Bloggs", oAQ.GetFieldValue("Owner", "ovd", "Est_no=5122"))
        Assert.Empty(Waiting("estnum"))
    End Sub

    <Fact>
    Public Sub ImagesAreFiledIntoFlexiQuote()
        Dim sFolder As String = NewInstallFolder()
        IO.Directory.CreateDirectory(sFolder & "fq/images")
        NewDatabase(sFolder & "fq/FlexiQuote.db", "flexiquote.sql", "INSERT INTO QUOTE1 (QTNNO, SUBQUOTE, REGO) VALUES ('1234', 0, 'ABC 123'), ('998', 0, 'ABC 123'), ('999', 0, 'XYZ9'); INSERT INTO CUSTOMER (NAME) VALUES ('First');").Disconnect()
        IO.File.WriteAllText(sFolder & "fq/images/1234_2007.jpg", "")
        ' SyncPath is a pipe-separated server string, with the database folder in the second
        ' field.
        Dim oPP As cBririFen = LoadImagePlusInstance("FlexiQuote", "SQLOLEDB|" & sFolder & "fq|||FlexiQuote||", sFolder & "fq/images")
        ServeImage("rego/ABC123/1.jpg")
        ServeImage("estnum/1234-2/1.jpg")
        ServeImage("new/n1/info.xml", Info)
        ServeImage("new/n1/1.jpg")

        ImagePlus.DownloadImages(oPP)

        Dim sImages() As String = IO.Directory.GetFiles(sFolder & "fq/images").Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f).ToArray
        ' Of the two quotes with rego "ABC 123", only 1234 gets the image, as 1234_0001; key
        ' 1234-2 follows the existing 1234_2007 as 1234_2008; the new job becomes quote 1235.
        Assert.Equal({"1234_0001.jpg", "1234_2007.jpg", "1234_2008.jpg", "1235_0001.jpg"}, sImages)
        Dim oFQ As cDatabase = OpenDatabaseFile(sFolder & "fq/FlexiQuote.db")
        ' The new customer is linked to the car by CUST_ID.
        Dim lCustomer As Long = oFQ.GetFieldValue("CUST_ID", "CAR", "REGO='NEW 1'")
        Assert.Equal("Jo Bloggs", oFQ.GetFieldValue("NAME", "CUSTOMER", "CUST_ID=" & lCustomer))
        Assert.Equal("NEW 1", oFQ.GetFieldValue("REGO", "QUOTE1", "QTNNO='1235'"))
        Assert.Equal("Rear bumper", oFQ.GetFieldValue("REMARKS", "QUOTE3", "QTNNO='1235' AND SUBQUOTE=0"))
    End Sub

    <Fact>
    Public Sub ANewFlexiQuoteJobIsAllOrNothing()
        Dim sFolder As String = NewInstallFolder()
        IO.Directory.CreateDirectory(sFolder & "fq/images")
        ' Dropping CAR makes creating the new job fail partway.
        NewDatabase(sFolder & "fq/FlexiQuote.db", "flexiquote.sql", "INSERT INTO QUOTE1 (QTNNO, SUBQUOTE) VALUES ('1234', 0); INSERT INTO CUSTOMER (NAME) VALUES ('First'); DROP TABLE CAR;").Disconnect()
        Dim oPP As cBririFen = LoadImagePlusInstance("FlexiQuote", "SQLOLEDB|" & sFolder & "fq|||FlexiQuote||", sFolder & "fq/images")
        ServeImage("new/n1/info.xml", Info)
        ServeImage("new/n1/1.jpg")

        ImagePlus.DownloadImages(oPP)

        Dim oFQ As cDatabase = OpenDatabaseFile(sFolder & "fq/FlexiQuote.db")
        ' None of the rows written before the failure remain, and no image is filed.
        Assert.Equal(1, oFQ.RecordCount("QUOTE1"))
        Assert.Equal(1, oFQ.RecordCount("CUSTOMER"))
        Assert.Equal(0, oFQ.RecordCount("UNMODEL"))
        Assert.Equal(0, oFQ.RecordCount("QUOTE3"))
        Assert.Empty(IO.Directory.GetFiles(sFolder & "fq/images"))
    End Sub

    <Fact>
    Public Sub ImagesWithNoPlaceStayWhereTheyAre()
        Dim oPP As cBririFen = LoadImagePlusInstance("")
        ' "2A" is not a number and NOSUCH matches no rego, so both images stay in the local
        ' folder.
        ServeImage("estnum/2A/1.jpg")
        ServeImage("rego/NOSUCH/1.jpg")
        IO.Directory.CreateDirectory(ST.ImagePlusPath & "jobnum/3")
        ' The target folder already has x.jpg, so the new file is not filed, the old one is kept
        ' and the clash is logged.
        IO.File.WriteAllText(ST.ImagePlusPath & "jobnum/3/x.jpg", "new")
        IO.Directory.CreateDirectory(oPP.AppVar.AppPath & "Images/3-3")
        IO.File.WriteAllText(oPP.AppVar.AppPath & "Images/3-3/x.jpg", "old")

        ImagePlus.DownloadImages(oPP)

        Assert.Single(IO.Directory.GetFiles(ST.ImagePlusPath & "estnum/2A"))
        Assert.Single(IO.Directory.GetFiles(ST.ImagePlusPath & "rego/NOSUCH"))
        Assert.True(IO.File.Exists(ST.ImagePlusPath & "jobnum/3/x.jpg"))
        Assert.Equal("old", IO.File.ReadAllText(oPP.AppVar.AppPath & "Images/3-3/x.jpg"))
        Assert.Contains("File already exists", EventLogText())
    End Sub

    <Fact>
    Public Sub FoldersLeftWithoutImagesGoAfterFiveMinutes()
        Dim oPP As cBririFen = LoadImagePlusInstance("")
        For Each sFolder As String In {"OLD", "NEW", "KEEP"}
            IO.Directory.CreateDirectory(ST.ImagePlusPath & "rego/" & sFolder)
        Next
        IO.File.WriteAllText(ST.ImagePlusPath & "rego/KEEP/x.jpg", "unfiled")
        ' Times are set after the file is written, because writing a file updates its folder's
        ' write time.
        IO.Directory.SetLastWriteTime(ST.ImagePlusPath & "rego/OLD", Now.AddMinutes(-6))
        IO.Directory.SetLastWriteTime(ST.ImagePlusPath & "rego/KEEP", Now.AddMinutes(-6))

        ImagePlus.DownloadImages(oPP)

        ' Only an empty folder older than five minutes is removed; a newer empty folder and an old
        ' folder with an image stay.
        Assert.False(IO.Directory.Exists(ST.ImagePlusPath & "rego/OLD"))
        Assert.True(IO.Directory.Exists(ST.ImagePlusPath & "rego/NEW"))
        Assert.True(IO.File.Exists(ST.ImagePlusPath & "rego/KEEP/x.jpg"))
    End Sub

    <Fact>
    Public Sub AMissingHashOrFeatureOrServerStringEndsTheRun()
        ' "SQLOLEDB|/nowhere" is a server string in a wrong format.
        Dim oPP As cBririFen = LoadImagePlusInstance("FlexiQuote", "SQLOLEDB|/nowhere", ST.AppPath)
        ServeImage("rego/ABC123/1.jpg")
        ' LogAll is module state, so it is set back at the end for the later tests.
        Settings.LogAll = True

        ImagePlus.DownloadImages(oPP)
        Assert.Contains("The server string is not in a correct format", EventLogText())

        ' Each change to the hash must add its own message to the log.
        oPP.Client.Hash = "H2"
        ImagePlus.DownloadImages(oPP)
        Assert.Contains("Not enabled for this account", EventLogText())

        oPP.Client.Hash = ""
        ImagePlus.DownloadImages(oPP)
        Assert.Contains("Client hash not set", EventLogText())
        Settings.LogAll = False
    End Sub

End Class
