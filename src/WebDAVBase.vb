' Provides the shared base for a file-storage back end that works for one user and company, either
' across the whole store or, through the project constructor, inside a single project folder.
' Derived classes supply listing, path mapping, folder creation, move/copy, delete, rename and
' logging, and the base builds higher-level operations on top of them: folder trees, project
' copies, attachment lookups, search filtering, and relocation of a project folder when its
' client, number or archive state changes. State is shared through protected fields: the security
' helper, the server options, the status folder and the root path. Errors are mostly caught,
' appended to the caller's response object and written to the log instead of being thrown.
Imports nsoftware.IPWorksSSL
Imports nsoftware.IPWorksWeb
Imports System.IO
Imports System.DirectoryServices
Imports System.Web
Imports com.TheSilentGroup.Fluorine
Imports WebsitesScreenshot

Public MustInherit Class WebDAVBase
    ''' <summary>
    ''' Optional result object shared with the caller; appendError collects errors into its "errors"
    ''' list, and when it is Nothing errors are only logged.
    ''' </summary>
    Protected response As ASObject
    Protected f As New Functions()
    Protected u As New Utilities()
    ''' <summary>
    ''' Initialised with the user and company keys in the constructor; its projectKey is set by the
    ''' project constructor and reassigned by filterSearchResults, so it ends up holding whichever
    ''' project was set last.
    ''' </summary>
    Protected sec As New WebDAVSecurity()
    Protected serverOptions As WebDAVServerOptions
    Protected server As HttpServerUtility
    Protected userKey, companyKey As Long
    ''' <summary>
    ''' Empty except in project mode, where setRootPath fills it with the status folder, client node
    ''' and project node.
    ''' </summary>
    Protected rootPath As String = ""
    ''' <summary>
    ''' Both filesArchived and statusFolder are derived from this one value: 1 means archive, and
    ''' anything else, including the constructor's default of -1, means active. It must be set
    ''' before setRootPath runs, because the root path begins with statusFolder.
    ''' </summary>
    Private WriteOnly Property projectFilesArchived As Int16
        Set(ByVal value As Int16)
            If value = 1 Then
                filesArchived = True
                statusFolder = "archive/"
            Else
                filesArchived = False
                statusFolder = "active/"
            End If
        End Set
    End Property
    ''' <summary>
    ''' Visual Basic lets a derived class raise a base-class event only through a method of the base
    ''' class, so each event has a protected raise helper below for subclasses to call once an
    ''' operation finishes.
    ''' </summary>
    Public Event MoveCopyComplete(ByVal type As WebDAVListItem.ListItemType, ByVal mode As moveCopyMode, ByVal srcPath As String, ByVal destPath As String)
    Public Event DeleteComplete(ByVal type As WebDAVListItem.ListItemType, ByVal path As String)
    Public Event RenameComplete(ByVal type As WebDAVListItem.ListItemType, ByVal path As String, ByVal newName As String)
    Protected Sub raiseMoveCopyComplete(ByVal type As WebDAVListItem.ListItemType, ByVal mode As moveCopyMode, ByVal srcPath As String, ByVal destPath As String)
        RaiseEvent MoveCopyComplete(type, mode, srcPath, destPath)
    End Sub
    Protected Sub raiseDeleteComplete(ByVal type As WebDAVListItem.ListItemType, ByVal path As String)
        RaiseEvent DeleteComplete(type, path)
    End Sub
    Protected Sub raiseRenameComplete(ByVal type As WebDAVListItem.ListItemType, ByVal path As String, ByVal newName As String)
        RaiseEvent RenameComplete(type, path, newName)
    End Sub
    ''' <summary>
    ''' Protected flag that starts False; no code in this class reads or sets it.
    ''' </summary>
    Protected missingFolderRan As Boolean = False
    ''' <summary>
    ''' Normal-mode constructor. mode stays "normal" and rootPath stays empty, so paths are not
    ''' confined to any project.
    ''' </summary>
    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByVal serverOptions As WebDAVServerOptions, Optional ByRef response As ASObject = Nothing)
        Me.serverOptions = serverOptions
        Me.response = response
        Me.userKey = userKey
        Me.companyKey = companyKey
        Me.server = server
        sec.init(userKey, companyKey)
    End Sub
    ''' <summary>
    ''' Project-mode constructor. It chains to the normal constructor first, so the security helper
    ''' is already initialised before the project-specific fields are set.
    ''' </summary>
    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByRef response As ASObject, _
                   ByVal projectKey As Long, ByVal serverOptions As WebDAVServerOptions, _
                   Optional ByVal projectNumber As String = "", Optional ByVal projectName As String = "", _
                   Optional ByVal clientID As String = "", Optional ByVal clientName As String = "", Optional ByVal projectFilesArchived As Int16 = -1)
        Me.New(userKey, companyKey, server, serverOptions, response)
        ' A zero project key is rejected before any project state is stored.
        If projectKey = 0 Then Throw New Exception("Invalid project")
        Me.projectKey = projectKey
        Me.projectNumber = projectNumber
        Me.projectName = projectName
        Me.clientID = clientID
        Me.clientName = clientName
        ' Me. is needed here because the parameter has the same name; this assigns the write-only
        ' property, which sets filesArchived and statusFolder.
        Me.projectFilesArchived = projectFilesArchived
        sec.projectKey = projectKey
        ' mode must be "project" before setRootPath runs, otherwise the root path would stay
        ' empty.
        Me.mode = "project"

        setRootPath()
    End Sub
    Public ReadOnly Property webDAVServerURL As String
        Get
            ' Without server options the URL is empty, and paths built from it then start at the
            ' status folder.
            Return If(serverOptions IsNot Nothing, serverOptions.serverURL, "")
        End Get
    End Property
    Public mode As String = "normal"
    Public projectKey As Long
    Public projectNumber As String = ""
    Public projectName As String = ""
    Public clientID As String = ""
    Public clientName As String = ""
    Public filesArchived As Boolean = False
    Public generateImages As Boolean = True
    Protected statusFolder As String
    Private _secList As WebDAVSecurityList
    ''' <summary>
    ''' Lazily loaded once from the security helper and cached; later changes to sec.projectKey do
    ''' not refresh the cached list.
    ''' </summary>
    Public ReadOnly Property secList As WebDAVSecurityList
        Get
            If _secList Is Nothing Then
                _secList = sec.getSecurityList()
            End If
            Return _secList
        End Get
    End Property
    Public Overridable ReadOnly Property rawResponse As String
        Get
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Flattens the folder tree below path into entries for a picker. The first entry is always the
    ''' root, with an empty Value and a Path of "[Root]" or "". The remaining entries follow in
    ''' depth-first order. For example, top folders A (with child C) and B give the order root, A,
    ''' A's child C, B. If anything throws, an error is appended and logged, and the function ends
    ''' without a Return, so it yields Nothing.
    ''' </summary>
    Public Overridable Function getFolderList(Optional ByVal path As String = "", Optional ByVal extraSpace As Boolean = False, Optional ByVal useRootLabel As Boolean = False) As Array
        Try
            ' The whole tree is fetched before flattening, which costs one listing call per
            ' folder.
            Dim currentNode = getFolderHierarchy(path)
            Dim arrList As New ArrayList
            Dim item As New ASObject
            item("Path") = IIf(useRootLabel, "[Root]", "")
            item("Value") = ""
            arrList.Add(item)
            buildFolderPathStrings(arrList, "", currentNode, extraSpace)
            Return arrList.ToArray()
        Catch ex As Exception
            appendError("Unable to build folder list for: " & path, "", 0)
            writeToLog("Error in getFolderList: " & ex.Message & "; Call Stack: " & ex.StackTrace)
        End Try
    End Function
    ''' <summary>
    ''' Walks the nodes in pre-order, appending each folder before its children. Each entry's Path
    ''' and Value hold the same joined name string, and the ID is carried through. Recursion follows
    ''' the "children" arrays that getFolderHierarchy attaches.
    ''' </summary>
    Protected Sub buildFolderPathStrings(ByRef stringList As ArrayList, ByVal currentPathString As String, ByRef node As Array, Optional ByVal extraSpace As Boolean = False)
        Dim item As ASObject
        Dim fullPathString As String
        For Each folder As ASObject In node
            ' pathEndsWith returns an empty prefix unchanged, so top-level entries carry no
            ' leading separator. extraSpace selects the spaced separator for display.
            fullPathString = pathEndsWith(currentPathString, extraSpace) & u.OverrideBlank(folder("Name"))
            item = New ASObject
            item("Path") = fullPathString
            item("Value") = item("Path")
            item("ID") = folder("ID")
            stringList.Add(item)
            If folder.Contains("children") Then
                buildFolderPathStrings(stringList, fullPathString, folder("children"), extraSpace)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Builds the tree recursively, calling getFolderItems for path and then once more for each
    ''' folder found. Listings are requested with missing folders created and general errors
    ''' ignored. Resource items are dropped. The folder items themselves are returned, with a
    ''' "children" array added only when a subfolder list is non-empty.
    ''' </summary>
    Protected Overridable Function getFolderHierarchy(ByVal path As String) As Array
        Dim arrList As New ArrayList()
        Try
            Dim arrItems = getFolderItems(path, True, True)
            For Each item As ASObject In arrItems
                If item("Type") = "folder" Then
                    arrList.Add(item)
                    ' The child path is the parent path plus the folder name. At the root the
                    ' empty path stays empty, so no leading separator is produced.
                    Dim arrNext As Array = getFolderHierarchy(pathEndsWith(path, False) & u.OverrideBlank(item("Name")))
                    If arrNext.Length > 0 Then
                        item("children") = arrNext
                    End If
                End If
            Next
            Return arrList.ToArray
        Catch ex As Exception
            appendError("Unable to get folder hierarchy for: " & path, "", 0)
            writeToLog("Error in getFolderHierarchy: " & ex.Message & "; Call Stack: " & ex.StackTrace)
        End Try
    End Function
    ''' <summary>
    ''' Derived classes map a path, and optionally an item id, to their own addressing;
    ''' copyProjectFolderDialogNextItem uses this for file copies.
    ''' </summary>
    Public MustOverride Function formatPath(ByVal path As String, Optional ByVal id As String = "") As String
    Public MustOverride Function getFolderItems(ByVal path As String, Optional ByVal createMissingFolder As Boolean = True, Optional ByVal ignoreGeneralErrors As Boolean = False) As Array
    Public Overridable Function getFileInfo(ByVal item As ASObject) As ASObject
        Return Nothing
    End Function
    Public Overridable Function getDownloadLink(ByVal path As String, Optional ByVal forEmail As Boolean = False) As String
        Return ""
    End Function
    Public Overridable Function getRelativePath(ByVal path As String) As String
        Return path
    End Function
    Public Overridable Function getTotalSize() As ASObject
        Return New ASObject
    End Function
    ''' <summary>
    ''' Returns the folders directly under "attachments" that are selected for deletion. Each folder
    ''' name is parsed by AttachmentProperties, and its entity, entity key and date are written back
    ''' onto the listing item. When entityList has entries, a folder qualifies if its lower-cased
    ''' entity is a key in the table and it was added before deleteDate. When entityList is empty, a
    ''' folder qualifies only if allTypes is set and the date test passes. Any exception gives an
    ''' empty array.
    ''' </summary>
    Public Overridable Function getAttachmentFolders(ByVal entityList As Hashtable, ByVal deleteDate As Date, ByVal allTypes As Boolean) As Array
        Try
            Dim arrItems As Array = getFolderItems("attachments")
            If arrItems Is Nothing Then Return New ArrayList().ToArray
            Dim arrList As New ArrayList()
            For Each item As ASObject In arrItems
                If u.OverrideBlank(item("Type")) = "folder" Then
                    Dim attItem As New AttachmentProperties(u.OverrideBlank(item("Name")))
                    With attItem
                        item("Entity") = .entity
                        item("EntityKey") = .entityKey
                        item("DateAdded") = .dateAdded

                        If entityList.Count > 0 Then
                            ' Hashtable.Contains checks keys, so callers must use lower-case
                            ' entity names as keys to match the ToLower here.
                            If entityList.Contains(.entity.ToLower) Then
                                If .dateAdded < deleteDate Then
                                    arrList.Add(item)
                                End If
                            End If
                        Else
                            If allTypes Then
                                If .dateAdded < deleteDate Then
                                    arrList.Add(item)
                                End If
                            End If
                        End If
                    End With
                End If
            Next
            Return arrList.ToArray
        Catch ex As Exception

        End Try
        Return New ArrayList().ToArray
    End Function
    ''' <summary>
    ''' Sums the Size of resource items directly inside attachments/folder; subfolders are not
    ''' counted. A missing listing or any exception gives 0.
    ''' </summary>
    Public Overridable Function getAttachmentFolderSize(ByVal folder As String) As Int64
        Try
            Dim arrItems As Array = getFolderItems(pathEndsWith("attachments", False) & folder)
            If arrItems Is Nothing Then Return 0
            Dim size As Int64 = 0
            For Each item As ASObject In arrItems
                If u.OverrideBlank(item("Type")) = "resource" Then size += u.OverrideBlank(item("Size"), 0, "")
            Next
            Return size
        Catch ex As Exception

        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Moves and file copies always pass deep = True; only copyFolder lets the caller choose, and
    ''' it defaults to a shallow copy. Each wrapper returns just the success flag and drops the new
    ''' item name.
    ''' </summary>
    Public Function moveFile(ByVal srcPath As String, ByVal fileName As String, ByVal newPath As String, Optional ByVal overwrite As WebDAV.OverwriteOption = WebDAV.OverwriteOption.DO_NOT_OVERWRITE, Optional ByVal relativePath As Boolean = True) As Boolean
        Return internalMoveCopy(moveCopyMode.MOVE, "resource", srcPath, newPath, fileName, overwrite, True, relativePath).success
    End Function
    Public Function moveFolder(ByVal srcPath As String, ByVal folderName As String, ByVal newPath As String, Optional ByVal overwrite As WebDAV.OverwriteOption = WebDAV.OverwriteOption.DO_NOT_OVERWRITE, Optional ByVal relativePath As Boolean = True) As Boolean
        Return internalMoveCopy(moveCopyMode.MOVE, "folder", srcPath, newPath, folderName, overwrite, True, relativePath).success
    End Function
    Public Function copyFile(ByVal srcPath As String, ByVal fileName As String, ByVal newPath As String, Optional ByVal overwrite As WebDAV.OverwriteOption = WebDAV.OverwriteOption.DO_NOT_OVERWRITE, Optional ByVal relativePath As Boolean = True) As Boolean
        Return internalMoveCopy(moveCopyMode.COPY, "resource", srcPath, newPath, fileName, overwrite, True, relativePath).success
    End Function
    Public Function copyFolder(ByVal srcPath As String, ByVal folderName As String, ByVal newPath As String, Optional ByVal overwrite As WebDAV.OverwriteOption = WebDAV.OverwriteOption.DO_NOT_OVERWRITE, Optional ByVal deep As Boolean = False, Optional ByVal relativePath As Boolean = True) As Boolean
        Return internalMoveCopy(moveCopyMode.COPY, "folder", srcPath, newPath, folderName, overwrite, deep, relativePath).success
    End Function
    ''' <summary>
    ''' RENAME is not used by the public wrappers here; the rename methods are left to derived
    ''' classes.
    ''' </summary>
    Public Enum moveCopyMode
        MOVE
        COPY
        RENAME
    End Enum
    Public MustOverride Function newFolder(ByVal path As String, ByVal folderName As String, Optional ByVal relativePath As Boolean = True, Optional ByVal ignoreError As Boolean = False) As String
    ''' <summary>
    ''' Result of internalMoveCopy: the success flag plus the name the item ended up with at the
    ''' destination.
    ''' </summary>
    Protected Class InternalMoveCopyResponse
        Sub New(ByVal success As Boolean, ByVal newItemName As String)
            Me.success = success
            Me.newItemName = newItemName
        End Sub
        Public success As Boolean
        Public newItemName As String = ""
    End Class
    Protected MustOverride Function internalMoveCopy(ByVal mode As moveCopyMode, ByVal type As String, ByVal srcPath As String, ByVal newPath As String, Optional ByVal itemName As String = "", Optional ByVal overwrite As WebDAV.OverwriteOption = WebDAV.OverwriteOption.DO_NOT_OVERWRITE, Optional ByVal deep As Boolean = True, Optional ByVal relativePath As Boolean = True) As InternalMoveCopyResponse
    Public MustOverride Function deleteFile(ByVal path As String, Optional ByVal relativePath As Boolean = True) As Boolean
    Public MustOverride Function deleteFolder(ByVal path As String, Optional ByVal relativePath As Boolean = True) As Boolean
    Public MustOverride Function renameFile(ByVal path As String, ByVal newName As String, Optional ByVal relativePath As Boolean = True) As Boolean
    Public MustOverride Function renameFolder(ByVal path As String, ByVal newName As String, Optional ByVal relativePath As Boolean = True) As Boolean
    ''' <summary>
    ''' Copies every top-level item of this project's root into the root of destWebDAV. The copies
    ''' run through this instance's own copyFolder and copyFile with absolute paths, and existing
    ''' items are replaced. The destination listing runs first and its result is discarded. Only an
    ''' exception returns False; items already copied stay in place, and a False result from an
    ''' individual copy does not stop the loop.
    ''' </summary>
    Public Function copyProjectFolder(ByRef destWebDAV As WebDAV) As Boolean
        Try
            writeToLog("Beginning copyProjectFolder")
            destWebDAV.getFolderItems("", "", True, False)
            writeToLog("copyProjectFolder after destWebDAV.getFolderItems")
            Dim srcItems As Array = getFolderItems("", True)
            Dim srcPath As String = getFullPath("", True)
            Dim destPath As String = destWebDAV.getFullPath("", True)

            writeToLog("copyProjectFolder: srcItems.Length = " & srcItems.Length)
            writeToLog("copyProjectFolder: srcPath = " & srcPath)
            writeToLog("copyProjectFolder: destPath = " & destPath)

            For Each item As ASObject In srcItems
                Dim itemName As String = u.OverrideBlank(item("Name"))
                If u.OverrideBlank(item("Type")) = "folder" Then
                    ' When the destination is an Amazon server, the folder target is the full new
                    ' folder path; for other servers it is the parent folder, into which the copy
                    ' is placed.
                    If destWebDAV.serverOptions.isAmazon Then
                        writeToLog("copyProjectFolder: before copyFolder: " & u.EndsWith(srcPath, "/") & itemName & "; " & destPath)
                        ' Arguments after REPLACE are deep = True and relativePath = False,
                        ' because both paths are already full paths.
                        copyFolder(u.EndsWith(srcPath, "/") & itemName, itemName, u.EndsWith(destPath, "/") & itemName, WebDAV.OverwriteOption.REPLACE, True, False)
                        writeToLog("copyProjectFolder: after copyFolder")
                    Else
                        writeToLog("copyProjectFolder: before copyFolder: " & u.EndsWith(srcPath, "/") & itemName & "; " & destPath)
                        copyFolder(u.EndsWith(srcPath, "/") & itemName, itemName, destPath, WebDAV.OverwriteOption.REPLACE, True, False)
                        writeToLog("copyProjectFolder: after copyFolder")
                    End If
                Else
                    writeToLog("copyProjectFolder: before copyFile: " & srcPath & "; " & itemName & "; " & destPath)
                    ' Files pass the source folder and the file name separately, with relativePath
                    ' = False.
                    copyFile(srcPath, itemName, destPath, WebDAV.OverwriteOption.REPLACE, False)
                    writeToLog("copyProjectFolder: after copyFile")
                End If
            Next
        Catch ex As Exception
            writeToLog("Error in copyProjectFolder: " & ex.Message)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Copies one item returned by copyProjectFolderDialogInit, so a dialog can report progress
    ''' item by item. Folders are handled as in copyProjectFolder. Files go through formatPath with
    ''' item ids, so back ends that address items by id can locate both the source and the
    ''' destination folder. Any exception is logged and returns False.
    ''' </summary>
    Public Overridable Function copyProjectFolderDialogNextItem(ByRef destWebDAV As WebDAV, ByRef item As ASObject) As Boolean
        Try
            writeToLog("Beginning copyProjectFolderDialogNextItem")
            destWebDAV.getFolderItems("", "", True, False)
            writeToLog("copyProjectFolderDialogNextItem after destWebDAV.getFolderItems")
            Dim srcPath As String = getFullPath("", True)
            Dim destPath As String = destWebDAV.getFullPath("", True)

            writeToLog("copyProjectFolderDialogNextItem: srcPath = " & srcPath)
            writeToLog("copyProjectFolderDialogNextItem: destPath = " & destPath)

            Dim itemName As String = u.OverrideBlank(item("Name"))
            Dim itemID As String = u.OverrideBlank(item("ID"))
            Dim destFolderID As String = ""
            ' TryCast yields Nothing for non-Box instances, so destFolderID stays "" and
            ' formatPath receives an empty id.
            Dim boxServer As BoxWebDav = TryCast(Me, BoxWebDav)
            If boxServer IsNot Nothing Then
                Dim destFolder As WebDAVListItem = boxServer.getFolderByPath(destPath, False)
                If destFolder IsNot Nothing Then destFolderID = destFolder.id
            End If
            If u.OverrideBlank(item("Type")) = "folder" Then
                If destWebDAV.serverOptions.isAmazon Then
                    writeToLog("copyProjectFolderDialogNextItem: before copyFolder: " & u.EndsWith(srcPath, "/") & itemName & "; " & destPath)
                    copyFolder(u.EndsWith(srcPath, "/") & itemName, itemName, u.EndsWith(destPath, "/") & itemName, WebDAV.OverwriteOption.REPLACE, True, False)
                    writeToLog("copyProjectFolderDialogNextItem: after copyFolder")
                Else
                    writeToLog("copyProjectFolderDialogNextItem: before copyFolder: " & u.EndsWith(srcPath, "/") & itemName & "; " & destPath)
                    copyFolder(u.EndsWith(srcPath, "/") & itemName, itemName, destPath, WebDAV.OverwriteOption.REPLACE, True, False)
                    writeToLog("copyProjectFolderDialogNextItem: after copyFolder")
                End If
            Else
                writeToLog("copyProjectFolderDialogNextItem: before copyFile: " & srcPath & "; " & itemName & "; " & destPath)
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
    ''' First step of the dialog copy: it touches the destination root, then returns this project's
    ''' root listing so the caller can send each item to copyProjectFolderDialogNextItem. On an
    ''' exception it returns an empty array instead of Nothing.
    ''' </summary>
    Public Function copyProjectFolderDialogInit(ByRef destWebDAV As WebDAV) As Array
        Try
            writeToLog("Beginning copyProjectFolderDialogInit")
            destWebDAV.getFolderItems("", "", True, False)
            writeToLog("copyProjectFolderDialogInit after destWebDAV.getFolderItems")
            Return getFolderItems("", True)
        Catch ex As Exception
            writeToLog("Error in copyProjectFolderDialogInit: " & ex.Message)
            Return New ArrayList().ToArray()
        End Try
    End Function
    ''' <summary>
    ''' Copies one file from the shared attachments area, under the server URL, into this project's
    ''' root folder. The project root is listed first with createMissingFolder = True, and that
    ''' listing is discarded. Any exception returns False.
    ''' </summary>
    Public Overridable Function copyAttachmentToProject(ByVal path As String, ByVal fileName As String) As Boolean
        Try
            getFolderItems("", True)
            Dim srcPath As String = u.EndsWith(webDAVServerURL, "/") & "attachments/" & u.EndsWith(path, "/")
            copyFile(srcPath, fileName, getFullPath(""), WebDAV.OverwriteOption.REPLACE, False)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Rebuilds attachment records from the store's attachment listing. Each path is split on
    ''' underscores: the first field is the entity and the second is its key. For example,
    ''' "Task_42_x" gives the entity "Task" and the key 42, while a path without an underscore is
    ''' skipped. The parsed rows are loaded into a temporary table, and a stored procedure then
    ''' reconciles them for this company and user.
    ''' </summary>
    Public Overridable Function syncAttachments() As Boolean
        Dim attList As New ArrayList()
        Dim att As ASObject
        Try
            Dim arrAttachments = getAttachmentList()
            For Each obj As ASObject In arrAttachments
                Dim path As String = u.OverrideBlank(obj("Path"))
                Dim fileName As String = u.OverrideBlank(obj("FileName"))
                Dim pathFields = path.Split(New Char() {"_"c})
                If pathFields.Length < 2 Then Continue For
                Dim assocEntity As String = u.OverrideBlank(pathFields(0))
                Dim entityKey As Int64 = u.OverrideBlank(pathFields(1), 0)
                att = New ASObject
                att("AssociatedEntity") = assocEntity
                att("EntityKey") = entityKey
                att("FileName") = fileName
                att("Path") = path
                attList.Add(att)
            Next

            'now load attachment data into temp table
            Dim DAL As New dataAccessLayer.DAL
            ' Turning off auto-close keeps one connection open, so the session-scoped #attList
            ' table survives across the inserts and the stored procedure call.
            DAL.AutoCloseConnection = False
            ' The AddAttachment column is not filled by the inserts below, so it starts NULL for
            ' every row.
            Dim sql As String = "CREATE TABLE #attList (AssociatedEntity varchar(50) NULL, EntityKey int NULL, " & _
                "FileName varchar(300) NULL, Path varchar(2000) NULL, AddAttachment tinyint NULL)"
            DAL.RemoveParameters()
            DAL.ExecNonQuery(CommandType.Text, sql)
            For Each att In attList
                sql = "INSERT #attList (AssociatedEntity, EntityKey, FileName, Path) VALUES (@AssociatedEntity, @EntityKey, @FileName, @Path)"
                DAL.RemoveParameters()
                DAL.AddParameter("@AssociatedEntity", att("AssociatedEntity"))
                DAL.AddParameter("@EntityKey", att("EntityKey"))
                DAL.AddParameter("@FileName", att("FileName"))
                DAL.AddParameter("@Path", att("Path"))
                ' A row that fails to insert, for example because a value is too long for its
                ' column, is skipped and the remaining rows still load.
                Try
                    DAL.ExecNonQuery(CommandType.Text, sql)
                Catch ex As Exception

                End Try
            Next
            DAL.RemoveParameters()
            DAL.AddParameter("@CompanyKey", companyKey)
            DAL.AddParameter("@UserKey", userKey)
            DAL.ExecNonQuery("sptWebDavAttachmentSync")
            ' Auto-close is switched back on only on the success path.
            DAL.AutoCloseConnection = True
        Catch ex As Exception
            appendError("An error occurred while synchronizing the attachments", "", 0)
            writeToLog("Error in syncAttachments: " & ex.Message & "; Call Stack: " & ex.StackTrace)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Builds options from the server's reported properties. The base getAllServerProperties
    ''' returns an empty object, so unless a derived class overrides it this yields Nothing.
    ''' </summary>
    Public Function getServerFolderOptions() As WebDAVServerOptions
        Dim props As ASObject = getAllServerProperties()
        If u.OverrideBlank(props("ServerOptions")).Length > 0 Then
            Return New WebDAVServerOptions(props("ServerOptions"), props("ServerVersion"))
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns an empty string when the server reports no version.
    ''' </summary>
    Public Function getServerVersion() As String
        Dim props As ASObject = getAllServerProperties()
        If u.OverrideBlank(props("ServerVersion")).Length > 0 Then
            Return u.OverrideBlank(props("ServerVersion"))

        End If
        Return ""
    End Function
    Protected Overridable Function getAllServerProperties() As ASObject
        Return New ASObject
    End Function
    Public Overridable Function getReviewThumbnailIDs(ByVal reviewDeliverableKey As Int64, ByVal reviewRoundKey As Int64, ByRef files As Array, ByVal fromReviewSourceFolder As Boolean) As Array
        Return Nothing
    End Function
    Public MustOverride Function getAttachmentList(Optional ByVal entity As String = "", Optional ByVal entityKey As String = "") As Array
    Public MustOverride Function getAttachmentURL(ByVal path As String, ByVal fileName As String, ByVal fileID As String) As String
    Public MustOverride Sub clearReviewFolder(ByVal reviewDeliverableKey As Int64, ByVal reviewRoundKey As Int64)
    Public MustOverride Function generateReviewFile(ByVal reviewDeliverableKey As Int64, ByVal reviewRoundKey As Int64, ByVal filePath As String, ByVal isURL As Boolean, ByVal reviewRoundFileKey As Int64, ByVal prevResponse As GenerateReviewResponse) As GenerateReviewResponse
    Public MustOverride Function getReviewRoundFileURL(ByVal reviewDeliverableKey As Int64, ByVal reviewRoundKey As Int64, ByVal fileName As String, Optional ByVal inSourceFolder As Boolean = False, Optional ByVal includeExtension As Boolean = False, Optional ByRef metadata As ASObject = Nothing) As String

    Public MustOverride Function search(ByVal searchText As String, Optional ByVal searchAllProjects As Boolean = False) As Array

    ''' <summary>
    ''' Keeps only search results the user may view. The first pass splits each Path into a project
    ''' number and a project path, after dropping the client segment when client folders are in use.
    ''' For example, "ClientA/1001/Docs/a.pdf" gives ProjectNumber "1001" and ProjectPath
    ''' "Docs/a.pdf". The second pass resolves project keys and path security, caching both, and
    ''' keeps an item only when viewFolder is set.
    ''' </summary>
    Protected Function filterSearchResults(ByVal arrResults As Array) As Array
        'admin user can see all
        If f.UserIsAdmin(userKey) Then Return arrResults
        Dim arrList As New ArrayList
        For Each item As ASObject In arrResults
            Dim projectNumber As String = "", projectPath As String = ""
            Dim fullPath As String = u.OverrideBlank(item("Path"))
            'remove client path
            Dim index As Integer
            Select Case serverOptions.clientFolder
                Case WebDAVServerOptions.ClientOption.NOT_USED
                Case Else
                    index = fullPath.IndexOf("/")
                    If index >= 0 Then
                        If fullPath.Length >= index + 1 Then
                            fullPath = fullPath.Substring(index + 1)
                        End If
                    End If
            End Select

            ' With no slash left, the whole remainder becomes the project number and the project
            ' path stays empty. A trailing slash gives an empty project path.
            index = fullPath.IndexOf("/")
            If index >= 0 Then
                If fullPath.Length >= index Then
                    projectNumber = fullPath.Substring(0, index)
                End If
                If fullPath.Length >= index + 1 Then
                    projectPath = fullPath.Substring(index + 1)
                End If
            End If
            If projectNumber.Length = 0 Then projectNumber = fullPath
            item("ProjectNumber") = projectNumber
            item("ProjectPath") = projectPath
        Next
        Dim dictProjects As New Hashtable
        Dim dictPaths As New Hashtable
        Dim DAL As New dataAccessLayer.DAL
        ' Items are changed in place, so results that are dropped still carry the ProjectNumber
        ' and ProjectPath keys added above.
        For Each item As Object In arrResults
            Dim projectNumber As String = u.OverrideBlank(item("ProjectNumber"))
            Dim projectPath As String = u.OverrideBlank(item("ProjectPath"))
            Dim projectKey As Int64 = 0
            Dim project As ASObject
            If dictProjects.Contains(projectNumber) Then
                project = dictProjects(projectNumber)
                projectKey = project("ProjectKey")
            Else
                project = New ASObject
                DAL.RemoveParameters()
                DAL.AddParameter("@CompanyKey", companyKey)
                ' The project lookup passes user 0, so it runs without filtering on the current
                ' user; access is decided by the path security check below.
                DAL.AddParameter("@UserKey", 0)
                DAL.AddParameter("@ProjectNumber", projectNumber)
                Dim dr As DataRow = DAL.ExecuteDataRow("sptProjectGetByNumber")
                If dr IsNot Nothing Then
                    projectKey = u.OverrideNull(dr("ProjectKey"), 0)
                    project("ProjectKey") = projectKey
                    dictProjects.Add(projectNumber, project)
                End If
            End If

            ' The cache key pairs the project key and the path, for example "17|Docs". Repeated
            ' paths in the same project then need only one security lookup.
            Dim key As String = projectKey.ToString + "|" + projectPath
            Dim secItem As WebDAVSecurityItem
            If dictPaths.Contains(key) Then
                secItem = dictPaths(key)
            Else
                ' This overwrites the shared helper's project key, so afterwards sec points at the
                ' last project checked, not necessarily this instance's project.
                sec.projectKey = project("ProjectKey")
                secItem = sec.getSecurityForPath("", projectPath)
                dictPaths.Add(key, secItem)
            End If
            If secItem.viewFolder Then
                item("secRow") = secItem.row
                arrList.Add(item)
            End If
        Next
        Return arrList.ToArray()
    End Function
    Public MustOverride Function setPath(ByVal path As String) As String
    ''' <summary>
    ''' Used by the project constructor. Nothing in this class recomputes the root path after
    ''' construction, even when archiveToggle changes statusFolder.
    ''' </summary>
    Private Sub setRootPath()
        rootPath = ""
        If mode = "project" Then
            rootPath &= statusFolder
            rootPath &= serverOptions.getClientNode(clientID, clientName, True)
            rootPath &= serverOptions.getProjectNode(projectNumber, projectName, True)
        End If
    End Sub
    Public MustOverride Sub renameClient(ByVal oldClientNode As String, ByVal newClientNode As String)
    ''' <summary>
    ''' No-op hook that projectChanged calls just before renaming the project folder, so derived
    ''' classes can update their own header data.
    ''' </summary>
    Protected Overridable Sub projectUpdateHeader(ByVal newProjectNumber As String)

    End Sub
    Protected MustOverride Sub writeToLog(ByVal msg As String)
    ''' <summary>
    ''' Moves and renames the project folder after the project's number, name or client changes. A
    ''' client key of -1 keeps the current client. Otherwise the company row supplies the client,
    ''' falling back to "None"/"No Client" when no row is found. The folder is moved only when
    ''' client folders are used and the client ID differs. It is renamed afterwards only if the
    ''' project node changes. Returns False on empty project numbers or a failed move.
    ''' </summary>
    Public Function projectChanged(ByVal newProjectNumber As String, ByVal newProjectName As String, Optional ByVal newClientKey As Int64 = -1) As Boolean
        writeToLog("ProjectChanged: projectNumber = " & projectNumber & "; newProjectNumber = " & newProjectNumber & "; newClientKey = " & newClientKey)
        If projectNumber.Length = 0 Or newProjectNumber.Length = 0 Then Return False
        
        Dim projectNode As String = serverOptions.getProjectNode(projectNumber, projectName, True)
        Dim newClientID As String = "", newClientName As String = ""
        If newClientKey >= 0 Then
            ' The storage-specific ID and name take precedence, with the general customer ID and
            ' company name as fallbacks.
            Dim dr As DataRow = f.GetCompanyRow(newClientKey)
            If dr IsNot Nothing Then
                newClientID = u.OverrideNull(dr("WebDavClientID"), u.OverrideNull(dr("CustomerID")))
                newClientName = u.OverrideNull(dr("WebDavCompanyName"), u.OverrideNull(dr("CompanyName")))
            Else
                newClientID = "None"
                newClientName = "No Client"
            End If
        Else
            newClientID = clientID
            newClientName = clientName
        End If

        Dim clientNode As String = serverOptions.getClientNode(newClientID, newClientName, True)
        ' AmazonWebDAV paths are relative and carry no server URL; other back ends use absolute
        ' URLs. Without a client move, this still names the current client folder, so the rename
        ' below happens in place.
        Dim destPath As String = IIf(TypeOf (Me) Is AmazonWebDAV, "", u.EndsWith(webDAVServerURL, "/")) & statusFolder & clientNode
        Dim moveSuccess As Boolean = False
        ' Only the client ID is compared, so a change of client name alone does not move the
        ' folder.
        If serverOptions.clientFolder <> WebDAVServerOptions.ClientOption.NOT_USED And newClientID <> clientID Then
            Dim clientPath As String = serverOptions.getClientNode(clientID, clientName, True)
            ' An empty or "/" old client node leaves moveSuccess False, so the whole call returns
            ' False.
            If clientPath.Length > 0 And clientPath <> "/" Then
                Dim srcPath As String
                If TypeOf (Me) Is AmazonWebDAV Then
                    srcPath = statusFolder & u.EndsWith(clientPath, "/") & projectNode
                Else
                    srcPath = u.EndsWith(webDAVServerURL, "/") & statusFolder & u.EndsWith(clientPath, "/") & projectNode
                End If
                ' For DORLEMEXWebDAV and BoxWebDav the destination client folder is created first,
                ' with ignoreError set, so the move has a parent to land in.
                If TypeOf (Me) Is DORLEMEXWebDAV Or TypeOf (Me) Is BoxWebDav Then
                    newFolder(u.EndsWith(webDAVServerURL, "/") & statusFolder, clientNode, False, True)
                End If
                If TypeOf (Me) Is BoxWebDav Then
                    moveSuccess = moveFolder(srcPath, projectNode, destPath, WebDAV.OverwriteOption.REPLACE, True)
                ElseIf TypeOf (Me) Is AmazonWebDAV Then
                    ' An S3 folder is moved onto its new path, not into a parent (as copyProjectFolder does).
                    moveSuccess = moveFolder(srcPath, projectNode, pathEndsWith(destPath, False) & projectNode, WebDAV.OverwriteOption.REPLACE, False)
                Else
                    moveSuccess = moveFolder(srcPath, projectNode, destPath, WebDAV.OverwriteOption.REPLACE, False)
                End If
            End If
        Else
            moveSuccess = True
        End If
        If moveSuccess Then
            ' Example: number 1001 changed to 1002 with the same client. No move is made, and
            ' destPath plus the node for 1001 is renamed to the node for 1002.
            Dim newProjectNode As String = serverOptions.getProjectNode(newProjectNumber, newProjectName, True)
            If projectNode <> newProjectNode Then
                projectUpdateHeader(newProjectNumber)
                Return renameFolder(pathEndsWith(destPath, False) & projectNode, newProjectNode, False)
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Collects every server configuration for the company. The app-settings server is listed
    ''' first, with no database key. Company rows from the database follow. Database rows use the
    ''' company preference's alternate download path when one is set, falling back to the
    ''' app-setting value. domainJSON and username stay empty for every entry, and the RootPath
    ''' column feeds domainName.
    ''' </summary>
    Private Function getAllServers() As ArrayList
        Dim arrList As New ArrayList()
        Dim options As WebDAVServerOptions
        Dim URL As String = "", clientFolderOption As String = "", clientSep As String = "", _
            projectFolderOption As String = "", projectSep As String = "", _
            altDownloadPath As String = "", _
            type As WebDAV.ServerType = WebDAV.ServerType.DORLEMEX, _
            domainJSON As String = "", username As String = "", domainName As String = "", _
            authToken As String = ""
        URL = u.OverrideBlank(u.GetAppSetting("WebDAVServerURL"))
        clientFolderOption = u.OverrideBlank(u.GetAppSetting("ClientFolderOption"))
        clientSep = u.OverrideBlank(u.GetAppSetting("ClientFolderSeparator"))
        projectFolderOption = u.OverrideBlank(u.GetAppSetting("ProjectFolderOption"))
        projectSep = u.OverrideBlank(u.GetAppSetting("ProjectFolderSeparator"))
        altDownloadPath = u.OverrideBlank(u.GetAppSetting("WebDAVAlternateDownloadPath"))
        Dim serverKey As Int64
        ' The server from app settings comes first, with type DORLEMEX and serverKey 0. Database
        ' rows are added only when their WebDavServerKey is above zero.
        If URL.Length > 0 Then
            options = New WebDAVServerOptions(URL, clientFolderOption, clientSep, _
                projectFolderOption, projectSep, type, altDownloadPath, domainJSON, username, domainName, authToken, serverKey)
            arrList.Add(options)
        End If
        Dim dr = f.GetPreferenceRow(companyKey)
        If dr IsNot Nothing Then altDownloadPath = u.OverrideNull(dr("WebDavAlternatePath"), altDownloadPath)
        Dim DAL As New dataAccessLayer.DAL
        DAL.RemoveParameters()
        DAL.AddParameter("@CompanyKey", companyKey)
        Dim dv As DataView = DAL.ExecuteDataView("sptWebDavServerGetList")
        If DAL.Populated Then
            For Each drv As DataRowView In dv
                URL = u.OverrideNull(drv("URL"))
                clientFolderOption = u.OverrideNull(drv("ClientFolder"))
                clientSep = u.OverrideNull(drv("ClientSep"))
                projectFolderOption = u.OverrideNull(drv("ProjectFolder"))
                projectSep = u.OverrideNull(drv("ProjectSep"))
                ' A NULL type column becomes 0.
                type = u.OverrideNull(drv("Type"), 0)
                domainName = u.OverrideNull(drv("RootPath"))
                authToken = u.OverrideNull(drv("AuthToken"))
                serverKey = u.OverrideNull(drv("WebDavServerKey"), 0)
                If serverKey > 0 Then
                    options = New WebDAVServerOptions(URL, clientFolderOption, clientSep, _
                        projectFolderOption, projectSep, type, altDownloadPath, domainJSON, username, domainName, authToken, serverKey)
                    arrList.Add(options)
                End If
            Next
        End If
        Return arrList
    End Function
    ''' <summary>
    ''' Renames the client folder on every configured server that uses client folders. Each rename
    ''' goes through a new WebDAV instance built from that server's options string. A failure on one
    ''' server is logged and the loop moves on to the next.
    ''' </summary>
    Public Sub clientChanged(ByVal oldClientID As String, ByVal newClientID As String, ByVal oldClientName As String, ByVal newClientName As String)
        Dim arrServers = getAllServers()
        For Each options As WebDAVServerOptions In arrServers
            If options.clientFolder = WebDAVServerOptions.ClientOption.NOT_USED Then Continue For
            ' Client nodes are built without explode for BoxWebDav, AmazonWebDAV and
            ' DORLEMEXAmazon servers, and with it for every other type.
            Dim explode As Boolean = IIf(options.isBox Or options.isAmazon Or options.isDORLEMEXAmazon, False, True)
            Dim oldFolder As String = options.getClientNode(oldClientID, oldClientName, explode)
            Dim newFolder As String = options.getClientNode(newClientID, newClientName, explode)
            ' This is a Return, not a Continue, so an empty or "/" node on one server also skips
            ' every server after it in the list.
            If oldFolder.Length = 0 Or oldFolder = "/" Or newFolder.Length = 0 Or newFolder = "/" Then Return
            If oldFolder <> newFolder Then
                Try
                    Dim weba As New WebDAV(userKey, companyKey, server, response, options.optionsString)
                    If weba IsNot Nothing Then
                        weba.renameClient(oldFolder, newFolder)
                    End If
                Catch ex As Exception
                    writeToLog("Error in clientChanged: " & ex.Message & "; Call Stack: " & ex.StackTrace)
                End Try
            End If
        Next
    End Sub
    ''' <summary>
    ''' Moves the project folder between "active/" and "archive/". The target is the status the
    ''' project is not currently in, according to filesArchived. The target status folder and the
    ''' client folder are created with errors ignored, so folders that already exist are fine.
    ''' neither filesArchived nor statusFolder changes on success.
    ''' </summary>
    Public Overridable Function archiveToggle(Optional ByVal rollback As Boolean = False) As Boolean
        Dim res As Boolean = False
        Try
            Dim folder As String
            ' Rollback reverses the direction by swapping statusFolder. For example, for an active
            ' project a failed forward move from active/ to archive/ is retried as archive/ to
            ' active/, and statusFolder is left as "archive/".
            If rollback Then
                If filesArchived Then
                    folder = "archive/"
                    statusFolder = "active/"
                Else
                    folder = "active/"
                    statusFolder = "archive/"
                End If
            Else
                If filesArchived Then
                    folder = "active/"
                Else
                    folder = "archive/"
                End If
            End If
            Dim inactivePath As String = u.EndsWith(webDAVServerURL, "/") & folder
            newFolder(u.EndsWith(webDAVServerURL, "/"), folder, False, True)
            ' Nodes here are built with explode = False, unlike setRootPath and projectChanged,
            ' which use True.
            Dim clientFolder As String = serverOptions.getClientNode(clientID, clientName, False)
            Dim projectFolder As String = serverOptions.getProjectNode(projectNumber, projectName, False)
            If serverOptions.clientFolder <> WebDAVServerOptions.ClientOption.NOT_USED Then
                newFolder(inactivePath, clientFolder, False, True)
            End If
            res = moveFolder(u.EndsWith(webDAVServerURL, "/") & statusFolder & pathEndsWith(clientFolder, False) & _
                             projectFolder, projectFolder, inactivePath & clientFolder, WebDAV.OverwriteOption.REPLACE, False)
        Catch ex As Exception
            writeToLog("Error in archiveToggle: " & ex.Message & "; Call Stack: " & ex.StackTrace)
            res = False
        End Try
        ' A failed forward move triggers one rollback attempt; the rollback's own result and any
        ' exception from it are discarded, and the original failure is still returned.
        If Not rollback Then
            If Not res Then
                Try
                    archiveToggle(True)
                Catch ex As Exception

                End Try
            End If
        End If
        Return res
    End Function
    ''' <summary>
    ''' A relative path is mapped through the derived class's setPath, while an absolute path is
    ''' returned unchanged.
    ''' </summary>
    Public Function getFullPath(ByVal path As String, Optional ByVal relativePath As Boolean = True) As String
        Return IIf(relativePath, setPath(path), path)
    End Function
    ''' <summary>
    ''' Does nothing without a response object. The "errors" list is created on first use, and each
    ''' entry records the message, entity, row index or key, and error type.
    ''' </summary>
    Protected Sub appendError(ByVal message As String, Optional ByVal entity As String = "", Optional ByVal rowindexOrKey As Int64 = 0, Optional ByVal errorType As String = "")
        If response Is Nothing Then Return
        If Not response.ContainsKey("errors") Then response("errors") = New ArrayList
        Dim error_ = New ASObject
        Dim errors As ArrayList = response("errors")
        error_.Add("message", message)
        error_.Add("entity", entity)
        error_.Add("rowIndex", rowindexOrKey)
        error_.Add("errorType", errorType)
        errors.Add(error_)
    End Sub
    ''' <summary>
    ''' False when there is no response object or no errors list has been created yet.
    ''' </summary>
    Protected Function errorsExist() As Boolean
        If response Is Nothing Then Return False
        If response("errors") Is Nothing Then Return False
        Dim errors As ArrayList = response("errors")
        Return errors.Count > 0
    End Function
    ''' <summary>
    ''' An empty path stays empty, so joining at the root adds no leading separator; extraSpace
    ''' picks " / " for display strings instead of "/".
    ''' </summary>
    Public Function pathEndsWith(ByVal path As String, Optional ByVal extraSpace As Boolean = False) As String
        Dim s As String = path
        If s.Length > 0 Then s = u.EndsWith(path, IIf(extraSpace, " / ", "/"))
        Return s
    End Function
End Class
