' Stores and reads project files, attachments and review files in a Dropbox account. The
' constructors hand everything to ThirdPartyWebDAV, whose construction runs authenticate to
' decrypt the account token. Each operation turns a storage path into a Dropbox path with dbxPath,
' posts JSON arguments through callAPI, and treats a Nothing answer as a refusal. Successful
' moves, copies, deletes and renames raise the base's completion events. Review rounds are
' delegated to WebDAVReview, which calls back into the round-folder, source-file and upload
' members below, all addressed from the server root rather than the project folder.
Imports com.TheSilentGroup.Fluorine

''' <summary>
''' The Dropbox backend (server type DROPBOX), over Dropbox's HTTP API (v2) with the account's OAuth
''' token (the server row's AuthToken, encrypted as AmazonWebDAV keeps its keys). Paths are Dropbox
''' paths under the server's root folder (rootPath); an item's ID is its path there.
''' </summary>
Public Class DropBoxWebDAV
    Inherits ThirdPartyWebDAV

    ''' <summary>
    ''' JSON endpoints; in this class CONTENT_URL serves only getThumbnailURLs, whose arguments
    ''' travel in a header instead of the body.
    ''' </summary>
    Public Shared ReadOnly API_URL As String = setting("DropboxAPIURL", "https://api.dropboxapi.com/2/")
    Public Shared ReadOnly CONTENT_URL As String = setting("DropboxContentURL", "https://content.dropboxapi.com/2/")

    ' Set by authenticate, which runs in the base constructor before this class's field initializers.
    Private accessToken As String

    ''' <summary>
    ''' Account-level instance: no project, so relative paths resolve as the base's getFullPath
    ''' decides without a project folder.
    ''' </summary>
    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByVal serverOptions As WebDAVServerOptions, Optional ByRef response As ASObject = Nothing)
        MyBase.New(userKey, companyKey, server, serverOptions, response)
    End Sub

    ''' <summary>
    ''' Project-scoped instance; the project values go to the base, which builds the project folder
    ''' that relative paths land in.
    ''' </summary>
    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByRef response As ASObject, ByVal projectKey As Long, ByVal serverOptions As WebDAVServerOptions, Optional ByVal projectNumber As String = "", Optional ByVal projectName As String = "", Optional ByVal clientID As String = "", Optional ByVal clientName As String = "", Optional ByVal projectFilesArchived As Short = -1)
        MyBase.New(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
    End Sub

    ''' <summary>
    ''' False when the server row has no token or it decrypts to an empty string, which the base
    ''' takes as a failed login.
    ''' </summary>
    Protected Overrides Function authenticate() As Boolean
        accessToken = u.Decrypt(serverOptions.authToken, True, False)
        Return accessToken.Length > 0
    End Function

#Region "Dropbox API"
    ''' <summary>
    ''' The answer of an API call; Nothing when Dropbox refused it (a path not found or taken), which
    ''' goes into the errors unless quiet.
    ''' </summary>
    Private Function callAPI(ByVal endpoint As String, ByVal args As ASObject, Optional ByVal quiet As Boolean = False) As ASObject
        ' Dates in the arguments are written as UTC ISO strings; no call here passes one, but the
        ' format is fixed for every endpoint.
        Dim j As New Converters.WJsonSerializer
        Try
            ' Every endpoint is a POST with a JSON body and a bearer header; the reply text is
            ' deserialized into an ASObject.
            Return j.DeserializeObject(CStr(HTTPService.Send(API_URL & endpoint, j.SerializeASObject(args, "yyyy'-'MM'-'dd'T'HH':'mm':'ss'Z'"), HTTPService.HTTPMethod.HTTP_POST, "application/json", "Authorization: Bearer " & accessToken, False, "", "", True)))
        Catch ex As Exception
            ' Any failure, whether transport or a Dropbox error status surfacing as an exception,
            ' is logged with the endpoint before deciding whether to report it.
            writeToLog("Dropbox " & endpoint & ": " & ex.Message)
            ' The message names args("path") or, for moves and copies, args("to_path"); calls
            ' without either (a list cursor) report a blank path.
            If Not quiet Then appendError("Dropbox refused " & endpoint & " for " & u.OverrideBlank(If(args("path"), args("to_path"))), "", 0, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds an argument object from alternating key and value pairs, e.g. obj("path", "/a",
    ''' "recursive", False) gives {path: "/a", recursive: False}; nesting obj calls builds inner
    ''' objects.
    ''' </summary>
    Private Function obj(ByVal ParamArray pairs() As Object) As ASObject
        Dim o As New ASObject
        For i As Integer = 0 To pairs.Length - 1 Step 2
            o(pairs(i)) = pairs(i + 1)
        Next
        Return o
    End Function

    ''' <summary>
    ''' The Dropbox path of a storage path ("" for the root): relative paths are under the project's
    ''' folder, and all under the server's root folder.
    ''' </summary>
    Private Function dbxPath(ByVal path As String, ByVal relativePath As Boolean) As String
        ' Slashes are trimmed from the root, from the full path and from the joined result, so an
        ' empty root with an empty path yields "" (Dropbox's own name for the account root) and
        ' anything else gets exactly one leading slash and no trailing one.
        Dim p As String = (pathEndsWith(serverOptions.rootPath.Trim("/"c), False) & getFullPath(path, relativePath).Trim("/"c)).Trim("/"c)
        Return If(p.Length = 0, "", "/" & p)
    End Function

    Private Function parentOf(ByVal path As String) As String
        ' A trailing slash is dropped first, so "/a/b/c/" gives "/a/b"; "/a" and a bare "name"
        ' both give "", because LastIndexOf returns 0 or -1 and Math.Max clamps it.
        Dim p As String = path.TrimEnd("/"c)
        Return p.Substring(0, Math.Max(0, p.LastIndexOf("/"c)))
    End Function

    ''' <summary>
    ''' The entries of a folder, Nothing when it is missing.
    ''' </summary>
    Private Function listFolder(ByVal path As String, ByVal recursive As Boolean) As ArrayList
        ' Quiet, so a missing folder is simply Nothing for getFolderItems to handle rather than a
        ' reported error.
        Dim r As ASObject = callAPI("files/list_folder", obj("path", path, "recursive", recursive), True)
        If r Is Nothing Then Return Nothing
        Dim entries As New ArrayList(CType(r("entries"), Array))
        ' Dropbox pages long listings; each continue call uses the previous cursor, and a failed
        ' page ends the loop with the entries gathered so far.
        Do While r IsNot Nothing AndAlso u.OverrideBlank(r("has_more"), False)
            r = callAPI("files/list_folder/continue", obj("cursor", r("cursor")))
            If r IsNot Nothing Then entries.AddRange(CType(r("entries"), Array))
        Loop
        Return entries
    End Function

    Private Function listItem(ByVal entry As ASObject, ByVal folderPath As String) As WebDAVListItem
        Dim item As New WebDAVListItem
        With item
            .name = u.OverrideBlank(entry("name"))
            ' The ID is the storage path, not Dropbox's own id, so formatPath and the other
            ' members can pass it straight back as a path.
            .id = pathEndsWith(folderPath, False) & .name
            .type = If(u.OverrideBlank(entry(".tag")) = "folder", WebDAVListItem.ListItemType.FOLDER, WebDAVListItem.ListItemType.FILE)
            ' Folders carry no size or server_modified, so they come out as 0 and Date.MinValue.
            .size = u.OverrideBlank(entry("size"), 0, "")
            .lastModified = u.OverrideBlank(entry("server_modified"), Date.MinValue)
        End With
        Return item
    End Function

    ''' <summary>
    ''' A link to which the client posts a file's bytes to store it at the Dropbox path; "" when refused.
    ''' </summary>
    Private Function uploadLink(ByVal path As String, ByVal mode As String) As String
        ' autorename is only set in "add" mode, so a clashing name gets numbered there, while
        ' "overwrite" replaces the existing file.
        Dim r As ASObject = callAPI("files/get_temporary_upload_link", obj("commit_info", obj("path", path, "mode", mode, "autorename", mode = "add")))
        If r Is Nothing Then Return ""
        Return u.OverrideBlank(r("link"))
    End Function
