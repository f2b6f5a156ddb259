Imports com.TheSilentGroup.Fluorine
Imports System.Web
Imports nsoftware.IPWorksSSL
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports System.IO
Imports System.Threading.Thread
Imports System.Web.UI


''' <summary>
''' Connects the shared WebDAV-style base to the Box REST API. Folders and files are addressed
''' either by a Box id or by a slash path, which is walked from the Box root one name at a time.
''' Methods pass paths to each other in the "id|path" form that formatPath builds and BoxPath reads.
''' Every request goes through callServer with authHeader; when a response is unauthorized, the
''' caller refreshes through getNewAccessCode and calls itself again. The class also implements
''' IReview, keeping review deliverable and round folders in step with folder ids stored in database
''' tables.
''' </summary>
Public Class BoxWebDav
    Inherits ThirdPartyWebDAV
    Implements IReview

    ''' <summary>
    ''' Endpoint roots come from settings, with the public Box endpoints as defaults. URL ends in
    ''' "/", so callers append relative paths such as "folders/" or "files/" to it directly.
    ''' </summary>
    Public Shared ReadOnly TOKEN_URL As String = setting("BoxTokenURL", "https://app.box.com/api/oauth2/token")
    Public Shared ReadOnly URL As String = setting("BoxAPIURL", "https://api.box.com/2.0/")
    Public Shared ReadOnly UPLOAD_URL As String = setting("BoxUploadURL", "https://upload.box.com/api/2.0/files/content")
    ''' <summary>
    ''' Sent in the form bodies of validateAuthCode and refreshAccessCode, since both OAuth grants
    ''' need the client id and secret.
    ''' </summary>
    Public Const CLIENT_ID As String = "<BOX_CLIENT_ID>"
    Public Const CLIENT_SECRET As String = "<BOX_CLIENT_SECRET>"

    ''' <summary>
    ''' One node in an in-memory tree of folder names below the Box root. getFolderByPath uses it to
    ''' skip listing requests for path segments already resolved on this instance.
    ''' </summary>
    Private Class CacheItem
        Public folderName As String
        Public folder As WebDAVListItem
        ''' <summary>
        ''' Keyed by child folder name with the Hashtable's default string comparison, so lookups
        ''' are case-sensitive; the values are CacheItem nodes.
        ''' </summary>
        Public children As Hashtable
        Sub New()
            children = New Hashtable
        End Sub

        ''' <summary>
        ''' Returns the node for the name, first creating and storing an empty one when it is
        ''' missing, so a walk down the tree never meets Nothing. A node created here has no folder
        ''' until addFolderIDToCache sets one.
        ''' </summary>
        Public Function getChild(ByVal folderName As String) As CacheItem
            If children.Contains(folderName) Then
                getChild = CType(children(folderName), CacheItem)
            Else
                getChild = New CacheItem
                getChild.folderName = folderName
                children.Add(folderName, getChild)
            End If
        End Function

        ''' <summary>
        ''' Lets a caller test for a node without the side effect of getChild creating it.
        ''' </summary>
        Public Function containsChild(ByVal folderName As String) As Boolean
            containsChild = children.Contains(folderName)
        End Function
    End Class

    ''' <summary>
    ''' Parses the "id|path" strings that formatPath produces. "123|Projects/Acme" gives id 123 and
    ''' path "Projects/Acme". "Projects/Acme", with no pipe, keeps id -1 and uses the whole string
    ''' as the path. "1|a|b" splits into three parts, so id stays -1 and path stays empty.
    ''' </summary>
    Private Class BoxPath
        Public path As String
        ''' <summary>
        ''' -1 means no id was supplied and the item has to be found by path. 0 is the Box root,
        ''' which is why getFolder tests id &gt;= 0 rather than &gt; 0.
        ''' </summary>
        Public id As Long
        Dim u As Utilities
        Sub New(ByVal path As String)
            Me.path = ""
            id = -1
            u = New Utilities
            If path.IndexOf("|") >= 0 Then
                Dim aPath() As String = path.Split("|")
                If aPath.Length = 2 Then
                    id = u.OverrideBlank(aPath(0), -1, "")
                    Me.path = u.OverrideBlank(aPath(1))
                End If
            Else
                Me.path = path
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Rebuilt from storage by authenticate, keyed by serverOptions.webDavServerKey; getSharedLink
    ''' also reads its accessToken directly.
    ''' </summary>
    Dim token As BoxToken
    ''' <summary>
    ''' Bearer value placed in authHeader; it changes only inside authenticate.
    ''' </summary>
    Dim accessToken As String
    ''' <summary>
    ''' Set by loadSession, so the Rights lookup runs at most once per instance, on the first
    ''' shared-link request.
    ''' </summary>
    Dim userSessionLoaded As Boolean = False
    ''' <summary>
    ''' Access level requested for new shared links; it stays OPEN unless loadSession finds a
    ''' customization.
    ''' </summary>
    Dim sharedLinkOption As companySharedLinks = companySharedLinks.OPEN
    Dim boxSSO As Boolean = False
    ''' <summary>
    ''' Holds the value from the last sourceFileDownloadURL call, so later getSharedLink calls on
    ''' the same instance also take the SSO branch while it is True and boxSSO is on.
    ''' </summary>
    Dim bIsForDeliverable As Boolean = False
    ''' <summary>
    ''' Counts refresh attempts over the whole instance. getNewAccessCode gives up once the count
    ''' passes 2, and nothing in this class resets it, which also bounds the self-retrying calls
    ''' made on unauthorized responses.
    ''' </summary>
    Dim accessCodeCounter As Short = 0
    ''' <summary>
    ''' Every Box response body is appended here, serialized and followed by a dashed separator, and
    ''' is exposed through rawResponse for diagnostics.
    ''' </summary>
    Dim _rawResponse As String = ""
    ''' <summary>
    ''' When True, getFolderByPath reuses folderIDCache nodes instead of listing;
    ''' getReviewRoundFileURL switches it on.
    ''' </summary>
    Public cacheFolders As Boolean = False
    ''' <summary>
    ''' Root of the name tree; its own folder is never set, only the folders of its descendants.
    ''' </summary>
    Dim folderIDCache As New CacheItem

    ''' <summary>
    ''' Yields a whole header line, not just the token value, and is passed in that form to
    ''' callServer, to WebClient.Headers.Add and to the upload component.
    ''' </summary>
    Private ReadOnly Property authHeader As String
        Get
            Return "Authorization: Bearer " & accessToken
        End Get
    End Property

    ''' <summary>
    ''' Mapped by getSharedLink to the "open", "company" and "collaborators" access values sent to
    ''' Box.
    ''' </summary>
    Private Enum companySharedLinks As Integer
        OPEN = 1    'anyone with the link can view
        COMPANY = 2  'only people in your company can view
        COLLABORATORS = 3   'need to be collaborator
    End Enum

    ''' <summary>
    ''' Upper bound on the manual redirect hops callServer follows when allowAutoRedirect is False.
    ''' </summary>
    Const maxRedirects As Integer = 5

    'https://app.box.com/developers/services

    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As System.Web.HttpServerUtility, ByVal serverOptions As WebDAVServerOptions, Optional ByRef response As ASObject = Nothing)
        MyBase.New(userKey, companyKey, server, serverOptions, response)

        ' ServicePointManager.SecurityProtocol is process-wide, so this limits every connection
        ' made through .NET's ServicePointManager in the application domain, such as the WebClient
        ' download below, to TLS 1.0 or 1.2.
        System.Net.ServicePointManager.SecurityProtocol = (System.Net.SecurityProtocolType.Tls _
Or System.Net.SecurityProtocolType.Tls12)
    End Sub

    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As System.Web.HttpServerUtility, ByRef response As ASObject,
                   ByVal projectKey As Long, ByVal serverOptions As WebDAVServerOptions, Optional ByVal projectNumber As String = "",
                   Optional ByVal projectName As String = "", Optional ByVal clientID As String = "", Optional ByVal clientName As String = "", Optional ByVal projectFilesArchived As Short = -1)
        MyBase.New(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)

        ' Repeated here because this constructor does not chain to the other one.
        System.Net.ServicePointManager.SecurityProtocol = (System.Net.SecurityProtocolType.Tls _
Or System.Net.SecurityProtocolType.Tls12)
    End Sub

    ''' <summary>
    ''' Reloads the stored token and reports whether that yields a different, non-empty access
    ''' token. It returns False when the reloaded token equals the one already in use, so a token
    ''' written to storage by another request counts as success and a stale one does not.
    ''' </summary>
    Protected Overrides Function authenticate() As Boolean
        Dim aToken As String = accessToken
        token = New BoxToken(serverOptions.webDavServerKey)
        accessToken = CStr(token.accessToken)
        If accessToken = aToken Then
            Return False
        Else
            Return accessToken.Length > 0
        End If
    End Function

    ''' <summary>
    ''' Recovers from an unauthorized response. The first step rereads storage, and if the token
    ''' there differs it is used as is. Otherwise token.getNewToken runs and authenticate reloads
    ''' again; the result says whether that produced a different, non-empty token.
    ''' </summary>
    Private Function getNewAccessCode() As Boolean
        accessCodeCounter += 1
        If accessCodeCounter > 2 Then Return False 'we already tried after being unauthorized - do not try again
        If authenticate() Then
            'we got an access code from the DB...so it wasn't expired yet. Something else happened...no need to get a new access code
            Return True
        Else
            'get new access code
            token.getNewToken()
            Return authenticate()
        End If
    End Function

    ''' <summary>
    ''' Lets a caller holding a possibly expired token get the current one. A refresh is attempted
    ''' only when the caller's token matches the one in use; every path returns accessToken,
    ''' refreshed or not.
    ''' </summary>
    Public Function getCurrentAccessCode(ByVal accessCodeIn As String) As String
        If accessToken = accessCodeIn Then
            If getNewAccessCode() Then Return accessToken
            Return accessToken
        Else
            Return accessToken
        End If
    End Function

    Private Sub addRawResponse(ByVal resp As ASObject)
        Dim j As New Converters.WJsonSerializer
        ' Dates are written as yyyy-MM-ddTHH:mm:ss, the same format callServer uses for JSON
        ' request bodies.
        _rawResponse &= j.SerializeASObject(resp, "yyyy'-'MM'-'dd'T'HH':'mm':'ss") & vbCrLf & "---------------------------" & vbCrLf & vbCrLf
    End Sub

    ''' <summary>
    ''' Exposes everything addRawResponse has collected since this instance was created; nothing in
    ''' this class clears it.
    ''' </summary>
    Public Overrides ReadOnly Property rawResponse As String
        Get
            Return _rawResponse
        End Get
    End Property

    ''' <summary>
    ''' Builds the "id|path" form that BoxPath reads: formatPath("Projects/Acme", "77") gives
    ''' "77|Projects/Acme". Without an id the result starts with a bare pipe.
    ''' </summary>
    Public Overrides Function formatPath(ByVal path As String, Optional ByVal id As String = "") As String
        Return id & "|" & path
    End Function

    ''' <summary>
    ''' Lists one folder as row objects. Files are always included; a subfolder is left out when its
    ''' path under bPath.path is in the exclusion table from secList. When the folder can't be found
    ''' and createMissingFolder is set, the path is created once through handleMissingFolder and the
    ''' listing runs again.
    ''' </summary>
    Public Overrides Function getFolderItems(ByVal path As String, Optional ByVal createMissingFolder As Boolean = True, Optional ByVal ignoreGeneralErrors As Boolean = False) As System.Array
        Dim bPath As New BoxPath(path)
        Dim folder As WebDAVListItem = getFolder(bPath)
        If Not folder Is Nothing Then
            ' Hands the resolved Box folder id back to the caller through the shared response
            ' object.
            If Not response Is Nothing Then response("folderID") = folder.id
            Dim excludedFolderList As Hashtable = secList.getFolderExcludedHashTable(bPath.path)
            Dim aList As New ArrayList
            If folder.hasChildren Then
                Dim include As Boolean
                For Each item In folder.children
                    With item
                        If .type = WebDAVListItem.ListItemType.FOLDER Then
                            ' Exclusion keys are full folder paths: the parent path normalized by
                            ' pathEndsWith with False, followed by the child's name.
                            include = Not excludedFolderList.Contains(pathEndsWith(bPath.path, False) & .name)
                        Else
                            include = True
                        End If

                        If include Then aList.Add(.getRowObject)
                    End With
                Next
            End If

            Return aList.ToArray
        Else
            If createMissingFolder Then
                ' missingFolderRan is set before the attempt, so only one creation attempt is made
                ' for the life of the instance. This also stops the recursive call below from
                ' looping when creation succeeds but the folder still can't be read.
                If Not missingFolderRan Then
                    missingFolderRan = True
                    If handleMissingFolder(path).Length > 0 Then Return getFolderItems(path, createMissingFolder)
                End If
            End If
            ' A folder that is still missing gives an empty array, not Nothing, so callers can
            ' iterate the result.
            Return New ArrayList().ToArray()
        End If

    End Function

    ''' <summary>
    ''' Fetches one file's metadata by id. When the file has no shared link, getSharedLink is
    ''' called, so reading an unshared file makes a second request that creates a link.
    ''' </summary>
    Private Overloads Function getFileInfo(ByVal fileID As String) As WebDAVListItem
        ' The field list includes shared_link and parent, so downloadURL and parentID can be
        ' filled without further calls.
        Dim rObj As BoxResponse = callServer(URL & "files/" & fileID & "?fields=id,name,type,size,modified_at,item_collection,shared_link,parent", "", , authHeader,,,, "https://dl.boxcloud.com")
        addRawResponse(rObj.resp)
        If rObj.unauthorized Then
            If Not getNewAccessCode() Then Return Nothing
            Return getFileInfo(fileID)
        End If
        Dim o As ASObject = rObj.resp
        Dim fileItem As New WebDAVListItem
        With fileItem
            .id = u.OverrideBlank(o("id"))
            .name = u.OverrideBlank(o("name"))
            .type = WebDAVListItem.ListItemType.FILE
            .size = u.OverrideBlank(o("size"), 0, "") 'it returned null which could not be set to a long
            .lastModified = o("modified_at")
            .downloadURL = getDownloadURLFromSharedLink(o("shared_link"))
            If .downloadURL.Length = 0 Then .downloadURL = getSharedLink(.id)
            ' The response may have no parent object; parentID is then left unset.
            If Not o("parent") Is Nothing Then
                .parentID = o("parent")("id")
            End If
        End With
        Return fileItem
    End Function

    ''' <summary>
    ''' Returns the row object for a file described by a row. With a folderID, it lists that folder
    ''' and matches the id among the files; only the first page of up to 1000 entries from
    ''' getFolderFromBox is searched. Without one, it fetches the file directly. Nothing comes back
    ''' when the row is Nothing or no file matches.
    ''' </summary>
    Public Overrides Function getFileInfo(ByVal item As ASObject) As ASObject
        If item Is Nothing Then Return Nothing
        Dim folderID As String = u.OverrideBlank(item("folderID"))
        Dim fileID As String = u.OverrideBlank(item("ID"))

        If folderID.Length > 0 Then
            Dim folder As WebDAVListItem = getFolderFromBox(folderID)
            For Each file In folder.children
                With file
                    If .type = WebDAVListItem.ListItemType.FILE Then
                        If fileID = .id Then Return .getRowObject
                    End If
                End With
            Next
        Else
            Return getFileInfo(fileID).getRowObject
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the flat list of folder choices. The first row is the root, labelled "[Root]" only
    ''' when useRootLabel is set, and buildFolderPathStrings adds the rows from the nested
    ''' hierarchy. On any exception the error is recorded and the function ends without a Return, so
    ''' the caller gets Nothing.
    ''' </summary>
    Public Overrides Function getFolderList(Optional ByVal path As String = "", Optional ByVal extraSpace As Boolean = False, Optional ByVal useRootLabel As Boolean = False) As System.Array
        Try
            Dim hs As System.Array = getFolderHierarchy(path)
            Dim aList As New ArrayList
            Dim o As New ASObject
            o("Path") = IIf(useRootLabel, "[Root]", "")
            o("Value") = ""
            ' The root row's id is that of whatever folder an empty relative path resolves to,
            ' which costs one more lookup.
            o("ID") = getFolderByPath("").id
            aList.Add(o)

            buildFolderPathStrings(aList, "", hs, extraSpace)
            Return aList.ToArray
        Catch ex As Exception
            appendError("Unable to build folder list for: " & path, "", 0, "")
            writeToLog("Error in getFolderList: " & ex.Message & "; Call Stack: " & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Walks the folder tree recursively and returns folder rows, each with its subfolders nested
    ''' under "children". Every level makes a separate getFolderItems call, so the cost grows with
    ''' the number of folders. On an exception the error is logged and the function returns Nothing.
    ''' </summary>
    Protected Overrides Function getFolderHierarchy(ByVal path As String) As System.Array
        Dim rootList As New ArrayList
        Dim bPath As New BoxPath(path)
        Try
            ' While walking, missing folders are created and general errors are ignored (both
            ' flags True).
            Dim fItems As Array = getFolderItems(path, True, True)

            For Each fi As ASObject In fItems
                If fi("Type") = "folder" Then
                    rootList.Add(fi)
                    ' The child path carries the child's id, so the recursive call finds the
                    ' folder by id instead of walking the path again from the root.
                    Dim subFList As System.Array = getFolderHierarchy(formatPath(pathEndsWith(bPath.path, False) & u.OverrideBlank(fi("Name")), u.OverrideBlank(fi("ID"))))
                    If subFList.Length > 0 Then
                        fi("children") = subFList
                    End If
                End If
            Next

            Return rootList.ToArray
        Catch ex As Exception
            appendError("Unable to get folder hierarchy for: " & path, "", 0, "")
            writeToLog("Error in getFolderHierarchy: " & ex.Message & "; Call Stack: " & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Walks the path from startFolderID, by default "0", the Box root, and creates each segment
    ''' that doesn't exist yet. It returns the id of the last folder, startFolderID itself when the
    ''' full path is empty, or "" when a folder just found or created can't be fetched.
    ''' </summary>
    Private Function handleMissingFolder(ByVal path As String, Optional ByVal relativePath As Boolean = True, Optional ByVal startFolderID As String = "0") As String
        Dim bPath As New BoxPath(path)
        Dim folder As WebDAVListItem = getFolderFromBox(startFolderID)

        Dim fPath As String = getFullPath(bPath.path, relativePath)
        If fPath.Length = 0 Then Return startFolderID

        Dim folderID As String = startFolderID
        Dim newFolderID As String
        Dim currentOffset As Long
        Dim counter As Integer
        ' Empty segments from leading, trailing or doubled slashes are skipped by the length test
        ' below.
        Dim aNodes() As String = fPath.Split("/")
        For i = 0 To aNodes.Length - 1
            If aNodes(i).Length > 0 Then
                newFolderID = ""
                currentOffset = 0
                counter = 0
                ' Listings are requested with limit=1000, so a full page means the name may be on
                ' a later page. Example: 2300 children with no match fetches offsets 1000 and then
                ' 2000; the last page holds 300 with no match, so the folder is created. The
                ' offset and counter caps bound the loop.
                Do While newFolderID.Length = 0 And currentOffset <= 100000 And counter <= 100
                    counter += 1
                    newFolderID = getFolderID(folder, aNodes(i))
                    If newFolderID.Length = 0 Then
                        Dim fCount As Integer
                        If Not folder.children Is Nothing Then fCount = folder.children.Length Else fCount = 0
                        If fCount >= 1000 Then
                            currentOffset += fCount
                            folder = getFolderFromBox(folderID, , currentOffset)
                        Else
                            ' Reached only on a short page, after every page has been checked.
                            ' folder.id is the same on every page, since each page is the same
                            ' folder fetched at another offset.
                            newFolderID = newFolderOnBox(folder.id, aNodes(i))
                            Exit Do
                        End If
                    End If
                Loop
                folderID = newFolderID
                ' Refetches the found or new folder so the next segment is searched among its
                ' children.
                folder = getFolderFromBox(folderID, False)
                If folder Is Nothing Then Return ""
            End If
        Next

        Return folder.id
    End Function

    ''' <summary>
    ''' Looks up by id when BoxPath carried one (0, the Box root, counts) and by path otherwise.
    ''' </summary>
    Private Function getFolder(ByVal bPath As BoxPath) As WebDAVListItem
        With bPath
            If .id >= 0 Then
                Return getFolderFromBox(.id, False)
            Else
                Return getFolderByPath(.path)
            End If
        End With
    End Function

    ''' <summary>
    ''' Records a resolved folder in folderIDCache under the first stackIndex+1 path segments,
    ''' creating intermediate nodes and skipping empty segments. With nodes ("Acme","Job1","Art")
    ''' and stackIndex 1, it walks root, Acme, Job1 and sets Job1's folder.
    ''' </summary>
    Private Sub addFolderIDToCache(ByVal pathNodes() As String, ByVal stackIndex As Integer, ByVal folder As WebDAVListItem)
        If stackIndex >= pathNodes.Length Then Exit Sub
        Dim folderName As String = ""
        Dim cache As CacheItem = folderIDCache
        For i = 0 To stackIndex
            If pathNodes(i).Length > 0 Then
                folderName = pathNodes(i)
                cache = cache.getChild(folderName)
                If Not cache Is Nothing Then
                    If i = stackIndex Then cache.folder = folder
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resolves a path to a Box folder, or Nothing when any segment is missing; it never creates
    ''' folders. For relative paths, a folder id saved in the database for the whole path is tried
    ''' first. After that the path is walked segment by segment from the Box root, using cache nodes
    ''' while cacheFolders allows and listing requests otherwise.
    ''' </summary>
    Public Function getFolderByPath(ByVal path As String, Optional ByVal relativePath As Boolean = True) As WebDAVListItem
        ' The root is fetched even when a later step answers the lookup, because it is also where
        ' the segment walk starts.
        Dim folder As WebDAVListItem = getFolderFromBox(0)
        Dim fPath As String = getFullPath(path, relativePath)
        If fPath.Length = 0 Then Return folder 'return the root

        If relativePath Then
            'first, try looking up the path
            Dim aPathID As String = getFolderIDFromDB(fPath)
            ' A saved id is used only if that folder can still be fetched; otherwise the walk
            ' below runs.
            If aPathID.Length > 0 Then
                Dim fByID As WebDAVListItem = getFolderFromBox(aPathID, False)
                If Not fByID Is Nothing Then Return fByID
            End If
        End If


        Dim folderID As String = "0"
        Dim newFolderID As String
        Dim currentOffset As Long
        Dim counter As Integer
        Dim aNodes() As String = fPath.Split("/")
        Dim cache As CacheItem = folderIDCache
        ' saveToDB gates the use of the cache. Once one segment misses, it turns False, and every
        ' deeper segment is listed as well.
        Dim saveToDB As Boolean = cacheFolders
        For i = 0 To aNodes.Length - 1
            If aNodes(i).Length > 0 Then
                newFolderID = ""
                currentOffset = 0
                counter = 0
                If saveToDB And cache.containsChild(aNodes(i)) Then
                    cache = cache.getChild(aNodes(i))
                    folder = cache.folder
                    folderID = folder.id
                Else
                    saveToDB = False
                    ' Same paging rule as in handleMissingFolder, except that a short page without
                    ' a match ends the lookup with Nothing.
                    Do While newFolderID.Length = 0 And currentOffset <= 100000 And counter <= 100
                        counter += 1
                        newFolderID = getFolderID(folder, aNodes(i))
                        If newFolderID.Length = 0 Then
                            Dim fCount As Integer
                            If Not folder.children Is Nothing Then fCount = folder.children.Length Else fCount = 0
                            If fCount >= 1000 Then
                                currentOffset += fCount
                                folder = getFolderFromBox(folderID, , currentOffset)
                            Else
                                Return Nothing
                            End If
                        End If
                    Loop
                    folderID = newFolderID
                    folder = getFolderFromBox(folderID, False)
                    ' Each segment resolved by listing is written to the cache and, through
                    ' saveFolderIDToDB, to the database under its path prefix. That saved prefix
                    ' is what getFolderIDFromDB reads on later calls.
                    addFolderIDToCache(aNodes, i, folder)
                    saveFolderIDToDB(aNodes, i, folder.id)
                End If
            End If
        Next

        Return folder
    End Function

    ''' <summary>
    ''' Returns the id of the subfolder called name within folder, as getItem finds it, or "" when
    ''' there is none.
    ''' </summary>
    Public Function getFolderID(ByRef folder As WebDAVListItem, ByVal name As String) As String
        Return getItemID(folder, name, WebDAVListItem.ListItemType.FOLDER)
    End Function

    ''' <summary>
    ''' Reads the saved id for a path through sptBoxFolderIDGet, keyed by company and by the path
    ''' normalized with pathEndsWith and False. saveFolderIDToDB writes keys in that same form.
    ''' Returns "" when no row comes back.
    ''' </summary>
    Private Function getFolderIDFromDB(ByVal path As String) As String
        d.RemoveParameters(False)
        d.AddParameter("@CompanyKey", companyKey, 0, 0)
        d.AddParameter("@Path", pathEndsWith(path, False), 0, 0)
        Dim dr As DataRow = d.ExecuteDataRow("sptBoxFolderIDGet")
        If Not dr Is Nothing Then
            Return u.OverrideNull(dr("FolderID"))
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Joins segments 0 to stackIndex with "/" ("Acme/Job1/" for index 1), normalizes the result
    ''' and saves the id under that prefix for the company through sptBoxFolderIDUpdate.
    ''' </summary>
    Private Sub saveFolderIDToDB(ByVal pathNodes() As String, ByVal stackIndex As Integer, ByVal folderID As String)
        Dim fPath As String = ""
        For i = 0 To stackIndex
            fPath &= pathNodes(i) & "/"
        Next
        d.RemoveParameters(False)
        d.AddParameter("@CompanyKey", companyKey, 0, 0)
        d.AddParameter("@Path", pathEndsWith(fPath, False), 0, 0)
        d.AddParameter("@FolderID", folderID, 0, 0)
        d.ExecNonQuery("sptBoxFolderIDUpdate")
    End Sub

    ''' <summary>
    ''' Looks up a file id by folder id and name. Returns Nothing when the folder can't be fetched,
    ''' and "" when the file isn't in the first page of the listing.
    ''' </summary>
    Public Function getFileID(ByVal folderID As String, ByVal name As String) As String
        Dim folder As WebDAVListItem = getFolderFromBox(folderID, False)
        If Not folder Is Nothing Then
            Return getFileID(folder, name)
        End If
    End Function

    Private Function getFileID(ByVal folder As WebDAVListItem, ByVal name As String) As String
        Return getItemID(folder, name, WebDAVListItem.ListItemType.FILE)
    End Function

    ''' <summary>
    ''' Returns "" when getItem finds no item of that name and type in the folder's fetched
    ''' children.
    ''' </summary>
    Private Function getItemID(ByRef folder As WebDAVListItem, ByVal name As String, ByVal type As WebDAVListItem.ListItemType) As String
        Dim item As WebDAVListItem = getItem(folder, name, type)
        If Not item Is Nothing Then Return item.id Else Return ""
    End Function

    ''' <summary>
    ''' Prefixes the base path with serverOptions.rootPath, so project paths start from the
    ''' account's root folder.
    ''' </summary>
    Public Overrides Function setPath(ByVal path As String) As String
        Return pathEndsWith(serverOptions.rootPath, False) & MyBase.setPath(path)
    End Function

    ''' <summary>
    ''' Strips rootPath when the path begins with it; any other path comes back unchanged.
    ''' </summary>
    Public Overrides Function getRelativePath(ByVal path As String) As String
        If path.StartsWith(rootPath) Then
            Return path.Replace(rootPath, "")
        Else
            Return path
        End If
    End Function

    ''' <summary>
    ''' Fetches one page of a folder, up to 1000 entries starting at offset, and converts it through
    ''' createFolderItem; with deep, each subfolder on the page is fetched in its own request.
    ''' Returns Nothing on an error response, or when the refresh after an unauthorized response
    ''' fails.
    ''' </summary>
    Private Function getFolderFromBox(ByVal folderID As String, Optional ByVal deep As Boolean = False, Optional ByVal offset As Long = 0) As WebDAVListItem
        Dim rObj As BoxResponse = callServer(URL & "folders/" & folderID & "?limit=1000&offset=" & offset.ToString & "&fields=id,name,type,size,modified_at,item_collection,shared_link", ,, authHeader,,,, "https://dl.boxcloud.com")
        addRawResponse(rObj.resp)
        If rObj.hasError Then Return Nothing
        If rObj.unauthorized Then
            If Not getNewAccessCode() Then Return Nothing
            Return getFolderFromBox(folderID, deep, offset)
        End If
        Return createFolderItem(rObj.resp, deep)
    End Function

    ''' <summary>
    ''' Reads the user's customizations once. The checks run in order, so when both link
    ''' customizations are present, collaborators wins over company.
    ''' </summary>
    Sub loadSession()
        Dim rights As New Rights(userKey, companyKey, True)
        userSessionLoaded = True
        If rights.hasCustomization("boxcompanylinks") Then sharedLinkOption = companySharedLinks.COMPANY
        If rights.hasCustomization("boxcollaboratorlinks") Then sharedLinkOption = companySharedLinks.COLLABORATORS
        If rights.hasCustomization("boxsso") Then boxSSO = True
    End Sub

    ''' <summary>
    ''' Returns a URL that downloads the file. For deliverables with SSO on, it is the content
    ''' endpoint and a bearer header joined by a pipe. Otherwise the file's shared link is set to
    ''' the configured access level, e.g. {"shared_link":{"access":"company"}} under COMPANY, and
    ''' Box's download_url is returned.
    ''' </summary>
    Private Function getSharedLink(ByVal fileID As String) As String
        If Not userSessionLoaded Then loadSession()
        If bIsForDeliverable And boxSSO Then
            Return URL & "/files/" & fileID.ToString & "/content|Authorization: Bearer " & token.accessToken 'new link for each download; download via URL
        Else
            Dim o As New ASObject
            o("shared_link") = New ASObject
            Dim sAccess As String = "open"
            Select Case sharedLinkOption
                Case companySharedLinks.COMPANY
                    sAccess = "company"
                Case companySharedLinks.COLLABORATORS
                    sAccess = "collaborators"
                Case Else
                    sAccess = "open"
            End Select
            o("shared_link")("access") = sAccess
            Dim j As New Converters.WJsonSerializer
            Dim rObj As BoxResponse = callServer(URL & "files/" & fileID, o, HTTPService.HTTPMethod.HTTP_PUT, authHeader)
            addRawResponse(rObj.resp)
            If rObj.unauthorized Then
                If Not getNewAccessCode() Then Return ""
                Return getSharedLink(fileID)
            End If
            Return getDownloadURLFromSharedLink(rObj.resp("shared_link"))
        End If

    End Function

    ''' <summary>
    ''' Returns download_url from a shared_link object, or "" when the file has no shared link.
    ''' </summary>
    Private Function getDownloadURLFromSharedLink(ByVal sharedLink As ASObject) As String
        If Not sharedLink Is Nothing Then
            Return u.OverrideBlank(sharedLink("download_url"))
        Else
            Return ""
        End If
    End Function

    Public Overrides Function getDownloadLink(ByVal fileID As String, Optional ByVal forEmail As Boolean = False) As String
        Return getSharedLink(fileID)
    End Function

    ''' <summary>
    ''' For now we'll do files that are not versioned
    ''' </summary>
    Public Function uploadURL(ByVal authToken As String, ByVal folderID As String) As String
        Return UPLOAD_URL & authToken & "/" & folderID
    End Function

    ''' <summary>
    ''' Builds a list item from a folder JSON object. Without deep, each subfolder entry becomes an
    ''' item built from the entry alone; with deep, each is fetched, except id "0". Files get their
    ''' download URL from shared_link. children is set only when entries exist, so an empty folder
    ''' keeps Nothing there, which the paging loops test.
    ''' </summary>
    Private Function createFolderItem(ByVal folderNode As ASObject, Optional ByVal deep As Boolean = False) As WebDAVListItem
        Dim folder As New WebDAVListItem
        With folder
            .id = u.OverrideBlank(folderNode("id"))
            .name = u.OverrideBlank(folderNode("name"))
            .type = WebDAVListItem.ListItemType.FOLDER
        End With
        Dim aList As New ArrayList
        Dim fchildren As ASObject = folderNode("item_collection")
        If Not fchildren Is Nothing Then
            Dim children As System.Array = fchildren("entries")
            If Not children Is Nothing Then
                Dim folderID As String = ""
                Dim fitem As WebDAVListItem
                For Each node As ASObject In children
                    ' Entries without a type are treated as files.
                    If u.OverrideBlank(node("type"), "file") = "folder" Then
                        If deep Then
                            folderID = u.OverrideBlank(node("id"))
                            If folderID <> "0" Then aList.Add(getFolderFromBox(folderID))
                        Else
                            aList.Add(createFolderItem(node))
                        End If
                    Else
                        fitem = New WebDAVListItem
                        With fitem
                            .id = u.OverrideBlank(node("id"))
                            .name = u.OverrideBlank(node("name"))
                            .type = WebDAVListItem.ListItemType.FILE
                            .size = u.OverrideBlank(node("size"), 0, "") 'it returned null which could not be set to a long
                            .lastModified = node("modified_at")
                            .downloadURL = getDownloadURLFromSharedLink(node("shared_link"))
                            ' Each unshared file costs a request here and gets a shared link as a
                            ' side effect of listing its folder.
                            If .downloadURL.Length = 0 Then .downloadURL = getSharedLink(.id)
                        End With
                        aList.Add(fitem)
                    End If
                Next
            End If
        End If

        If aList.Count > 0 Then
            folder.children = aList.ToArray(GetType(WebDAVListItem))
        End If

        Return folder
    End Function

    ''' <summary>
    ''' Creates folderName under the folder given by path, first looking the parent up by path when
    ''' the argument has no id. A trailing "/" on the name is removed. Returns what newFolderOnBox
    ''' returns.
    ''' </summary>
    Public Overrides Function newFolder(ByVal path As String, ByVal folderName As String, Optional ByVal relativePath As Boolean = True, Optional ByVal ignoreError As Boolean = False) As String
        Dim bPath As New BoxPath(path)
        If bPath.id < 0 Then
            Dim parent As WebDAVListItem = getFolderByPath(bPath.path, relativePath)
            If Not parent Is Nothing Then bPath.id = parent.id
        End If
        Return newFolderOnBox(bPath.id, folderName.TrimEnd("/"))
    End Function

    ''' <summary>
    ''' POSTs {"name":..., "parent":{"id":...}} to folders. Returns the new id, or "-1" when the
    ''' response has no id or the token can't be refreshed; getRoundFolder treats "-1" as a cue to
    ''' look for an existing folder of that name.
    ''' </summary>
    Private Function newFolderOnBox(ByVal parentFolderID As Long, ByVal folderName As String) As String
        Dim o As New ASObject()
        o("name") = folderName
        o("parent") = New ASObject()
        o("parent")("id") = parentFolderID

        Dim rObj As BoxResponse = callServer(URL & "folders", o, HTTPService.HTTPMethod.HTTP_POST, authHeader)
        addRawResponse(rObj.resp)
        If rObj.unauthorized Then
            If Not getNewAccessCode() Then Return "-1"
            Return newFolderOnBox(parentFolderID, folderName)
        End If

        Return u.OverrideBlank(rObj.resp("id"), "-1")
    End Function

    ''' <summary>
    ''' Copies one item from this project's root to destWebDAV's root. A folder is created under the
    ''' destination and then filled recursively by copyFilesInFolders. A file is copied by id
    ''' through copyFile with REPLACE. Returns False, after logging, on any exception.
    ''' </summary>
    Public Overrides Function copyProjectFolderDialogNextItem(ByRef destWebDAV As WebDAV, ByRef item As ASObject) As Boolean
        Try
            writeToLog("Beginning copyProjectFolderDialogNextItem")
            destWebDAV.getFolderItems("", "", True, False) 'setup the root attributes
            writeToLog("copyProjectFolderDialogNextItem after destWebDAV.getFolderItems")
            Dim srcPath As String = getFullPath("", True)
            Dim destPath As String = destWebDAV.getFullPath("", True)

            writeToLog("copyProjectFolderDialogNextItem: srcPath = " & srcPath)
            writeToLog("copyProjectFolderDialogNextItem: destPath = " & destPath)
            Dim itemName As String = u.OverrideBlank(item("Name"))
            Dim itemID As String = u.OverrideBlank(item("ID"))

            Dim destFolderID As String = ""
            Dim srcFolderID As String = ""
            Dim destBoxFolder As WebDAVListItem = getFolderByPath(destPath, False)
            If Not destBoxFolder Is Nothing Then destFolderID = destBoxFolder.id

            Dim srcBoxFolder As WebDAVListItem = getFolderByPath(srcPath, False)
            If Not srcBoxFolder Is Nothing Then srcFolderID = srcBoxFolder.id

            If u.OverrideBlank(item("Type")) = "folder" Then
                writeToLog("copyProjectFolderDialogNextItem: before copyFolder: " & u.EndsWith(srcPath, "/") & itemName & "; " & destPath)

                'create the new folder
                newFolderOnBox(destFolderID, itemName)

                'if it has children like files or folder recurse through copy function
                copyFilesInFolders(u.EndsWith(srcPath, "/") & itemName, u.EndsWith(destPath, "/") & itemName)

                writeToLog("copyProjectFolderDialogNextItem: after copyFolder")
            Else
                writeToLog("copyProjectFolderDialogNextItem: before copyFile: " & srcPath & "; " & itemName & "; " & destPath)
                ' Both paths carry ids, the source file's and the destination folder's, so
                ' copyFile gets them without resolving paths.
                copyFile(formatPath(srcPath, itemID), itemName, formatPath(destPath, destFolderID), WebDAV.OverwriteOption.REPLACE, False)
                writeToLog("copyProjectFolderDialogNextItem: after copyFile")
            End If
        Catch ex As Exception
            writeToLog("Error in copyProjectFolderDialogNextItem: " & ex.Message)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Copies a folder's contents level by level. Each file is copied into the destination folder;
    ''' each subfolder is created under it and filled by a recursive call with both paths extended
    ''' by the subfolder name. Both folders are resolved by path on every call, so a subfolder
    ''' created just before is found by listing.
    ''' </summary>
    Public Sub copyFilesInFolders(ByVal srcPath As String, ByVal destPath As String)
        Dim destFolderID As String = ""
        Dim destBoxFolder As WebDAVListItem = getFolderByPath(destPath, False)
        If Not destBoxFolder Is Nothing Then destFolderID = destBoxFolder.id

        Dim srcBoxFolder As WebDAVListItem = getFolderByPath(srcPath, False)
        If srcBoxFolder.hasChildren Then
            For Each c In srcBoxFolder.children
                With c
                    If c.type = WebDAVListItem.ListItemType.FILE Then
                        copyFile(formatPath(srcPath, c.id), c.name, formatPath(destPath, destFolderID), WebDAV.OverwriteOption.REPLACE, False)
                    Else
                        newFolderOnBox(destFolderID, c.name)

                        'recurse
                        copyFilesInFolders(srcPath & "/" & c.name, destPath & "/" & c.name)
                    End If
                End With
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the id of a new folder named folderName inside the project's "attachments" folder,
    ''' creating "attachments" first when the lookup finds nothing. The parent is passed with its
    ''' id, so newFolder skips the path lookup.
    ''' </summary>
    Public Function createAttachmentFolder(ByVal folderName As String) As String
        Dim attachFolder As WebDAVListItem = getFolderByPath("attachments")
        If attachFolder Is Nothing Then
            'check to see if the slash is needed at the end
            'Box doesn't like it
            handleMissingFolder("attachments")
            attachFolder = getFolderByPath("attachments")
        End If
        Dim attachFolderName As String = formatPath("attachments", attachFolder.id)
        Return newFolder(attachFolderName, folderName, False)
    End Function

    ''' <summary>
    ''' Sends one Box copy or move of a file into folder newID: a copy POSTs to files/{id}/copy, a
    ''' move PUTs the new parent to files/{id}. Returns "in_use" on status 409, "" on other errors,
    ''' and "s_copy_node" on success in both modes, which moveCopyStatusOK accepts.
    ''' </summary>
    Private Function performMoveCopy(ByVal mode As WebDAVBase.moveCopyMode, ByVal type As String, ByVal srcID As String, ByVal newID As String) As String
        Dim o As New ASObject
        o("parent") = New ASObject
        o("parent")("id") = newID

        If mode = WebDAVBase.moveCopyMode.COPY Then
            Dim rObj As BoxResponse = callServer(URL & "files/" & srcID & "/copy", o, HTTPService.HTTPMethod.HTTP_POST, authHeader)
            addRawResponse(rObj.resp)
            If rObj.unauthorized Then
                If Not getNewAccessCode() Then Return ""
                Return performMoveCopy(mode, type, srcID, newID)
            End If
            ' Box answers 409 Conflict when an item of the same name is already in the target;
            ' internalMoveCopy reacts to "in_use" by renaming and retrying.
            If rObj.statusCode = 409 Then Return "in_use"
            If rObj.statusCode >= 300 Then
                appendError("Box error code during Copy operation: " & u.OverrideBlank(rObj.statusCode), "", 0, "")
                writeToLog(DateAndTime.Now.ToString & "-Box error code during Copy operation:  " & u.OverrideBlank(rObj.statusCode) & "-" & rObj.resp.ToString)
                writeToLog(DateAndTime.Now.ToString & "-Calling callServer (COPY):  " & URL & "files/" & srcID + "/copy")
            End If
            Return IIf(rObj.hasError, "", "s_copy_node")
        Else
            Dim rObj As BoxResponse = callServer(URL & "files/" & srcID, o, HTTPService.HTTPMethod.HTTP_PUT, authHeader)
            addRawResponse(rObj.resp)
            If rObj.unauthorized Then
                If Not getNewAccessCode() Then Return ""
                Return performMoveCopy(mode, type, srcID, newID)
            End If
            If rObj.statusCode = 409 Then Return "in_use"
            If rObj.statusCode >= 300 Then
                appendError("Box error code during Move operation: " & u.OverrideBlank(rObj.statusCode), "", 0, "")
                writeToLog(DateAndTime.Now.ToString & "-Box error code during Move operation:  " & u.OverrideBlank(rObj.statusCode) & "-" & rObj.resp.ToString)
                writeToLog(DateAndTime.Now.ToString & "-Calling callServer (MOVE):  " & URL & "files/" & srcID + "/copy")
            End If
            Return IIf(rObj.hasError, "", "s_copy_node")
        End If
    End Function

    ''' <summary>
    ''' Moves or copies an item within Box. A folder takes one request that either changes its
    ''' parent or POSTs to its copy endpoint. A file goes through an overwrite check, a retry loop
    ''' that handles name clashes, and a completion event.
    ''' </summary>
    Protected Overrides Function internalMoveCopy(ByVal mode As WebDAVBase.moveCopyMode, ByVal type As String, ByVal srcPath As String, ByVal newPath As String,
                                                  Optional ByVal itemName As String = "", Optional ByVal overwrite As WebDAV.OverwriteOption = WebDAV.OverwriteOption.DO_NOT_OVERWRITE,
                                                  Optional ByVal deep As Boolean = True, Optional ByVal relativePath As Boolean = True) As WebDAVBase.InternalMoveCopyResponse

        If type = "folder" Then
            Dim method As HTTPService.HTTPMethod = HTTPService.HTTPMethod.HTTP_PUT
            Dim bSrcPath As New BoxPath(srcPath)
            Dim srcID As String = bSrcPath.id
            ' Clears the inherited rootPath before the lookups below; the change stays on the
            ' instance after this call.
            rootPath = ""
            If srcID = -1 Then
                srcID = getFolderByPath(srcPath, relativePath).id
            End If
            Dim bNewPath As New BoxPath(newPath)
            Dim newID As String = bNewPath.id
            If newID = -1 Then newID = getFolderByPath(newPath, relativePath).id
            Dim parentID As New ASObject
            parentID("id") = newID

            If mode = WebDAVBase.moveCopyMode.COPY Then
                ' For a copy, the target becomes folders/{id}/copy and the method POST, with the
                ' same {"parent":{"id":newID}} body.
                srcID &= "/copy"
                method = HTTPService.HTTPMethod.HTTP_POST
            End If
            If updateBoxProperties(srcID, "folder", parentID, "parent", method) Then
                raiseRenameComplete(WebDAVListItem.ListItemType.FOLDER, srcPath, newPath)
                Return New WebDAVBase.InternalMoveCopyResponse(True, "")
            Else
                Return New WebDAVBase.InternalMoveCopyResponse(False, "")
            End If
        Else
            ' A plain folder path plus itemName becomes "fileID|folderPath", with the id found by
            ' name in that folder (first listing page only).
            If ((srcPath.IndexOf("|") < 0) And (itemName.Length > 0)) Then
                srcPath = getFileID(getFolderByPath(srcPath, False), itemName) & "|" & srcPath
            End If

            Dim bSrcPath As New BoxPath(srcPath)
            Dim srcID As String = bSrcPath.id
            Dim bNewPath As New BoxPath(newPath)
            Dim newID As String = bNewPath.id
            If newID = -1 Then newID = getFolderByPath(newPath, False).id

            Dim fi As WebDAVListItem = getFileInfo(srcID)
            Dim itemToReplace As WebDAVListItem = Nothing
            ' REPLACE deletes a same-named file in the target before the move; DO_NOT_OVERWRITE
            ' throws when one exists. KEEP_BOTH skips this check and relies on the 409 handling in
            ' the loop. Only the first 1000 entries of the target are checked.
            If overwrite = WebDAV.OverwriteOption.DO_NOT_OVERWRITE Or overwrite = WebDAV.OverwriteOption.REPLACE Then
                Dim fld As WebDAVListItem = getFolderFromBox(newID, False)
                If fld.hasChildren Then
                    For Each f In fld.children
                        With f
                            If (f.type = WebDAVListItem.ListItemType.FILE) And (fi.name = f.name) Then
                                If overwrite = WebDAV.OverwriteOption.REPLACE Then
                                    itemToReplace = f
                                    Exit For
                                Else
                                    Throw New Exception("Item already exists")
                                End If
                            End If
                        End With
                    Next
                End If
            End If

            If itemToReplace IsNot Nothing Then
                Call deleteItemFromBox(itemToReplace.id, "resource")
            End If

            Dim loopCounter As Short = 1
            Dim moveCopyComplete As Boolean = False
            Dim nameUsed As String = fi.name
            ' Up to 20 attempts. On "in_use" with KEEP_BOTH, the source is renamed to a numbered
            ' name, moved or copied again, and then renamed back to its original name. Example:
            ' "plan.pdf" on attempt 2 becomes "plan (2).pdf"; "notes", which has no dot, becomes
            ' "notes (2)".
            Do While loopCounter <= 20 And Not moveCopyComplete
                Dim rslt As String = performMoveCopy(mode, type, srcID, newID)
                If rslt.IndexOf("in_use") >= 0 Then
                    If overwrite = WebDAV.OverwriteOption.KEEP_BOTH Then
                        If type = "folder" Then
                            nameUsed = nameUsed & " (" & loopCounter.ToString() & ")"
                        Else
                            Dim dotLoc As Short = fi.name.LastIndexOf(".")
                            Dim nameNoExt As String
                            If dotLoc >= 0 And dotLoc < fi.name.Length Then
                                nameNoExt = fi.name.Substring(0, dotLoc)
                            Else
                                nameNoExt = fi.name
                            End If
                            ' The number goes before the extension: the part from the last dot is
                            ' appended after it, or nothing when the name has no dot.
                            nameUsed = nameNoExt & " (" & loopCounter.ToString() & ")" & If(dotLoc >= 0, fi.name.Substring(dotLoc), "")
                        End If

                        If updateBoxProperties(srcID, "resource", nameUsed, "name", HTTPService.HTTPMethod.HTTP_PUT) Then
                            'rename worked; now try the move again
                            Dim rslt2 As String = performMoveCopy(mode, type, srcID, newID)
                            'rename the file back to the original name
                            If moveCopyStatusOK(rslt2) Then
                                If updateBoxProperties(srcID, "resource", fi.name, "name", HTTPService.HTTPMethod.HTTP_PUT) Then
                                    moveCopyComplete = True
                                Else
                                    'raise error
                                    appendError("Unable to move item", "", 0, "")
                                    Return New WebDAVBase.InternalMoveCopyResponse(False, "")
                                End If
                            End If
                        End If
                    Else
                        'raise error - It already exists
                        appendError("The item " & nameUsed & " already exists at that location", "", 0, "")
                        Return New WebDAVBase.InternalMoveCopyResponse(False, nameUsed)
                    End If
                Else
                    If moveCopyStatusOK(rslt) Then
                        moveCopyComplete = True
                    Else
                        'raise error
                        appendError("Unable to move item", "", 0, "")
                        Return New WebDAVBase.InternalMoveCopyResponse(False, "")
                    End If
                End If
                loopCounter += 1
            Loop

            ' Reached when all 20 attempts meet name clashes without a rename and retry that
            ' succeeds.
            If Not moveCopyComplete Then
                appendError("Unable to move item", "", 0, "")
                Return New WebDAVBase.InternalMoveCopyResponse(False, "")
            End If

            ' The event reports the source path with itemName and the target path with the name
            ' actually used, which differs from the original only under KEEP_BOTH.
            raiseMoveCopyComplete(WebDAVListItem.ListItemType.FILE, mode, pathEndsWith(bSrcPath.path, False) & itemName, pathEndsWith(bNewPath.path, False) & nameUsed)
            Return New WebDAVBase.InternalMoveCopyResponse(True, nameUsed)
        End If
    End Function

    ''' <summary>
    ''' Accepts "s_copy_node" and "s_move_node"; performMoveCopy returns the copy value in both
    ''' modes.
    ''' </summary>
    Private Function moveCopyStatusOK(ByVal status As String) As Boolean
        Return (status = "s_move_node") Or (status = "s_copy_node")
    End Function

    ''' <summary>
    ''' Copies a file by id into the current project folder with REPLACE. getFolderItems runs first,
    ''' so a missing project folder can be created through its missing-folder handling;
    ''' handleMissingFolder from the Box root is the second try.
    ''' </summary>
    Public Overrides Function copyAttachmentToProject(ByVal fileID As String, ByVal fileName As String) As Boolean
        Call getFolderItems("", True, False)

        Dim projectFolder As WebDAVListItem = getFolderByPath("", True)
        If projectFolder Is Nothing Then
            Dim newFolderID As String = handleMissingFolder("", True, "0")
            If newFolderID.Length > 0 Then projectFolder = getFolderFromBox(newFolderID)
        End If

        If Not projectFolder Is Nothing Then
            Dim internalRslt As WebDAVBase.InternalMoveCopyResponse = internalMoveCopy(WebDAVBase.moveCopyMode.COPY, "resource", formatPath("", fileID), formatPath("", projectFolder.id),
                                                                                   , WebDAV.OverwriteOption.REPLACE)
            Return internalRslt.success
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deletes by the id in the "id|path" argument without any path lookup; the path part only
    ''' feeds the completion event.
    ''' </summary>
    Public Overrides Function deleteFile(ByVal path As String, Optional ByVal relativePath As Boolean = True) As Boolean
        Dim bPath As New BoxPath(path)
        If deleteItemFromBox(bPath.id, "resource") Then
            raiseDeleteComplete(WebDAVListItem.ListItemType.FILE, bPath.path)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deletes a folder and its contents (recursive=true), refusing the account root folder and the
    ''' "active" and "archive" folders under it. With relativePath, the path goes through
    ''' getFullPath; otherwise rootPath and "/" are put in front of it.
    ''' </summary>
    Public Overrides Function deleteFolder(ByVal path As String, Optional ByVal relativePath As Boolean = True) As Boolean
        Dim bPath As New BoxPath(path)
        Dim fullPath As String = IIf(relativePath, getFullPath(bPath.path, relativePath), u.EndsWith(serverOptions.rootPath, "/") + bPath.path)

        If bPath.id < 0 Then
            Dim f As WebDAVListItem = getFolderByPath(fullPath, False)
            If Not f Is Nothing Then
                bPath.id = f.id
            Else
                appendError("File not found on Box.com", "", 0, "")
                Return False
            End If
        End If

        If fullPath.ToLower = serverOptions.rootPath.ToLower Then
            appendError("Unable to delete root folder", "", 0, "")
            Return False
        End If

        ' Both sides are normalized with pathEndsWith and lowercased, so the protected folders
        ' match whatever their case.
        If pathEndsWith(fullPath, False).ToLower = pathEndsWith(pathEndsWith(serverOptions.rootPath, False) & "active", False).ToLower Or pathEndsWith(fullPath, False).ToLower = pathEndsWith(pathEndsWith(serverOptions.rootPath, False) & "archive", False).ToLower Then
            appendError("Unable to delete active or archive folder", "", 0, "")
            Return False
        End If

        If deleteItemFromBox(bPath.id, "folder") Then
            raiseDeleteComplete(WebDAVListItem.ListItemType.FOLDER, bPath.path)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deletes one item: type "folder" goes to folders/{id}?recursive=true, any other type to
    ''' files/{id}. Success means a 2xx status. callServer reports 200 for any call that didn't
    ''' throw, and 0 when the error text carried no code.
    ''' </summary>
    Private Function deleteItemFromBox(ByVal itemID As String, ByVal type As String) As Boolean
        Dim folder As String = IIf(type = "folder", "folders/" & itemID & "?recursive=true", "files/" & itemID)

        Dim rObj As BoxResponse = callServer(URL & folder, "", HTTPService.HTTPMethod.HTTP_DELETE, authHeader,,,, "https://dl.boxcloud.com")
        addRawResponse(rObj.resp)
        If rObj.unauthorized Then
            If Not getNewAccessCode() Then Return False
            Return deleteItemFromBox(itemID, type)
        End If

        Return ((rObj.statusCode >= 200) And (rObj.statusCode < 300))
    End Function

    ''' <summary>
    ''' Sends {prop: newName} to folders/{id} or files/{id} with the given method. It serves renames
    ''' (prop "name") and folder moves or copies (prop "parent", with an id that may already end in
    ''' "/copy"). Returns True unless the response is flagged as an error.
    ''' </summary>
    Private Function updateBoxProperties(ByVal itemID As String, ByVal type As String, ByVal newName As Object, Optional ByVal prop As String = "name", Optional ByVal method As HTTPService.HTTPMethod = HTTPService.HTTPMethod.HTTP_PUT) As Boolean
        Dim o As New ASObject
        o(prop) = newName
        Dim folder As String = IIf(type = "folder", "folders/", "files/")

        Dim rObj As BoxResponse = callServer(URL & folder & itemID, o, method, authHeader)
        addRawResponse(rObj.resp)
        If rObj.unauthorized Then
            If Not getNewAccessCode() Then Return False
            Return updateBoxProperties(itemID, type, newName, prop, method)
        End If

        Return Not rObj.hasError
    End Function

    ''' <summary>
    ''' Renames by the id in the "id|path" argument; the path part only feeds the completion event.
    ''' </summary>
    Public Overrides Function renameFile(ByVal path As String, ByVal newName As String, Optional ByVal relativePath As Boolean = True) As Boolean
        Dim bPath As New BoxPath(path)
        If updateBoxProperties(bPath.id, "resource", newName) Then
            raiseRenameComplete(WebDAVListItem.ListItemType.FILE, bPath.path, newName)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Renames a folder. Without an id, the folder is looked up under rootPath as an absolute path,
    ''' and a trailing "/" on newName is removed only in that branch.
    ''' </summary>
    Public Overrides Function renameFolder(ByVal path As String, ByVal newName As String, Optional ByVal relativePath As Boolean = True) As Boolean
        Dim bPath As New BoxPath(path)
        If bPath.id < 0 Then
            Dim aFolder As New WebDAVListItem
            If newName.EndsWith("/") Then newName = newName.Substring(0, newName.Length - 1)
            aFolder = getFolderByPath(u.EndsWith(serverOptions.rootPath, "/") + path, False)
            If aFolder Is Nothing Then Return False
            bPath.id = aFolder.id
        End If
        If updateBoxProperties(bPath.id, "folder", newName) Then
            raiseRenameComplete(WebDAVListItem.ListItemType.FOLDER, bPath.path, newName)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Renames a client's folder in both the "active" and "archive" trees under rootPath; a tree
    ''' without that folder is skipped.
    ''' </summary>
    Public Overrides Sub renameClient(ByVal oldClientNode As String, ByVal newClientNode As String)
        Dim p As String = u.EndsWith(serverOptions.rootPath, "/") & u.EndsWith("active", "/") & oldClientNode
        Dim oldFolder As WebDAVListItem = getFolderByPath(p, False)
        If Not oldFolder Is Nothing Then  'hmm...did they really delete the client?
            renameFolder(formatPath(p, oldFolder.id), newClientNode, False)
        End If

        p = u.EndsWith(serverOptions.rootPath, "/") & u.EndsWith("archive", "/") & oldClientNode   'need old client in archive too
        oldFolder = getFolderByPath(p, False)
        If Not oldFolder Is Nothing Then  'hmm...did they really delete the client?
            renameFolder(formatPath(p, oldFolder.id), newClientNode, False)
        End If
    End Sub

    ''' <summary>
    ''' Fills the thumbnail fields, and in source-folder mode the ID too, on each non-URL file row.
    ''' Source mode looks for a "source" subfolder in the stored round folders and falls back to the
    ''' path rootPath/reviews/{deliverable}/{round}/source. Files are then matched by the name after
    ''' the last "/". Otherwise each row's folder is resolved from its own relative FilePath.
    ''' </summary>
    Public Overrides Function getReviewThumbnailIDs(reviewDeliverableKey As Long,
                                                        reviewRoundKey As Long,
                                                        ByRef files As System.Array,
                                                        ByVal fromReviewSourceFolder As Boolean) As System.Array
        Dim roundFolderID As String
        Dim roundFolder As WebDAVListItem
        Dim sourceFolder As WebDAVListItem
        ' Each round folder with children overwrites sourceFolder, so the last one fetched
        ' decides.
        For Each aFile As ASObject In files
            If u.OverrideBlank(aFile("IsURL"), 0, "") = 0 Then
                roundFolderID = u.OverrideBlank(aFile("RoundFolderID"))
                If roundFolderID.Length > 0 Then
                    ' deep=True fetches each subfolder separately, so the "source" child arrives
                    ' with its own entries.
                    roundFolder = getFolderFromBox(roundFolderID, True)
                    If Not roundFolder Is Nothing Then
                        If fromReviewSourceFolder Then
                            If roundFolder.hasChildren Then
                                sourceFolder = getItem(roundFolder, "source", WebDAVListItem.ListItemType.FOLDER)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        If fromReviewSourceFolder Then
            If sourceFolder Is Nothing Then
                sourceFolder = getFolderByPath(u.EndsWith(serverOptions.rootPath, "/") & u.EndsWith("reviews", "/") & reviewDeliverableKey.ToString & "/" & reviewRoundKey.ToString & "/source", False)
            End If
            If Not sourceFolder Is Nothing Then
                If sourceFolder.hasChildren Then
                    Dim fPath As String
                    Dim fName As String
                    Dim slashLoc As String
                    Dim aFolder As WebDAVListItem
                    For Each aFile As ASObject In files
                        If u.OverrideBlank(aFile("IsURL"), 0, "") = 0 Then
                            fPath = u.OverrideBlank(aFile("FilePath"))
                            slashLoc = fPath.LastIndexOf("/")
                            If slashLoc >= 0 And slashLoc < fPath.Length Then
                                fName = fPath.Substring(slashLoc + 1)
                            Else
                                fName = fPath
                            End If
                            aFolder = getItem(sourceFolder, fName, WebDAVListItem.ListItemType.FILE)
                            If Not aFolder Is Nothing Then
                                With aFolder
                                    aFile("ID") = .id
                                    aFile("SmallThumbnail") = .smallThumbnail
                                    aFile("MediumThumbnail") = .mediumThumbnail
                                    aFile("LargeThumbnail") = .largeThumbnail
                                End With
                            End If
                        End If
                    Next
                End If
            End If
        Else
            For Each aFile As ASObject In files
                If u.OverrideBlank(aFile("IsURL"), 0, "") = 0 Then
                    Dim fPath As String = u.OverrideBlank(aFile("FilePath"))
                    Dim slashLoc As Integer = fPath.LastIndexOf("/")
                    Dim folderPath As String
                    Dim fileName As String
                    If slashLoc >= 0 And slashLoc < fPath.Length Then
                        folderPath = fPath.Substring(0, slashLoc)
                        fileName = fPath.Substring(slashLoc + 1)
                    Else
                        folderPath = ""
                        fileName = fPath
                    End If

                    Dim folder As WebDAVListItem = getFolderByPath(folderPath)
                    If Not folder Is Nothing Then
                        Dim item As WebDAVListItem = getItem(folder, fileName, WebDAVListItem.ListItemType.FILE)
                        If Not item Is Nothing Then
                            With item
                                aFile("SmallThumbnail") = .smallThumbnail
                                aFile("MediumThumbnail") = .mediumThumbnail
                                aFile("LargeThumbnail") = .largeThumbnail
                            End With
                        End If
                    End If
                End If
            Next
        End If

        Return files
    End Function

    ''' <summary>
    ''' Deletes the review folder for one round, or for the whole deliverable when reviewRoundKey is
    ''' 0 or less. For a round, the folder id comes from sptReviewRoundGet. If none is stored, the
    ''' round folder is created, along with the deliverable folder under reviews when needed, and
    ''' its id is saved to tReviewRound or tReviewDeliverable before the deletion. A path lookup is
    ''' the last resort.
    ''' </summary>
    Public Overrides Sub clearReviewFolder(reviewDeliverableKey As Long, reviewRoundKey As Long)
        Dim reviewFolder As WebDAVListItem
        If reviewRoundKey > 0 Then
            d.RemoveParameters(False)
            d.AddParameter("@ReviewRoundKey", reviewRoundKey, 0, 0)
            Dim ds As DataSet = d.ExecuteDataset("sptReviewRoundGet")
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    Dim deliverableFolderID As String = ""
                    Dim roundFolderID As String = ""
                    With ds.Tables(0).Rows(0)
                        deliverableFolderID = u.OverrideNull(.Item("DeliverableFolderID"))
                        roundFolderID = u.OverrideNull(.Item("FolderID"))
                        If roundFolderID.Length > 0 Then
                            '--use box folder object to generate review file
                            reviewFolder = getFolderFromBox(roundFolderID)
                        Else
                            If deliverableFolderID.Length > 0 Then
                                roundFolderID = newFolderOnBox(deliverableFolderID, reviewRoundKey.ToString)
                                If roundFolderID.Length > 0 Then
                                    Dim sql As String = "UPDATE tReviewRound SET FolderID = '" & Replace(roundFolderID, "'", "''") & "' WHERE ReviewRoundKey = " & reviewRoundKey.ToString
                                    d.RemoveParameters(False)
                                    d.ExecNonQuery(CommandType.Text, sql, False)
                                    reviewFolder = getFolderFromBox(roundFolderID)
                                End If
                            Else
                                'create the deliverable folder first
                                Dim reviewsFolder As WebDAVListItem = getFolderByPath(u.EndsWith(serverOptions.rootPath, "/") + u.EndsWith("reviews", "/"), False)
                                If Not reviewsFolder Is Nothing Then
                                    deliverableFolderID = newFolderOnBox(reviewsFolder.id, reviewDeliverableKey.ToString)
                                    If deliverableFolderID.Length > 0 Then
                                        Dim sql As String = "UPDATE tReviewDeliverable SET FolderID = '" & Replace(deliverableFolderID, "'", "''") & "' WHERE ReviewDeliverableKey = " & reviewDeliverableKey.ToString
                                        d.RemoveParameters(False)
                                        d.ExecNonQuery(CommandType.Text, sql, False)
                                        roundFolderID = newFolderOnBox(deliverableFolderID, reviewRoundKey.ToString)
                                        If roundFolderID.Length > 0 Then
                                            sql = "UPDATE tReviewRound SET FolderID = '" & Replace(roundFolderID, "'", "''") & "' WHERE ReviewRoundKey = " & reviewRoundKey.ToString
                                            d.RemoveParameters(False)
                                            d.ExecNonQuery(CommandType.Text, sql, False)
                                            reviewFolder = getFolderFromBox(roundFolderID)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End With
                End If
            End If

            'still did not get the folder ID - try the path method
            If reviewFolder Is Nothing Then
                reviewFolder = getFolderByPath(u.EndsWith(serverOptions.rootPath, "/") & u.EndsWith("reviews", "/") & reviewDeliverableKey.ToString & "/" & reviewRoundKey.ToString, False)
            End If

        Else
            reviewFolder = getFolderByPath(u.EndsWith(serverOptions.rootPath, "/") & u.EndsWith("reviews", "/") & reviewDeliverableKey.ToString, False)
        End If

        If Not reviewFolder Is Nothing Then
            ' A recursive delete, so every file inside the round or deliverable folder goes with
            ' it.
            deleteItemFromBox(reviewFolder.id, "folder")
        End If
    End Sub

    ''' <summary>
    ''' Review generation is delegated to WebDAVReview, which is given this instance.
    ''' </summary>
    Public Overrides Function generateReviewFile(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal filePath As String, ByVal isURL As Boolean, ByVal reviewRoundFileKey As Long, ByVal prevResponse As GenerateReviewResponse) As GenerateReviewResponse
        Dim wReview As New WebDAVReview(Me)
        Return wReview.generateReviewFile(reviewDeliverableKey, reviewRoundKey, filePath, isURL, reviewRoundFileKey, prevResponse, generateImages)
    End Function

    ' Return the round folder and create if needed
    Public Function getRoundFolder(reviewDeliverableKey As Long, reviewRoundKey As Long) As WebDAVListItem
        ' Finds the round folder in four steps: by the stored round id; by name within the stored
        ' deliverable folder, creating it there if absent; by creating both folders under
        ' rootPath/reviews; and finally by path, creating missing segments. Ids found or created
        ' on Box are written back to tReviewRound or tReviewDeliverable. The result is held in the
        ' function name, so Exit Function returns whatever it holds.
        Dim deliverableFolderID As String = ""
        Dim roundFolderID As String = ""
        d.RemoveParameters(False)
        d.AddParameter("@ReviewRoundKey", reviewRoundKey, 0, 0)
        Dim dr As DataRow = d.ExecuteDataRow("sptReviewRoundGetFolderID")
        If Not dr Is Nothing Then
            deliverableFolderID = u.OverrideNull(dr("DeliverableFolderID"))
            roundFolderID = u.OverrideNull(dr("RoundFolderID"))
        End If

        If Not roundFolderID.Length = 0 Then
            getRoundFolder = getFolder(New BoxPath(formatPath("", roundFolderID)))
            If getRoundFolder IsNot Nothing Then
                Exit Function
            End If
        End If

        If deliverableFolderID.Length > 0 Then
            Dim bRoundExists As Boolean = False
            ' Only the first listing page of the deliverable folder is searched for the round's
            ' name.
            Dim folder As WebDAVListItem = getFolder(New BoxPath(formatPath("", deliverableFolderID)))
            roundFolderID = getFolderID(folder, reviewRoundKey.ToString)
            If roundFolderID.Length = 0 Then
                roundFolderID = newFolder(formatPath("", deliverableFolderID), reviewRoundKey.ToString)
            Else    'the round folder already existed...we need to update the DB
                bRoundExists = True
            End If
            getRoundFolder = getFolder(New BoxPath(formatPath("", roundFolderID)))
            If getRoundFolder IsNot Nothing Then
                ' FolderID is written only when the round folder was created here.
                If Not bRoundExists Then
                    d.RemoveParameters(False)
                    d.ExecNonQuery(CommandType.Text, "UPDATE tReviewRound SET FolderID = '" & Replace(roundFolderID, "'", "''") & "' WHERE ReviewRoundKey = " & reviewRoundKey, False)
                End If
                Exit Function
            End If
        End If

        Dim reviewFolder As WebDAVListItem = getFolderByPath(u.EndsWith(serverOptions.rootPath, "/") & u.EndsWith("reviews", "/"), False)
        If Not reviewFolder Is Nothing Then
            deliverableFolderID = newFolder(formatPath("", reviewFolder.id), reviewDeliverableKey, True)
            If deliverableFolderID.Length > 0 Then
                ' "-1" means creation returned no id; the folder of that name already under
                ' reviews is used instead, and Nothing is returned when there is none.
                If deliverableFolderID = "-1" Then
                    deliverableFolderID = getFolderID(reviewFolder, reviewDeliverableKey)
                    If deliverableFolderID.Length = 0 Then Return Nothing
                End If
                d.RemoveParameters(False)
                d.ExecNonQuery(CommandType.Text, "UPDATE tReviewDeliverable SET FolderID = '" & Replace(deliverableFolderID, "'", "''") & "' WHERE ReviewDeliverableKey = " & reviewDeliverableKey, False)
                roundFolderID = newFolder(formatPath("", deliverableFolderID), reviewRoundKey.ToString, True)
                If roundFolderID = "-1" Then
                    roundFolderID = getFolderID(getFolderFromBox(deliverableFolderID), reviewRoundKey.ToString)
                    If roundFolderID.Length = 0 Then Return Nothing
                End If
                getRoundFolder = getFolder(New BoxPath(formatPath("", roundFolderID)))
                If getRoundFolder IsNot Nothing Then
                    d.RemoveParameters(False)
                    d.ExecNonQuery(CommandType.Text, "UPDATE tReviewRound SET FolderID = '" & Replace(roundFolderID, "'", "''") & "' WHERE ReviewRoundKey = " & reviewRoundKey, False)
                    Return getRoundFolder
                End If
            End If
        End If

        'try path
        Dim aPath As String = u.EndsWith(serverOptions.rootPath, "/") & u.EndsWith("reviews", "/") & reviewDeliverableKey.ToString & "/" & reviewRoundKey.ToString
        ' The last fallback walks the path, creates whatever is missing, and then resolves the
        ' path again.
        getRoundFolder = getFolderByPath(aPath, False)
        If getRoundFolder Is Nothing Then
            If handleMissingFolder(aPath, False).Length > 0 Then
                getRoundFolder = getFolderByPath(aPath, False)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the id of the round's "source" subfolder, creating it when the first listing page
    ''' doesn't have it. The result is "-1" when that creation fails.
    ''' </summary>
    Public Function createSourceFolder(roundFolder As WebDAVListItem) As String
        createSourceFolder = getFolderID(roundFolder, "source")
        If createSourceFolder.Length = 0 Then
            createSourceFolder = newFolderOnBox(roundFolder.id, "source")
        End If
    End Function

    ''' <summary>
    ''' Copies a project file into the round's source folder, keeping its subfolders. For
    ''' "drafts/v1/logo.png", the file is found in project folder "drafts/v1" and copied to
    ''' source/drafts/v1, whose folders are created as needed. The copy's id is then found by name
    ''' and saved to tReviewRoundFile. Returns "" on failure.
    ''' </summary>
    Public Function copyReviewFileToSource(ByVal filePath As String, ByVal sourceFolderID As String, reviewRoundFileKey As Long) As String
        Dim folderPath As String = ""
        Dim fileName As String = ""
        Dim slashLoc As Integer = filePath.LastIndexOf("/")
        If slashLoc >= 0 And slashLoc < filePath.Length Then
            folderPath = filePath.Substring(0, slashLoc)
            fileName = filePath.Substring(slashLoc + 1)
        Else
            fileName = filePath
        End If

        Dim folder As WebDAVListItem = getFolderByPath(folderPath, True)
        Dim fileID As String = getFileID(folder, fileName)
        ' handleMissingFolder starts at the source folder instead of the Box root, so the file's
        ' subfolders are mirrored below it; the returned id is the deepest of them.
        sourceFolderID = handleMissingFolder(folderPath, False, sourceFolderID)
        If sourceFolderID.Length > 0 Then
            Dim folderResponse As WebDAVBase.InternalMoveCopyResponse = internalMoveCopy(WebDAVBase.moveCopyMode.COPY, "resource", formatPath("", fileID), formatPath("", sourceFolderID), "", WebDAV.OverwriteOption.REPLACE)
            If folderResponse.success Then
                'need to get the new fileID
                Dim newSourceFolder As WebDAVListItem = getFolderFromBox(sourceFolderID)
                ' The copy call reports only success, so the new id is found by listing the target
                ' folder and matching the file name.
                Dim newFileID As String = getFileID(newSourceFolder, fileName)
                d.RemoveParameters(False)
                d.ExecNonQuery(CommandType.Text, "UPDATE tReviewRoundFile SET FileID = '" & Replace(newFileID, "'", "''") & "' WHERE ReviewRoundFileKey = " & reviewRoundFileKey.ToString, False)
                Return newFileID
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Copies a source file into the round folder and then renames the copy to newFileName. The
    ''' copy keeps the source's name, so it is found by that name after the round folder is fetched
    ''' again.
    ''' </summary>
    Public Sub copySourceFileToRound(ByVal roundFolder As WebDAVListItem, ByVal sourceFileID As String, ByVal newFileName As String)
        internalMoveCopy(WebDAVBase.moveCopyMode.COPY, "resource", formatPath("", sourceFileID), formatPath("", roundFolder.id), "", WebDAV.OverwriteOption.REPLACE)
        'the path is folderName/file name - need to rename it afterwards
        Dim sourceFileInfo As WebDAVListItem = getFileInfo(sourceFileID)
        roundFolder = getFolderFromBox(roundFolder.id)
        Dim roundFileID As String = getFileID(roundFolder, sourceFileInfo.name)
        updateBoxProperties(roundFileID, "resource", newFileName)   'newFileName is just the file name without any folders
    End Sub

    ''' <summary>
    ''' The flag stays set for later getSharedLink calls on this instance until the next call here
    ''' changes it.
    ''' </summary>
    Public Function sourceFileDownloadURL(ByVal sourceFileID As String, Optional ByVal isForDeliverable As Boolean = False) As String
        bIsForDeliverable = isForDeliverable
        Return getDownloadLink(sourceFileID)
    End Function

    Public Function sourceFileDownload(ByVal sourceFileID As String, ByVal localFilePath As String) As Boolean
        Return True
    End Function

    Public ReadOnly Property classPerformsDownload As Boolean Implements IReview.classPerformsDownload
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property classPerformsUpload As Boolean Implements IReview.classPerformsUpload
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Uploads a local file into a Box folder as a multipart form. The file name is the part after
    ''' the last backslash of localFilePath; when there is no backslash, nothing is sent. The result
    ''' is True in both cases.
    ''' </summary>
    Public Function reviewFileUpload(ByVal roundFolderID As String, ByVal localFilePath As String) As Boolean Implements IReview.reviewFileUpload
        Dim fileName As String = ""
        Dim slashLoc As Integer = localFilePath.LastIndexOf("\")
        If slashLoc >= 0 And slashLoc < localFilePath.Length Then
            fileName = localFilePath.Substring(slashLoc + 1)
        End If

        If fileName.Length > 0 Then
            Dim wu As New Webuploads
            With wu
                .RuntimeLicense = "<IPWORKS_RUNTIME_LICENSE>"
                .Authorization = authHeader
                .URL = UPLOAD_URL
                .AddFormVar("filename", "@" & fileName)
                .AddFormVar("parent_id", roundFolderID)
                .AddFileVar("file", localFilePath)

                .Upload()
            End With
        End If

        Return True
    End Function

    Public Function reviewFileUploadURL(ByVal roundfolderID As String) As String Implements IReview.reviewFileUploadURL
        Return ""
    End Function

    Public Sub appendReviewError(ByVal message As String) Implements IReview.appendError
        appendError(message, "", 0, "")
    End Sub

    ''' <summary>
    ''' Returns a download URL for a review file. It tries, in order: the stored file id (source) or
    ''' the stored round folder (round); an id in metadata; and a path under
    ''' rootPath/reviews/{deliverable}/{round}, plus "/source" in source mode. For source PDFs that
    ''' pass the request check, a local copy is served instead, or Nothing when there is none.
    ''' Returns "" when nothing is found.
    ''' </summary>
    Public Overrides Function getReviewRoundFileURL(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal fileName As String, Optional ByVal inSourceFolder As Boolean = False, Optional ByVal includeExtension As Boolean = False, Optional ByRef metadata As ASObject = Nothing) As String
        Dim extension As String = ""

        If includeExtension Then
            Dim dotLoc As Integer = fileName.LastIndexOf(".")
            If dotLoc >= 0 And dotLoc < fileName.Length Then extension = fileName.Substring(dotLoc)
        End If

        If inSourceFolder Then
            'do lookup against round file table
            If extension.ToLower = ".pdf" And u.isRequestFromPlatinum() Then
                ' Local copy path: BoxDownloadPath\{company}\{deliverable}\{round}\{fileName}.
                ' isInsideFolder rejects a fileName whose ".." parts resolve outside that folder,
                ' and any path error returns Nothing.
                Dim uploadFolder As String = u.EndsWith(u.GetAppSetting("BoxDownloadPath"), "\") & companyKey & "\" & reviewDeliverableKey.ToString & "\" & reviewRoundKey.ToString
                Dim uploadPath As String = uploadFolder & "\" & fileName
                Try
                    If isInsideFolder(uploadFolder, uploadPath) AndAlso File.Exists(uploadPath) Then
                        Return getLocalDownloadURL(uploadPath)
                    Else
                        Return Nothing
                    End If
                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                d.RemoveParameters(False)
                Dim dr As DataRow = d.ExecuteDataRow(CommandType.Text, "SELECT FileID FROM tReviewRoundFile (nolock) WHERE ReviewRoundKey = " & reviewRoundKey.ToString & " AND FilePath = '" & Replace(fileName, "'", "''") & "'")
                If Not dr Is Nothing Then
                    Dim fileID As String = u.OverrideNull(dr("FileID"))
                    If fileID.Length > 0 Then Return getDownloadLink(fileID)
                End If
            End If
        Else
            d.RemoveParameters(False)
            ' Round mode reads the round's folder id from tReviewRound and matches fileName in the
            ' first page of that folder's listing.
            Dim dr As DataRow = d.ExecuteDataRow(CommandType.Text, "SELECT FolderID FROM tReviewRound (nolock) WHERE ReviewRoundKey = " & reviewRoundKey.ToString)
            If Not dr Is Nothing Then
                Dim roundFolderID As String = u.OverrideNull(dr("FolderID"))
                Dim roundFolder As WebDAVListItem = getFolderFromBox(roundFolderID)
                If Not roundFolder Is Nothing Then
                    Dim aFileID As String = getItemID(roundFolder, fileName, WebDAVListItem.ListItemType.FILE)
                    If aFileID.Length > 0 Then
                        Return getDownloadLink(aFileID)
                    End If
                End If
            End If
        End If

        'the control was not able to instantiate then look in the file collection
        If inSourceFolder And Not metadata Is Nothing Then
            ' An id the caller stored in metadata is the next fallback when the database gave
            ' nothing usable.
            Dim aFileID As String = u.OverrideBlank(metadata("fileID"))
            If aFileID.Length > 0 Then
                Return getDownloadLink(aFileID)
            End If
        End If

        'if we are in the source folder we couldn't find it using the db - maybe it was not inserted
        Dim folderPath As String = u.EndsWith(serverOptions.rootPath, "/") & u.EndsWith("reviews", "/") & reviewDeliverableKey.ToString & "/" & reviewRoundKey.ToString
        If inSourceFolder Then
            folderPath &= "/source"
        End If

        Dim otherPath As String = ""
        Dim boxFolder As WebDAVListItem

        ' A file name that includes folders is split. For "art/hero.jpg" in the source folder of
        ' deliverable 7, round 12, the folder becomes ".../reviews/7/12/source/art" and the name
        ' "hero.jpg".
        Dim slashLoc As Integer = fileName.LastIndexOf("/")
        If slashLoc >= 0 And slashLoc < fileName.Length Then
            otherPath = fileName.Substring(0, slashLoc)
            fileName = fileName.Substring(slashLoc + 1)
            folderPath &= "/" & otherPath
            boxFolder = getFolderByPath(folderPath, False)
        End If

        ' Stays on for every later lookup made by this instance.
        cacheFolders = True 'cache folders when used in a review

        ' A folder id saved in metadata by an earlier call is used when the subfolder lookup
        ' didn't give a folder. The id resolved below is written back into metadata, so later
        ' calls can skip the path walk.
        If Not metadata Is Nothing And boxFolder Is Nothing Then
            Dim metaFolderID As String = ""
            If inSourceFolder Then metaFolderID = u.OverrideBlank(metadata("sourceFolderID")) Else metaFolderID = u.OverrideBlank(metadata("roundFolderID"))
            If metaFolderID.Length > 0 Then
                boxFolder = getFolderFromBox(metaFolderID)
            End If
        End If

        If boxFolder Is Nothing Then boxFolder = getFolderByPath(folderPath, False)

        If Not boxFolder Is Nothing Then
            If Not metadata Is Nothing Then
                If inSourceFolder Then metadata("sourceFolderID") = boxFolder.id Else metadata("roundFolderID") = boxFolder.id
            End If
            If inSourceFolder And extension.ToLower = ".pdf" And u.isRequestFromPlatinum() Then
                Dim uploadFolder As String = u.EndsWith(u.GetAppSetting("BoxDownloadPath"), "\") & companyKey & "\" & reviewDeliverableKey.ToString & "\" & reviewRoundKey.ToString
                Dim uploadPath As String = uploadFolder & "\" & fileName
                Try
                    If isInsideFolder(uploadFolder, uploadPath) AndAlso File.Exists(uploadPath) Then
                        Return getLocalDownloadURL(uploadPath)
                    Else
                        Return Nothing
                    End If
                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                Return getDownloadLink(getFileID(boxFolder, fileName), False)
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Tests whether targetPath lies inside baseFolder after both are resolved to absolute form, so
    ''' ".." segments are applied first. The separator added to the base stops a sibling folder with
    ''' a longer name from matching: base "C:\dl\9" becomes "C:\dl\9\", so "C:\dl\90\a.pdf" fails
    ''' while "C:\dl\9\a.pdf" passes. Case is ignored.
    ''' </summary>
    Private Shared Function isInsideFolder(ByVal baseFolder As String, ByVal targetPath As String) As Boolean
        Dim basePath As String = System.IO.Path.GetFullPath(baseFolder.Replace("\"c, System.IO.Path.DirectorySeparatorChar))
        If Not basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then basePath &= System.IO.Path.DirectorySeparatorChar
        Return System.IO.Path.GetFullPath(targetPath.Replace("\"c, System.IO.Path.DirectorySeparatorChar)).StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Builds a link to downloadDeliverableFile.aspx under the configured base path, with
    ''' "userKey|companyKey|path" passed through u.EncryptQS as the query string.
    ''' </summary>
    Private Function getLocalDownloadURL(ByVal downloadPath As String) As String
        Return u.EndsWith(u.OverrideBlank(u.GetAppSetting("PlatinumPath"), "../../"), "/") & "downloadDeliverableFile.aspx?" & u.EncryptQS(userKey & "|" & companyKey & "|" & downloadPath)
    End Function

    ''' <summary>
    ''' Downloads a review file from Box into BoxDownloadPath\{company}\{deliverable}\{round} and
    ''' returns a local download link for it. The file id comes from tReviewRoundFile, or failing
    ''' that from a path lookup. Returns "" when no id is found, when the target path falls outside
    ''' that folder, or on any download error.
    ''' </summary>
    Public Function downloadFileToOurServer(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal fileName As String, Optional ByVal inSourceFolder As Boolean = False) As String
        Dim uploadFolder As String = u.EndsWith(u.GetAppSetting("BoxDownloadPath"), "\") & companyKey & "\" & reviewDeliverableKey.ToString & "\" & reviewRoundKey.ToString
        Dim fileID As String = ""
        d.RemoveParameters(False)
        Dim dr As DataRow = d.ExecuteDataRow(CommandType.Text, "SELECT FileID FROM tReviewRoundFile (nolock) WHERE ReviewRoundKey = " & reviewRoundKey.ToString & " AND FilePath = '" & Replace(fileName, "'", "''") & "'")
        If Not dr Is Nothing Then fileID = u.OverrideNull(dr("FileID"))

        If fileID.Length = 0 Then
            'fall back to the path 
            Dim folderPath As String = u.EndsWith(serverOptions.rootPath, "/") & u.EndsWith("reviews", "/") & reviewDeliverableKey.ToString & "/" & reviewRoundKey.ToString
            If inSourceFolder Then
                folderPath &= "/source"
            End If
            Dim slashLoc As Integer = fileName.LastIndexOf("/")
            Dim otherPath As String = ""
            If slashLoc >= 0 And slashLoc < fileName.Length Then
                otherPath = fileName.Substring(0, slashLoc)
                fileName = fileName.Substring(slashLoc + 1)
            End If

            If otherPath.Length > 0 Then
                folderPath &= "/" & otherPath
            End If

            Dim boxFolder As WebDAVListItem = getFolderByPath(folderPath, False)
            If Not boxFolder Is Nothing Then
                fileID = getFileID(boxFolder, fileName)
            End If
        End If

        If fileID.Length > 0 Then
            'Add directory to local download folder if it doesn't exist yet.
            Try
                Dim localFilePath As String = uploadFolder & "\" & fileName.Replace("/", "\")
                ' Checked before any folder is made or any file is written.
                If Not isInsideFolder(uploadFolder, localFilePath) Then Return ""

                u.FolderExists(uploadFolder, True)

                'Download to local folder.
                Dim file = New System.Net.WebClient()
                ' authHeader is already a whole "Authorization: Bearer ..." line, the form
                ' Headers.Add accepts.
                file.Headers.Add(authHeader)
                file.DownloadFile(URL & "/files/" & fileID.ToString & "/content", localFilePath)

                Return getLocalDownloadURL(localFilePath)
            Catch ex As Exception
                Return ""
            End Try
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The project path without rootPath, lowercased so search can compare it with lowercased Box
    ''' folder paths.
    ''' </summary>
    Public Function getProjectPath(Optional ByVal path As String = "") As String
        Return MyBase.setPath(path).ToLower
    End Function

    ''' <summary>
    ''' Runs a Box search and keeps only results under an "active" or "archive" tree below rootPath,
    ''' and, unless searchAllProjects is set, only those under the current project. Each result
    ''' without a shared link gets one created. The kept rows go through filterSearchResults.
    ''' </summary>
    Public Overrides Function search(ByVal searchText As String, Optional ByVal searchAllProjects As Boolean = False) As System.Array
        Dim rObj As BoxResponse = callServer(URL & "search?query=" & Uri.EscapeDataString(searchText),,, authHeader,,,, "https://dl.boxcloud.com")
        addRawResponse(rObj.resp)
        If rObj.unauthorized Then
            If Not getNewAccessCode() Then Return (New System.Collections.ArrayList).ToArray
            Return search(searchText, searchAllProjects)
        End If

        If Not rObj.hasError Then
            Dim folderNode As ASObject = rObj.resp
            Dim results As Array = folderNode("entries")
            Dim aList As New ArrayList
            Dim bValid As Boolean
            Dim fileID As String
            Dim fileName As String
            Dim fullPath As String
            Dim fspath As String
            Dim fbPath As ASObject
            Dim fileSize As Integer
            Dim projectName As String
            Dim modifyDate As Date
            Dim downloadURL As String
            For Each fnode As ASObject In results
                bValid = False
                fspath = ""
                fileID = u.OverrideBlank(fnode("id"))
                fileName = u.OverrideBlank(fnode("name"))
                fileSize = u.OverrideBlank(fnode("size"), 0, "")
                modifyDate = fnode("modified_at")
                downloadURL = getDownloadURLFromSharedLink(fnode("shared_link"))
                If downloadURL.Length = 0 Then downloadURL = getSharedLink(fileID)
                fbPath = fnode("path_collection")
                If Not fbPath Is Nothing Then
                    Dim paths As System.Array = fbPath("entries")
                    If Not paths Is Nothing Then
                        Dim inRoot As Boolean = False
                        Dim planPath As String
                        ' Rebuilds the folder path from path_collection. It skips the root entry
                        ' (id "0") and every ancestor up to and including the one named rootPath,
                        ' compared case-insensitively. With rootPath "Projects" and ancestors
                        ' root, Projects, active, Acme, the result is "active/Acme". With an empty
                        ' rootPath, every ancestor after the root is kept.
                        For Each pathItem As ASObject In paths
                            planPath = u.OverrideBlank(pathItem("name"))
                            If u.OverrideBlank(pathItem("id")) <> "0" Then
                                If Not inRoot Then
                                    If serverOptions.rootPath.Length = 0 Then inRoot = True
                                End If
                                If inRoot Then
                                    If fspath.Length > 0 Then fspath &= "/"
                                    fspath &= planPath
                                Else
                                    If planPath.ToLower = serverOptions.rootPath.ToLower Then
                                        inRoot = True
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
                If fspath.Length > 0 Then
                    fspath = fspath.ToLower
                    ' A contains test, so "active" or "archive" anywhere in the path qualifies.
                    If fspath.IndexOf("active".ToLower) >= 0 Or fspath.IndexOf("archive".ToLower) >= 0 Then
                        If searchAllProjects Then
                            bValid = True
                        Else
                            ' The project path loses a trailing slash ("active/acme/job1/" becomes
                            ' "active/acme/job1"), and any result path starting with it counts.
                            Dim currentPath As String = getProjectPath()
                            If currentPath.EndsWith("/") Then
                                If currentPath.Length > 1 Then currentPath = currentPath.Substring(0, currentPath.Length - 1)
                            End If
                            If fspath.StartsWith(currentPath) Then
                                bValid = True
                            End If
                        End If
                    End If
                End If

                If bValid Then
                    Dim fo As New ASObject
                    fo("Name") = fileName
                    fo("ID") = fileID
                    fo("Type") = "resource"
                    fo("FullPath") = fullPath
                    ' The leading "active/" or "archive/" is dropped for display, e.g.
                    ' "active/acme/job1" becomes "acme/job1".
                    If fspath.StartsWith("active/") Then If fspath.Length >= "active".Length + 1 Then fspath = fspath.Substring("active".Length + 1)
                    If fspath.StartsWith("archive/") Then If fspath.Length >= "archive".Length + 1 Then fspath = fspath.Substring("archive".Length + 1)
                    fo("Path") = fspath
                    aList.Add(fo)
                End If
            Next

            Dim rslt As System.Array = filterSearchResults(aList.ToArray)
            Return rslt
        End If

        Return New ArrayList().ToArray
    End Function

    ''' <summary>
    ''' Uses the id when one is given. Otherwise it lists attachments/{path} and returns the link
    ''' for the first file row whose Name matches exactly, or "" when none does.
    ''' </summary>
    Public Overrides Function getAttachmentURL(ByVal path As String, ByVal fileName As String, ByVal fileID As String) As String
        If fileID.Length > 0 Then
            Return getDownloadLink(fileID)
        Else
            Dim flist As System.Array = getFolderItems(pathEndsWith("attachments", False) & path)
            For Each f As ASObject In flist
                If f("Type") = "resource" Then
                    If f("Name") = fileName Then
                        Return getDownloadLink(f("ID"))
                    End If
                End If
            Next
        End If

        Return ""
    End Function

    Public Overrides Function getAttachmentList(Optional ByVal entity As String = "", Optional ByVal entityKey As String = "") As System.Array
        Return Nothing
    End Function

    ''' <summary>
    ''' Serializes the body to JSON with the same date format as rawResponse and sends it as
    ''' application/json. The default method here is POST, while the string overload defaults to
    ''' GET.
    ''' </summary>
    Private Shared Function callServer(ByVal fullURL As String, ByVal jsonData As ASObject, Optional ByVal method As HTTPService.HTTPMethod = HTTPService.HTTPMethod.HTTP_POST, Optional ByVal header As String = "") As BoxResponse
        Dim j As New Converters.WJsonSerializer
        Return callServer(fullURL, j.SerializeASObject(jsonData, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), method, header, "application/json")
    End Function

    ''' <summary>
    ''' Sends one request through HTTPService.Send and wraps the result in a BoxResponse. A
    ''' non-empty body is deserialized as JSON with status 200, and an empty body gives a Nothing
    ''' resp. When Send throws and its message contains "CODE:" after the first character, the text
    ''' after it becomes the status (e.g. "... CODE: 404" gives 404); otherwise the status is 0.
    ''' </summary>
    Private Shared Function callServer(ByVal fullURL As String, Optional ByVal postData As String = "", Optional ByVal method As HTTPService.HTTPMethod = HTTPService.HTTPMethod.HTTP_GET,
        Optional ByVal header As String = "", Optional ByVal contentType As String = "",
         Optional ByVal allowAutoRedirect As Boolean = True, Optional ByVal redirectCount As Integer = 0, Optional ByVal expectedRedirectPrefix As String = "https://dl.boxcloud.com") As BoxResponse

        Dim apiSourceCode As String
        log("Server Call: " & fullURL)
        Try
            Dim j As New Converters.WJsonSerializer
            apiSourceCode = CStr(HTTPService.Send(fullURL, postData, method, contentType, header, False, "", "", False, allowAutoRedirect, False))
            ' With automatic redirects off, the response text is treated as a redirect URL and
            ' followed until it starts with expectedRedirectPrefix; that URL comes back as
            ' {"location": url}. After maxRedirects (5) hops, the text is deserialized as JSON
            ' instead.
            If Not allowAutoRedirect Then
                If redirectCount > maxRedirects Then
                    Return New BoxResponse(j.DeserializeObject(apiSourceCode), 200)
                End If

                If Not apiSourceCode.ToLower.StartsWith(expectedRedirectPrefix.ToLower) Then
                    Return callServer(apiSourceCode, postData, method, header, contentType, False, redirectCount + 1, "https://dl.boxcloud.com")
                Else
                    Dim oRedirect As New ASObject()
                    oRedirect("location") = apiSourceCode
                    Return New BoxResponse(oRedirect, 200)
                End If
            End If
            Dim oResponse As BoxResponse = New BoxResponse(If(apiSourceCode = "", Nothing, j.DeserializeObject(apiSourceCode)), 200)
            Return oResponse
        Catch ex As Exception
            log("Error in Server Call: " & fullURL & ". Message: " & ex.Message)
            Dim ix As Integer = ex.Message.IndexOf("CODE:")
            If ix > 0 Then
                Try
                    Dim util As New Utilities
                    Return New BoxResponse(Nothing, util.OverrideBlank(ex.Message.Substring(ix + 5).Trim, 0, ""))
                Catch exCode As Exception

                End Try
            End If
        End Try

        Return New BoxResponse(Nothing, 0)
    End Function

    ''' <summary>
    ''' Exchanges an OAuth authorization code for tokens at TOKEN_URL using a form-encoded body. The
    ''' response goes to BoxToken along with the server key, and the result is whether a refresh
    ''' token came back.
    ''' </summary>
    Public Shared Function validateAuthCode(ByVal serverKey As Long, ByVal authCode As String) As Boolean
        Dim dResponse As ASObject = callServer(TOKEN_URL, "grant_type=authorization_code&code=" & authCode & "&client_id=" & CLIENT_ID & "&client_secret=" & CLIENT_SECRET, HTTPService.HTTPMethod.HTTP_POST,,,,, "https://dl.boxcloud.com").resp
        Dim BoxTokens As New BoxToken(serverKey, dResponse)
        If BoxTokens.refreshToken.Length > 0 Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Runs the refresh_token grant and returns Box's response object as is.
    ''' </summary>
    Public Shared Function refreshAccessCode(ByVal refreshToken As String) As ASObject
        'https://developers.box.com/docs/#oauth-2-refresh
        Dim aResponse As ASObject = callServer(TOKEN_URL, "grant_type=refresh_token&refresh_token=" & refreshToken & "&client_id=" & CLIENT_ID & "&client_secret=" & CLIENT_SECRET, HTTPService.HTTPMethod.HTTP_POST,,,,, "https://dl.boxcloud.com").resp
        Return aResponse
    End Function

    ''' <summary>
    ''' Fills in missing ids in the database. The attachments folder is paged through; each page's
    ''' child names, uppercased, are matched against tAttachment rows with no FileID, and each match
    ''' gets the id of the first file inside the same-named folder. Deliverables with no FolderID
    ''' get the id of rootPath/reviews/{key} when that folder exists. Returns False, after logging,
    ''' on any exception.
    ''' </summary>
    Public Overrides Function syncAttachments() As Boolean
        Try
            Dim deadbeats As New Hashtable()
            Dim sql As String = "SELECT * FROM tAttachment (nolock) WHERE CompanyKey = " & companyKey & " AND FileID IS NULL"
            Dim dv As DataView = d.ExecuteDataView(CommandType.Text, sql)
            If d.Populated Then
                Dim folder As WebDAVListItem = getFolderByPath(setPath("attachments"), False)
                Dim newFolder As WebDAVListItem
                Dim file As WebDAVListItem
                Dim queryOffset As Integer = 0
                Dim loopCount As Integer = 0
                Dim fileList As String
                Dim attachmentKey As Long
                Dim foldername As String

                If Not folder Is Nothing Then
                    ' Each page advances the offset by its entry count. The loop ends once a page
                    ' comes back with no entries (children Nothing) or after 101 pages.
                    Do
                        newFolder = getFolderFromBox(folder.id, False, queryOffset)
                        If Not newFolder Is Nothing Then
                            If Not newFolder.children Is Nothing Then
                                fileList = ""
                                For Each child In newFolder.children
                                    If fileList.Length > 0 Then fileList &= ","
                                    ' Names are uppercased and their single quotes doubled to
                                    ' build the SQL IN list, e.g. 'REPORT','ITEM''S'.
                                    fileList &= "'" & Replace(child.name.ToUpper, "'", "''") & "'"
                                Next
                                sql = "SELECT * FROM tAttachment (nolock) WHERE UPPER(Path) IN (" & fileList & ") AND FileID IS NULL AND CompanyKey = " & companyKey
                                dv = d.ExecuteDataView(CommandType.Text, sql)
                                For Each dr As DataRowView In dv
                                    attachmentKey = u.OverrideNull(dr("AttachmentKey"), 0)
                                    foldername = u.OverrideNull(dr("Path")).ToUpper
                                    For Each child As WebDAVListItem In newFolder.children
                                        If child.name.ToUpper = foldername Then
                                            file = getFolderFromBox(child.id)
                                            If Not file Is Nothing Then
                                                If file.hasChildren Then
                                                    ' The first entry inside the attachment's folder
                                                    ' supplies the FileID.
                                                    Dim fileDetails As WebDAVListItem = file.children(0)
                                                    sql = "UPDATE tAttachment SET FileID = '" & Replace(fileDetails.id, "'", "''") & "' WHERE AttachmentKey = " & attachmentKey
                                                    d.ExecNonQuery(CommandType.Text, sql, False)
                                                End If
                                            End If
                                        End If
                                    Next
                                Next
                                loopCount += 1
                                queryOffset += newFolder.children.Length
                            End If
                        End If
                    Loop While newFolder.children IsNot Nothing And loopCount <= 100
                End If
            End If

            'delete the deadbeats
            For Each deadbeat As DictionaryEntry In deadbeats
                Call deleteItemFromBox(deadbeat.Key, "folder")
            Next

            sql = "SELECT ReviewDeliverableKey, FolderID FROM tReviewDeliverable WHERE CompanyKey = " & companyKey & " AND FolderID IS NULL"
            dv = d.ExecuteDataView(CommandType.Text, sql)
            If d.Populated Then
                Dim deliverableKey As Long
                Dim deliverablePath As String
                Dim folder As WebDAVListItem
                For Each drv As DataRowView In dv
                    deliverableKey = u.OverrideNull(drv("ReviewDeliverableKey"), 0)
                    deliverablePath = u.EndsWith(serverOptions.rootPath, "/") & u.EndsWith("reviews", "/") & deliverableKey.ToString
                    folder = getFolderByPath(deliverablePath, False)
                    If Not folder Is Nothing Then
                        sql = "UPDATE tReviewDeliverable SET FolderID = '" & Replace(folder.id, "'", "''") & "' WHERE ReviewDeliverableKey = " & deliverableKey.ToString
                        d.ExecNonQuery(CommandType.Text, sql, False)
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Dim err As String = ""
            writeToLog("Error in syncAttachments: " & ex.Message & "; Call Stack: " & ex.StackTrace)
            Return False
        End Try
    End Function
End Class
