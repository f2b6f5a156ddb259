Imports System.Configuration
Imports System.IO
Imports System.Net
Imports GALTEVIO.Framework

''' <summary>
''' File storage against the servers that stubs/start-webdav.sh starts: the DORLEMEX
''' server's stand-in (company 13001's server) and apache2 (its Mac server, named by office 13001).
''' </summary>
Public Class WebDAVTests
    ''' <summary>
    ''' Both settings have folder names appended straight after them (active/, copy13/ and so on),
    ''' so each URL must end with a slash for the paths to form.
    ''' </summary>
    Private Shared ReadOnly dorlemexURL, macURL As String
    ''' <summary>
    ''' Shared so the static Http helper and the seed can both encrypt: the tokens, the stored
    ''' password of user 13002, and the decrypted download-link key.
    ''' </summary>
    Private Shared ReadOnly u As New Utilities
    ''' <summary>
    ''' xUnit builds a new class instance per test, so this envelope is per test; every WebDAV a
    ''' test makes writes its errors into it, and AMoveOntoAnExistingName reads them back.
    ''' </summary>
    Private response As New ASObject

    ''' <summary>
    ''' Runs once, before the first test touches the class: it seeds the companies, users, servers,
    ''' offices and projects, then empties both servers.
    ''' </summary>
    Shared Sub New()
        WebContext(registered:=False)
        dorlemexURL = ConfigurationManager.AppSettings("WebDAVServerURL")
        macURL = ConfigurationManager.AppSettings("MacWebDAVServerURL")
        ' Builds rows for projects 13101 to 13113 under client 13011; only 13107 gets office 13001
        ' and only 13113 is archived. For example, k = 13107 gives (13107, 13001, '13107',
        ' 'Project 13107', 13011, 13001, 0).
        Dim projects As String = String.Join(", ", Enumerable.Range(13101, 13).Select(Function(k) String.Format("({0}, 13001, '{0}', 'Project {0}', 13011, {1}, {2})", k, If(k = 13107, "13001", "NULL"), If(k = 13113, 1, 0))))
        ' Server 13001 is the company default via tPreference; office 13001 names the Mac server
        ' 13002 and office 13002 names 13003, the copy13/ folder on the DORLEMEX server. User
        ' 13002's encrypted password is what the digest test signs with.
        Sql("INSERT INTO tCompany (CompanyKey, CompanyName, CustomerID) VALUES (13001, 'Storage Co', 'STO'), (13011, 'Acme Inc', 'ACME'), (13012, 'Bolt Ltd', 'BOLT')",
            "INSERT INTO tUser (UserKey, CompanyKey, UserID, Password, FirstName, LastName, Administrator) VALUES (13001, 13001, 'dav13admin', NULL, 'Ada', 'Root', 1), " &
                "(13002, 13001, 'dav13', '" & u.Encrypt("Secret13!", True) & "', 'Dana', 'Vale', 0)",
            "INSERT INTO tWebDavServer (WebDavServerKey, CompanyKey, URL, ClientFolder, ProjectFolder, Type) VALUES (13001, 13001, '" & dorlemexURL & "', '1', '1', 0), " &
                "(13002, 13001, '" & macURL & "', '1', '1', 3), (13003, 13001, '" & dorlemexURL & "copy13/', '1', '1', 0)",
            "INSERT INTO tPreference (CompanyKey, WebDavServerKey) VALUES (13001, 13001)",
            "INSERT INTO tOffice (OfficeKey, CompanyKey, WebDavServerKey) VALUES (13001, 13001, 13002), (13002, 13001, 13003)",
            "INSERT INTO tProject (ProjectKey, CompanyKey, ProjectNumber, ProjectName, ClientKey, OfficeKey, FilesArchived) VALUES " & projects)
        ' Http turns a failed request into its status text instead of throwing, so deleting a
        ' folder that does not exist yet leaves the loop running.
        For Each folder As String In {"active/", "archive/", "attachments/", "reviews/", "copy13/"}
            Http("DELETE", dorlemexURL & folder)
            Http("DELETE", macURL & folder)
        Next
        ' Server 13003's root is this folder and was just deleted with the others, so it is made
        ' again for the cross-server copy test.
        Http("MKCOL", dorlemexURL & "copy13/")
    End Sub

    ''' <summary>
    ''' A request as the Flash client sends it: to the DORLEMEX server with the user's ?a= token
    ''' (unless the address holds one), to apache as the address's user. The answer's text, or its
    ''' status code when it failed.
    ''' </summary>
    Private Shared Function Http(ByVal method As String, ByVal url As String, Optional ByVal body As String = Nothing) As String
        Dim address As New Uri(url)
        ' The token is added only when the address carries neither user info (apache, which gets
        ' credentials instead) nor a query string. Addresses that already hold one, such as launch
        ' or review links, are sent unchanged.
        Dim req As HttpWebRequest = WebRequest.Create(If(address.UserInfo.Length > 0 OrElse url.Contains("?"), url, url & "?a=" & u.Encrypt("13002|13001", True)))
        req.Method = method
        ' The user name is the part before the first colon of the user info and the password the
        ' part after it.
        If address.UserInfo.Length > 0 Then req.Credentials = New NetworkCredential(address.UserInfo.Split(":"c)(0), address.UserInfo.Split(":"c)(1))
        ' Only PUT passes a body here; GET, DELETE and MKCOL send none.
        If body IsNot Nothing Then
            Using w As New StreamWriter(req.GetRequestStream())
                w.Write(body)
            End Using
        End If
        Try
            ' The answer is read whole as text; the file tests compare it with what they PUT.
            Using resp As WebResponse = req.GetResponse(), reader As New StreamReader(resp.GetResponseStream())
                Return reader.ReadToEnd()
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Return CInt(CType(ex.Response, HttpWebResponse).StatusCode).ToString()
        End Try
    End Function

    ''' <summary>
    ''' Each call makes a fresh HttpContext for the new WebDAV's Server, but all share the one
    ''' response field. Passing a project key puts the object in project mode.
    ''' </summary>
    Private Function Project(ByVal projectKey As Long, Optional ByVal userKey As Long = 13002) As WebDAV
        WebContext(registered:=False)
        Return New WebDAV(userKey, 13001, HttpContext.Current.Server, response, projectKey)
    End Function

    ''' <summary>
    ''' The options-string constructor gives normal (company) mode. Passing a server's options
    ''' string points it at that server instead of the default.
    ''' </summary>
    Private Function Company(Optional ByVal options As String = "") As WebDAV
        WebContext(registered:=False)
        Return New WebDAV(13002, 13001, HttpContext.Current.Server, response, options)
    End Function

    ''' <summary>
    ''' Ordinal order keeps the assertions independent of the server's listing order. Uppercase
    ''' sorts before lowercase ("Drawings" before "brief.pdf"), and a space before a dot ("a
    ''' (1).pdf" before "a.pdf").
    ''' </summary>
    Private Shared Function Names(ByVal items As Array) As String()
        Return items.Cast(Of ASObject).Select(Function(i) CStr(i("Name"))).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray()
    End Function

    <Fact>
    Public Sub ConnectsToTheProjectFolderOnTheServerThatItsCompanyOrOfficeNames()
        Dim wd As WebDAV = Project(13101)
        Assert.Equal(WebDAV.MODE_PROJECT, wd.mode)
        Assert.Equal("ACME", wd.clientID)
        Assert.Equal(dorlemexURL & "active/ACME/13101/a.pdf", wd.getFullPath("a.pdf"))
        Assert.Equal(dorlemexURL & "archive/ACME/13113/a.pdf", Project(13113).getFullPath("a.pdf"))
        Assert.Equal(macURL & "active/ACME/13107/", Project(13107).getFullPath(""))
        Assert.Equal(WebDAV.MODE_NORMAL, Company().mode)
    End Sub

    <Fact>
    Public Sub BrowsingMakesTheProjectFolderAndHidesFoldersTheUserMayNotSee()
        ' Hidden is denied to everyone by the row with no user but allowed for 13001. User 13002
        ' therefore never sees it, while the listing at the end, made as 13001, does.
        Sql("INSERT INTO tWebDavSecurity (CompanyKey, ProjectKey, Path, UserKey, ViewFolder) VALUES (13001, 13102, 'Hidden', NULL, 0), (13001, 13102, 'Hidden', 13001, 1)")
        Dim wd As WebDAV = Project(13102)
        ' The first listing of a new project returns nothing. The later raw PUTs go straight to
        ' the server, so the tests always list first to have the project folder in place.
        Assert.Empty(wd.getFolderItems(""))
        wd.newFolder("", "Drawings")
        wd.newFolder("", "Hidden")
        wd.newFolder("Drawings", "CAD")
        Http("PUT", wd.getFullPath("brief.pdf"), "12345")

        Dim items As Array = wd.getFolderItems("")
        Assert.Equal({"Drawings", "brief.pdf"}, Names(items))
        Dim brief As ASObject = items.Cast(Of ASObject).Single(Function(i) i("Name") = "brief.pdf")
        Assert.Equal(WebDAV.ITEM_TYPE_RESOURCE, brief("Type"))
        ' The size is the byte count of the body PUT above, "12345".
        Assert.Equal(5L, brief("Size"))
        ' The folder list names the root "[Root]" and gives nested folders by their path; Hidden
        ' is left out for 13002.
        Assert.Equal({"[Root]", "Drawings", "Drawings/CAD"}, wd.getFolderList("", False, True).Cast(Of ASObject).Select(Function(i) CStr(i("Path"))).ToArray())
        Assert.Equal({"Drawings", "Hidden", "brief.pdf"}, Names(Project(13102, 13001).getFolderItems("")))
    End Sub

    <Fact>
    Public Sub DownloadLinkIsAShortLinkThatOpensTheFile()
        ' Uses a context built on a worker request rather than Support's WebContext; the link that
        ' results must start with the address asserted below.
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("", "", New StringWriter))
        Dim wd As New WebDAV(13002, 13001, HttpContext.Current.Server, response, 13103)
        wd.getFolderItems("")
        Http("PUT", wd.getFullPath("brief.pdf"), "brief")
        Dim link As String = wd.getDownloadLink("active/ACME/13103/brief.pdf", True)
        Assert.StartsWith("http://127.0.0.1:8080/platinum/launch.aspx?link=", link)
        ' The text after the first '=' of the link is the encrypted tUrl key; the row's
        ' destination is then fetched to prove it serves the file.
        Dim destination As String = Scalar("SELECT DestinationUrl FROM tUrl WHERE UrlKey = " & u.Decrypt(link.Substring(link.IndexOf("=") + 1), True))
        Assert.Equal("brief", Http("GET", destination))
    End Sub

    <Fact>
    Public Sub FilesAndFoldersAreMadeCopiedRenamedMovedAndDeleted()
        Dim wd As WebDAV = Project(13104)
        wd.getFolderItems("")
        wd.newFolder("", "In")
        wd.newFolder("", "Out")
        Http("PUT", wd.getFullPath("In/a.pdf"), "a")
        ' The second copy with KEEP_BOTH keeps the first and writes "a (1).pdf". After the rename,
        ' the move and the folder rename, Done holds a (1).pdf, a.pdf and b.pdf.
        Assert.True(wd.copyFile("In", "", "a.pdf", "Out", ""))
        Assert.True(wd.copyFile("In", "", "a.pdf", "Out", "", WebDAV.OverwriteOption.KEEP_BOTH))
        Assert.True(wd.renameFile("In/a.pdf", "", "b.pdf"))
        Assert.True(wd.moveFile("In", "", "b.pdf", "Out", ""))
        Assert.True(wd.renameFolder("Out", "", "Done"))
        Assert.Equal({"a (1).pdf", "a.pdf", "b.pdf"}, Names(wd.getFolderItems("Done")))
        ' Done is copied deep into In as In/Done, one file is deleted from the original, and
        ' moving In/Done back with REPLACE restores all three names.
        Assert.True(wd.copyFolder("Done", "", "Done", "In", "", deep:=True))
        Assert.True(wd.deleteFile("Done/a (1).pdf", ""))
        Assert.True(wd.moveFolder("In/Done", "", "Done", "", "", WebDAV.OverwriteOption.REPLACE))
        Assert.True(wd.deleteFolder("In", ""))
        Assert.Equal({"Done"}, Names(wd.getFolderItems("")))
        Assert.Equal({"a (1).pdf", "a.pdf", "b.pdf"}, Names(wd.getFolderItems("Done")))
    End Sub

    <Fact>
    Public Sub AMoveOntoAnExistingNameIsRefusedAndTheRootsStay()
        Dim wd As WebDAV = Project(13105)
        wd.getFolderItems("")
        wd.newFolder("", "Sub")
        Http("PUT", wd.getFullPath("a.pdf"), "new")
        Http("PUT", wd.getFullPath("Sub/a.pdf"), "old")
        ' Without an overwrite option, a move onto an existing name throws ITEM_EXISTS_EXCEPTION,
        ' and the next line shows the target still holds "old".
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() wd.moveFile("", "", "a.pdf", "Sub", ""))
        Assert.Equal(WebDAV.ITEM_EXISTS_EXCEPTION, ex.Message)
        Assert.Equal("old", Http("GET", wd.getFullPath("Sub/a.pdf")))

        ' In company mode the active folder is refused: the call returns False and puts the
        ' message into the shared response.
        Assert.False(Company().deleteFolder("active", ""))
        Assert.Equal("Unable to delete active or archive folder", CType(response("errors"), ArrayList)(0)("message"))
        Assert.Equal({"Sub", "a.pdf"}, Names(wd.getFolderItems("")))
    End Sub

    <Fact>
    Public Sub RenamesMovesAndDeletesShowInTheFileHistory()
        Dim wd As WebDAV = Project(13106)
        wd.getFolderItems("")
        wd.newFolder("", "Final")
        Http("PUT", wd.getFullPath("a.pdf"), "a")
        ' A file record made by user 13001 (Ada Root). The rename, move and folder rename must
        ' each carry the description along, while LastModifiedName reflects the acting user 13002.
        Sql("INSERT INTO tWebDavFile (CompanyKey, ProjectKey, Path, FileName, Description, UploadDate, UploadedByKey) VALUES (13001, 13106, '', 'a.pdf', 'First draft', UTC_TIMESTAMP(), 13001)")

        wd.renameFile("a.pdf", "", "b.pdf")
        Dim b As ASObject = wd.getFolderItems("").Cast(Of ASObject).Single(Function(i) i("Name") = "b.pdf")
        Assert.Equal("First draft", b("Description"))
        Assert.Equal("Ada Root", b("UploadedBy"))
        Assert.Equal("Dana Vale", b("LastModifiedName"))
        Assert.True(b("IsUTC"))

        wd.moveFile("", "", "b.pdf", "Final", "")
        Assert.Equal("First draft", wd.getFolderItems("Final").Cast(Of ASObject).Single()("Description"))
        ' After the move, the history list for the root path is empty.
        Assert.Empty(New FileHistory With {.projectKey = 13106}.getList(""))
        wd.renameFolder("Final", "", "Done")
        Assert.Equal("First draft", wd.getFolderItems("Done").Cast(Of ASObject).Single()("Description"))
        wd.deleteFolder("Done", "")
        ' Deleting the folder also removes the file's record.
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tWebDavFile WHERE ProjectKey = 13106")))
    End Sub

    <Fact>
    Public Sub ProjectFolderFollowsItsProjectAndClientAndIsArchived()
        Dim wd As WebDAV = Project(13108)
        wd.getFolderItems("")
        Http("PUT", wd.getFullPath("a.pdf"), "a")
        ' Renumbering the project and switching it to client 13012 moves its folder to
        ' active/BOLT/13108-B.
        Assert.True(wd.projectChanged("13108-B", "Renamed", 13012))
        Assert.Equal({"a.pdf"}, Names(Company().getFolderItems("active/BOLT/13108-B")))

        ' The database is updated to match, so a new WebDAV for 13108 resolves the renamed folder
        ' before archiveToggle moves it under archive/.
        Sql("UPDATE tProject SET ProjectNumber = '13108-B', ClientKey = 13012 WHERE ProjectKey = 13108")
        Assert.True(Project(13108).archiveToggle())
        Assert.Equal({"a.pdf"}, Names(Company().getFolderItems("archive/BOLT/13108-B")))

        ' Renaming the client's ID moves the client folder, here inside archive/, from BOLT to
        ' BOLT2.
        Company().clientChanged("BOLT", "BOLT2", "Bolt Ltd", "Bolt Ltd")
        Assert.Equal({"a.pdf"}, Names(Company().getFolderItems("archive/BOLT2/13108-B")))
    End Sub

    <Fact>
    Public Sub AProjectFolderIsCopiedToAnotherServerItemByItem()
        Dim wd As WebDAV = Project(13109)
        wd.getFolderItems("")
        wd.newFolder("", "Drawings")
        Http("PUT", wd.getFullPath("Drawings/plan.pdf"), "plan")
        Http("PUT", wd.getFullPath("brief.pdf"), "brief")
        ' These options lead to server 13003, the copy13/ folder that office 13002 names, as the
        ' next line asserts.
        Dim dest As New WebDAV(13002, 13001, HttpContext.Current.Server, response, 13109, New Functions().GetWebDAVServerOptions(13001, 13002).optionsString)
        Assert.Equal(dorlemexURL & "copy13/", dest.webDAVServerURL)

        ' Init returns the items to copy, and each one is copied on its own by NextItem, folders
        ' and files alike.
        For Each item As ASObject In wd.copyProjectFolderDialogInit(dest)
            Assert.True(wd.copyProjectFolderDialogNextItem(dest, item))
        Next
        Assert.Equal({"Drawings", "brief.pdf"}, Names(dest.getFolderItems("")))
        Assert.Equal("plan", Http("GET", dest.getFullPath("Drawings/plan.pdf")))
    End Sub

    <Fact>
    Public Sub AttachmentFoldersAreListedSizedSyncedAndCopiedIntoAProject()
        Dim storage As WebDAV = Company()
        storage.newFolder("", WebDAV.ATTACHMENT_FOLDER, ignoreError:=True)
        ' Only the entity, key and year prefix is asserted; the rest of the name varies from call
        ' to call.
        Dim folder As String = WebDAV.getAttachmentFolder("tTask", "13301")
        Assert.StartsWith("tTask_13301_" & Now.Year & "_", folder)
        storage.newFolder(WebDAV.ATTACHMENT_FOLDER, folder)
        Http("PUT", storage.getFullPath("attachments/" & folder & "/spec.pdf"), "spec")

        Assert.Equal({folder & "|spec.pdf"}, storage.getAttachmentList("tTask", "13301").Cast(Of ASObject).Select(Function(a) a("Path") & "|" & a("FileName")).ToArray())
        Assert.Equal(4L, storage.getAttachmentFolderSize(folder))
        Assert.Contains(folder, Names(storage.getAttachmentFolders(New Hashtable From {{"ttask", 1}}, Now.AddDays(1), False)))
        ' The sync records the file found on the server as a tAttachment row for task 13301 in
        ' that folder.
        Assert.True(storage.syncAttachments())
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM tAttachment WHERE AssociatedEntity = 'tTask' AND EntityKey = 13301 AND FileName = 'spec.pdf' AND Path = '" & folder & "'")))

        Dim wd As WebDAV = Project(13110)
        Assert.True(wd.copyAttachmentToProject(folder, "spec.pdf"))
        Assert.Equal({"spec.pdf"}, Names(wd.getFolderItems("")))
    End Sub

    <Fact>
    Public Sub ARecordsAttachmentsAreCopiedToAnotherRecordAndDeletedWithIt()
        Dim storage As WebDAV = Company()
        storage.newFolder("", WebDAV.ATTACHMENT_FOLDER, ignoreError:=True)
        Dim folder As String = "tCalendar_13201_2024_3_5_9_7_3_45"
        storage.newFolder(WebDAV.ATTACHMENT_FOLDER, folder)
        Http("PUT", storage.getFullPath("attachments/" & folder & "/a.pdf"), "abc")
        Sql("INSERT INTO tAttachment (AttachmentKey, CompanyKey, AssociatedEntity, EntityKey, AddedBy, FileName, Path, Size) VALUES (13201, 13001, 'tCalendar', 13201, 13002, 'a.pdf', '" & folder & "', 3)")

        Dim f As New Functions
        ' The copy gets its own folder named for record 13202, while record 13201's row and file
        ' are left as they were.
        f.CopyAttachments("tCalendar", 13201, "tCalendar", 13202, 13001, 13002)
        Dim copy As String = Scalar("SELECT Path FROM tAttachment WHERE AssociatedEntity = 'tCalendar' AND EntityKey = 13202")
        Assert.StartsWith("tCalendar_13202_", copy)
        Assert.Equal({copy & "|a.pdf"}, storage.getAttachmentList("tCalendar", "13202").Cast(Of ASObject).Select(Function(a) a("Path") & "|" & a("FileName")).ToArray())

        f.DeleteAttachments("tCalendar", 13202, 13001, 13002)
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tAttachment WHERE EntityKey = 13202")))
        Assert.Empty(storage.getAttachmentList("tCalendar", "13202"))
        Assert.Single(storage.getAttachmentList("tCalendar", "13201"))
    End Sub

    <Fact>
    Public Sub ReviewFilesAreMadeForARoundAndServedAtTheirAddress()
        Dim wd As WebDAV = Project(13111)
        wd.getFolderItems("")
        Http("PUT", wd.getFullPath("proof.pdf"), "proof")
        ' On the DORLEMEX server the review file keeps the name proof.pdf. On the Mac server
        ' (project 13107) it is prefixed with the number passed, 13502 giving "13502_proof.pdf".
        Dim made As GenerateReviewResponse = wd.generateReviewFile(13031, 2, "proof.pdf", False, 13501, Nothing)
        Assert.Equal("", made.errorMessage)
        Assert.Equal("proof.pdf", made.fileText)
        Dim url As String = wd.getReviewRoundFileURL(13031, 2, made.fileText)
        Assert.Equal("proof", Http("GET", url))
        wd.clearReviewFolder(13031, 2)
        Assert.Equal("404", Http("GET", url))

        Dim mac As WebDAV = Project(13107)
        mac.getFolderItems("")
        Http("PUT", mac.getFullPath("proof.pdf"), "mac proof")
        made = Project(13107).generateReviewFile(13031, 3, "proof.pdf", False, 13502, Nothing)
        Assert.Equal("13502_proof.pdf", made.fileText)
        Assert.Equal("mac proof", Http("GET", mac.getReviewRoundFileURL(13031, 3, made.fileText)))
    End Sub

    <Fact>
    Public Sub SearchFindsFilesAcrossProjectsButNotInFoldersTheUserMayNotSee()
        ' A row with no user hides Private from everyone except, as the last line shows, user
        ' 13001.
        Sql("INSERT INTO tWebDavSecurity (CompanyKey, ProjectKey, Path, ViewFolder) VALUES (13001, 13112, 'Private', 0)")
        Dim wd As WebDAV = Project(13112)
        wd.getFolderItems("")
        wd.newFolder("", "Private")
        Http("PUT", wd.getFullPath("plan-13112.pdf"), "p")
        Http("PUT", wd.getFullPath("Private/plan-13112.pdf"), "p")

        ' The upper-case query still finds plan-13112.pdf, but only at the project root, reported
        ' as ACME/13112.
        Dim hits As ASObject() = wd.search("PLAN-13112", True).Cast(Of ASObject).ToArray()
        Assert.Equal({"ACME/13112"}, hits.Select(Function(h) CStr(h("Path"))).ToArray())
        Assert.Equal("13112", hits(0)("ProjectNumber"))
        Assert.Equal(2, Project(13112, 13001).search("plan-13112", True).Length)
    End Sub

    <Fact>
    Public Sub ServersReportUsageVersionAndOptionsAndAnswerTheirTest()
        Dim storage As WebDAV = Company()
        storage.newFolder("", WebDAV.ATTACHMENT_FOLDER, ignoreError:=True)
        Http("PUT", storage.getFullPath("attachments/usage.txt"), "12345")
        Dim usage As ASObject = storage.getTotalSize()
        ' usage.txt alone adds 5 bytes, and other tests may have left attachments, so only lower
        ' bounds are checked.
        Assert.True(usage(WebDAV.ATTACHMENT_SIZE_FIELD) >= 5 AndAlso usage(WebDAV.TOTAL_SIZE_FIELD) >= usage(WebDAV.ATTACHMENT_SIZE_FIELD))
        Assert.Equal(WebDAV.REQUIRED_SERVER_VERSION, storage.getServerVersion())
        Assert.Equal(WebDAVServerOptions.ClientOption.ID, storage.getServerFolderOptions().clientFolder)

        ' The default server fails the Mac test; with the options of office 13001's server, the
        ' Mac one, it answers with an empty string.
        Assert.Equal("error", storage.testMac())
        Assert.True(Company(New Functions().GetWebDAVServerOptions(13001, 13001).optionsString).testMac() = "")
    End Sub

    <Fact>
    Public Sub DigestSignInHoldsWhenTheResponseMatchesTheUsersPassword()
        Dim md5 As New Encryptor
        ' The nonce comes from the class itself for the same client address and method, so the
        ' header below can match it.
        Dim nonce As String = New MacWebDAVDigestAuthentication("", "10.0.0.5", "PROPFIND").nonceValue()
        ' The digest is computed by hand: HA1 hashes user:realm:password, HA2 hashes method:uri,
        ' and the response hashes HA1:nonce:nc:cnonce:qop:HA2.
        Dim ha1 As String = md5.MD5Hash("dav13:WebDAV:Secret13!", "", True), ha2 As String = md5.MD5Hash("PROPFIND:/dav/", "", True)
        Dim answer As String = md5.MD5Hash(ha1 & ":" & nonce & ":00000001:c0ffee:auth:" & ha2, "", True)
        Dim header As String = "Digest username=""dav13"", realm=""WebDAV"", nonce=""" & nonce & """, uri=""/dav/"", qop=auth, nc=00000001, cnonce=""c0ffee"", response=""" & answer & """"

        Dim auth As New MacWebDAVDigestAuthentication(header, "10.0.0.5", "PROPFIND")
        Assert.True(auth.authenticated())
        ' The user name dav13 resolves to user 13002 of company 13001, whose stored password
        ' matches Secret13!.
        Assert.Equal(13002L, auth.userKey)
        Assert.Equal(13001L, auth.companyKey)
        ' Checking the identical header a second time fails, as do the same header from another
        ' client address and the same header with another method.
        Assert.False(New MacWebDAVDigestAuthentication(header, "10.0.0.5", "PROPFIND").authenticated())
        Assert.False(New MacWebDAVDigestAuthentication(header, "10.0.0.6", "PROPFIND").authenticated())
        Assert.False(New MacWebDAVDigestAuthentication(header, "10.0.0.5", "DELETE").authenticated())
    End Sub

End Class