#End Region

    ''' <summary>
    ''' IDs already are paths, so nothing needs translating.
    ''' </summary>
    Public Overrides Function formatPath(ByVal path As String, Optional ByVal id As String = "") As String
        Return path
    End Function

    Public Overrides Function getFolderItems(ByVal path As String, Optional ByVal createMissingFolder As Boolean = True, Optional ByVal ignoreGeneralErrors As Boolean = False) As Array
        Dim entries As ArrayList = listFolder(dbxPath(path, True), False)
        If entries Is Nothing Then
            ' missingFolderRan, kept by the base, limits each instance to one create attempt,
            ' which stops the retry below from recursing when creation succeeds but listing still
            ' fails.
            If createMissingFolder And Not missingFolderRan Then
                missingFolderRan = True
                If callAPI("files/create_folder_v2", obj("path", dbxPath(path, True)), True) IsNot Nothing Then Return getFolderItems(path, createMissingFolder, ignoreGeneralErrors)
            End If
            If Not ignoreGeneralErrors Then appendError("Unable to list the folder " & path, "", 0, "")
            Return New ArrayList().ToArray()
        End If
        ' Folders the user's security list excludes are dropped by their storage path; files are
        ' always kept.
        Dim excluded As Hashtable = secList.getFolderExcludedHashTable(path)
        Dim rows As New ArrayList
        For Each entry As ASObject In entries
            ' Items get the full project path as their folder, so their IDs address the file from
            ' the root.
            Dim item As WebDAVListItem = listItem(entry, getFullPath(path, True))
            If item.type = WebDAVListItem.ListItemType.FILE OrElse Not excluded.Contains(pathEndsWith(path, False) & item.name) Then rows.Add(item.getRowObject)
        Next
        Return rows.ToArray()
    End Function

    ''' <summary>
    ''' The new folder's path; "" when it could not be made (it exists, for one).
    ''' </summary>
    Public Overrides Function newFolder(ByVal path As String, ByVal folderName As String, Optional ByVal relativePath As Boolean = True, Optional ByVal ignoreError As Boolean = False) As String
        ' autorename False makes an existing folder a refusal; the returned path is the Dropbox
        ' one, root folder included.
        Dim p As String = dbxPath(pathEndsWith(path, False) & folderName, relativePath)
        If callAPI("files/create_folder_v2", obj("path", p, "autorename", False), ignoreError) Is Nothing Then Return ""
        Return p
    End Function

    ''' <summary>
    ''' A file goes from srcPath/itemName to newPath/itemName (or from srcPath to newPath when no
    ''' itemName is given); a folder srcPath goes into the folder newPath. REPLACE deletes what is
    ''' there first; KEEP_BOTH lets Dropbox number the new name ("a (1).pdf").
    ''' </summary>
    Protected Overrides Function internalMoveCopy(ByVal mode As moveCopyMode, ByVal type As String, ByVal srcPath As String, ByVal newPath As String, Optional ByVal itemName As String = "", Optional ByVal overwrite As WebDAV.OverwriteOption = WebDAV.OverwriteOption.DO_NOT_OVERWRITE, Optional ByVal deep As Boolean = True, Optional ByVal relativePath As Boolean = True) As InternalMoveCopyResponse
        ' Worked cases: file "a/b" + item "x.pdf" to "c" goes to "c/x.pdf" (destFolder "c"); file
        ' "a/x.pdf" with no item to "c/y.pdf" goes to "c/y.pdf" (destFolder "c"); folder "a/b/" to
        ' "c" goes to "c/b" (destFolder "c").
        Dim isFolder As Boolean = type = "folder"
        Dim src As String = If(isFolder Or itemName.Length = 0, srcPath, pathEndsWith(srcPath, False) & itemName)
        Dim destFolder As String = If(isFolder Or itemName.Length > 0, newPath, parentOf(newPath))
        Dim dest As String = If(isFolder, pathEndsWith(newPath, False) & src.TrimEnd("/"c).Substring(src.TrimEnd("/"c).LastIndexOf("/"c) + 1), If(itemName.Length > 0, pathEndsWith(newPath, False) & itemName, newPath))
        ' Quiet, so a REPLACE onto a free name is not reported as an error.
        If overwrite = WebDAV.OverwriteOption.REPLACE Then callAPI("files/delete_v2", obj("path", dbxPath(dest, relativePath)), True)
        ' Only KEEP_BOTH lets Dropbox rename; with DO_NOT_OVERWRITE a taken target makes the call
        ' fail and callAPI reports it.
        Dim r As ASObject = callAPI(If(mode = moveCopyMode.COPY, "files/copy_v2", "files/move_v2"), obj("from_path", dbxPath(src, relativePath), "to_path", dbxPath(dest, relativePath), "autorename", overwrite = WebDAV.OverwriteOption.KEEP_BOTH))
        If r Is Nothing Then Return New InternalMoveCopyResponse(False, "")
        ' Taken from Dropbox's reply so a numbered name from KEEP_BOTH reaches the event and the
        ' caller.
        Dim newName As String = u.OverrideBlank(r("metadata")("name"))
        If isFolder Then
            ' Folder events carry the destination folder; file events carry the file's new full
            ' path.
            raiseMoveCopyComplete(WebDAVListItem.ListItemType.FOLDER, mode, src, destFolder)
        Else
            raiseMoveCopyComplete(WebDAVListItem.ListItemType.FILE, mode, src, pathEndsWith(destFolder, False) & newName)
        End If
        Return New InternalMoveCopyResponse(True, newName)
    End Function

    Public Overrides Function deleteFile(ByVal path As String, Optional ByVal relativePath As Boolean = True) As Boolean
        If callAPI("files/delete_v2", obj("path", dbxPath(path, relativePath))) Is Nothing Then Return False
        raiseDeleteComplete(WebDAVListItem.ListItemType.FILE, path)
        Return True
    End Function

    ''' <summary>
    ''' The root and its active and archive folders are not deleted.
    ''' </summary>
    Public Overrides Function deleteFolder(ByVal path As String, Optional ByVal relativePath As Boolean = True) As Boolean
        ' Dropbox paths are case-insensitive, so both sides are lower-cased before comparing with
        ' the protected folders.
        Dim p As String = dbxPath(path, relativePath).ToLower
        ' The root is taken with relativePath False, so the protection holds whichever way the
        ' caller's path is given.
        Dim root As String = dbxPath("", False).ToLower
        If p = root Or p = root & "/active" Or p = root & "/archive" Then
            appendError("Unable to delete active or archive folder", "", 0, "")
            Return False
        End If
        If callAPI("files/delete_v2", obj("path", dbxPath(path, relativePath))) Is Nothing Then Return False
        raiseDeleteComplete(WebDAVListItem.ListItemType.FOLDER, path)
        Return True
    End Function

    Public Overrides Function renameFile(ByVal path As String, ByVal newName As String, Optional ByVal relativePath As Boolean = True) As Boolean
        Return rename(WebDAVListItem.ListItemType.FILE, path, newName, relativePath)
    End Function

    Public Overrides Function renameFolder(ByVal path As String, ByVal newName As String, Optional ByVal relativePath As Boolean = True) As Boolean
        Return rename(WebDAVListItem.ListItemType.FOLDER, path, newName, relativePath)
    End Function

    Private Function rename(ByVal type As WebDAVListItem.ListItemType, ByVal path As String, ByVal newName As String, ByVal relativePath As Boolean) As Boolean
        Dim src As String = dbxPath(path, relativePath)
        ' The item stays in its parent; only the outer slashes of newName are trimmed.
        If callAPI("files/move_v2", obj("from_path", src, "to_path", parentOf(src) & "/" & newName.Trim("/"c))) Is Nothing Then Return False
        raiseRenameComplete(type, path, newName)
        Return True
    End Function

    ''' <summary>
    ''' Renames the client's folder under active and under archive, where there is one.
    ''' </summary>
    Public Overrides Sub renameClient(ByVal oldClientNode As String, ByVal newClientNode As String)
        ' Quiet: a client with no folder under one of the two statuses is not an error.
        For Each status As String In {WebDAV.ACTIVE_FOLDER, WebDAV.ARCHIVE_FOLDER}
            Dim src As String = dbxPath(status & "/" & oldClientNode, False)
            ' Moving the client folder carries all its project folders with it.
            callAPI("files/move_v2", obj("from_path", src, "to_path", parentOf(src) & "/" & newClientNode.Trim("/"c)), True)
        Next
    End Sub

    ''' <summary>
    ''' A shared link that downloads the file at the storage path (the file's ID); "" when refused.
    ''' </summary>
    Public Overrides Function getDownloadLink(ByVal path As String, Optional ByVal forEmail As Boolean = False) As String
        ' The path is always taken from the server root, as file IDs are.
        Dim p As String = dbxPath(path, False)
        ' An existing direct link is reused, since Dropbox refuses to create a second one for the
        ' same path; only creating one is reported on failure.
        Dim r As ASObject = callAPI("sharing/list_shared_links", obj("path", p, "direct_only", True), True)
        Dim links As Array = If(r Is Nothing, Nothing, r("links"))
        Dim link As ASObject = If(links IsNot Nothing AndAlso links.Length > 0, links(0), callAPI("sharing/create_shared_link_with_settings", obj("path", p)))
        If link Is Nothing Then Return ""
        ' Dropbox's dl=1 serves the file itself instead of its preview page.
        Return u.OverrideBlank(link("url")).Replace("dl=0", "dl=1")
    End Function

    ''' <summary>
    ''' The item's thumbnail as a data: URL (iconSize is Dropbox's, e.g. w64h64); "" when Dropbox has none.
    ''' </summary>
    Public Function getThumbnailURLs(ByVal path As String, ByVal item As ASObject, ByVal iconSize As String) As String
        Dim j As New Converters.WJsonSerializer
        ' The item's Name is joined to the project-relative folder; an empty iconSize falls back
        ' to w64h64.
        Dim args As ASObject = obj("resource", obj(".tag", "path", "path", dbxPath(pathEndsWith(path, False) & u.OverrideBlank(item("Name")), True)), "size", u.OverrideBlank(iconSize, "w64h64"), "format", "jpeg")
        Try
            Using wc As New Net.WebClient
                wc.Headers.Add("Authorization: Bearer " & accessToken)
                wc.Headers.Add("Dropbox-API-Arg", j.SerializeASObject(args, ""))
                ' The content endpoint takes an empty body and answers with the image bytes, which
                ' are inlined as base64.
                Return "data:image/jpeg;base64," & Convert.ToBase64String(wc.UploadData(CONTENT_URL & "files/get_thumbnail_v2", "POST", New Byte() {}))
            End Using
        Catch ex As Exception
            writeToLog("Dropbox get_thumbnail_v2: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A link to which the client posts the bytes of the file at path (a new name is numbered).
    ''' </summary>
    Public Function getUploadURL(ByVal path As String) As String
        ' Mode "add", so an upload onto an existing name is numbered rather than replacing it.
        Return uploadLink(dbxPath(path, True), "add")
    End Function

    ''' <summary>
    ''' The files of the attachment folders (Path: the folder, FileName), of one entity or key when given.
    ''' </summary>
    Public Overrides Function getAttachmentList(Optional ByVal entity As String = "", Optional ByVal entityKey As String = "") As Array
        Dim rows As New ArrayList
        Dim root As String = dbxPath(WebDAV.ATTACHMENT_FOLDER, False)
        ' One recursive listing of the whole attachment tree, filtered below.
        Dim entries As ArrayList = listFolder(root, True)
        If entries Is Nothing Then Return rows.ToArray()
        ' E.g. entity "Company" and key "12" give "Company_12_", matching only that record's
        ' folders; a key without an entity filters nothing.
        Dim prefix As String = If(entity.Length > 0, entity & "_" & If(entityKey.Length > 0, entityKey & "_", ""), "")
        For Each entry As ASObject In entries
            ' The root's length is cut off, leaving "folder/file" for entries directly inside an
            ' attachment folder.
            Dim parts As String() = u.OverrideBlank(entry("path_display")).Substring(root.Length).Trim("/"c).Split("/"c)
            ' Only files exactly one folder deep are kept; deeper files and the folders themselves
            ' are skipped.
            If u.OverrideBlank(entry(".tag")) = "file" AndAlso parts.Length = 2 AndAlso parts(0).StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                rows.Add(obj("Path", parts(0), "FileName", parts(1)))
            End If
        Next
        Return rows.ToArray()
    End Function

    Public Overrides Function getAttachmentURL(ByVal path As String, ByVal fileName As String, ByVal fileID As String) As String
        Return getDownloadLink(pathEndsWith(WebDAV.ATTACHMENT_FOLDER, False) & pathEndsWith(path, False) & fileName)
    End Function

    ''' <summary>
    ''' Files whose name holds the text, under the project's folder or, for all projects, under
    ''' active and archive: rows Name, ID, Type, FullPath, Path (the folder under active or archive),
    ''' Size, LastModified, kept as filterSearchResults allows.
    ''' </summary>
    Public Overrides Function search(ByVal searchText As String, Optional ByVal searchAllProjects As Boolean = False) As Array
        ' Searches from the project folder, or from the root when all projects are wanted; active
        ' file status leaves deleted files out.
        Dim r As ASObject = callAPI("files/search_v2", obj("query", searchText, "options", obj("path", dbxPath("", Not searchAllProjects), "file_status", "active")))
        If r Is Nothing Then Return New ArrayList().ToArray()
        Dim rows As New ArrayList
        Dim root As String = dbxPath("", False)
        For Each match As ASObject In CType(r("matches"), Array)
            ' search_v2 wraps each match's file metadata one level deeper under metadata.metadata.
            Dim m As ASObject = match("metadata")("metadata")
            If u.OverrideBlank(m(".tag")) <> "file" Then Continue For
            ' E.g. root "/Files" and path_display "/Files/active/Client/P1/doc.pdf" give fullPath
            ' "active/Client/P1/doc.pdf", folder "active/Client/P1" and status "active".
            Dim fullPath As String = u.OverrideBlank(m("path_display")).Substring(root.Length).Trim("/"c)
            Dim folder As String = parentOf(fullPath)
            Dim status As String = folder.Split("/"c)(0).ToLower
            ' Matches outside the active and archive folders (attachments, reviews) are dropped.
            If status <> WebDAV.ACTIVE_FOLDER And status <> WebDAV.ARCHIVE_FOLDER Then Continue For
            Dim item As WebDAVListItem = listItem(m, folder)
            Dim row As ASObject = item.getRowObject
            row("FullPath") = fullPath
            ' Drops the status and its slash, giving "Client/P1"; Math.Min gives "" for a file
            ' directly in the status folder.
            row("Path") = folder.Substring(Math.Min(folder.Length, status.Length + 1))
            rows.Add(row)
        Next
        Return filterSearchResults(rows.ToArray())
    End Function

