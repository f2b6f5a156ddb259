' Maps file, folder, move/copy, delete, archive and review operations onto an Amazon S3 bucket
' through the SprightlySoftAWS REST, ListBucket and Helper classes. The decrypted server token
' supplies the access key pair through authenticate and splitAccessKeys. The bucket name comes
' from the server options. Every request is built by prepareS3Request, which signs a URL and a
' header set that makeS3Request then sends. A folder is an empty object whose key is the folder
' path, and listings come from prefix queries. Folder moves and renames copy each object on the
' server side and then delete the source.
Imports com.TheSilentGroup
Imports SprightlySoftAWS.S3

Public Class AmazonWebDAV
    Inherits ThirdPartyWebDAV
    Implements IReview

    ''' <summary>
    ''' Separates the access key from the secret key inside the plain auth token; splitAccessKeys
    ''' and encryptAccessKey must use the same value.
    ''' </summary>
    Public Const AUTH_TOKEN_DELIMITER As String = "~~[[DORLEMEX]]~~"

    ''' <summary>
    ''' One listing object serves every getFolder call, so each listing replaces the results of the
    ''' previous one.
    ''' </summary>
    Private listBucketObj As ListBucket = New ListBucket()
    Private hlp As Helper = New Helper()
    ''' <summary>
    ''' Shared by all requests; objectExists reads ResponseStatusCode from it right after its own
    ''' HEAD request, so no other request may run in between.
    ''' </summary>
    Private s3Rest As SprightlySoftAWS.REST = New SprightlySoftAWS.REST()

    ''' <summary>
    ''' These four public fields are empty until authenticate runs; every request signature is
    ''' computed from accessKey and secretAccessKey.
    ''' </summary>
    Public accessKey As String
    Public secretAccessKey As String
    Public bucketName As String
    Public authToken As String

    Public Overridable ReadOnly Property URL As String
        Get
            ' Without server options the endpoint is the empty string, and every URL built from it
            ' lacks a host.
            If serverOptions Is Nothing Then
                Return ""
            Else
                Return serverOptions.serverURL
            End If
        End Get
    End Property

    ''' <summary>
    ''' Callers should use this factory rather than New, so that isDORLEMEXAmazon selects
    ''' DORLEMEXAmazonWebDAV.
    ''' </summary>
    Public Shared Function getAmazonWD(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As Web.HttpServerUtility, ByVal serverOptions As WebDAVServerOptions, Optional ByRef response As Fluorine.ASObject = Nothing) As AmazonWebDAV
        If serverOptions.isDORLEMEXAmazon Then
            Return New DORLEMEXAmazonWebDAV(userKey, companyKey, server, serverOptions, response)
        Else
            Return New AmazonWebDAV(userKey, companyKey, server, serverOptions, response)
        End If
    End Function

    ''' <summary>
    ''' Takes the project-scoped arguments and picks the subclass the same way as the first
    ''' overload.
    ''' </summary>
    Public Shared Function getAmazonWD(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As Web.HttpServerUtility, ByRef response As Fluorine.ASObject, ByVal projectKey As Long, ByVal serverOptions As WebDAVServerOptions, Optional projectNumber As String = "", Optional projectName As String = "", Optional clientID As String = "", Optional clientName As String = "", Optional projectFilesArchived As Short = -1) As AmazonWebDAV
        If serverOptions.isDORLEMEXAmazon Then
            Return New DORLEMEXAmazonWebDAV(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
        Else
            Return New AmazonWebDAV(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
        End If
    End Function

    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As Web.HttpServerUtility, ByVal serverOptions As WebDAVServerOptions, Optional ByRef response As Fluorine.ASObject = Nothing)
        MyBase.New(userKey, companyKey, server, serverOptions, response)
        'always force all outgoing connections this session to use TLS v1.0 or v1.2.
        'Note that in .net 4.6 and above are the default values for the SecurityProtocol property
        'even though it is not explicitly set to include these types.

        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls12
    End Sub

    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As Web.HttpServerUtility, ByRef response As Fluorine.ASObject, ByVal projectKey As Long, ByVal serverOptions As WebDAVServerOptions, Optional projectNumber As String = "", Optional projectName As String = "", Optional clientID As String = "", Optional clientName As String = "", Optional projectFilesArchived As Short = -1)
        MyBase.New(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
        'always force all outgoing connections this session to use TLS v1.0 or v1.2.
        'Note that in .net 4.6 and above are the default values for the SecurityProtocol property
        'even though it is not explicitly set to include these types.

        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls12
    End Sub

    ''' <summary>
    ''' Makes no network call and returns True even when the token holds no delimiter; that token
    ''' would leave the key fields as they were.
    ''' </summary>
    Protected Overrides Function authenticate() As Boolean
        bucketName = serverOptions.rootPath
        authToken = u.Decrypt(serverOptions.authToken, True, False)

        Call Me.splitAccessKeys()

        Return True
    End Function

    ''' <summary>
    ''' With no argument it splits the stored authToken. Example: a token made of "AK", then
    ''' AUTH_TOKEN_DELIMITER (16 characters), then "SK" gives x = 2, so accessKey = "AK"; x then
    ''' becomes 18, which is below length 20, so secretAccessKey = "SK". A token ending with the
    ''' delimiter sets only accessKey.
    ''' </summary>
    Public Overridable Sub splitAccessKeys(Optional tokenIn As String = "")
        If tokenIn = "" Then
            tokenIn = authToken
        End If

        Dim x As Integer = tokenIn.IndexOf(AUTH_TOKEN_DELIMITER)
        If x >= 0 And tokenIn.Length > x Then
            accessKey = tokenIn.Substring(0, x)
            x = x + AUTH_TOKEN_DELIMITER.Length
            If tokenIn.Length > x Then
                secretAccessKey = tokenIn.Substring(x)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the stored token format that authenticate later decrypts and splits; it is Shared, so
    ''' it can run before any instance exists.
    ''' </summary>
    Public Shared Function encryptAccessKey(accessKey As String, secretAccessKey As String) As String
        Dim u As Utilities = New Utilities()

        Return u.Encrypt(accessKey & AUTH_TOKEN_DELIMITER & secretAccessKey, True, False, False)
    End Function

    ''' <summary>
    ''' S3 keys need no reformatting, so paths pass through unchanged.
    ''' </summary>
    Public Overrides Function formatPath(ByVal path As String, Optional ByVal id As String = "") As String
        Return path
    End Function

    Public Overrides Function getFolderItems(path As String, Optional ByVal createMissingFolder As Boolean = True, Optional ByVal ignoreGeneralErrors As Boolean = False) As System.Array
        ' An empty listing can be a folder with no contents or a folder that is not there, so the
        ' HEAD check on the marker key decides whether to PUT one.
        Dim folder As WebDAVListItem = getFolder(path)
        ' A missing folder is made as the other backends make it: its empty marker object.
        If createMissingFolder AndAlso Not folder.hasChildren AndAlso Not objectExists(pathEndsWith(getFullPath(path), False)) Then makeS3Request("PUT", pathEndsWith(getFullPath(path), False))
        ' Excluded folders are keyed by the listed path joined with the child's name. Files are
        ' never filtered.
        Dim excludedHT As Hashtable = secList.getFolderExcludedHashTable(path)
        Dim al As ArrayList = New ArrayList()
        Dim showItem As Boolean

        If folder.hasChildren Then
            For Each item As WebDAVListItem In folder.children
                With item
                    If .type = WebDAVListItem.ListItemType.FOLDER Then
                        showItem = Not excludedHT.Contains(pathEndsWith(path, False) & .name)
                    Else
                        showItem = True
                    End If

                    If showItem Then al.Add(.getRowObject)
                End With
            Next
        End If

        Return al.ToArray
    End Function

    'The WebDAVListItem will have a list of children
    Protected Overridable Function getFolder(ByVal path As String, Optional ByVal relativePath As Boolean = True) As WebDAVListItem
        Dim al As ArrayList = New ArrayList()
        Dim item As WebDAVListItem

        ' The "/" delimiter makes S3 return only direct children under the folder's key prefix,
        ' with subfolders as common prefixes instead of their full contents.
        listBucketObj.ListBucket(True, URL, bucketName, "/", keyName(pathEndsWith(getFullPath(path, relativePath), False)), accessKey, secretAccessKey)

        For Each bio As ListBucket.BucketItemObject In listBucketObj.BucketItemsArrayList
            item = New WebDAVListItem()

            With item
                ' Entries with an empty display name are dropped and never reach the result.
                If bio.DisplayName.Length > 0 Then
                    .name = bio.DisplayName
                    .type = IIf(bio.IsFolder, WebDAVListItem.ListItemType.FOLDER, WebDAVListItem.ListItemType.FILE)
                    .lastModified = bio.LastModified
                    .size = bio.Size

                    If .type = WebDAVListItem.ListItemType.FILE Then
                        ' Each file's id is a signed download link built here, so listing a folder
                        ' signs one URL per file without a network request for each.
                        .id = getDownloadLink(pathEndsWith(setPath(path), False) & .name)
                    End If

                    al.Add(item)
                End If
            End With
        Next

        ' The returned item is only a container: just its children are filled in, and it has no
        ' name or type of its own.
        Dim rwf As WebDAVListItem = New WebDAVListItem()

        rwf.children = al.ToArray(GetType(WebDAVListItem))

        Return rwf
    End Function

    Public Overrides Function getDownloadLink(path As String, Optional forEmail As Boolean = False) As String
        ' Strips the endpoint and the one separator after it. Example: with URL "host" and path
        ' "host/a/b.pdf", path becomes "a/b.pdf" and fileName becomes "b.pdf".
        If path.ToLower.StartsWith(URL.ToLower) Then
            If path.Length > URL.Length + 1 Then
                path = path.Substring(URL.Length + 1)
            End If
        End If

        Dim fileName As String = ""
        Dim p As Integer = path.LastIndexOf("/")
        If p >= 0 And p < path.Length Then
            fileName = path.Substring(p + 1)
        Else
            fileName = path
        End If

        Dim extraParam As String = ""

        ' Names with spaces are quoted in the response-content-disposition override, which S3
        ' applies to the download response.
        If fileName.Contains(" ") Then
            extraParam = "response-content-disposition=attachment;filename=""" & fileName & """"
        Else
            extraParam = "response-content-disposition=attachment;filename=" & fileName & ""
        End If

        ' The link expires one year after today's date and is signed with the account keys.
        Dim s As String = hlp.BuildExpiresURL(True, URL, bucketName, keyName(path), extraParam, Today.AddYears(1), accessKey, secretAccessKey)

        If forEmail Then
            ' In email bodies the quotes around the file name are escaped with backslashes, so
            ' they survive being embedded in a quoted string.
            Return s.Replace("filename=""" & fileName & """", "filename=\""" & fileName & "\""")
        Else
            Return s
        End If
    End Function

    'The path can terminate in a trailing slash, which is optional
    Public Overrides Function newFolder(ByVal path As String, ByVal folderName As String, Optional relativePath As Boolean = True, Optional ignoreError As Boolean = False) As String
        ' Spaces in the new folder name become underscores. The result is the key of the marker
        ' object that the PUT below creates.
        Dim fullPath As String = pathEndsWith(getFullPath(path, relativePath), False) & pathEndsWith(safeAmazonFolder(folderName), False)

        Try
            ' Returns "" when the folder exists, and records an error only when ignoreError is
            ' False. On success it returns the full path that was created.
            If objectExists(fullPath) Then
                If Not ignoreError Then appendError("Folder already exists", "", 0, "")

                Return ""
            End If

            If Not Me.makeS3Request("PUT", fullPath) Then
                appendError("Error creating folder", "", 0, "")

                Return ""
            End If

            Return fullPath
        Catch ex As Exception
            appendError("Error creating folder", "", 0, "")

            Return ""
        End Try
    End Function

    Public Overrides Function copyAttachmentToProject(path As String, fileName As String) As Boolean
        Dim attPath As String

        Try
            ' Listing the project root first creates its marker object if it is missing, before
            ' the copy writes into it.
            Call Me.getFolderItems("", True, False)

            attPath = "attachments/" & u.EndsWith(path, "/")

            Call Me.copyFile(attPath, fileName, getFullPath("", True), WebDAV.OverwriteOption.REPLACE, False)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Protected Overloads Function moveCopyFolder(ByVal mode As moveCopyMode, ByVal srcPath As String, ByVal newPath As String, Optional relativePath As Boolean = True, Optional rename As Boolean = False) As InternalMoveCopyResponse
        Dim fullPaths As ArrayList = New ArrayList()        'All files in the entire subfolder structure

        ' Collects the folder key first and then every file and subfolder depth-first, so each
        ' parent folder marker is copied before its contents.
        Call buildMoveCopyList(fullPaths, srcPath, relativePath)

        Dim allPaths() As String = fullPaths.ToArray(GetType(String))
        Dim oldPath As String
        Dim modPath As String
        Dim rtnVal As InternalMoveCopyResponse
        Dim parPath As String = getParentPath(srcPath)

        For Each oldPath In allPaths
            If rename Then
                ' In a rename, each item keeps the part of its path after the source folder. Only
                ' the folder prefix is swapped for newPath.
                modPath = pathEndsWith(newPath, False) & oldPath.Substring(pathEndsWith(srcPath, False).Length)
            Else
                If relativePath Then
                    If parPath.Length > 0 Then
                        ' The moved folder's own name is kept. Example: srcPath "a/b" has parent
                        ' "a", so item "a/b/x.txt" keeps "b/x.txt" under newPath.
                        modPath = pathEndsWith(newPath, False) & oldPath.Substring(pathEndsWith(parPath, False).Length)

                        If modPath.StartsWith("/") Then modPath = modPath.Substring(1)
                    Else
                        'The parent path is blank, so we're moving/copying the path that we're relating to.
                        'In this case, just attach the path to the new path
                        modPath = pathEndsWith(newPath, False) & oldPath
                    End If
                Else
                    modPath = newPath & oldPath.Substring(srcPath.Length)
                End If
            End If

            ' Every entry, folder markers included, is copied as a single object with REPLACE, and
            ' the first failure stops the loop.
            rtnVal = internalMoveCopy(mode, "resource", oldPath, modPath, , WebDAV.OverwriteOption.REPLACE, True, relativePath)

            If Not rtnVal.success Then Return rtnVal
        Next

        ' Only MOVE removes the source tree here; for RENAME, internalMoveCopy has already deleted
        ' each source object after copying it.
        If mode = moveCopyMode.MOVE Then deleteFolder(srcPath, relativePath)

        Return New InternalMoveCopyResponse(True, "")
    End Function

    Private Sub buildMoveCopyList(ByRef al As ArrayList, ByVal path As String, ByVal relativePath As Boolean)
        Dim folder As WebDAVListItem = getFolder(path, relativePath)

        al.Add(pathEndsWith(path, False))

        If folder.hasChildren Then
            For Each item As WebDAVListItem In folder.children
                With item
                    If .type = WebDAVListItem.ListItemType.FOLDER Then
                        buildMoveCopyList(al, pathEndsWith(path, False) & .name, relativePath)
                    Else
                        al.Add(pathEndsWith(path, False) & .name)
                    End If
                End With
            Next
        End If
    End Sub

    Protected Overrides Function internalMoveCopy(ByVal mode As moveCopyMode, ByVal type As String, ByVal srcPath As String, ByVal newPath As String, Optional ByVal itemName As String = "", Optional ByVal overwrite As WebDAV.OverwriteOption = WebDAV.OverwriteOption.DO_NOT_OVERWRITE, Optional ByVal deep As Boolean = True, Optional relativePath As Boolean = True) As InternalMoveCopyResponse
        If type = "folder" Then
            Return moveCopyFolder(mode, srcPath, newPath, relativePath)
        Else
            Dim newItemName As String
            Dim oldParPath As String = srcPath
            Dim newParPath As String = newPath
            Dim newItemExists As Boolean
            Dim loopCount As Short
            Dim keepGoing As Boolean
            Dim duplicateFile As String
            Dim charPos As Short
            Dim fileNamePart As String
            Dim extensionPart As String

            ' With an item name, both paths are treated as folders and the name is appended.
            ' Without one, each path names the object itself, and the destination's parent is used
            ' for the completion event.
            If itemName.Length > 0 Then
                srcPath = pathEndsWith(getFullPath(srcPath, relativePath), False) & itemName
                oldParPath = pathEndsWith(oldParPath, False) & itemName

                newPath = pathEndsWith(getFullPath(newPath, relativePath), False) & itemName
                newParPath = pathEndsWith(newParPath, False)
            Else
                srcPath = getFullPath(srcPath, relativePath)
                newPath = getFullPath(newPath, relativePath)
                newParPath = getParentPath(newParPath)
            End If

            newItemExists = objectExists(newPath)

            If newItemExists Then
                If overwrite = WebDAV.OverwriteOption.DO_NOT_OVERWRITE Then
                    ' With DO_NOT_OVERWRITE an existing target raises an exception, which
                    ' renameFile, using its default, passes on to its caller.
                    Throw New Exception("Item already exists")
                Else
                    If overwrite = WebDAV.OverwriteOption.REPLACE Then
                        ' With REPLACE the target is deleted and checked again; if it still
                        ' exists, the loop below reports it as a duplicate.
                        deleteFile(newPath, False)
                        newItemExists = objectExists(newPath)
                    End If
                End If
            End If

            loopCount = 1

            keepGoing = False
            duplicateFile = newPath
            extensionPart = ""
            ' Runs at most 20 times. Each pass either tries another "(n)" name or performs the
            ' copy and sets keepGoing to end the loop.
            While loopCount <= 20 And Not keepGoing
                If newItemExists Then
                    If overwrite = WebDAV.OverwriteOption.KEEP_BOTH Then
                        'Get rid of the extension, if there is one
                        charPos = duplicateFile.LastIndexOf(".")
                        extensionPart = ""

                        If charPos >= 0 And charPos < duplicateFile.Length Then
                            fileNamePart = duplicateFile.Substring(0, charPos)
                        Else
                            fileNamePart = duplicateFile
                        End If

                        If charPos >= 0 And charPos < duplicateFile.Length Then
                            extensionPart = duplicateFile.Substring(charPos)
                        End If

                        ' The base name always comes from the original target, so numbers replace
                        ' each other instead of piling up. Example: "dir/report.pdf" becomes
                        ' "dir/report (1).pdf", then "dir/report (2).pdf".
                        newPath = fileNamePart & " (" & loopCount.ToString & ")" & extensionPart
                        newItemExists = objectExists(newPath)
                    Else
                        appendError("The item " & duplicateFile & " already exists at that location", "", 0, "")

                        Return New InternalMoveCopyResponse(False, duplicateFile)
                    End If
                Else
                    Dim rh As Dictionary(Of String, String)

                    'Copies the srcPath to the newPath
                    addRequestHeader(rh, "x-amz-copy-source", "/" & bucketName & "/" & keyName(srcPath))

                    ' The source is deleted only after the copy request succeeds, so a failed move
                    ' leaves the original in place.
                    If makeS3Request("PUT", newPath, rh) Then
                        If mode = moveCopyMode.MOVE Or mode = moveCopyMode.RENAME Then
                            deleteFile(srcPath, False)
                        End If
                    Else
                        Return New InternalMoveCopyResponse(False, "")
                    End If

                    keepGoing = True    'Break out, we're done...
                End If

                loopCount += 1
            End While

            ' Reached when all 20 numbered names already existed.
            If Not keepGoing Then
                appendError("The item " & duplicateFile & " already exists at that location", "", 0, "")

                Return New InternalMoveCopyResponse(False, duplicateFile)
            End If

            ' The final name is taken from newPath after any "(n)" renaming, so the event and the
            ' result report the name actually written.
            Dim p() As String = newPath.Split("/")

            newItemName = p(p.Length - 1)

            'Raise the move/copy event
            raiseMoveCopyComplete(WebDAVListItem.ListItemType.FILE, mode, oldParPath, pathEndsWith(newParPath, False) & newItemName)

            Return New InternalMoveCopyResponse(True, newItemName)
        End If
    End Function

    Public Overrides Function deleteFile(path As String, Optional relativePath As Boolean = True) As Boolean
        ' The delete-complete event fires only when the DELETE request reports success.
        If Me.deleteItemFromAmazon(path, False, relativePath) Then
            raiseDeleteComplete(WebDAVListItem.ListItemType.FILE, path)
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function deleteFolder(path As String, Optional relativePath As Boolean = True) As Boolean
        ' A path given under the server's address (as attachment deletes give it) is taken from there.
        If webDAVServerURL.Length > 0 AndAlso path.StartsWith(u.EndsWith(webDAVServerURL, "/")) Then path = path.Substring(u.EndsWith(webDAVServerURL, "/").Length)
        Dim fullPath As String = getFullPath(path, relativePath)

        ' The root active and archive folders are refused, with case ignored, because every client
        ' and project folder sits under them.
        If pathEndsWith(fullPath, False).ToLower = pathEndsWith(pathEndsWith(rootPath, False) & "active", False).ToLower Or _
            pathEndsWith(fullPath, False).ToLower = pathEndsWith(pathEndsWith(rootPath, False) & "archive", False).ToLower Then
            appendError("Unable To delete active Or archive folder", "", 0, "")

            Return False
        End If

        ' Children are deleted depth-first before the folder's own marker, since S3 has no folder
        ' object whose removal would take its contents with it.
        Dim folder As WebDAVListItem = getFolder(path, relativePath)

        If Not folder Is Nothing Then
            If folder.hasChildren Then
                For Each item As WebDAVListItem In folder.children
                    With item
                        If .type = WebDAVListItem.ListItemType.FOLDER Then
                            deleteFolder(pathEndsWith(path, False) & .name, relativePath)
                        Else
                            Call deleteFile(pathEndsWith(path, False) & .name, relativePath)
                        End If
                    End With
                Next
            End If

            Return deleteItemFromAmazon(path, True, relativePath)
        Else
            Return False
        End If
    End Function

    'Can be used to a work around to easily delete an entire folder, or a specific file. The trailing slash determines
    Protected Overridable Function deleteItemFromAmazon(path As String, endingSlash As Boolean, Optional relativePath As Boolean = True) As Boolean
        ' For a folder, endingSlash makes the key the folder's marker object instead of a file
        ' with the same name.
        path = getFullPath(path, relativePath)

        If endingSlash Then path = pathEndsWith(path, False)

        Return makeS3Request("DELETE", path)
    End Function

    Public Overrides Function renameFile(path As String, newName As String, Optional relativePath As Boolean = True) As Boolean
        ' The new path is the parent path plus newName. Overwrite is left at its default, so an
        ' existing target throws instead of being replaced.
        Return internalMoveCopy(moveCopyMode.RENAME, "resource", path, pathEndsWith(getParentPath(path), False) & newName, , , True, relativePath).success
    End Function

    Public Overrides Function renameFolder(path As String, newName As String, Optional relativePath As Boolean = True) As Boolean
        ' Uses the same space-to-underscore rule as newFolder, so renamed folders match newly
        ' created ones.
        newName = safeAmazonFolder(newName)

        Return moveCopyFolder(moveCopyMode.RENAME, path, pathEndsWith(getParentPath(path), False) & newName, relativePath, True).success
    End Function

    Public Overrides Sub renameClient(oldClientNode As String, newClientNode As String)
        ' A client folder can exist under both roots, so both are renamed with absolute paths; the
        ' rename under each root succeeds or fails separately.
        Call renameFolder(u.EndsWith("active", "/") & oldClientNode, newClientNode, False)

        Call renameFolder(u.EndsWith("archive", "/") & oldClientNode, newClientNode, False)
    End Sub

    Public Overrides Function archiveToggle(Optional rollback As Boolean = False) As Boolean
        Dim moveSuccessful As Boolean = False

        Try
            Dim DestinationFolder As String

            ' A rollback swaps the source and destination of the forward move. Example: with
            ' filesArchived True, the forward move goes to active, and the rollback moves it from
            ' active back to archive.
            If rollback Then
                If filesArchived Then
                    DestinationFolder = "archive/"
                    statusFolder = "active/"
                Else
                    DestinationFolder = "active/"
                    statusFolder = "archive/"
                End If
            Else
                If filesArchived Then
                    DestinationFolder = "active/"
                Else
                    DestinationFolder = "archive/"
                End If
            End If

            'Ensure that the destination folder exists
            newFolder("", DestinationFolder, False, True)

            Dim clientNode As String = serverOptions.getClientNode(clientID, clientName, False)
            Dim projectNode As String = serverOptions.getProjectNode(projectNumber, projectName, False)

            'If the client folder is being used with this project, then we have
            'to make sure the DestinationFolder path has the client name to move the folder into.
            If serverOptions.clientFolder <> WebDAVServerOptions.ClientOption.NOT_USED Then
                newFolder(DestinationFolder, clientNode, False, True)
            End If

            ' Moves the project folder from the current status folder to the same client and
            ' project path under the destination.
            moveSuccessful = moveFolder(statusFolder & pathEndsWith(clientNode, False) & projectNode, "", DestinationFolder & pathEndsWith(clientNode, False) & projectNode, WebDAV.OverwriteOption.REPLACE, False)
        Catch ex As Exception
            writeToLog("Error in archiveToggle: " & ex.Message & "; Call Stack: " & ex.StackTrace)
            moveSuccessful = False
        End Try

        ' A failed forward move starts one rollback. The rollback call itself never recurses, and
        ' any exception it raises is discarded.
        If Not rollback Then
            If Not moveSuccessful Then
                'Since we didn't successfully move the files, we're going to move them just the way they were...
                Try
                    Call archiveToggle(True)    'Rollback!
                Catch ex As Exception
                    'Do nothing
                End Try
            End If
        End If

        Return moveSuccessful
    End Function

    'If reviewDeliverableKey = 0, then return the path to the "reviews" folder in the root of the disc.

    Private Function getDeliverablePath(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long) As String
        ' Example: keys (5, 7) give "reviews/5/7", (5, 0) give "reviews/5", and (0, 0) give
        ' "reviews".
        Dim path As String = "reviews"

        If reviewRoundKey > 0 Then
            Return pathEndsWith(path, False) & CStr(reviewDeliverableKey) & "/" & CStr(reviewRoundKey)
        Else
            If reviewDeliverableKey > 0 Then
                Return pathEndsWith(path, False) & CStr(reviewDeliverableKey)
            Else
                Return path
            End If
        End If
    End Function

    Public Overrides Sub clearReviewFolder(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long)
        ' With both keys at zero this deletes the whole reviews folder.
        deleteFolder(getDeliverablePath(reviewDeliverableKey, reviewRoundKey), False)
    End Sub

    Public Overrides Function generateReviewFile(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal filePath As String, ByVal isURL As Boolean, ByVal reviewRoundFileKey As Long, ByVal prevResponse As GenerateReviewResponse) As GenerateReviewResponse
        Dim fr As WebDAVReview = New WebDAVReview(Me)

        Return fr.generateReviewFile(reviewDeliverableKey, reviewRoundKey, filePath, isURL, reviewRoundFileKey, prevResponse, generateImages)
    End Function

    Public Function getRoundFolder(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long) As WebDAVListItem
        Dim path As String = getDeliverablePath(reviewDeliverableKey, reviewRoundKey)
        Dim roundFolder As WebDAVListItem = getFolder(path, False)

        ' The round path is stored in id so that createSourceFolder and copySourceFileToRound can
        ' build keys beneath it.
        roundFolder.id = path

        Return roundFolder
    End Function

    Public Function createSourceFolder(roundFolder As WebDAVListItem) As String
        ' Returns the path only; no request is made here.
        Return pathEndsWith(roundFolder.id, False) & "source"
    End Function

    Public Function copyReviewFileToSource(ByVal filePath As String, ByVal sourceFolderID As String, ByVal reviewRoundFileKey As Long) As String
        Dim parPath As String = ""
        Dim newFileName As String = ""
        Dim charPos As Integer = filePath.LastIndexOf("/")

        ' Keeps the file's relative folder under the source folder. Example: "sub/a.pdf" is copied
        ' to the key formed from sourceFolderID, "sub" and "a.pdf".
        If charPos >= 0 And charPos < filePath.Length Then
            parPath = filePath.Substring(0, charPos)
            newFileName = filePath.Substring(charPos + 1)
        Else
            newFileName = filePath
        End If

        Dim response As InternalMoveCopyResponse

        ' The source is resolved against the project path and the destination is taken as
        ' absolute. REPLACE overwrites an earlier copy of the same file.
        response = internalMoveCopy(moveCopyMode.COPY, "resource", getFullPath(filePath, True), pathEndsWith(sourceFolderID, False) & pathEndsWith(parPath, False) & newFileName, , WebDAV.OverwriteOption.REPLACE, True, False)

        If response.success Then
            Return pathEndsWith(sourceFolderID, False) & pathEndsWith(parPath, False) & newFileName
        Else
            Return ""
        End If
    End Function

    Public Sub copySourceFileToRound(ByVal roundFolder As WebDAVListItem, ByVal sourceFileID As String, ByVal newFileName As String)
        internalMoveCopy(moveCopyMode.COPY, "resource", sourceFileID, pathEndsWith(roundFolder.id, False) & newFileName, , WebDAV.OverwriteOption.REPLACE, False, False)
    End Sub

    Public Function sourceFileDownloadURL(ByVal sourceFileID As String, Optional ByVal isForDeliverable As Boolean = False) As String
        Return getDownloadLink(sourceFileID)
    End Function

    Public Overridable Function sourceFileDownload(ByVal sourceFileID As String, ByVal localFilePath As String) As Boolean
        Dim rh As Dictionary(Of String, String)
        Dim getURL As String

        ' The signed headers filled into rh here must go with the GET request, because the URL by
        ' itself carries no signature.
        getURL = prepareS3Request("GET", sourceFileID, rh)

        Dim dl As Download = New Download()

        Return dl.DownloadFile(getURL, "GET", rh, localFilePath, False)
    End Function

    Public ReadOnly Property classPerformsDownload As Boolean
        Get
            ' Both properties return a fixed True.
            Return True
        End Get
    End Property

    Public ReadOnly Property classPerformsUpload As Boolean
        Get
            Return True
        End Get
    End Property

    Public Function reviewFileUploadURL(ByVal roundfolderID As String) As String
        Return ""
    End Function

    Public Overridable Function reviewFileUpload(ByVal roundFolderID As String, ByVal localFilePath As String) As Boolean
        Dim onlyFileName As String = ""
        ' Only the part after the last backslash is kept, so the upload key holds the local file
        ' name without its folders.
        Dim charPos As Integer = localFilePath.LastIndexOf("\")

        If charPos >= 0 And charPos < localFilePath.Length Then
            onlyFileName = localFilePath.Substring(charPos + 1)
        Else
            onlyFileName = localFilePath
        End If

        Dim rh As Dictionary(Of String, String)
        Dim uploadURL As String

        uploadURL = prepareS3Request("PUT", pathEndsWith(roundFolderID, False) & onlyFileName, rh)

        Dim upld As Upload = New Upload()

        Return upld.UploadFile(uploadURL, "PUT", rh, localFilePath)
    End Function

    Public Sub appendReviewError(ByVal message As String) Implements IReview.appendReviewError
        appendError(message, "", 0, "")
    End Sub

    Public Overrides Function getReviewRoundFileURL(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal fileName As String, Optional ByVal inSourceFolder As Boolean = False, Optional includeExtension As Boolean = False, Optional ByRef metadata As Fluorine.ASObject = Nothing) As String
        Dim parPath As String = getDeliverablePath(reviewDeliverableKey, reviewRoundKey)

        If inSourceFolder Then parPath = parPath & "/source"

        parPath = parPath & "/" & fileName

        Dim fileExtension As String = ""

        If includeExtension Then
            Dim charPos As Integer = fileName.LastIndexOf(".")

            If charPos >= 0 And charPos < fileName.Length Then
                fileExtension = fileName.Substring(charPos)
            End If
        End If

        ' Only Office Open XML files in the source folder, and only for requests that
        ' u.isRequestFromPlatinum accepts, are served from a copy on local disk; everything else
        ' gets a signed S3 link.
        If inSourceFolder And (fileExtension.ToLower = ".docx" Or fileExtension.ToLower = ".xlsx" Or fileExtension.ToLower = ".pptx") And u.isRequestFromPlatinum Then
            Dim destPath As String

            'We'll assume we can use the local path (ie. only for Platinum)
            destPath = u.EndsWith(u.GetAppSetting("BoxDownloadPath"), "\") & companyKey & "\" & parPath.Replace("/", "\")

            Try
                ' A file name with relative segments such as ".." could resolve outside the
                ' company folder; such paths get Nothing.
                If Not isInsideFolder(u.EndsWith(u.GetAppSetting("BoxDownloadPath"), "\") & companyKey, destPath) Then
                    Return Nothing
                End If

                If IO.File.Exists(destPath) Then
                    Return getLocalDownloadURL(destPath)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing  'Can't get to the local file due to rights, most likely
            End Try
        Else
            'Amazon doesn't work with Google Docs so we cannot get the URL client side.
            Return getDownloadLink(parPath)
        End If
    End Function

    Private Function getLocalDownloadURL(ByVal downloadPath As String) As String
        ' userKey, companyKey and the local path are joined with pipes and passed through
        ' EncryptQS into the query string of the download page.
        Return u.EndsWith(u.OverrideBlank(u.GetAppSetting("PlatinumPath"), u.EndsWith(u.GetAppSetting("PublicSiteAddress"), "/") & "platinum"), "/") & "downloadDeliverableFile.aspx?" & u.EncryptQS(CStr(userKey) & "|" & CStr(companyKey) & "|" & downloadPath)
    End Function

    Public Function downloadFileToOurServer(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal fileName As String, Optional ByVal inSourceFolder As Boolean = False) As String
        Dim parPath As String = getDeliverablePath(reviewDeliverableKey, reviewRoundKey)

        If inSourceFolder Then parPath = parPath & "/source"

        ' The local folder mirrors the S3 path under the download-path setting and the company
        ' key, with "/" turned into "\".
        Dim destPath As String = u.EndsWith(u.GetAppSetting("BoxDownloadPath"), "\") & companyKey & "\" & parPath.Replace("/", "\")

        u.FolderExists(destPath, True)

        parPath = parPath & "/" & fileName

        Try
            ' The same containment check as above is applied before any file is written.
            If Not isInsideFolder(destPath, destPath & "/" & fileName) Then
                Return ""
            End If

            Dim rh As Dictionary(Of String, String)
            Dim getURL As String

            'Try the appropriate URL
            getURL = prepareS3Request("GET", parPath, rh)

            'Instead of a redirect, we're going to pull the file from Amazon, put it on
            'our server, and provide the direct URL
            Dim dl As Download = New Download()

            ' On success the returned URL points to the local copy instead of S3; any failure or
            ' exception returns "".
            If dl.DownloadFile(getURL, "GET", rh, destPath & "/" & fileName, False) Then
                Return getLocalDownloadURL(destPath & "\" & fileName.Replace("/", "\"))
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Overrides Function search(searchText As String, Optional searchAllProjects As Boolean = False) As Array
        'We don't need Amazon to perform search requests!
    End Function

    Public Overrides Function getAttachmentURL(path As String, fileName As String, fileID As String) As String
        'We don't need Amazon to handle this one either!
    End Function

    Public Overrides Function getAttachmentList(Optional entity As String = "", Optional entityKey As String = "") As Array
        'We don't need Amazon to get the list - just a just to fulfill abstract requirement
    End Function

    Public Function getAttachments(ByVal path As String) As System.Array
        'The Amazon path comes in as projectRoot/Attachments/
        'The path passed into this function is the attExtFunction
        Dim rtnList As WebDAVListItem = getFolder(pathEndsWith("attachments", False) & path, False)
        Dim al As ArrayList = New ArrayList()

        If rtnList.hasChildren Then
            For Each child As WebDAVListItem In rtnList.children
                With child
                    ' Only files are returned; subfolders under the attachment path are left out.
                    If .type = WebDAVListItem.ListItemType.FILE Then al.Add(.getRowObject)
                End With
            Next
        End If

        Return al.ToArray
    End Function

    Public Function getAttachment(ByVal path As String, ByVal fileName As String) As System.Array
        'The Amazon path comes in as projectRoot/Attachments/
        'The path passed into this function is the attExtFunction
        Dim rtnList As WebDAVListItem = getFolder(pathEndsWith("attachments", False) & path, False)
        Dim al As ArrayList = New ArrayList()

        If rtnList.hasChildren Then
            For Each child As WebDAVListItem In rtnList.children
                With child
                    ' The match is on the exact name, so at most the entries with that name are
                    ' returned.
                    If .type = WebDAVListItem.ListItemType.FILE And .name = fileName Then al.Add(.getRowObject)
                End With
            Next
        End If

        Return al.ToArray
    End Function

    Public Function calcAmazonPolicy(key As String) As AmazonPolicy
        Dim ap As AmazonPolicy = New AmazonPolicy()
        Dim policyJSON As String

        ' The POST policy expires at noon UTC on the last day of the following year. It limits
        ' uploads to this bucket, to keys starting with the given prefix, and to private objects
        ' that return status 200.
        policyJSON = "{'expiration': '" & CStr(Now.Year + 1) & "-12-31T12:00:00.000Z','conditions': [{'bucket': '" & bucketName & "'},['starts-with', '$key', '" & key & "'],{'success_action_status': '200'},{'acl': 'private'}]}"

        Dim hlp As Helper = New Helper()

        ap.policy = hlp.StringToBase64(policyJSON)

        Dim hmacObj As Chilkat.Crypt2 = New Chilkat.Crypt2()

        With hmacObj
            .UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
            .EncodingMode = "Base64"
            .HashAlgorithm = "sha1"

            .SetHmacKeyString(secretAccessKey)

            ' The signature is the Base64 HMAC-SHA1 of the Base64 policy, keyed with the secret
            ' access key. The policy and signature are sent together.
            ap.signature = .HmacStringENC(ap.policy)
        End With

        Return ap
    End Function

    Public Overrides Function setPath(path As String) As String
        ' Prefixes rootPath with a separator; an empty rootPath leaves the path unchanged.
        If rootPath.Length > 0 Then
            Return u.EndsWith(rootPath, "/") & path
        Else
            Return path
        End If
    End Function

    ''' <summary>
    ''' The S3 key of a storage path; DORLEMEXAmazonWebDAV puts the company's folder before it.
    ''' </summary>
    Protected Overridable Function keyName(ByVal path As String) As String
        Return path
    End Function

    Private Function makeS3Request(ByVal requestMethod As String, ByVal path As String, Optional ByRef extraRequestHeaders As Dictionary(Of String, String) = Nothing, Optional ByVal sendData As String = "") As Boolean
        ' prepareS3Request fills extraRequestHeaders by reference, so the same signed headers
        ' reach MakeRequest.
        Return s3Rest.MakeRequest(prepareS3Request(requestMethod, path, extraRequestHeaders), requestMethod, extraRequestHeaders, sendData)
    End Function

    Private Function prepareS3Request(ByVal requestMethod As String, ByVal path As String, Optional ByRef extraRequestHeaders As Dictionary(Of String, String) = Nothing) As String
        Dim getURL As String
        Dim authorizationValue As String

        ' Paths are URL-decoded before signing, so encoded characters such as "%20" turn into the
        ' literal characters in the key.
        path = server.UrlDecode(path)

        getURL = s3Rest.BuildS3RequestURL(True, URL, bucketName, keyName(path), "")

        'Need to add the x-amz-date
        addRequestHeader(extraRequestHeaders, "x-amz-date", DateTime.UtcNow.ToString("r"))

        authorizationValue = s3Rest.GetS3AuthorizationValue(getURL, requestMethod, extraRequestHeaders, accessKey, secretAccessKey)
        ' Dictionary.Add throws on a key that is already present, so each request needs a new
        ' header dictionary. Reusing one across two requests would fail on x-amz-date.
        addRequestHeader(extraRequestHeaders, "Authorization", authorizationValue)

        Return getURL
    End Function

    Private Sub addRequestHeader(ByRef requestHeaders As Dictionary(Of String, String), ByVal key As String, ByVal value As String)
        ' Creates the dictionary when the caller passes Nothing; since it is ByRef, the caller's
        ' variable then holds the headers.
        If requestHeaders Is Nothing Then
            requestHeaders = New Dictionary(Of String, String)
        End If

        requestHeaders.Add(key, value)
    End Sub

    Private Function objectExists(ByVal path As String) As Boolean
        makeS3Request("HEAD", path)

        ' Any status other than 404, including errors such as 403, counts as existing.
        Return (s3Rest.ResponseStatusCode <> 404)
    End Function

    Private Function isInsideFolder(ByVal baseFolder As String, ByVal candidatePath As String) As Boolean
        ' GetFullPath resolves relative segments before the prefix check. The check ignores case
        ' to match Windows file names.
        Dim basePath As String = IO.Path.GetFullPath(u.EndsWith(baseFolder, "\").Replace("\"c, IO.Path.DirectorySeparatorChar))
        Dim fullPath As String = IO.Path.GetFullPath(candidatePath.Replace("\"c, IO.Path.DirectorySeparatorChar))

        Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function safeAmazonFolder(ByVal name As String) As String
        Return name.Replace(" ", "_")
    End Function

    Private Function getParentPath(ByVal path As String) As String
        ' One trailing slash is removed first, so a folder path gives its parent. Example: "a/b/"
        ' gives "a", and "file" gives "".
        If path.EndsWith("/") Then path = path.Substring(0, path.Length - 1)

        Dim parPath As String = ""
        Dim charPos As Integer = path.LastIndexOf("/")

        If charPos >= 0 And charPos < path.Length Then
            parPath = path.Substring(0, charPos)
        End If

        Return parPath
    End Function
End Class

''' <summary>
''' Carries the Base64 upload policy and its signature from calcAmazonPolicy to the caller.
''' </summary>
Public Class AmazonPolicy
    Public signature As String = ""
    Public policy As String = ""
End Class
