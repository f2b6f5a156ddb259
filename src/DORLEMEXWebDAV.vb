' Connects the application's file operations to a remote WebDAV server through one client session
' per instance. Each constructor runs the base setup and then initSession, which configures the
' shared file logger and creates the session with an authentication header. Every item operation
' resolves its path through getFullPath and then opens it with getItem or getFolder. Totals,
' attachments, review generation, search and review clean-up are each requested by writing one
' custom property; the result is cut out of the message of the exception the update raises, using
' marker text. Successful changes raise the base class's completion events, and failures are
' reported through appendError and the log.
Imports System.Net
Imports System.Web
Imports com.TheSilentGroup.Fluorine
Imports ITHit.WebDAV.Client
Imports ITHit.WebDAV.Client.Exceptions

''' <summary>
''' The base class holds the keys, paths, options and error list; this class overrides its
''' operations with calls through the WebDAV session.
''' </summary>
Public Class DORLEMEXWebDAV
    Inherits WebDAVBase

    ''' <summary>
    ''' Created in initSession and used by getItem, getFolder and the header methods. Its custom
    ''' headers go with every later request made through it.
    ''' </summary>
    Private session As WebDavSession

    ''' <summary>
    ''' initSession runs after the base constructor because it reads userKey, companyKey and server.
    ''' </summary>
    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByVal serverOptions As WebDAVServerOptions, Optional ByRef response As ASObject = Nothing)
        MyBase.New(userKey, companyKey, server, serverOptions, response)
        initSession()
    End Sub

    ''' <summary>
    ''' This project-scoped overload forwards the project details to the base and then builds the
    ''' session in the same way as the other constructor.
    ''' </summary>
    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByRef response As ASObject, ByVal projectKey As Long, ByVal serverOptions As WebDAVServerOptions, Optional ByVal projectNumber As String = "", Optional ByVal projectName As String = "", Optional ByVal clientID As String = "", Optional ByVal clientName As String = "", Optional ByVal projectFilesArchived As Short = -1)
        MyBase.New(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
        initSession()
    End Sub

    ''' <summary>
    ''' Logging must be set up before the session is created. The header set here holds the user
    ''' key, company key and current UTC ticks joined by "|" and passed through u.Encrypt, so its
    ''' value differs each time a session is made.
    ''' </summary>
    Private Sub initSession()
        Dim logFileName As String = u.GetAppSetting("WebDAVLogFile")
        ' With no WebDAVLogFile setting, a default file is used only when InstallLocation is
        ' "DEVELOPMENT" (any case). The folder is resolved by MapPath relative to the current
        ' request. In any other case the name stays empty and logging is switched off below.
        If logFileName.Length = 0 Then
            If u.GetAppSetting("InstallLocation").ToUpper = "DEVELOPMENT" Then
                logFileName = u.EndsWith(server.MapPath("../log"), "\") & "WebDAVWMJLog.wjlog"
            End If
        End If

        ' A level, size limit, backup count and file name are set only when a log file name
        ' exists.
        If logFileName.Length > 0 Then
            Dim level As Logger.LogLevel
            Dim logLevelSetting As String = u.GetAppSetting("WebDAVLogLevel")
            If logLevelSetting.Length = 0 Then
                ' An unset WebDAVLogLevel gives All in development and Error anywhere else.
                level = CInt(IIf(u.GetAppSetting("InstallLocation").ToUpper = "DEVELOPMENT", Logger.LogLevel.All, Logger.LogLevel.Error))
            Else
                Try
                    ' If the configured value can't be turned into a level, the catch falls back
                    ' to Error instead of failing construction.
                    level = u.OverrideBlank(logLevelSetting, Logger.LogLevel.Error, "")
                Catch ex As Exception
                    level = Logger.LogLevel.Error
                End Try
            End If
            ' The values 1048576 bytes (1 MiB) and 1 are passed to u.OverrideBlank with the size
            ' and backup settings.
            Logger.FileLogger.FileSize = u.OverrideBlank(u.GetAppSetting("WebDAVLogFileSizeInBytes"), 1048576L, "")
            Logger.FileLogger.MaxBackups = u.OverrideBlank(u.GetAppSetting("WebDAVLogFileMaxBackups"), 1L, "")
            Logger.FileLogger.LogFile = logFileName
            Logger.FileLogger.Level = level
        Else
            ' Level Off keeps later WriteMessage calls from writing anything.
            Logger.FileLogger.Level = Logger.LogLevel.Off
        End If

        session = New WebDavSession("<?xml version=""1.0"" encoding=""utf-8""?><License><Data><Product>IT Hit WebDAV Client .Net v1</Product><LicensedTo><![CDATA[Sample Licensee]]></LicensedTo><Quantity>1</Quantity><IssueDate><![CDATA[Monday, May 02, 2011]]></IssueDate><ExpirationDate><![CDATA[]]></ExpirationDate><Type>Developer</Type></Data><Signature><![CDATA[YOUR_LICENSE_SIGNATURE]]></Signature></License>")
        ' This header is set once per instance and then goes with every request the session makes.
        session.CustomHeaders("DORLEMEXAuthentication") = u.Encrypt(userKey.ToString & "|" & companyKey.ToString & "|" & Now.ToUniversalTime.Ticks.ToString, True, False, False)
    End Sub

    ''' <summary>
    ''' Paths are used as given; this override does no formatting.
    ''' </summary>
    Public Overrides Function formatPath(ByVal path As String, Optional ByVal id As String = "") As String
        Return path
    End Function

    ''' <summary>
    ''' Lists one folder as ASObjects with Name, Type, Sort, LastModified and, for resources, Size.
    ''' On NotFoundException it can create the missing folder chain once and retry. Any other error
    ''' returns an empty array and, unless ignoreGeneralErrors is set, records an error.
    ''' </summary>
    Public Overrides Function getFolderItems(ByVal path As String, Optional ByVal createMissingFolder As Boolean = True, Optional ByVal ignoreGeneralErrors As Boolean = False) As Array
        Try
            Dim f As IFolder = getFolder(path, True)
            ' Children are fetched without recursion, so only the direct contents are listed.
            Dim items As IHierarchyItem() = f.GetChildren(False)
            ' Only items of type ItemType.Print are checked against this table. The key is the
            ' folder path joined with the item's display name, so other item types are always
            ' included.
            Dim excludedFolders As Hashtable = secList.getFolderExcludedHashTable(path)
            Dim al As New ArrayList
            For Each item As IHierarchyItem In items
                Dim include As Boolean
                If item.ItemType = ItemType.Print Then
                    include = Not excludedFolders.Contains(pathEndsWith(path, False) & item.DisplayName)
                Else
                    include = True
                End If
                If include Then
                    Dim fileInfo As New ASObject
                    fileInfo("Name") = item.DisplayName
                    fileInfo("Type") = getItemType(item.ItemType)
                    fileInfo("Sort") = getSort(item.ItemType)
                    fileInfo("LastModified") = item.LastModified
                    ' Only resources carry a ContentLength, so folder entries have no Size key.
                    If TypeOf item Is IResource Then
                        Dim itemRsrc As IResource = item
                        fileInfo("Size") = itemRsrc.ContentLength
                    End If
                    al.Add(fileInfo)
                End If
            Next
            Return al.ToArray
        Catch ex As NotFoundException
            If createMissingFolder Then
                If Not missingFolderRan Then
                    missingFolderRan = True
                    If handleMissingFolder(path, True) Then
                        Return getFolderItems(path, createMissingFolder, False)
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.FileLogger.WriteMessage("Error in getFolderItems: " & ex.Message & "; Call Stack: " & ex.StackTrace, Logger.LogLevel.Error)
            ' When errors are ignored, the caller gets an empty list with no error recorded. The
            ' message is logged either way.
            If ignoreGeneralErrors Then
                Return New ArrayList().ToArray
            Else
                appendError("Unable to get folder items for: " & path, "", 0, "")
            End If
        End Try
        ' Reached when the folder is missing and no retry happened or succeeded, or after a
        ' general error was recorded.
        Return New ArrayList().ToArray
    End Function

    ''' <summary>
    ''' Walks the path one segment at a time and creates each folder that is missing, parent first.
    ''' It returns False on the first error that is not NotFoundException. A relative path is first
    ''' prefixed with rootPath.
    ''' </summary>
    Protected Function handleMissingFolder(ByVal path As String, Optional ByVal relativePath As Boolean = True) As Boolean
        If relativePath Then
            path = pathEndsWith(rootPath, False) & path
        Else
            ' For an absolute path, everything up to and including the server URL is cut off,
            ' leaving the part below it. If the URL isn't found, or nothing follows it, the path
            ' is used whole.
            Dim rootPathIdx As Integer = path.IndexOf(pathEndsWith(webDAVServerURL, False))
            If rootPathIdx >= 0 Then
                rootPathIdx += pathEndsWith(webDAVServerURL, False).Length
                If path.Length > rootPathIdx Then
                    path = path.Substring(rootPathIdx)
                End If
            End If
        End If
        Dim f As IFolder
        Dim checkFolder As String = ""
        Dim createFolder As String = ""
        ' Empty segments from leading, trailing or doubled "/" are skipped.
        For Each part As String In path.Split("/")
            If part.Length > 0 Then
                Try
                    ' checkFolder builds up the already-checked parents, and createFolder holds
                    ' the current segment. For "a/b" the first pass checks server+"a", and the
                    ' second checks server+"a"+"b" with checkFolder holding "a".
                    checkFolder &= createFolder
                    createFolder = pathEndsWith(part, False)
                    f = getFolder(pathEndsWith(webDAVServerURL, False) & pathEndsWith(checkFolder, False) & createFolder, False)
                Catch ex As NotFoundException
                    newFolder(pathEndsWith(webDAVServerURL, False) & checkFolder, part, False, False)
                Catch ex As Exception
                    Logger.FileLogger.WriteMessage("Error in handleMissingFolder: " & ex.Message & "; Call Stack: " & ex.StackTrace, Logger.LogLevel.Error)
                    Return False
                End Try
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds the file URL under serverOptions.serverURL. It then adds an "a" query value made from
    ''' the user key, company key, "*" and the URL-decoded path, passed through u.Encrypt. The full
    ''' URL is passed to f.insertUrl, and its result is returned.
    ''' </summary>
    Public Overrides Function getDownloadLink(ByVal path As String, Optional ByVal forEmail As Boolean = False) As String
        Dim url As String = u.EndsWith(serverOptions.serverURL, "/") & path
        ' Date.MinValue is passed as the last argument to f.insertUrl.
        Return f.insertUrl(companyKey, userKey, url & "?a=" & u.Encrypt(userKey & "|" & companyKey & "|" & "*" & "|" & server.UrlDecode(path), True, False, False), Date.MinValue)
    End Function

    ''' <summary>
    ''' Any failure in opening or deleting returns False with a generic error. The delete event
    ''' fires only after Delete returns.
    ''' </summary>
    Public Overrides Function deleteFile(path As String, Optional ByVal relativePath As Boolean = True) As Boolean
        Try
            Dim f As IResource = getItem(path, relativePath)
            f.Delete()
            raiseDeleteComplete(WebDAVListItem.ListItemType.FILE, path)
            Return True
        Catch ex As Exception
            appendError("Unable to delete file", "", 0, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The first try only guards against deleting the top-level "active" and "archive" folders,
    ''' compared without regard to case. The second try does the delete.
    ''' </summary>
    Public Overrides Function deleteFolder(path As String, Optional ByVal relativePath As Boolean = True) As Boolean
        Try
            Dim fullPath As String = getFullPath(path, relativePath)
            ' Both sides go through pathEndsWith, so the comparison is not affected by a trailing
            ' separator on either side.
            If pathEndsWith(fullPath, False).ToLower = pathEndsWith(pathEndsWith(webDAVServerURL, False) & "active", False).ToLower Or _
                pathEndsWith(fullPath, False).ToLower = pathEndsWith(pathEndsWith(webDAVServerURL, False) & "archive", False).ToLower Then
                appendError("Unable to delete active or archive folder", "", 0, "")
                Logger.FileLogger.WriteMessage("Unable to delete active or archive folder", Logger.LogLevel.Error)
                Return False
            End If
        Catch ex As Exception
            appendError("Unable to delete folder", "", 0, "")
            Logger.FileLogger.WriteMessage("Error in deleteFolder: " & ex.Message & "; Call Stack: " & ex.StackTrace, Logger.LogLevel.Error)
            Return False
        End Try
        ' The folder is opened from the original path and relativePath; the full path above is
        ' used only for the guard.
        Try
            Dim f As IFolder = getFolder(path, relativePath)
            f.Delete()
            raiseDeleteComplete(WebDAVListItem.ListItemType.FOLDER, path)
            Return True
        Catch ex As Exception
            appendError("Unable to delete folder", "", 0, "")
            Logger.FileLogger.WriteMessage("Error in deleteFolder: " & ex.Message & "; Call Stack: " & ex.StackTrace, Logger.LogLevel.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The new name is passed through WebDAV.safeFileName before the move. The file stays in the
    ''' same parent, and overwrite is False, so an existing target makes MoveTo throw and this
    ''' returns False.
    ''' </summary>
    Public Overrides Function renameFile(path As String, newName As String, Optional ByVal relativePath As Boolean = True) As Boolean
        Try
            newName = WebDAV.safeFileName(newName, serverOptions)
            Dim i As IResource = getItem(path, relativePath)
            i.MoveTo(i.GetParent, newName, False)
            raiseRenameComplete(WebDAVListItem.ListItemType.FILE, path, newName)
            Return True
        Catch ex As Exception
            appendError("Unable to rename file", "", 0, "")
            Logger.FileLogger.WriteMessage("Error in renameFile: " & ex.Message & "; Call Stack: " & ex.StackTrace, Logger.LogLevel.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Renames by moving the folder into its own parent under newName with overwrite False.
    ''' renameClient relies on the False result when the target already exists.
    ''' </summary>
    Public Overrides Function renameFolder(path As String, newName As String, Optional ByVal relativePath As Boolean = True) As Boolean
        Try
            Dim f As IFolder = getFolder(path, relativePath)
            f.MoveTo(f.GetParent, newName, False)
            raiseRenameComplete(WebDAVListItem.ListItemType.FOLDER, path, newName)
            Return True
        Catch ex As Exception
            appendError("Unable to rename folder", "", 0, "")
            Logger.FileLogger.WriteMessage("Error in renameFolder: " & ex.Message & "; Call Stack: " & ex.StackTrace, Logger.LogLevel.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves or copies one folder or resource into newPath. With KEEP_BOTH it retries with numbered
    ''' names when a precondition failure shows a name clash. The response carries success and the
    ''' name actually used.
    ''' </summary>
    Protected Overrides Function internalMoveCopy(ByVal mode As moveCopyMode, ByVal type As String, ByVal srcPath As String, ByVal newPath As String, Optional ByVal itemName As String = "", Optional ByVal overwrite As WebDAV.OverwriteOption = WebDAV.OverwriteOption.DO_NOT_OVERWRITE, Optional ByVal deep As Boolean = True, Optional ByVal relativePath As Boolean = True) As InternalMoveCopyResponse
        itemName = WebDAV.safeFileName(itemName, serverOptions)
        ' With DO_NOT_OVERWRITE, the destination is checked first. A found item throws "Item
        ' already exists", which the NotFoundException catch does not handle, so the exception
        ' leaves this method. A missing item lets the operation go ahead.
        If overwrite = WebDAV.OverwriteOption.DO_NOT_OVERWRITE Then
            Try
                Dim existingItem As IHierarchyItem
                If type = "folder" Then
                    existingItem = getFolder(pathEndsWith(newPath, False) & itemName, relativePath)
                Else
                    existingItem = getItem(pathEndsWith(newPath, False) & itemName, relativePath)
                End If
                If Not existingItem Is Nothing Then
                    Throw New Exception("Item already exists")
                End If
            Catch ex As NotFoundException
            End Try
        End If

        ' A folder source is srcPath itself, while a resource source is srcPath joined with
        ' itemName. For folders, itemName is used only in the existence check above.
        Dim item As IHierarchyItem
        If type = "folder" Then
            item = getFolder(pathEndsWith(srcPath, False), relativePath)
        Else
            item = getItem(pathEndsWith(srcPath, False) & itemName, relativePath)
        End If
        Dim targetFolder As IFolder = getFolder(newPath, relativePath)

        ' Up to 20 attempts. With KEEP_BOTH, "report.pdf" is tried as is, then "report (1).pdf"
        ' through "report (19).pdf". A 20th failure sets "report (20).pdf" as the name, but that
        ' name is never tried and an error is recorded.
        Dim i As Short = 1
        Dim success As Boolean = False
        Dim newName As String = item.DisplayName
        While i <= 20 And Not success
            Try
                If mode = moveCopyMode.MOVE Then
                    item.MoveTo(targetFolder, newName, overwrite = WebDAV.OverwriteOption.REPLACE)
                Else
                    item.CopyTo(targetFolder, newName, deep, overwrite = WebDAV.OverwriteOption.REPLACE)
                End If
                ' A file event gets the full old and new item paths, including any numbered name.
                ' A folder event gets only the source and target paths.
                If type = "resource" Then
                    raiseMoveCopyComplete(WebDAVListItem.ListItemType.FILE, mode, pathEndsWith(srcPath, False) & itemName, pathEndsWith(newPath, False) & newName)
                Else
                    raiseMoveCopyComplete(WebDAVListItem.ListItemType.FOLDER, mode, srcPath, newPath)
                End If
                success = True
            Catch ex As Exception
                ' In VB, And binds tighter than Or. So this branch is taken for any
                ' PreconditionFailedException, or for a ForbiddenException only when source and
                ' target paths are the same.
                If TypeOf ex Is PreconditionFailedException Or TypeOf ex Is ForbiddenException And pathEndsWith(srcPath, False) = pathEndsWith(newPath, False) Then
                    ' Only KEEP_BOTH loops to another attempt. REPLACE and DO_NOT_OVERWRITE return
                    ' at once with success False and the clashing name.
                    If overwrite = WebDAV.OverwriteOption.KEEP_BOTH Then
                        If type = "folder" Then
                            newName = item.DisplayName & " (" & i.ToString & ")"
                        Else
                            ' The number goes before the last extension. "a.b.txt" becomes "a.b
                            ' (1).txt", and a name with no dot just gets " (1)" added.
                            Dim idx As Short = CType(item.DisplayName.LastIndexOf("."), Short)
                            Dim fileName As String
                            If idx >= 0 And idx < item.DisplayName.Length Then
                                fileName = item.DisplayName.Substring(0, idx)
                            Else
                                fileName = item.DisplayName
                            End If
                            If idx >= 0 Then
                                newName = fileName & " (" & i.ToString & ")." & item.DisplayName.Substring(idx + 1)
                            Else
                                newName = fileName & " (" & i.ToString & ")"
                            End If
                        End If
                    Else
                        appendError("The item " & newName & " already exists at that location", "", 0, "")
                        Return New InternalMoveCopyResponse(False, newName)
                    End If
                Else
                    ' Any other exception ends the method at once with an empty name.
                    appendError("Unable to move item", "", 0, "")
                    Return New InternalMoveCopyResponse(False, "")
                End If
            End Try
            i += 1
        End While
        If Not success Then
            appendError("Unable to move item", "", 0, "")
        End If
        Return New InternalMoveCopyResponse(success, newName)
    End Function

    ''' <summary>
    ''' Creates folderName inside path. It returns "" whether or not creation worked, so callers
    ''' learn of failure only through the error list or the log.
    ''' </summary>
    Public Overrides Function newFolder(ByVal path As String, ByVal folderName As String, Optional ByVal relativePath As Boolean = True, Optional ignoreError As Boolean = False) As String
        Try
            Dim f As IFolder = getFolder(path, relativePath)
            f.CreateFolder(folderName)
        Catch ex As Exception
            ' With ignoreError, the failure is only logged. handleMissingFolder passes False here,
            ' so its failures are recorded.
            If Not ignoreError Then
                appendError("Unable to create folder", "", 0, "")
            End If
            writeToLog("Error in newFolder: " & ex.Message & "; Call Stack: " & ex.StackTrace)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Asks the server for storage totals by writing the TotalSize property on the root folder. The
    ''' answer comes back in the message of the exception the update raises. An empty ASObject is
    ''' returned when no answer is found or the update does not throw.
    ''' </summary>
    Public Overrides Function getTotalSize() As ASObject
        Dim f As IFolder = getFolder("", True)
        If f Is Nothing Then Return New ASObject
        Dim props As [Property]() = New [Property](1) {}
        props(0) = New [Property](New PropertyName("TotalSize", "dorlemex"), "0")
        Try
            ' The timeout is in milliseconds, so 1200000 is 20 minutes.
            f.TimeOut = 1200000
            f.UpdateProperties(props, Nothing)
        Catch ex As Exception
            Dim msg As String = ex.Message
            ' The value runs from just after "TotalSize=" (10 characters) up to the next ":" or
            ' the end of the message.
            Dim tsIdx As Integer = msg.IndexOf("TotalSize=")
            If Not tsIdx < 0 Then
                Dim ts As String = ""
                tsIdx += 10
                Do While tsIdx < msg.Length And Not msg.Substring(tsIdx, 1) = ":"
                    ts &= msg.Substring(tsIdx, 1)
                    tsIdx += 1
                Loop
                If ts.Length > 0 Then
                    Dim ret As New ASObject
                    ' The value is split on "#": the first part is TotalSize and the second, if
                    ' present, is AttSize. For "5120#256" that gives TotalSize 5120 and AttSize
                    ' 256.
                    Dim ar As String() = ts.Split("#")
                    If Not ar.Length < 1 Then
                        ret("TotalSize") = u.OverrideBlank(ar(0), 0L, "")
                        If Not ar.Length < 2 Then
                            ret("AttSize") = u.OverrideBlank(ar(1), 0L, "")
                        End If
                    End If
                    Return ret
                End If
            End If
        End Try
        Return New ASObject
    End Function

    ''' <summary>
    ''' Requests the attachment list for an entity and key through the Attachments property. Like
    ''' getTotalSize, it reads the answer from the exception message and returns an empty array if
    ''' nothing is found.
    ''' </summary>
    Public Overrides Function getAttachmentList(Optional entity As String = "", Optional entityKey As String = "") As Array
        Dim f As IFolder = getFolder("", True)
        If f Is Nothing Then Return New ArrayList().ToArray
        Dim props As [Property]() = New [Property](1) {}
        props(0) = New [Property](New PropertyName("Attachments", "dorlemex"), u.Encrypt(entity & "|" & entityKey, True, False, False))
        Try
            f.UpdateProperties(props, Nothing)
        Catch ex As Exception
            Dim msg As String = ex.Message
            ' The list starts just after "AttachmentList=" (15 characters) and ends at the first
            ' ":". Anything after a colon is never read.
            Dim tsIdx As Integer = msg.IndexOf("AttachmentList=")
            If Not tsIdx < 0 Then
                Dim ts As String = ""
                tsIdx += 15
                Do While tsIdx < msg.Length And Not msg.Substring(tsIdx, 1) = ":"
                    ts &= msg.Substring(tsIdx, 1)
                    tsIdx += 1
                Loop
                If ts.Length > 0 Then
                    Dim ret As New ArrayList
                    ' Entries are separated by "*" and each must be "path|fileName".
                    ' "docs/|a.pdf*x" gives one attachment, because "x" has only one field and is
                    ' skipped.
                    Dim ar As String() = ts.Split("*")
                    Dim part As String()
                    Dim att As ASObject
                    For i As Integer = 0 To ar.Length - 1
                        part = ar(i).Split("|")
                        If part.Length = 2 Then
                            att = New ASObject
                            att("Path") = u.OverrideBlank(part(0))
                            att("FileName") = u.OverrideBlank(part(1))
                            ret.Add(att)
                        End If
                    Next
                    Return ret.ToArray
                End If
            End If
        End Try
        Return New ArrayList().ToArray
    End Function

    ''' <summary>
    ''' Builds server/attachments/path/fileName with an "a" query value made from "0|" and the
    ''' company key, passed through u.Encrypt.
    ''' </summary>
    Public Overrides Function getAttachmentURL(path As String, fileName As String, fileID As String) As String
        Return u.EndsWith(webDAVServerURL, "/") & u.EndsWith("attachments", "/") & u.EndsWith(path, "/") & fileName & "?a=" & u.Encrypt("0" & "|" & companyKey, True, False, False)
    End Function

    ''' <summary>
    ''' The header stays on the session, so every later request carries the old and new project
    ''' numbers.
    ''' </summary>
    Protected Overrides Sub projectUpdateHeader(newProjectNumber As String)
        session.CustomHeaders("ProjectUpdate") = u.Encrypt(projectNumber & "|" & newProjectNumber, True, False, False)
    End Sub

    ''' <summary>
    ''' Renames the client's folder under "active" and then under "archive". When a rename fails,
    ''' for example because the new folder exists, each child of type ItemType.Print is moved into
    ''' the new client folder with REPLACE. A failed rename still leaves renameFolder's error in the
    ''' error list.
    ''' </summary>
    Public Overrides Sub renameClient(oldClientNode As String, newClientNode As String)
        Dim path As String = u.EndsWith(webDAVServerURL, "/") & "active/" & oldClientNode
        ' renameFolder is called with relativePath False because the path already includes the
        ' server URL.
        If Not renameFolder(pathEndsWith(path, False), newClientNode, False) Then
            Dim newPath As String = u.EndsWith(webDAVServerURL, "/") & "active/" & newClientNode
            Dim items As IHierarchyItem() = {}
            Try
                ' A missing old folder under "active" leaves the list empty. The archive step
                ' still runs.
                items = getFolder(path, False).GetChildren(False)
            Catch ex As NotFoundException
            End Try
            For Each item As IHierarchyItem In items
                If item.ItemType = ItemType.Print Then
                    moveFolder(u.EndsWith(path, "/") & item.DisplayName, item.DisplayName, newPath, WebDAV.OverwriteOption.REPLACE, False)
                End If
            Next
        End If
        path = u.EndsWith(webDAVServerURL, "/") & "archive/" & oldClientNode
        If Not renameFolder(pathEndsWith(path, False), newClientNode, False) Then
            Dim newPath As String = u.EndsWith(webDAVServerURL, "/") & "archive/" & newClientNode
            Dim f As IFolder
            Try
                f = getFolder(path, False)
            Catch ex As NotFoundException
                ' A missing old folder under "archive" ends the method, since archive is the last
                ' step.
                Exit Sub
            End Try
            Dim items As IHierarchyItem() = f.GetChildren(False)
            For Each item As IHierarchyItem In items
                If item.ItemType = ItemType.Print Then
                    moveFolder(u.EndsWith(path, "/") & item.DisplayName, item.DisplayName, newPath, WebDAV.OverwriteOption.REPLACE, False)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns every property of the server root folder, keyed by local name as string values. It
    ''' returns Nothing only when the folder can't be opened. A failure while reading is logged and
    ''' returns the properties gathered so far.
    ''' </summary>
    Protected Overrides Function getAllServerProperties() As ASObject
        Dim ao As New ASObject
        Dim f As IFolder = getFolder(webDAVServerURL, False)
        If f Is Nothing Then Return Nothing
        Try
            Dim props As [Property]() = f.GetAllProperties
            For Each prop As [Property] In props
                If Not prop Is Nothing Then
                    If Not prop.Name Is Nothing Then
                        If Not prop.Name.Name = "" Then
                            ao(prop.Name.Name) = prop.StringValue
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            writeToLog("Error in getAllServerProperties: " & ex.Message & "; Call Stack: " & ex.StackTrace)
        End Try
        Return ao
    End Function

    ''' <summary>
    ''' Asks the server to clear one review round by writing the ClearDeliverable property with the
    ''' deliverable and round keys. Errors are only logged and nothing is returned.
    ''' </summary>
    Public Overrides Sub clearReviewFolder(reviewDeliverableKey As Long, reviewRoundKey As Long)
        Dim f As IFolder = getFolder("", True)
        If f Is Nothing Then Exit Sub
        Dim props As [Property]() = New [Property](1) {}
        props(0) = New [Property](New PropertyName("ClearDeliverable", "dorlemex"), u.Encrypt(reviewDeliverableKey.ToString & "|" & reviewRoundKey.ToString, True, False, False))
        Try
            f.UpdateProperties(props, Nothing)
        Catch ex As Exception
            writeToLog("Error in clearReviewFolder: " & ex.Message & "; Call Stack: " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the server to produce review files, for a URL or for an uploaded file. The answer is
    ''' read from the exception message of the property update. A message with no file list and no
    ''' known error marker falls through to an empty response, and so does an update that does not
    ''' throw.
    ''' </summary>
    Public Overrides Function generateReviewFile(reviewDeliverableKey As Long, reviewRoundKey As Long, filePath As String, isURL As Boolean, reviewRoundFileKey As Long, prevResponse As GenerateReviewResponse) As GenerateReviewResponse
        Dim deliverableStr As String
        Try
            ' For a URL, the request goes to the root folder with filePath in the third field. For
            ' a file, it goes to the resource itself with "X" in that field.
            If isURL Then
                Dim f As IFolder = getFolder("", True)
                If f Is Nothing Then Return New GenerateReviewResponse
                Dim props As [Property]() = New [Property](1) {}
                props(0) = New [Property](New PropertyName("Deliverable", "dorlemex"), u.Encrypt(reviewDeliverableKey.ToString & "|" & reviewRoundKey.ToString & "|" & filePath & "|" & generateImages, True, False, False))
                Try
                    f.UpdateProperties(props, Nothing)
                Catch ex As Exception
                    Dim msg As String = ex.Message
                    Dim fsIdx As Integer = msg.IndexOf("DeliverableFileString=")
                    Dim fcIdx As Integer = msg.IndexOf("FileCount=")
                    '' get FileCount
                    If Not fsIdx < 0 Then
                        fsIdx += 22
                        Dim endIdx As Integer = msg.IndexOf("]]")
                        Dim endFileCountIdx As Integer = msg.IndexOf("}}")
                        Dim fileCount As Integer = 1
                        If fcIdx > 0 Then
                            fcIdx += 10
                            fileCount = msg.Substring(fcIdx, endFileCountIdx - fcIdx)
                        End If
                        Return New GenerateReviewResponse(msg.Substring(fsIdx, endIdx - fsIdx), "", fileCount, reviewRoundFileKey)
                    Else
                        ' With no file list in the message, the whole exception and stack trace
                        ' are returned as the error text for the user to pass on.
                        Return New GenerateReviewResponse("", "There's been problem capturing website. " & vbCrLf & vbCrLf & "Please copy this and send it to support: " & vbCrLf & ex.Message & "<<StackTrace>>" & ex.StackTrace, 1, 0)
                    End If
                End Try
            Else
                Dim f As IResource = getItem(filePath, True)
                If f Is Nothing Then Return New GenerateReviewResponse
                Dim props As [Property]() = New [Property](1) {}
                props(0) = New [Property](New PropertyName("Deliverable", "dorlemex"), u.Encrypt(reviewDeliverableKey.ToString & "|" & reviewRoundKey.ToString & "|X|" & generateImages, True, False, False))
                Try
                    writeToLog("Generate Files")
                    ' Both the session and the resource get 10-hour timeouts, because generating
                    ' from a file can take much longer than the 20 minutes used for totals.
                    session.TimeOut = 36000000 '10 hours
                    f.TimeOut = 36000000
                    f.UpdateProperties(props, Nothing)
                    writeToLog("Generate Complete")
                Catch ex As Exception
                    Try
                        deliverableStr = ex.Message
                        ' check for error
                        If Not deliverableStr.IndexOf("ReviewErrors||") < 0 Then
                            writeToLog("Error in generateReviewFile: ReviewErrors|| found in message. Message: " & deliverableStr)
                            Return New GenerateReviewResponse("", deliverableStr.Substring(deliverableStr.IndexOf("ReviewErrors||")) & "<" & "<FILE PATH>>" & filePath & "  <<StackTrace>> " & ex.StackTrace, 1, 0)
                        End If

                        Dim fsIdx As Integer = deliverableStr.IndexOf("DeliverableFileString=")
                        Dim fcIdx As Integer = deliverableStr.IndexOf("FileCount=")
                        '' get FileCount
                        If Not fsIdx < 0 Then
                            fsIdx += 22
                            Dim endIdx As Integer = deliverableStr.IndexOf("]]")
                            Dim endFileCountIdx As Integer = deliverableStr.IndexOf("}}")
                            Dim fileCount As Integer = 1
                            If fcIdx > 0 Then
                                fcIdx += 10
                                fileCount = deliverableStr.Substring(fcIdx, endFileCountIdx - fcIdx)
                            End If
                            writeToLog("Message Returned: " & deliverableStr.Substring(fsIdx, endIdx - fsIdx))
                            writeToLog("Message Returned FileCount: " & fileCount.ToString)
                            Return New GenerateReviewResponse(deliverableStr.Substring(fsIdx, endIdx - fsIdx), "", fileCount, reviewRoundFileKey)
                        Else
                            ' An HTML page ("<head") in place of a marker means the server sent
                            ' its own error page, which gets its own message.
                            If Not deliverableStr.IndexOf("<head") < 0 Then
                                writeToLog("Friendly errors are on")
                                Return New GenerateReviewResponse("", "Your WebDAV server has friendly IIS errors enabled. Please contact your server administrator to have them turn this feature off.", 1, 0)
                            End If
                            writeToLog("String Not Found: " & u.OverrideBlank(deliverableStr, "NO MESSAGE"))
                        End If
                    Catch ex2 As Exception
                        writeToLog("Error in Deliverable String: " & u.OverrideBlank(deliverableStr, "NO MESSAGE"))
                    End Try
                End Try
            End If
        Catch ex As Exception
            writeToLog("Error in generateReviewFile: " & ex.Message & "; Call Stack: " & ex.StackTrace)
            Return New GenerateReviewResponse("", "There's been a problem uploading one or more of your files.  Please try removing and re-adding your file(s) and try to send again.", 1, 0)
        End Try
        ' Reached after an unmatched message, an error while parsing, or an update that did not
        ' throw.
        writeToLog("Total Fall Through")
        Return New GenerateReviewResponse
    End Function

    ''' <summary>
    ''' Builds server/reviews/deliverable/round/, adds "source/" when asked, then the file name and
    ''' the same "a" value as attachment URLs.
    ''' </summary>
    Public Overrides Function getReviewRoundFileURL(reviewDeliverableKey As Long, reviewRoundKey As Long, fileName As String, Optional inSourceFolder As Boolean = False, Optional includeExtension As Boolean = False, Optional ByRef metadata As ASObject = Nothing) As String
        Dim str As String = u.EndsWith(webDAVServerURL, "/") & u.EndsWith("reviews", "/") & reviewDeliverableKey.ToString & "/" & reviewRoundKey.ToString & "/"
        If inSourceFolder Then str &= "source/"
        Return str & fileName & "?a=" & u.Encrypt("0" & "|" & companyKey, True, False, False)
    End Function

    ''' <summary>
    ''' Sends the search text and scope as the Search property and parses the matches from the
    ''' exception message into resource entries. It returns filterSearchResults of those entries, or
    ''' an empty array when there are none or on error.
    ''' </summary>
    Public Overrides Function search(searchText As String, Optional ByVal searchAllProjects As Boolean = False) As Array
        Try
            Dim f As IFolder = getFolder("", True)
            If f Is Nothing Then Return New ArrayList().ToArray
            Dim props As [Property]() = New [Property](1) {}
            ' The text and the scope flag are joined by "~" and passed through u.Encrypt. Text
            ' that contains "~" is passed unchanged.
            props(0) = New [Property](New PropertyName("Search", "dorlemex"), u.Encrypt(searchText & "~" & searchAllProjects.ToString, True, False, False))
            Try
                f.UpdateProperties(props, Nothing)
            Catch ex As Exception
                Dim msg As String = ex.Message
                Dim searchList As String = ""
                ' The list starts after "SearchList=" (11 characters) and ends at the first ":".
                ' Any error while reading it is swallowed, leaving whatever was read so far.
                Dim channelIdx As Integer = msg.IndexOf("SearchList=")
                If Not channelIdx < 0 Then
                    channelIdx += 11
                    Try
                        Do While channelIdx < msg.Length And Not msg.Substring(channelIdx, 1) = ":"
                            searchList &= msg.Substring(channelIdx, 1)
                            channelIdx += 1
                        Loop
                    Catch ex2 As Exception
                    End Try
                    If searchList.Length > 0 Then
                        Dim al As New ArrayList
                        ' Entries are separated by "*". Each must have four "|" fields: full path,
                        ' name, modified ticks and size. Entries with any other count are dropped.
                        Dim ar As String() = searchList.Split("*")
                        Dim item As String()
                        Dim itemA As ASObject
                        Dim namePath As String
                        Dim name As String
                        Dim modDate As Date
                        Dim sz As Long
                        Dim pathLen As Integer
                        For i As Integer = 0 To ar.Length - 1
                            item = ar(i).Split("|")
                            If item.Length = 4 Then
                                itemA = New ASObject
                                namePath = u.OverrideBlank(item(0))
                                name = u.OverrideBlank(item(1))
                                ' The third field is read as a tick count for a Date, not as a
                                ' formatted date.
                                modDate = New Date(u.OverrideBlank(item(2), 0L, ""))
                                sz = u.OverrideBlank(item(3), 0L, "")
                                ' The name and one separator are cut from the full path.
                                ' "active\ClientA\Proj\r.pdf" with name "r.pdf" gives FullPath
                                ' "active/ClientA/Proj" and Path "ClientA/Proj". A file directly
                                ' under the root gets no FullPath and an empty Path.
                                pathLen = namePath.Length - name.Length
                                If Not pathLen < 0 Then
                                    namePath = namePath.Substring(0, Math.Max(pathLen - 1, 0))
                                    If namePath.Length > 0 Then
                                        itemA.Add("FullPath", namePath.Replace("\", "/"))
                                        If namePath.LastIndexOf("\") = (namePath.Length - 1) Then
                                            namePath = namePath.Substring(0, namePath.Length - 1)
                                        End If
                                        ' Only one leading "active\" or "archive\" is removed, so
                                        ' Path is relative to the client level.
                                        If namePath.StartsWith("active\") Then
                                            If Not namePath.Length < ("active".Length + 1) Then
                                                namePath = namePath.Substring(("active".Length + 1))
                                            End If
                                        End If
                                        If namePath.StartsWith("archive\") Then
                                            If Not namePath.Length < ("archive".Length + 1) Then
                                                namePath = namePath.Substring(("archive".Length + 1))
                                            End If
                                        End If
                                        namePath = namePath.Replace("\", "/")
                                    End If
                                End If
                                itemA.Add("Name", name)
                                itemA.Add("Path", namePath)
                                itemA.Add("Size", sz)
                                itemA.Add("LastModified", modDate)
                                itemA.Add("Type", "resource")
                                al.Add(itemA)
                            End If
                        Next
                        Return filterSearchResults(al.ToArray)
                    End If
                End If
            End Try
        Catch ex As Exception
            writeToLog("Error in search: " & ex.Message & "; Call Stack: " & ex.StackTrace)
            Return New ArrayList().ToArray
        End Try
        Return New ArrayList().ToArray
    End Function

    ''' <summary>
    ''' Joins the server URL, the rootPath if one is set, and path, using "/" between them.
    ''' </summary>
    Public Overrides Function setPath(path As String) As String
        If rootPath.Length > 0 Then
            Return u.EndsWith(webDAVServerURL, "/") & u.EndsWith(rootPath, "/") & path
        Else
            Return u.EndsWith(webDAVServerURL, "/") & path
        End If
    End Function

    ''' <summary>
    ''' Both openers set the process-wide TLS protocols to TLS 1.0 and 1.2 before each request. The
    ''' setting affects all later connections in the process, not just this session.
    ''' </summary>
    Private Function getItem(ByVal path As String, Optional ByVal relativePath As Boolean = True) As IResource
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls12
        Return session.OpenResource(getFullPath(path, relativePath))
    End Function

    Protected Overridable Function getFolder(ByVal path As String, Optional ByVal relativePath As Boolean = True) As IFolder
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls12
        Return session.OpenFolder(getFullPath(path, relativePath))
    End Function

    ''' <summary>
    ''' Every message is written at Error level, so progress messages such as "Generate Files" still
    ''' appear when the level is Error. Nothing is written when logging is Off.
    ''' </summary>
    Protected Overrides Sub writeToLog(ByVal msg As String)
        Logger.FileLogger.WriteMessage(msg, Logger.LogLevel.Error)
    End Sub

    ''' <summary>
    ''' Maps client item types to the strings used in listings. Any type other than the three
    ''' handled returns Nothing.
    ''' </summary>
    Protected Function getItemType(ByVal type As ItemType) As String
        Select Case type
            Case ItemType.Print
                Return "folder"
            Case ItemType.Purchase
                Return "resource"
            Case ItemType.Broadcast
                Return "version"
        End Select
    End Function

    ''' <summary>
    ''' Gives sort key 0 to ItemType.Print and 1 to ItemType.Purchase. Any other type gets the Short
    ''' default of 0.
    ''' </summary>
    Private Function getSort(ByVal type As ItemType) As Short
        Select Case type
            Case ItemType.Print
                Return 0
            Case ItemType.Purchase
                Return 1
        End Select
    End Function

End Class