#Region "Review files (IReview, through WebDAVReview): a round's folder is reviews/<deliverable>/<round>"
    Private Function reviewPath(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long) As String
        ' Deliverable 5, round 9 gives "<REVIEW_FOLDER>/5/9"; a round key of 0 addresses the whole
        ' deliverable folder, so clearReviewFolder then removes every round.
        Return WebDAV.REVIEW_FOLDER & "/" & reviewDeliverableKey & If(reviewRoundKey > 0, "/" & reviewRoundKey, "")
    End Function

    Public Overrides Sub clearReviewFolder(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long)
        deleteFolder(reviewPath(reviewDeliverableKey, reviewRoundKey), False)
    End Sub

    Public Overrides Function generateReviewFile(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal filePath As String, ByVal isURL As Boolean, ByVal reviewRoundFileKey As Long, ByVal prevResponse As GenerateReviewResponse) As GenerateReviewResponse
        ' generateImages comes from the base; WebDAVReview calls back into the members below.
        Return New WebDAVReview(Me).generateReviewFile(reviewDeliverableKey, reviewRoundKey, filePath, isURL, reviewRoundFileKey, prevResponse, generateImages)
    End Function

    ''' <summary>
    ''' The round's folder, made when missing; its ID is its path.
    ''' </summary>
    Public Function getRoundFolder(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long) As WebDAVListItem
        Dim p As String = reviewPath(reviewDeliverableKey, reviewRoundKey)
        ' ignoreError, so an existing round folder is not reported; its Dropbox-path return value
        ' is not needed.
        newFolder(p, "", False, True)
        Return New WebDAVListItem With {.id = p, .name = reviewRoundKey.ToString, .type = WebDAVListItem.ListItemType.FOLDER}
    End Function

    Public Function createSourceFolder(ByVal roundFolder As WebDAVListItem) As String
        newFolder(roundFolder.id, "source", False, True)
        Return pathEndsWith(roundFolder.id, False) & "source"
    End Function

    ''' <summary>
    ''' Copies the project's file into the source folder, keeping its subfolder; its path there, or "".
    ''' </summary>
    Public Function copyReviewFileToSource(ByVal filePath As String, ByVal sourceFolderID As String, ByVal reviewRoundFileKey As Long) As String
        Dim dest As String = pathEndsWith(sourceFolderID, False) & filePath
        ' getFullPath turns the project-relative file into a root path, so the copy runs with
        ' relativePath False and REPLACE overwrites an earlier copy.
        If internalMoveCopy(moveCopyMode.COPY, "resource", getFullPath(filePath, True), dest, , WebDAV.OverwriteOption.REPLACE, True, False).success Then Return dest
        Return ""
    End Function

    Public Sub copySourceFileToRound(ByVal roundFolder As WebDAVListItem, ByVal sourceFileID As String, ByVal newFileName As String)
        ' Copies within the review tree under a new name, replacing a file already there.
        internalMoveCopy(moveCopyMode.COPY, "resource", sourceFileID, pathEndsWith(roundFolder.id, False) & newFileName, , WebDAV.OverwriteOption.REPLACE, True, False)
    End Sub

    ''' <summary>
    ''' isForDeliverable makes no difference here: every source file gets the same shared link.
    ''' </summary>
    Public Function sourceFileDownloadURL(ByVal sourceFileID As String, Optional ByVal isForDeliverable As Boolean = False) As String
        Return getDownloadLink(sourceFileID)
    End Function

    Public Function sourceFileDownload(ByVal sourceFileID As String, ByVal localFilePath As String) As Boolean
        Try
            Using wc As New Net.WebClient
                ' Downloads through a shared link; a refused link ("") makes the download throw,
                ' which is reported.
                wc.DownloadFile(getDownloadLink(sourceFileID), localFilePath)
            End Using
            Return True
        Catch ex As Exception
            appendError("Unable to download " & sourceFileID & ": " & ex.Message, "", 0, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Both flags are constant True for this backend, which moves review file bytes through
    ''' sourceFileDownload and reviewFileUpload.
    ''' </summary>
    Public ReadOnly Property classPerformsDownload As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property classPerformsUpload As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Stores the local file (named after the last backslash) in the round's folder, replacing one of
    ''' that name.
    ''' </summary>
    Public Function reviewFileUpload(ByVal roundFolderID As String, ByVal localFilePath As String) As Boolean
        ' A path without a backslash keeps the whole string, since LastIndexOf returns -1;
        ' "overwrite" mode replaces the file of that name.
        Dim link As String = uploadLink(dbxPath(pathEndsWith(roundFolderID, False) & localFilePath.Substring(localFilePath.LastIndexOf("\"c) + 1), False), "overwrite")
        If link.Length = 0 Then Return False
        Using wc As New Net.WebClient
            wc.Headers.Add("Content-Type", "application/octet-stream")
            ' The whole local file is read into memory and posted as raw bytes to the temporary
            ' link.
            wc.UploadData(link, "POST", IO.File.ReadAllBytes(localFilePath))
        End Using
        Return True
    End Function

    Public Function reviewFileUploadURL(ByVal roundFolderID As String) As String
        ' Always "" here, since uploads go through reviewFileUpload.
        Return ""
    End Function

    Public Overrides Function getReviewRoundFileURL(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal fileName As String, Optional ByVal inSourceFolder As Boolean = False, Optional ByVal includeExtension As Boolean = False, Optional ByRef metadata As ASObject = Nothing) As String
        ' Points into the round folder or its source subfolder; includeExtension and metadata are
        ' not used.
        Return getDownloadLink(reviewPath(reviewDeliverableKey, reviewRoundKey) & If(inSourceFolder, "/source/", "/") & fileName)
    End Function
#End Region
End Class
