Imports com.TheSilentGroup.Fluorine
Imports ITHit.WebDAV.Client

Public Class MacWebDAV ' see DORLEMEXWebDAV
  Inherits DORLEMEXWebDAV
  Implements IReview 
  Public Sub New(userKey As Long, companyKey As Long, ByRef server As System.Web.HttpServerUtility, serverOptions As WebDAVServerOptions, Optional ByRef response As ASObject = Nothing)
    MyBase.New(userKey, companyKey, server, serverOptions, response)
  End Sub
  Public Sub New(userKey As Long, companyKey As Long, ByRef server As System.Web.HttpServerUtility, ByRef response As ASObject, projectKey As Long, serverOptions As WebDAVServerOptions, Optional projectNumber As String = "", Optional projectName As String = "", Optional clientID As String = "", Optional clientName As String = "", Optional projectFilesArchived As Short = -1)
    MyBase.New(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
  End Sub
  Public Overrides Function search(searchText As String, Optional searchAllProjects As Boolean = False) As Array
    'MAC-WebDAV not concerned with searching 
  End Function
#Region "review overrides"
  ' File Handling in Review Module (more inline with file processing under specific deliverable, so it is a lot different)
  Public Overloads Function getAttachmentList(path As String) As Array ' get the list of files over and above the ones associated with the reveiw
    Dim folder As IFolder = Me.getFolder(pathEndsWith(Me.webDAVServerURL, False) & pathEndsWith("attachments", False) & path, False)
    Dim attachments As IHierarchyItem() = folder.GetChildren(False)
    Dim aList As ArrayList = New ArrayList
    For Each item As IHierarchyItem In attachments
      If item.ItemType = ItemType.Resource Then
        Dim fileItem As ASObject = (New ASObject)
        fileItem("Name") = item.DisplayName
        aList.Add(fileItem)
      End If
    Next
    Return aList.ToArray
  End Function
  Public Function testServer() As String Implements IReview.testServer ' tests basic connection to server, returns blank string if successful, error message if not
    ' NOTE: NginX does not implement the PROPPATCH (and several other) method, so the best test we can perform without an integration effort
    ' is to test reading (PROPFIND) a property from a known URL. We chose the WebDAVServerURL as it should be a URL that will always exist. 
    ' (for NginX installs, the simplest, and yet most effective test we can devise)
    Dim f As IFolder = Me.getFolder("", True)
    If f Is Nothing Then
      Return ""
    Else
      Dim props As [Property]() = New [Property](0) {}
      props(0) = New [Property](New PropertyName("Ping", "dorlemex"), "Test")
      Try
        f.UpdateProperties(props, Nothing)
      Catch ex As Exception
        Dim errorMsg As String = ex.Message
        Dim ix As Integer = errorMsg.IndexOf("PingResponse=")
        If ix >= 0 Then
          ix += 13
          Dim iy As Integer = errorMsg.IndexOf("]]")
          Return errorMsg.Substring(ix, iy - ix)
        End If
        Return errorMsg
      End Try
    End If
  End Function
  Private Function getDeliverablePath(reviewDeliverableKey As Long, reviewRoundKey As Long) As String
    Dim deliverablePath As String = pathEndsWith(Me.webDAVServerURL, False) & "reviews"
    If reviewRoundKey > 0 Then
      Return pathEndsWith(deliverablePath, False) & reviewDeliverableKey.ToString & "/" & reviewRoundKey.ToString
    Else
      If reviewDeliverableKey > 0 Then
        Return pathEndsWith(deliverablePath, False) & reviewDeliverableKey.ToString
      Else
        Return deliverablePath
      End If
    End If
  End Function
  Public Overrides Sub clearReviewFolder(reviewDeliverableKey As Long, reviewRoundKey As Long) Implements IReview.clearReviewFolder ' to clear out all files associated with this deliverable
    Me.deleteFolder(getDeliverablePath(reviewDeliverableKey, reviewRoundKey), False)
  End Sub
  Public Overrides Function generateReviewFile(reviewDeliverableKey As Long, reviewRoundKey As Long, filePath As String, isURL As Boolean, reviewRoundFileKey As Long, prevResponse As GenerateReviewResponse) As GenerateReviewResponse Implements IReview.generateReviewFile
    ' WebDAV review handling relies on being able to view the attached file, whether a URI or WebDAV file, the method is the same: serve it up as a RESOURCE,
    ' for URI, the processing server will follow the URI on the LCWebserver, and File processing works with WebDAV file paths directly since they're on the same server
    Dim r As WebDAVReview = New WebDAVReview(Me)
    Return r.generateReviewFile(reviewDeliverableKey, reviewRoundKey, filePath, isURL, reviewRoundFileKey, prevResponse, generateImages)
  End Function
  Public Function getRoundFolder(reviewDeliverableKey As Long, reviewRoundKey As Long) As WebDAVListItem Implements IReview.getRoundFolder ' get a listing of all the files associated with this deliverable 
    Dim roundPath As String = getDeliverablePath(reviewDeliverableKey, reviewRoundKey)
    Try
      Dim folder As IFolder = Me.getFolder(roundPath, False)
      Dim children As IHierarchyItem() = folder.GetChildren(False)
      Dim roundList As WebDAVListItem = New WebDAVListItem
      With roundList
        .id = roundPath
        .name = folder.DisplayName
        .type = WebDAVListItem.ListItemType.FOLDER
      End With
      Dim childItems As New ArrayList
      For Each child As IHierarchyItem In children
        Dim childItem As New WebDAVListItem
        With childItem
          .id = pathEndsWith(roundPath, False) & child.DisplayName
          .name = child.DisplayName
          .type = .getListItemType(getItemType(child.ItemType))
          If TypeOf child Is IResource Then
            Dim resource As IResource = child
            .size = resource.ContentLength
          End If
        End With
        childItems.Add(childItem)
      Next
      If childItems.Count > 0 Then roundList.children = childItems.ToArray(GetType(WebDAVListItem))
      Return roundList
    Catch wex As ITHit.WebDAV.Client.Exceptions.NotFoundException
      If Not missingFolderRan Then
        missingFolderRan = True
        If handleMissingFolder(roundPath, False) Then Return getRoundFolder(reviewDeliverableKey, reviewRoundKey)
      End If
    Catch ex As Exception
      Logger.FileLogger.WriteMessage("Error in getRoundFolder: " & ex.Message & "; Call Stack: " & ex.StackTrace, Logger.LogLevel.Error)
      Me.appendError("Unable to get Round folder", "", 0, "")
    End Try
    Return Nothing
  End Function
  Public Function createSourceFolder(roundFolder As WebDAVListItem) As String Implements IReview.createSourceFolder
    ' if it exists, have to trip a WebDAVException to figure it out (haven't seen NotFoundException in wild for source files)
    Dim sourcePath As String = pathEndsWith(roundFolder.id, False) & "source"
    Try
      Dim srcFolder As IFolder = Me.getFolder(sourcePath, False)
    Catch nfe As ITHit.WebDAV.Client.Exceptions.NotFoundException
      Me.newFolder(pathEndsWith(roundFolder.id, False), "source", False, False)
      If Not Me.errorsExist Then
        Return sourcePath
      Else
        Return ""
      End If
    Catch ex As Exception
      Return ""
    End Try
    Return sourcePath ' if no exception, then folder exists
  End Function
  Public Function copyReviewFileToSource(filePath As String, sourceFolderID As String, reviewRoundFileKey As Long) As String Implements IReview.copyReviewFileToSource
    Dim folderPath As String = "", fileName As String = ""
    Dim ix As Integer = filePath.LastIndexOf("/")
    If ix >= 0 And ix < filePath.Length Then
      folderPath = filePath.Substring(0, ix)
      fileName = filePath.Substring(ix + 1)
    Else
      fileName = filePath
    End If
    ' Just move the file, and let the calling user figure out what to do with it; since the web client will just download the file
    ' to the user's folder, the CS software will allow the user to pick the file from the file system. So we just have to put it in a known place
    sourceFolderID = pathEndsWith(sourceFolderID, False) & folderPath
    Dim resp As InternalMoveCopyResponse = Me.internalMoveCopy(moveCopyMode.COPY, "resource", Me.getFullPath(filePath, True), sourceFolderID, "", WebDAV.OverwriteOption.DoNothing, True, False)
    If resp.success Then
      Return pathEndsWith(sourceFolderID, False) & fileName
    Else
      Return ""
    End If
  End Function
  Public Sub copySourceFileToRound(roundFolder As WebDAVListItem, sourceFileID As String, newFileName As String) Implements IReview.copySourceFileToRound
    ' Move the file to the proper Round folder
    Me.internalMoveCopy(moveCopyMode.COPY, "resource", sourceFileID, roundFolder.id, "", WebDAV.OverwriteOption.REPLACE, False, False)
    ' Rename it to the proper new file name
    Dim ix As Integer = sourceFileID.LastIndexOf("/")
    Dim existingFileName As String = sourceFileID.Substring(ix + 1)
    Me.renameFile(pathEndsWith(roundFolder.id, False) & existingFileName, newFileName, False)
  End Sub
  Public Function sourceFileDownloadURL(sourceFileID As String, Optional isForDeliverable As Boolean = False) As String Implements IReview.sourceFileDownloadURL
    Return sourceFileID & "?a=" & u.Encrypt(userKey & "|" & companyKey, True, False, False)
  End Function
  Public Function sourceFileDownload(sourceFileID As String, localFilePath As String) As Boolean Implements IReview.sourceFileDownload
    Return True ' n/a for Mac-Webdav
  End Function
  Public ReadOnly Property classPerformsDownload() As Boolean Implements IReview.classPerformsDownload
    Get
      Return False 
    End Get
  End Property
  Public Function reviewFileUpload(roundFolderID As String, localFilePath As String) As Boolean Implements IReview.reviewFileUpload ' only really used for File-based systems
    Return True ' n/a for Mac-WebDAV
  End Function
  Public Function reviewFileUploadURL(roundfolderID As String) As String Implements IReview.reviewFileUploadURL
    Return roundfolderID & "?a=" & u.Encrypt(userKey & "|" & companyKey, True, False, False)
  End Function
  ReadOnly Property classPerformsUpload() As Boolean Implements IReview.classPerformsUpload
    Get
      Return False 
    End Get
  End Property
  Public Sub appendReviewError(message As String) Implements IReview.appendError
    appendError(message, "", 0, "")
  End Sub
  Public Overrides Function getReviewRoundFileURL(reviewDeliverableKey As Long, reviewRoundKey As Long, fileName As String, Optional inSourceFolder As Boolean = False, Optional includeExtension As Boolean = False, Optional ByRef metadata As ASObject = Nothing) As String
    Dim url As String = getDeliverablePath(reviewDeliverableKey, reviewRoundKey)
    If inSourceFolder Then url &= "/source"
    url &= "/" & fileName & "?a=" & u.Encrypt(userKey & "|" & companyKey, True, False, False)
    Return url
  End Function
#End Region
End Class
