Imports com.TheSilentGroup.Fluorine

Public Class FileHistory
  Private d As New DAL, u As New Utilities
  Public projectKey, companyKey, userKey As Long
  Public Function getList(Optional path As String = "") As Array ' path is not granular enough to support FILEs
    d.RemoveParameters()
    d.AddParameter("@ProjectKey", projectKey)
    d.AddParameter("@Path", path)
    Return u.getArrayFromDataTable(d.ExecuteDataTable("sptWebDavFileGetList"))
  End Function
  Public Function mergeFileInfo(ByRef fileList As Array, ByRef infoList As Array, Optional nameField As String = "Name", Optional typeField As String = "Type", Optional fileTypeConstant As String = "resource") As Array
    ' There are currently 3 different server interfaces used by FileExplorer, for that reason, the mergeFileInfo function uses a 
    ' standard file history format (from the sptWebDavFileGetList stored procedure) but allows for dynamic naming of other fields and standardizes
    ' the list of files to return (by allowing the calling code to specify what constant to look for in the typeField to mark a record as a FILE).
    Dim infoHash As New Hashtable
    Dim nameKey As String, infoItem As ASObject
    For Each infoItem In infoList ' populate hash
      nameKey = u.OverrideBlank(infoItem("FileName")).ToLower
      If Not infoHash.Contains(nameKey) Then infoHash.Add(nameKey, infoItem)
    Next
    Dim aList As New ArrayList
    For Each fileItem As ASObject In fileList
      If u.OverrideBlank(fileItem(typeField)) = fileTypeConstant Then
        nameKey = u.OverrideBlank(fileItem(nameField)).ToLower
        If infoHash.Contains(nameKey) Then
          infoItem = infoHash(nameKey)
          fileItem("FileKey") = u.OverrideBlank(infoItem("FileKey"))
          If IsDate(infoItem("LastModified")) Then
            fileItem("LastModified") = infoItem("LastModified")
            fileItem("IsUTC") = True
          End If
          fileItem("LastModifiedName") = u.OverrideBlank(infoItem("LastModifiedName"))
          fileItem("Description") = u.OverrideBlank(infoItem("Description"))
          If IsDate(infoItem("UploadDate")) Then fileItem("UploadDate") = infoItem("UploadDate")
          fileItem("UploadedBy") = u.OverrideBlank(infoItem("UploadedBy"))
        End If
      End If
      aList.Add(fileItem)
    Next
    Return aList.ToArray
  End Function
  Public Sub deleteFile(path As String, Optional fileName As String = "")
    If fileName.Length = 0 Then
      Dim folderPath As String = ""
      splitFileNameAndPath(path, folderPath, fileName)
      path = folderPath
    End If
    d.RemoveParameters()
    d.AddParameter("@ProjectKey", projectKey)
    d.AddParameter("@Path", path)
    d.AddParameter("@FileName", fileName)
    d.ExecNonQuery("sptWebDavFileDelete")
  End Sub
  Public Sub deleteFolder(path As String)
    d.RemoveParameters()
    d.AddParameter("@ProjectKey", projectKey)
    d.AddParameter("@Path", path)
    d.ExecNonQuery("sptWebDavFileDelete")
  End Sub
  Public Sub renameFile(path As String, newName As String)
    Dim fileName As String = "", folderName As String = ""
    splitFileNameAndPath(path, folderName, fileName)
    moveCopyFile(WebDAVBase.moveCopyMode.RENAME, folderName, fileName, folderName, newName)
  End Sub
  Public Sub renameFolder(path As String, newName As String)
    'file history stores original file path as folder name, so we can't play parent folder transformation on the folder path 
    Dim parentPath As String = "", folderName As String = ""
    splitFileNameAndPath(path, parentPath, folderName)
    If parentPath.Length > 0 Then newName = u.EndsWith(parentPath, "/") & newName
    moveCopy(WebDAVListItem.ListItemType.FOLDER, WebDAVBase.moveCopyMode.RENAME, path, newName)
  End Sub
  Public Sub moveCopy(type As WebDAVListItem.ListItemType, mode As WebDAVBase.moveCopyMode, srcPath As String, destPath As String)
    'file history stores full file paths, so we don't mess with paths until we have to process the move/copy
    If type = WebDAVListItem.ListItemType.FILE Then
      Dim destFolderPath As String = "", destFileName As String = "", srcFolderPath As String = "", srcFileName As String = ""
      splitFileNameAndPath(srcPath, srcFolderPath, srcFileName)
      splitFileNameAndPath(destPath, destFolderPath, destFileName)
      moveCopyFile(mode, srcFolderPath, srcFileName, destFolderPath, destFileName)
    Else
      d.RemoveParameters()
      d.AddParameter("@ProjectKey", projectKey)
      d.AddParameter("@Path", srcPath)
      d.AddParameter("@Recursive", 1)
      Dim dv As DataView = d.ExecuteDataView("sptWebDavFileGetList")
      If d.Populated Then
        ' in each file record, move the Folders' parent path to align with the destination folder
        Dim ix As Integer = srcPath.LastIndexOf("/")
        If mode <> WebDAVBase.moveCopyMode.RENAME Then srcPath = If(ix >= 0, srcPath.Substring(0, ix), "")
        For Each dr As DataRowView In dv
          Dim subPath As String = getSubPath(srcPath, u.OverrideNull(dr("Path"))) ' get the portion of this item's path below the specified folder
          Dim desiredPath As String = "" ' gotta calc desired file path ourself and feed it directly into the file move command; 
          If destPath.Length > 0 And subPath.Length > 0 Then
            desiredPath = u.EndsWith(destPath, "/") & subPath
          ElseIf subPath.Length > 0 Then
            desiredPath = subPath
          Else
            desiredPath = destPath
          End If
          Dim fileName As String = u.OverrideNull(dr("FileName"))
          moveCopyFile(mode, u.OverrideNull(dr("Path")), fileName, desiredPath, fileName) ' file paths don't contain the filename, so both filenames at the same now
        Next
      End If
    End If
  End Sub
  Private Sub moveCopyFile(mode As WebDAVBase.moveCopyMode, srcFolderPath As String, srcFileName As String, destFolderPath As String, destFileName As String)
    d.RemoveParameters()
    d.AddParameter("@CompanyKey", companyKey)
    d.AddParameter("@Mode", mode)
    d.AddParameter("@ProjectKey", projectKey)
    d.AddParameter("@SrcPath", srcFolderPath)
    d.AddParameter("@SrcFileName", srcFileName)
    d.AddParameter("@DestPath", destFolderPath)
    d.AddParameter("@DestFileName", destFileName)
    d.AddParameter("@UserKey", userKey)
    d.ExecNonQuery("sptWebDavMoveCopyFile")
  End Sub
  Private Sub splitFileNameAndPath(filePath As String, ByRef folderPath As String, ByRef fileName As String)
    Dim ix As Integer = filePath.LastIndexOf("/")
    If ix >= 0 And ix < filePath.Length Then
      folderPath = filePath.Substring(0, ix)
      fileName = filePath.Substring(ix + 1)
    Else
      fileName = filePath
    End If
  End Sub
  Private Function getSubPath(parentPath As String, path As String) As String
    'file history stores full file path; get the sub-path of each file. Though it is not necessarily so,
    'the full file path should start with the subfolder being processed. and this gets just the portion
    'of the file path that extends from that folder on down (less the trailing slash). If the file
    'is [filename] or [foldername]/[filename] the sub path will be blank, if the path is not a sub-path
    'of the parent then the whole path passed is returned 
    parentPath = u.OverrideBlank(parentPath)
    path = u.OverrideBlank(path)
    If parentPath.Length > 0 AndAlso path.StartsWith(parentPath, StringComparison.OrdinalIgnoreCase) Then
      If path.Length > parentPath.Length Then
        Return path.Substring(parentPath.Length + 1)
      Else
        Return ""
      End If
    Else
      Return path
    End If
  End Function
End Class
