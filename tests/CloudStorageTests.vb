Imports System.Configuration
Imports System.IO
Imports System.Net
Imports GALTEVIO.Framework

''' <summary>
''' Cloud storage against the servers that stubs/start-cloud.sh starts: the Box and Dropbox
''' stand-in and moto's S3. Companies 14001 (Box), 14002 (S3), 14003 (Dropbox) and 14004 (the own S3
''' storage) each keep their files on their server; each run stores under client folders, a bucket and
''' a Dropbox account of its own.
''' </summary>
Public Class CloudStorageTests
    ''' <summary>
    ''' Shared helper for encryption, decryption and OverrideBlank.
    ''' </summary>
    Private Shared ReadOnly u As New Utilities
    ''' <summary>
    ''' Ticks \ 10,000,000 gives whole seconds, and Mod 100,000,000 keeps the last eight digits.
    ''' Each run therefore gets its own bucket, client IDs and Dropbox account, as long as runs are
    ''' at least a second apart.
    ''' </summary>
    Private Shared ReadOnly run As String = (Date.UtcNow.Ticks \ 10000000 Mod 100000000).ToString()
    Private Shared ReadOnly s3 As String
    ''' <summary>
    ''' Each back end has its own company. Key derives that company's project keys from it.
    ''' </summary>
    Private Shared ReadOnly companies As New Dictionary(Of String, Long) From {{"box", 14001}, {"s3", 14002}, {"dropbox", 14003}, {"own", 14004}}
    ''' <summary>
    ''' A per-instance reply object, passed into every WebDAV built here; FolderID reads the folder
    ''' ID that a listing writes into it. A new test instance gets a new object.
    ''' </summary>
    Private response As New ASObject

    ''' <summary>
    ''' Runs once, before the class is first used, so all tests share the seeded rows and Box's
    ''' sign-in.
    ''' </summary>
    Shared Sub New()
        WebContext(registered:=False)
        s3 = ConfigurationManager.AppSettings("AmazonS3URL")
        ' Creates this run's S3 bucket. Http turns a failed answer into its status text instead of
        ' throwing.
        Http("PUT", s3 & "/galtevio-" & run)
        ' Nine projects per company, each keyed 14000 + (company - 14000) * 100 + t. For example,
        ' company 14002 with t = 3 gives 14203. Each project's number equals its key, and its
        ' client is 14011.
        Dim projects As String = String.Join(", ", From c In companies.Values, t In Enumerable.Range(1, 9) Select String.Format("({0}, {1}, '{0}', 'Project {0}', 14011)", 14000 + (c - 14000) * 100 + t, c))
        ' The client CustomerIDs carry the run, so the "active/<CustomerID>/<project number>"
        ' folders differ from run to run.
        Sql("INSERT INTO tCompany (CompanyKey, CompanyName, CustomerID) VALUES (14001, 'Box Co', 'BOXCO'), (14002, 'S3 Co', 'S3CO'), (14003, 'Dropbox Co', 'DBXCO'), " &
                "(14004, 'Own Co', 'OWNCO'), (14011, 'Acme14', 'ACME" & run & "'), (14012, 'Bolt14', 'BOLT" & run & "')",
            "INSERT INTO tUser (UserKey, CompanyKey, UserID, FirstName, LastName, Administrator) VALUES (14001, 14001, 'cloud14', 'Cleo', 'Cloud', 1), (14002, 14001, 'cloud14b', 'Cy', 'Cloud', 0)",
            "INSERT INTO tWebDavServer (WebDavServerKey, CompanyKey, URL, ClientFolder, ProjectFolder, Type, RootPath, AuthToken) VALUES (14001, 14001, '', '1', '1', 1, '', NULL), " &
                "(14002, 14002, '" & s3 & "', '1', '1', 4, 'galtevio-" & run & "', '" & AmazonWebDAV.encryptAccessKey("s3key", "s3secret") & "'), " &
                "(14003, 14003, '', '1', '1', 2, '', '" & u.Encrypt("dropbox-" & run, True) & "'), (14004, 14004, '', '1', '1', 100, '', NULL)",
            "INSERT INTO tPreference (CompanyKey, WebDavServerKey) VALUES (14001, 14001), (14002, 14002), (14003, 14003), (14004, 14004)",
            "INSERT INTO tProject (ProjectKey, CompanyKey, ProjectNumber, ProjectName, ClientKey) VALUES " & projects)
        ' Signs Box in once for storage server 14001 with a fresh authorisation code.
        BoxWebDav.validateAuthCode(14001, BoxCode())
    End Sub

    ''' <summary>
    ''' The code that Box's authorisation page hands back to the redirect address.
    ''' </summary>
    Private Shared Function BoxCode() As String
        ' The authorize address is derived from the token address by replacing "/token".
        Dim req As HttpWebRequest = WebRequest.Create(BoxWebDav.TOKEN_URL.Replace("/token", "/authorize") & "?response_type=code&client_id=" & BoxWebDav.CLIENT_ID & "&redirect_uri=http://127.0.0.1/box&state=s")
        ' Redirects are not followed, so the Location header with the code can be read.
        req.AllowAutoRedirect = False
        Using resp As WebResponse = req.GetResponse()
            Return HttpUtility.ParseQueryString(New Uri(resp.Headers("Location")).Query)("code")
        End Using
    End Function

    ''' <summary>
    ''' The answer's text, or its status code when it failed.
    ''' </summary>
    Private Shared Function Http(ByVal method As String, ByVal url As String) As String
        Dim req As HttpWebRequest = WebRequest.Create(url)
        req.Method = method
        ' A PUT without a body must still state a length of zero.
        If method = "PUT" Then req.ContentLength = 0
        Try
            Using resp As WebResponse = req.GetResponse(), reader As New StreamReader(resp.GetResponseStream())
                Return reader.ReadToEnd()
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Return CInt(CType(ex.Response, HttpWebResponse).StatusCode).ToString()
        End Try
    End Function

    Private Shared Function Key(ByVal backend As String, ByVal t As Integer) As Long
        ' The same project-key formula as the seeding: "own" (14004) with t = 1 gives 14000 + 4 *
        ' 100 + 1 = 14401.
        Return 14000 + (companies(backend) - 14000) * 100 + t
    End Function

    ''' <summary>
    ''' A current request whose Server decodes URLs, as the S3 back end has its keys decoded.
    ''' </summary>
    Private Shared Sub Context()
        ' Gives the code a current HttpContext built on a minimal worker request, so
        ' HttpContext.Current.Server exists.
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("", "", New StringWriter))
    End Sub

    Private Function Project(ByVal backend As String, ByVal t As Integer, Optional ByVal userKey As Long = 14001) As WebDAV
        Context()
        ' Storage scoped to the project's folder. The default user 14001 is the administrator.
        Return New WebDAV(userKey, companies(backend), HttpContext.Current.Server, response, Key(backend, t))
    End Function

    Private Function Company(ByVal backend As String) As WebDAV
        Context()
        ' With no project key the storage works from the company's root, where the active, archive
        ' and attachments folders live.
        Return New WebDAV(14001, companies(backend), HttpContext.Current.Server, response)
    End Function

    Private Shared Function Names(ByVal items As Array) As String()
        ' Ordinal order sorts capitals first and spaces before dots. So "Drawings" precedes
        ' "brief.pdf" (D is 68, b is 98), and "a (1).pdf" precedes "a.pdf".
        Return items.Cast(Of ASObject).Select(Function(i) CStr(i("Name"))).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>
    ''' The listing's row of the item (its ID is what Box's calls take).
    ''' </summary>
    Private Shared Function Item(ByVal wd As WebDAV, ByVal folder As String, ByVal name As String) As ASObject
        ' Single fails when the name is missing or appears twice.
        Return wd.getFolderItems(folder).Cast(Of ASObject).Single(Function(i) i("Name") = name)
    End Function

    ''' <summary>
    ''' Box's ID of the folder, which the listing puts in the response; "" elsewhere.
    ''' </summary>
    Private Function FolderID(ByVal wd As WebDAV, ByVal folder As String) As String
        ' Clears any earlier value first, so a back end whose listing sets no folderID yields ""
        ' rather than the ID of an earlier listing.
        response.Remove("folderID")
        wd.getFolderItems(folder)
        Return u.OverrideBlank(response("folderID"))
    End Function

    ''' <summary>
    ''' Stores a file in the folder as each back end takes uploads: Box and S3 from a local file
    ''' (their upload of review files), Dropbox at the upload link it gives the client.
    ''' </summary>
    Private Sub Upload(ByVal backend As String, ByVal wd As WebDAV, ByVal folder As String, ByVal name As String, ByVal content As String)
        Dim dir As String = Path.Combine(Path.GetTempPath(), "cloud14")
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, name), content)
        ' The local path is built with a backslash separator.
        Dim local As String = dir & "\" & name
        Select Case backend
            Case "box"
                ' Box uploads into a folder given by its ID, which the listing has just put in the
                ' response.
                Dim box As IReview = New BoxWebDav(14001, 14001, HttpContext.Current.Server, wd.serverOptions)
                box.reviewFileUpload(FolderID(wd, folder), local)
            Case "dropbox"
                Using wc As New WebClient
                    ' The upload address is made for the folder path plus the file name, and the
                    ' bytes are then posted to it.
                    wc.UploadData(wd.getDropboxUploadURL(wd.pathEndsWith(folder) & name, name), File.ReadAllBytes(Path.Combine(dir, name)))
                End Using
            Case Else
                ' Covers both S3 companies, the one with its own bucket and the one using the
                ' shared bucket.
                Dim amazon As IReview = AmazonWebDAV.getAmazonWD(14001, companies(backend), HttpContext.Current.Server, wd.serverOptions)
                amazon.reviewFileUpload(wd.getFullPath(folder), local)
        End Select
    End Sub

    <Theory, InlineData("box"), InlineData("s3"), InlineData("dropbox")>
    Public Sub AProjectFolderListsItsUploadedFileAndItsLinkFetchesTheBytes(ByVal backend As String)
        Dim wd As WebDAV = Project(backend, 1)
        ' The project's folder is new for this run, so it starts empty.
        Assert.Empty(wd.getFolderItems(""))
        wd.newFolder("", "Drawings")
        Upload(backend, wd, "", "brief.pdf", "brief")
        Upload(backend, wd, "Drawings", "plan.pdf", "plan")

        Dim items As Array = wd.getFolderItems("")
        Assert.Equal({"Drawings", "brief.pdf"}, Names(items))
        Dim brief As ASObject = items.Cast(Of ASObject).Single(Function(i) i("Name") = "brief.pdf")
        Assert.Equal(WebDAV.ITEM_TYPE_RESOURCE, brief("Type"))
        ' The size is the 5 bytes of "brief".
        Assert.Equal(5L, CLng(brief("Size")))
        Assert.Equal({"plan.pdf"}, Names(wd.getFolderItems("Drawings")))
        ' The folder list starts with the project root, shown as "[Root]".
        Assert.Equal({"[Root]", "Drawings"}, wd.getFolderList("", False, True).Cast(Of ASObject).Select(Function(i) CStr(i("Path"))).ToArray())
        ' Box's download link takes the file ID, while the other back ends take the full path.
        Dim link As String = wd.getDownloadLink(If(backend = "box", CStr(brief("ID")), wd.getFullPath("brief.pdf")), True)
        Assert.Equal("brief", Http("GET", link))
    End Sub

    <Theory, InlineData("box"), InlineData("s3"), InlineData("dropbox")>
    Public Sub FilesAreCopiedRenamedMovedAndDeletedAndTheirHistoryFollows(ByVal backend As String)
        Dim wd As WebDAV = Project(backend, 2)
        wd.getFolderItems("")
        wd.newFolder("", "In")
        wd.newFolder("", "Out")
        Upload(backend, wd, "In", "a.pdf", "a")
        Sql("INSERT INTO tWebDavFile (CompanyKey, ProjectKey, Path, FileName, Description, UploadDate, UploadedByKey) VALUES (" & companies(backend) & ", " & Key(backend, 2) & ", 'In', 'a.pdf', 'Draft 14', UTC_TIMESTAMP(), 14001)")
        ' The folder IDs are taken before the changes; on back ends other than Box they are "".
        Dim inID As String = FolderID(wd, "In"), outID As String = FolderID(wd, "Out")
        Dim aID As String = Item(wd, "In", "a.pdf")("ID")

        ' The first copy creates Out/a.pdf.
        Assert.True(wd.copyFile("In", aID, "a.pdf", "Out", outID))
        ' A second copy with KEEP_BOTH does not overwrite; it adds "a (1).pdf".
        Assert.True(wd.copyFile("In", aID, "a.pdf", "Out", outID, WebDAV.OverwriteOption.KEEP_BOTH))
        ' The rename changes In/a.pdf to In/b.pdf, and the move then takes b.pdf into Out, leaving
        ' In empty.
        Assert.True(wd.renameFile("In/a.pdf", aID, "b.pdf"))
        Assert.True(wd.moveFile("In", Item(wd, "In", "b.pdf")("ID"), "b.pdf", "Out", outID))
        Assert.Equal({"a (1).pdf", "a.pdf", "b.pdf"}, Names(wd.getFolderItems("Out")))
        Assert.Equal("Draft 14", Item(wd, "Out", "b.pdf")("Description"))

        Assert.True(wd.deleteFile("Out/a (1).pdf", Item(wd, "Out", "a (1).pdf")("ID")))
        Assert.True(wd.deleteFolder("In", inID))
        Assert.Equal({"Out"}, Names(wd.getFolderItems("")))
        Assert.Equal({"a.pdf", "b.pdf"}, Names(wd.getFolderItems("Out")))
        ' The company's active root cannot be deleted.
        Assert.False(Company(backend).deleteFolder("active", ""))
    End Sub

    <Theory, InlineData("box"), InlineData("s3"), InlineData("dropbox")>
    Public Sub ProjectFolderFollowsItsProjectAndClientAndIsArchived(ByVal backend As String)
        Dim wd As WebDAV = Project(backend, 3)
        wd.getFolderItems("")
        Upload(backend, wd, "", "a.pdf", "a")
        ' The new project number is the key with "-B" added, for example 14103-B for Box.
        Dim number As String = Key(backend, 3) & "-B"
        ' Moving the project to client 14012 files its folder under that client's CustomerID, with
        ' the new number.
        Assert.True(wd.projectChanged(number, "Renamed", 14012))
        Assert.Equal({"a.pdf"}, Names(Company(backend).getFolderItems("active/BOLT" & run & "/" & number)))

        ' Brings the database in line with the folder move, so that the archive toggle looks for
        ' the folder at its new place.
        Sql("UPDATE tProject SET ProjectNumber = '" & number & "', ClientKey = 14012 WHERE ProjectKey = " & Key(backend, 3))
        ' Archiving moves the folder from active/ to archive/ under the same client and number.
        Assert.True(Project(backend, 3).archiveToggle())
        Assert.Equal({"a.pdf"}, Names(Company(backend).getFolderItems("archive/BOLT" & run & "/" & number)))

        ' Renaming a client's CustomerID renames its folder, including the folder in the archive.
        Company(backend).clientChanged("BOLT" & run, "BOLT2" & run, "Bolt14", "Bolt14")
        Assert.Equal({"a.pdf"}, Names(Company(backend).getFolderItems("archive/BOLT2" & run & "/" & number)))
    End Sub

    <Theory, InlineData("box"), InlineData("s3"), InlineData("dropbox")>
    Public Sub AProjectFolderIsCopiedToAnotherProjectItemByItem(ByVal backend As String)
        Dim wd As WebDAV = Project(backend, 4)
        wd.getFolderItems("")
        wd.newFolder("", "Drawings")
        Upload(backend, wd, "Drawings", "plan.pdf", "plan")
        wd.newFolder("", "Specs")
        Upload(backend, wd, "Specs", "spec.pdf", "spec")
        Upload(backend, wd, "", "brief.pdf", "brief")
        ' The destination is project 5 on the same server, built from the source's options string.
        Dim dest As New WebDAV(14001, companies(backend), HttpContext.Current.Server, response, Key(backend, 5), wd.serverOptions.optionsString)

        ' Init lists the entries to copy, and each one is copied with its own call; every call
        ' must succeed.
        For Each entry As ASObject In wd.copyProjectFolderDialogInit(dest)
            Assert.True(wd.copyProjectFolderDialogNextItem(dest, entry))
        Next
        Assert.Equal({"Drawings", "Specs", "brief.pdf"}, Names(dest.getFolderItems("")))
        Assert.Equal({"plan.pdf"}, Names(dest.getFolderItems("Drawings")))
        Assert.Equal({"spec.pdf"}, Names(dest.getFolderItems("Specs")))
    End Sub

    <Theory, InlineData("box"), InlineData("s3"), InlineData("dropbox")>
    Public Sub AttachmentsAreCopiedToAnotherRecordAndIntoAProjectAndDeletedWithTheirRecord(ByVal backend As String)
        Dim storage As WebDAV = Company(backend)
        Dim entityKey As Long = Key(backend, 6)
        ' ignoreError lets this pass when the attachments root already exists.
        storage.newFolder("", WebDAV.ATTACHMENT_FOLDER, ignoreError:=True)
        Dim folder As String = WebDAV.getAttachmentFolder("tCalendar", entityKey)
        storage.newFolder(WebDAV.ATTACHMENT_FOLDER, folder)
        ' Three bytes, "abc", matching the Size stored in the row below.
        Upload(backend, storage, "attachments/" & folder, "a.pdf", "abc")
        ' Only Box needs the file's ID; the other back ends store "".
        Dim fileID As String = If(backend = "box", CStr(Item(storage, "attachments/" & folder, "a.pdf")("ID")), "")
        Sql("INSERT INTO tAttachment (CompanyKey, AssociatedEntity, EntityKey, AddedBy, FileName, Path, FileID, Size) VALUES (" & companies(backend) & ", 'tCalendar', " & entityKey & ", 14001, 'a.pdf', '" & folder & "', '" & fileID & "', 3)")

        Dim f As New Functions
        ' Copies the record's attachments to the record keyed 50 higher.
        f.CopyAttachments("tCalendar", entityKey, "tCalendar", entityKey + 50, companies(backend), 14001)
        Dim copy As String = Scalar("SELECT Path FROM tAttachment WHERE AssociatedEntity = 'tCalendar' AND EntityKey = " & (entityKey + 50))
        ' The copy gets a folder of its own, named after the new record's table and key followed
        ' by an underscore.
        Assert.StartsWith("tCalendar_" & (entityKey + 50) & "_", copy)
        Assert.Equal({"a.pdf"}, Names(storage.getFolderItems("attachments/" & copy)))
        ' The copied folder holds the 3 bytes of a.pdf.
        Assert.Equal(3L, storage.getAttachmentFolderSize(copy))

        ' The attachment's file is also copied into the root of project 6.
        Assert.True(Project(backend, 6).copyAttachmentToProject(folder, "a.pdf", fileID))
        Assert.Equal({"a.pdf"}, Names(Project(backend, 6).getFolderItems("")))

        f.DeleteAttachments("tCalendar", entityKey + 50, companies(backend), 14001)
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tAttachment WHERE EntityKey = " & (entityKey + 50))))
        ' Deleting the copy's attachments removes its rows and its folder, while the original
        ' folder stays.
        Assert.DoesNotContain(copy, Names(Company(backend).getFolderItems(WebDAV.ATTACHMENT_FOLDER)))
        Assert.Contains(folder, Names(Company(backend).getFolderItems(WebDAV.ATTACHMENT_FOLDER)))
    End Sub

    <Theory, InlineData("box"), InlineData("s3"), InlineData("dropbox")>
    Public Sub ReviewFilesAreMadeForARoundAndServedAtTheirAddress(ByVal backend As String)
        Dim wd As WebDAV = Project(backend, 7)
        wd.getFolderItems("")
        Upload(backend, wd, "", "proof.pdf", "proof")
        ' The deliverable uses the project key, and the round uses that key plus 50.
        Dim deliverable As Long = Key(backend, 7), round As Long = Key(backend, 7) + 50
        Sql("INSERT INTO tReviewDeliverable (ReviewDeliverableKey, CompanyKey, ProjectKey) VALUES (" & deliverable & ", " & companies(backend) & ", " & Key(backend, 7) & ")",
            "INSERT INTO tReviewRound (ReviewRoundKey, ReviewDeliverableKey) VALUES (" & round & ", " & deliverable & ")")

        Dim made As GenerateReviewResponse = wd.generateReviewFile(deliverable, round, "proof.pdf", False, 14901, Nothing)
        Assert.Equal("", made.errorMessage)
        ' The review file's name is the given key, 14901, joined to the source name with an
        ' underscore.
        Assert.Equal("14901_proof.pdf", made.fileText)
        Dim url As String = Project(backend, 7).getReviewRoundFileURL(deliverable, round, made.fileText)
        Assert.Equal("proof", Http("GET", url))
        wd.clearReviewFolder(deliverable, round)
        ' After the review folder is cleared, the address no longer serves the file; Http then
        ' returns a status code instead.
        Assert.NotEqual("proof", Http("GET", url))
    End Sub

    <Theory, InlineData("box"), InlineData("s3")>
    Public Sub ARoundsSourceFileIsFetchedOntoOurServerAndLinkedThere(ByVal backend As String)
        Dim wd As WebDAV = Project(backend, 9)
        wd.getFolderItems("")
        Upload(backend, wd, "", "banner.pdf", "banner")
        Dim deliverable As Long = Key(backend, 9), round As Long = Key(backend, 9) + 50
        ' The deliverable's ProjectKey equals its own key, which is this test's project.
        Sql("INSERT INTO tReviewDeliverable (ReviewDeliverableKey, CompanyKey, ProjectKey) VALUES (" & deliverable & ", " & companies(backend) & ", " & deliverable & ")",
            "INSERT INTO tReviewRound (ReviewRoundKey, ReviewDeliverableKey) VALUES (" & round & ", " & deliverable & ")",
            "INSERT INTO tReviewRoundFile (ReviewRoundFileKey, ReviewRoundKey, FilePath) VALUES (" & round & ", " & round & ", 'banner.pdf')")
        Assert.Equal("", wd.generateReviewFile(deliverable, round, "banner.pdf", False, round, Nothing).errorMessage)

        ' Replaces the context with one for a page request before the download.
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("platinum/review.aspx", "", New StringWriter))
        Dim box As New BoxWebDav(14001, 14001, HttpContext.Current.Server, wd.serverOptions)
        Dim link As String = If(backend = "box", box.downloadFileToOurServer(deliverable, round, "banner.pdf", True),
            AmazonWebDAV.getAmazonWD(14001, 14002, HttpContext.Current.Server, wd.serverOptions).downloadFileToOurServer(deliverable, round, "banner.pdf", True))
        Assert.Contains("downloadDeliverableFile.aspx?", link)
        ' The text after "?" is decrypted and split on '|'; its third field is the path of the
        ' downloaded local file.
        Dim local As String = u.Decrypt(link.Substring(link.IndexOf("?") + 1), True).Split("|"c)(2)
        Assert.Equal("banner", File.ReadAllText(local))
        ' For Box, asking for the round file's URL with these flags gives the same link.
        If backend = "box" Then Assert.Equal(link, box.getReviewRoundFileURL(deliverable, round, "banner.pdf", True, True))
    End Sub

    <Fact>
    Public Sub FilesPassedWithTheirRoundFolderGetTheIDsOfTheRoundsSourceFiles()
        Dim wd As WebDAV = Project("box", 8)
        wd.getFolderItems("")
        ' Makes sure the "reviews" folder exists at the root before the review files are
        ' generated.
        Call New BoxWebDav(14001, 14001, HttpContext.Current.Server, wd.serverOptions).newFolder("", "reviews", False)
        ' Box project 8 has key 14108, so the round is 14158 and its two source files are keyed
        ' 141580 and 141581.
        Dim deliverable As Long = Key("box", 8), round As Long = Key("box", 8) + 50
        Sql("INSERT INTO tReviewDeliverable (ReviewDeliverableKey, CompanyKey, ProjectKey) VALUES (" & deliverable & ", 14001, " & deliverable & ")",
            "INSERT INTO tReviewRound (ReviewRoundKey, ReviewDeliverableKey) VALUES (" & round & ", " & deliverable & ")")
        Dim sources As String() = {"proof.pdf", "photo.jpg"}
        For i As Integer = 0 To 1
            Upload("box", wd, "", sources(i), sources(i))
            Sql("INSERT INTO tReviewRoundFile (ReviewRoundFileKey, ReviewRoundKey, FilePath) VALUES (" & (round * 10 + i) & ", " & round & ", '" & sources(i) & "')")
            Assert.Equal("", wd.generateReviewFile(deliverable, round, sources(i), False, round * 10 + i, Nothing).errorMessage)
        Next

        ' Generating the files stored the round folder's Box ID on the round.
        Dim roundFolderID As String = Scalar("SELECT FolderID FROM tReviewRound WHERE ReviewRoundKey = " & round)
        ' The third entry has no source file in the round.
        Dim files As ASObject() = sources.Concat({"none.pdf"}).Select(Function(n) New ASObject From {{"FilePath", n}, {"IsURL", 0}, {"RoundFolderID", roundFolderID}}).ToArray()
        ' The call fills each entry's ID from the FileID stored for its source file.
        wd.getReviewThumbnailIDs(deliverable, round, files, True)
        ' The file with no source file in the round gets no ID.
        Assert.Equal({Scalar("SELECT FileID FROM tReviewRoundFile WHERE ReviewRoundFileKey = " & round * 10), Scalar("SELECT FileID FROM tReviewRoundFile WHERE ReviewRoundFileKey = " & (round * 10 + 1)), Nothing},
                     files.Select(Function(f) f("ID")))
    End Sub

    <Fact>
    Public Sub AnAccountsFirstReviewKeepsBothFilesOfTheRoundInItsFolders()
        Dim options As WebDAVServerOptions = Company("box").serverOptions
        ' A root path named after this run, so this review is the account's first under that root.
        options.rootPath = "first" & run
        ' Key 5 of Box is 14105, so the round is 14155 and its review files are
        ' 141550_brochure.pdf and 141551_cover.jpg.
        Dim wd As New WebDAV(14001, 14001, HttpContext.Current.Server, response, Key("box", 5), options.optionsString)
        wd.getFolderItems("")
        Dim deliverable As Long = Key("box", 5), round As Long = Key("box", 5) + 50
        Sql("INSERT INTO tReviewDeliverable (ReviewDeliverableKey, CompanyKey, ProjectKey) VALUES (" & deliverable & ", 14001, " & deliverable & ")",
            "INSERT INTO tReviewRound (ReviewRoundKey, ReviewDeliverableKey) VALUES (" & round & ", " & deliverable & ")")
        Dim sources As String() = {"brochure.pdf", "cover.jpg"}
        For i As Integer = 0 To 1
            Upload("box", wd, "", sources(i), sources(i))
            Assert.Equal("", wd.generateReviewFile(deliverable, round, sources(i), False, round * 10 + i, Nothing).errorMessage)
        Next

        Dim box As New BoxWebDav(14001, 14001, HttpContext.Current.Server, options)
        Dim roundFolder As WebDAVListItem = box.getFolderByPath(options.rootPath & "/reviews/" & deliverable & "/" & round, False)
        Assert.Equal(roundFolder.id, Scalar("SELECT FolderID FROM tReviewRound WHERE ReviewRoundKey = " & round))
        ' The round folder holds both review files and a "source" folder.
        Assert.Equal({round * 10 & "_brochure.pdf", (round * 10 + 1) & "_cover.jpg", "source"}, roundFolder.children.Cast(Of WebDAVListItem).Select(Function(f) f.name).OrderBy(Function(n) n))
        Assert.Equal(sources, box.getFolderByPath(options.rootPath & "/reviews/" & deliverable & "/" & round & "/source", False).children.Cast(Of WebDAVListItem).Select(Function(f) f.name).OrderBy(Function(n) n))
        ' The project's own listing still shows both source files after the review.
        Assert.Equal(sources, Names(New WebDAV(14001, 14001, HttpContext.Current.Server, response, Key("box", 5), options.optionsString).getFolderItems("")))
    End Sub

    <Theory, InlineData("box"), InlineData("dropbox")>
    Public Sub SearchFindsFilesAcrossProjectsWithTheirProjectNumber(ByVal backend As String)
        ' User 14002 is not an administrator. The project's client is 14011, so the folder sits
        ' under ACME plus the run.
        Dim wd As WebDAV = Project(backend, 8, 14002)
        wd.getFolderItems("")
        Upload(backend, wd, "", "plan-" & run & ".pdf", "p")

        Dim hits As ASObject() = wd.search("plan-" & run, True).Cast(Of ASObject).ToArray()
        ' Each hit's path is the client's CustomerID and the project number, compared without
        ' regard to case.
        Assert.Equal(("ACME" & run & "/" & Key(backend, 8)).ToLower, CStr(hits.Single()("Path")).ToLower)
        Assert.Equal(Key(backend, 8).ToString, hits.Single()("ProjectNumber"))
        ' S3 has no search here, and the call returns Nothing.
        Assert.Null(Project("s3", 8).search("plan-" & run, True))
    End Sub

    <Fact>
    Public Sub DropboxGivesAnImagesThumbnail()
        Dim wd As WebDAV = Project("dropbox", 9)
        wd.getFolderItems("")
        Using wc As New WebClient
            ' Uploads a small PNG at the upload address for the root.
            wc.UploadData(wd.getDropboxUploadURL("dot.png", "dot.png"), Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAIAAAACCAIAAAD91JpzAAAAEElEQVR4nGP4z8AARAwQCgAf7gP9i18U1AAAAABJRU5ErkJggg=="))
        End Using
        ' A "w32h32" thumbnail is returned as a JPEG data URI.
        Assert.StartsWith("data:image/jpeg;base64,/9j/", wd.getDropboxThumbnail("", Item(wd, "", "dot.png"), "w32h32"))
    End Sub

    <Fact>
    Public Sub BoxSignsInWithItsCodeAndAnExpiredTokenIsRefreshedAndTheCallRepeated()
        ' An unknown code is refused.
        Assert.False(BoxWebDav.validateAuthCode(14001, "not-a-code"))
        Assert.True(BoxWebDav.validateAuthCode(14001, BoxCode()))
        Dim refresh As String = Scalar("SELECT RefreshToken FROM tBoxToken WHERE WebDavServerKey = 14001")
        Company("box").newFolder("", "signin-" & run)

        ' Overwrites the stored access token so that the next call fails with it.
        Sql("UPDATE tBoxToken SET AccessToken = 'expired' WHERE WebDavServerKey = 14001")
        ' The listing still succeeds, so the failed call was repeated after a refresh.
        Assert.Contains("signin-" & run, Names(Company("box").getFolderItems("")))
        Assert.NotEqual("expired", Scalar("SELECT AccessToken FROM tBoxToken WHERE WebDavServerKey = 14001"))
        ' The refresh also replaced the refresh token.
        Assert.NotEqual(refresh, Scalar("SELECT RefreshToken FROM tBoxToken WHERE WebDavServerKey = 14001"))
    End Sub

    <Fact>
    Public Sub TheCompanysOwnS3StorageKeepsItsFilesInTheCompanysFolderOfTheSharedBucket()
        Context()
        ' Company 14004's storage type (100) maps it to the shared bucket instead of a server of
        ' its own.
        Dim options As WebDAVServerOptions = New Functions().GetWebDAVServerOptions(14004, 0)
        Assert.True(WebDAV.usingDORLEMEXAmazon(options))
        Assert.Equal("galtevio-dorlemex", options.rootPath)
        ' The company's files live under its key inside the shared bucket.
        Assert.Equal(s3 & "/14004/", options.serverURL)

        ' Own-storage project 1 has key 14000 + 4 * 100 + 1 = 14401, the folder checked in the
        ' link below.
        Dim wd As WebDAV = Project("own", 1)
        wd.getFolderItems("")
        Upload("own", wd, "", "brief.pdf", "own")
        Assert.Equal({"brief.pdf"}, Names(wd.getFolderItems("")))
        Dim link As String = wd.getDownloadLink(wd.getFullPath("brief.pdf"))
        ' The link points at the shared bucket, then the company key, active, the client's
        ' CustomerID and the project folder.
        Assert.StartsWith(s3 & "/galtevio-dorlemex/14004/active/ACME" & run & "/14401/brief.pdf?", link)
        Assert.Equal("own", Http("GET", link))
    End Sub

End Class
