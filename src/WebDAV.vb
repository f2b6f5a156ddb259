' Wraps one storage backend, chosen from the server options, behind a single facade, and forwards
' folder, file, attachment, review and project calls to it. Each constructor gets a
' WebDAVServerOptions either by parsing the option string or from the company's stored settings,
' and builds the backend whose type matches. For most backends a construction exception is caught
' and reported through appendError, which leaves wd as Nothing. Most path-taking wrappers first
' combine the path and item ID with the backend's formatPath. Backend delete, move/copy and rename
' events update the FileHistory object fh, but only when the backend reports a project key above
' zero. Shared helpers build attachment folder names, clean file names and classify server types.
Imports APIAWS
Imports log4net
Imports System.Random
Imports System.Text.RegularExpressions
Imports System.IO
Imports ITHit.WebDAV.Client
Imports ITHit.WebDAV.Client.Exceptions
Imports ITHit.WebDAV.Client.Methods
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.SqlClient
Imports com.TheSilentGroup.Fluorine
Imports System.Web
Imports Aspose.Pdf


Public Class WebDAV

    ''' <summary>
    ''' Passed unchanged to the backend move and copy calls; all four wrappers default to
    ''' DO_NOT_OVERWRITE.
    ''' </summary>
    Public Enum OverwriteOption
        DO_NOT_OVERWRITE = 0
        REPLACE = 1
        KEEP_BOTH = 2
    End Enum

    ''' <summary>
    ''' These values are compared numerically. Anything at or above DORLEMEX_AMAZON_BASE is
    ''' treated as a DORLEMEX Amazon server.
    ''' </summary>
    Public Enum ServerType
        DORLEMEX = 0
        BOX_NET = 1
        DROPBOX = 2
        MAC = 3
        ''' <summary>
        ''' AMAZON (4) and any type of 100 or above reach the Amazon branch in each constructor's
        ''' Case Else; values 5 to 99 also land in Case Else but build no backend there and report
        ''' no error.
        ''' </summary>
        AMAZON = 4
        'following are offset values to differentiate the DORLEMEX amazon servers
        DORLEMEX_AMAZON_BASE = 100
    End Enum
#Region "Required Constants"
    Public Const REQUIRED_SERVER_VERSION = "1.0.3.5" 'this must be set on the server side to actual server version changes
#End Region

#Region "WebDAV Constants"
    Public Const MODE_NORMAL = "normal"
    Public Const MODE_PROJECT = "project"
    Public Const ITEM_TYPE_FOLDER = "folder"
    ''' <summary>
    ''' ITEM_TYPE_RESOURCE is the type value that getFolderItems passes to the file-history merge
    ''' along with the Name and Type field names.
    ''' </summary>
    Public Const ITEM_TYPE_RESOURCE = "resource"
    Public Const ITEM_TYPE_VERSION = "version"
    Public Const ROOT_PATH_LABEL = "[Root]"
    Public Const ITEM_EXISTS_EXCEPTION = "Item already exists"

    'Folder Constants (Not ending with slash)
    Public Const ACTIVE_FOLDER = "active"
    Public Const ARCHIVE_FOLDER = "archive"
    Public Const ATTACHMENT_FOLDER = "attachments"
    Public Const REVIEW_FOLDER = "reviews"

    'Size Field Constants
    Public Const TOTAL_SIZE_FIELD = "TotalSize"
    Public Const ATTACHMENT_SIZE_FIELD = "AttSize"


#End Region

#Region "Branch Based Class Vars"
    ''' <summary>
    ''' Declared WithEvents so the wd_* handlers at the end of the class receive DeleteComplete,
    ''' MoveCopyComplete and RenameComplete from whichever backend was built. It stays Nothing if
    ''' construction threw and was caught, or if the type matched no branch.
    ''' </summary>
    Dim WithEvents wd As WebDAVBase

    ''' <summary>
    ''' The same ASObject is given to the backend, and appendError adds entries to its "errors"
    ''' list; when it is Nothing, appendError does nothing.
    ''' </summary>
    Dim response As ASObject
    Dim session As WebDavSession

    ''' <summary>
    ''' f supplies the server options and the project folder row, and u supplies OverrideNull for
    ''' reading that row.
    ''' </summary>
    Dim f As New Functions
    Dim u As New Utilities
    ''' <summary>
    ''' Only the project constructors fill in fh's project, company and user keys, and the third one
    ''' does so only when a project row is found.
    ''' </summary>
    Dim fh As New FileHistory

#End Region

    'Copy needs branch properties in case Dropbox server is used and can skip where there is a file
    Dim userKey, companyKey As Long
    Dim rootPath As String = ""
    Dim missingFolderRan As Boolean = False

    'mostly for BoxWebDAV now.  Creating new class hierarchy causes a problem
    Public serverOptions As WebDAVServerOptions
    ''' <summary>
    ''' Copied onto the backend at each generateReviewFile call, so a change made after construction
    ''' still takes effect on the next call.
    ''' </summary>
    Public generateImages As Boolean = True

    ''' <summary>
    ''' Non-project constructor. It takes options from webDAVOptionString when that string is not
    ''' empty, and otherwise from the company's stored options with an office key of 0. Every
    ''' backend construction here is wrapped in Try, so a failure produces an "errors" entry and a
    ''' facade whose wd is Nothing.
    ''' </summary>
    Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, Optional ByRef response As ASObject = Nothing, Optional ByVal webDAVOptionString As String = "")


        Me.response = response
        If webDAVOptionString.Length > 0 Then
            serverOptions = New WebDAVServerOptions(webDAVOptionString)
        Else
            ' The second argument is the office key, the same one the third constructor reads from
            ' the project row; 0 selects the options that are not tied to an office.
            serverOptions = f.GetWebDAVServerOptions(companyKey, 0)
        End If

        ' Dispatch is on the numeric type value. Only the four named types, AMAZON, and values of
        ' 100 or above create a backend.
        Select Case serverOptions.type
            Case ServerType.DORLEMEX
                Try
                    wd = New DORLEMEXWebDAV(userKey, companyKey, server, serverOptions, response)
                Catch ex As Exception
                    appendError(ex.Message)
                End Try
            Case ServerType.BOX_NET
                Try
                    'am so tired of setting the password block clause.  Going to see if we can group password in otions
                    wd = New BoxWebDav(userKey, companyKey, server, serverOptions, response)
                Catch ex As Exception
                    appendError(ex.Message)
                End Try
            Case ServerType.DROPBOX
                Try
                    wd = New DropBoxWebDAV(userKey, companyKey, server, serverOptions, response)
                Catch ex As Exception
                    appendError(ex.Message)
                End Try
            Case ServerType.MAC
                Try
                    wd = New MacWebDAV(userKey, companyKey, server, serverOptions, response)
                Catch ex As Exception
                    appendError(ex.Message)
                End Try
            Case Else
                'case amazon or case is less than 100, which will be amazon
                'in general, an amazon dialog is not required for viewing and folder lists, only uploads
                If serverOptions.type = ServerType.AMAZON OrElse serverOptions.type >= 100 Then
                    Try
                        ' Amazon backends come from the getAmazonWD factory instead of New, unlike
                        ' the other four types.
                        wd = AmazonWebDAV.getAmazonWD(userKey, companyKey, server, serverOptions, response)
                    Catch ex As Exception
                        appendError(ex.Message)
                    End Try
                End If
        End Select


    End Sub

    ''' <summary>
    ''' teh new one when we go to set everything and return it to the browser
    ''' </summary>
    ''' <param name="userKey"></param>
    ''' <param name="companyKey"></param>
    ''' <param name="server"></param>
    ''' <param name="response"></param>
    ''' <param name="projectKey"></param>
    ''' <param name="projectNumber"></param>
    ''' <param name="projectName"></param>
    ''' <param name="clientID"></param>
    ''' <param name="clientName"></param>
    ''' <param name="webDAVOptionString"></param>
    ''' <remarks></remarks>
    Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByRef response As ASObject, _
             ByVal projectKey As Long, _
             ByVal projectNumber As String, ByVal projectName As String, _
             ByVal clientID As String, ByVal clientName As String, _
             ByVal webDAVOptionString As String, ByVal projectFilesArchived As Short)

        ' Project constructor with every project and client value supplied by the caller. The
        ' option string is always parsed here, with no fallback to the stored company options,
        ' even when it is empty.
        Me.response = response
        'Keep this bit to trap the server option string (tested method so it will not change proces-wise)
        serverOptions = New WebDAVServerOptions(webDAVOptionString)
        Select Case serverOptions.type
            Case ServerType.DORLEMEX
                ' Unlike the other backends, the DORLEMEX constructor is not wrapped in Try
                ' here, so its exceptions reach the caller.
                wd = New DORLEMEXWebDAV(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
            Case ServerType.BOX_NET
                Try
                    wd = New BoxWebDav(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
                Catch ex As Exception
                    appendError(ex.Message)
                End Try
            Case ServerType.DROPBOX
                Try
                    wd = New DropBoxWebDAV(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
                Catch ex As Exception
                    appendError(ex.Message)
                End Try
            Case ServerType.MAC
                Try
                    wd = New MacWebDAV(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
                Catch ex As Exception
                    appendError(ex.Message)
                End Try
            Case Else
                'case amazon or case is less than 100, which will be amazon
                'in general, an amazon dialog is not required for viewing and folder lists, only uploads
                If serverOptions.type = ServerType.AMAZON OrElse serverOptions.type >= 100 Then
                    Try
                        wd = AmazonWebDAV.getAmazonWD(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
                    Catch ex As Exception
                        appendError(ex.Message)
                    End Try
                End If
        End Select

        'WebDAV File History
        With fh
            ' These keys are set whatever happened in the Select above, including when the backend
            ' failed to build and wd is Nothing.
            .projectKey = projectKey
            .companyKey = companyKey
            .userKey = userKey
        End With

    End Sub

    ''' <summary>
    ''' Project constructor that loads the project number, name, client and archive flag itself from
    ''' the project folder row. A non-empty option string overrides the options stored for the
    ''' project's office.
    ''' </summary>
    Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByRef response As ASObject, ByVal projectKey As Long, Optional ByVal webDAVOptionString As String = "")

        Me.response = response
        ' When the string is empty, serverOptions is assigned only inside the row branch below,
        ' after the office key is known.
        If webDAVOptionString.Length > 0 Then serverOptions = New WebDAVServerOptions(webDAVOptionString)

        Dim projectNumber As String = ""
        Dim projectName As String = ""
        Dim clientID As String = ""
        Dim clientName As String = ""
        Dim projectFilesArchived As Short
        With New DAL
            .RemoveParameters(False)
            .AddParameter("@ProjectKey", projectKey, 0, 0)
            'get officeKey and pull in the office folders for DORLEMEX
            Dim dr As DataRow = f.GetWebDavProjectFolderRow(projectKey)
            ' If no row comes back, the project and client strings stay empty and
            ' projectFilesArchived stays 0. In that case fh's keys are also left unset.
            If dr IsNot Nothing Then
                'read in project info
                If webDAVOptionString.Length = 0 Then serverOptions = f.GetWebDAVServerOptions(companyKey, u.OverrideNull(dr.Item("OfficeKey"), 0))
                ' For each of these four values, the WebDav* column is read first through
                ' OverrideNull, with the project's own column as the fallback argument.
                projectNumber = u.OverrideNull(dr.Item("WebDavProjectNumber"), u.OverrideNull(dr.Item("ProjectNumber")))
                projectName = u.OverrideNull(dr.Item("WebDavProjectName"), u.OverrideNull(dr.Item("ProjectName")))
                clientID = u.OverrideNull(dr.Item("WebDavClientID"), u.OverrideNull(dr.Item("CustomerID")))
                clientName = u.OverrideNull(dr.Item("WebDavCompanyName"), u.OverrideNull(dr.Item("CompanyName")))
                ' The placeholders apply only after both columns gave nothing, so the backend
                ' receives "None" and "No Client" instead of empty client values.
                If clientID.Length = 0 Then clientID = "None"
                If clientName.Length = 0 Then clientName = "No Client"
                projectFilesArchived = u.OverrideNull(dr.Item("FilesArchived"), 0)

                'WebDAV File History
                With fh
                    .projectKey = projectKey
                    .companyKey = companyKey
                    .userKey = userKey
                End With

            End If

        End With

        ' This is the same dispatch as in the other constructors. As in the second constructor, a
        ' DORLEMEX construction error is not caught here and reaches the caller.
        Select Case serverOptions.type
            Case ServerType.DORLEMEX
                wd = New DORLEMEXWebDAV(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
            Case ServerType.BOX_NET
                Try
                    wd = New BoxWebDav(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
                Catch ex As Exception
                    appendError(ex.Message)
                End Try
            Case ServerType.DROPBOX
                Try
                    wd = New DropBoxWebDAV(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
                Catch ex As Exception
                    appendError(ex.Message)
                End Try
            Case ServerType.MAC
                Try
                    wd = New MacWebDAV(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
                Catch ex As Exception
                    appendError(ex.Message)
                End Try
            Case Else
                'case amazon or case is less than 100, which will be amazon
                'in general, an amazon dialog is not required for viewing and folder lists, only uploads
                If serverOptions.type = ServerType.AMAZON OrElse serverOptions.type >= 100 Then
                    Try
                        wd = AmazonWebDAV.getAmazonWD(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
                    Catch ex As Exception
                        appendError(ex.Message)
                    End Try
                End If
        End Select

    End Sub

#Region "Passthrough Public Properties"
    ''' <summary>
    ''' Each passthrough property reads the backend at every access and stores nothing in this
    ''' class.
    ''' </summary>
    Public ReadOnly Property mode As String
        Get
            mode = wd.mode
        End Get
    End Property
    Public ReadOnly Property projectKey As Long
        Get
            projectKey = wd.projectKey
        End Get
    End Property
    Public ReadOnly Property projectNumber As String
        Get
            projectNumber = wd.projectNumber
        End Get
    End Property
    Public ReadOnly Property projectName As String
        Get
            projectName = wd.projectName
        End Get
    End Property
    Public ReadOnly Property clientID As String
        Get
            clientID = wd.clientID
        End Get
    End Property
    Public ReadOnly Property clientName As String
        Get
            clientName = wd.clientName
        End Get
    End Property
    Public ReadOnly Property filesArchived As Boolean
        Get
            filesArchived = wd.filesArchived
        End Get
    End Property
    Public ReadOnly Property webDAVServerURL As String
        Get
            ' This is the only property that checks for Nothing, and it reads serverOptions rather
            ' than wd, so it still answers when no backend was built.
            webDAVServerURL = If(serverOptions IsNot Nothing, serverOptions.serverURL, "")
        End Get
    End Property

    Public ReadOnly Property secList As WebDAVSecurityList
        Get
            secList = wd.secList
        End Get
    End Property

    Public ReadOnly Property rawResponse As String
        Get
            rawResponse = wd.rawResponse
        End Get
    End Property
#End Region

#Region "WebDAV Function Wrapping"
    ''' <summary>
    ''' The backend receives the formatted path, but fh.getList receives the raw path. The two
    ''' arrays are then combined by FileHistory.mergeFileInfo, which is given the Name and Type
    ''' field names and the resource type value.
    ''' </summary>
    Public Function getFolderItems(ByVal path As String, Optional ByVal folderID As String = "", Optional createMissingFolder As Boolean = True, Optional ignoreGeneralErrors As Boolean = False) As Array
        'access method depending on type of WebDAV Server - function is thread safe
        Dim listArr As Array = wd.getFolderItems(wd.formatPath(path, folderID), createMissingFolder, ignoreGeneralErrors)

        'merge with file history
        Dim fhArr As Array = fh.getList(path)
        Return fh.mergeFileInfo(listArr, fhArr, "Name", "Type", ITEM_TYPE_RESOURCE)
    End Function

    ''' <summary>
    ''' An empty item ID goes to formatPath, so only the path itself is formatted.
    ''' </summary>
    Public Function getFolderList(Optional ByVal path As String = "", Optional ByVal extraSpace As Boolean = False, Optional useRootLabel As Boolean = False) As Array
        Return wd.getFolderList(wd.formatPath(path, ""), extraSpace, useRootLabel)
    End Function

    Public Function getFileInfo(item As ASObject) As ASObject
        Return wd.getFileInfo(item)
    End Function

    ''' <summary>
    ''' Both overloads pass the path to the backend without formatPath, unlike most wrappers in this
    ''' region. A call with one argument resolves to this overload, because VB prefers the candidate
    ''' that needs no optional parameter filled in.
    ''' </summary>
    Public Function getDownloadLink(ByVal path As String) As String
        Return wd.getDownloadLink(path, False)
    End Function

    Public Function getDownloadLink(ByVal path As String, Optional ByVal forEmail As Boolean = False) As String
        Return wd.getDownloadLink(path, forEmail)
    End Function

    Public Function getRelativePath(ByVal path As String) As String
        Return wd.getRelativePath(path)
    End Function

    ''' <summary>
    ''' Only the Dropbox backend has thumbnails. Any other backend, or a wd of Nothing, gets an
    ''' empty string instead of an error.
    ''' </summary>
    Public Function getDropboxThumbnail(ByVal path As String, ByVal item As ASObject, ByVal iconSize As String) As String
        Dim dd = TryCast(wd, DropBoxWebDAV)
        If dd IsNot Nothing Then Return dd.getThumbnailURLs(path, item, iconSize)
        Return ""
    End Function

    ''' <summary>
    ''' As with thumbnails, a non-Dropbox backend gets an empty string.
    ''' </summary>
    Public Function getDropboxUploadURL(ByVal path As String, ByVal file As String) As String
        Dim dd = TryCast(wd, DropBoxWebDAV)
        If dd IsNot Nothing Then Return dd.getUploadURL(path)
        Return ""
    End Function

    ''' <summary>
    ''' After the backend raises DeleteComplete, wd_DeleteComplete below removes the item from file
    ''' history.
    ''' </summary>
    Public Function deleteFile(ByVal path As String, ByVal itemID As String, Optional ByVal relativePath As Boolean = True) As Boolean
        'the delete method calls the ajaxed method keeping a common call at both ends
        deleteFile = wd.deleteFile(wd.formatPath(path, itemID), relativePath)
    End Function


    ''' <summary>
    ''' Folder deletes follow the same path: formatPath, then the backend call, then the
    ''' DeleteComplete handler.
    ''' </summary>
    Public Function deleteFolder(ByVal path As String, ByVal itemID As String, Optional ByVal relativePath As Boolean = True) As Boolean
        deleteFolder = wd.deleteFolder(wd.formatPath(path, itemID), relativePath)
    End Function

    ''' <summary>
    ''' A rename is reported back through RenameComplete, which wd_RenameComplete uses to rename the
    ''' file-history entry.
    ''' </summary>
    Public Function renameFile(ByVal path As String, ByVal itemID As String, ByVal newName As String, Optional ByVal relativePath As Boolean = True) As Boolean
        renameFile = wd.renameFile(wd.formatPath(path, itemID), newName, relativePath)

    End Function

    Public Function renameFolder(ByVal path As String, ByVal itemID As String, ByVal newName As String, Optional ByVal relativePath As Boolean = True) As Boolean
        renameFolder = wd.renameFolder(wd.formatPath(path, itemID), newName, relativePath)
    End Function


    ''' <summary>
    ''' The source and destination are each formatted with their own item ID. MoveCopyComplete then
    ''' carries both paths to the file-history handler.
    ''' </summary>
    Public Function moveFile(ByVal srcPath As String, ByVal itemID As String, ByVal fileName As String, ByVal newPath As String, ByVal newFolderID As String, Optional ByVal overwrite As OverwriteOption = OverwriteOption.DO_NOT_OVERWRITE, Optional ByVal relativePath As Boolean = True) As Boolean
        moveFile = wd.moveFile(wd.formatPath(srcPath, itemID), fileName, wd.formatPath(newPath, newFolderID), overwrite, relativePath)
    End Function

    Public Function moveFolder(ByVal srcPath As String, ByVal itemID As String, ByVal folderName As String, ByVal newPath As String, ByVal newFolderID As String, Optional ByVal overwrite As OverwriteOption = OverwriteOption.DO_NOT_OVERWRITE, Optional ByVal relativePath As Boolean = True) As Boolean
        moveFolder = wd.moveFolder(wd.formatPath(srcPath, itemID), folderName, wd.formatPath(newPath, newFolderID), overwrite, relativePath)
    End Function

    Public Function copyFile(ByVal srcPath As String, ByVal itemID As String, ByVal fileName As String, ByVal newPath As String, ByVal newFolderID As String, Optional ByVal overwrite As OverwriteOption = OverwriteOption.DO_NOT_OVERWRITE, Optional ByVal relativePath As Boolean = True) As Boolean
        copyFile = wd.copyFile(wd.formatPath(srcPath, itemID), fileName, wd.formatPath(newPath, newFolderID), overwrite, relativePath)
    End Function

    ''' <summary>
    ''' deep defaults to False and is passed straight to the backend with the overwrite option.
    ''' </summary>
    Public Function copyFolder(ByVal srcPath As String, ByVal itemID As String, ByVal folderName As String, ByVal newPath As String, ByVal newFolderID As String, Optional ByVal overwrite As OverwriteOption = OverwriteOption.DO_NOT_OVERWRITE, Optional ByVal deep As Boolean = False, Optional ByVal relativePath As Boolean = True) As Boolean
        copyFolder = wd.copyFolder(wd.formatPath(srcPath, itemID), folderName, wd.formatPath(newPath, newFolderID), overwrite, deep, relativePath)
    End Function

    ''' <summary>
    ''' The destination is another WebDAV facade, so the backend can copy the project folder to a
    ''' different server type.
    ''' </summary>
    Function copyProjectFolder(ByRef destWebDAV As WebDAV) As Boolean
        Return wd.copyProjectFolder(destWebDAV)
    End Function

    ''' <summary>
    ''' Both dialog functions delegate with the same destination facade; NextItem takes the item
    ''' ByRef.
    ''' </summary>
    Function copyProjectFolderDialogInit(ByRef destWebDAV As WebDAV) As Array
        Return wd.copyProjectFolderDialogInit(destWebDAV)
    End Function

    Function copyProjectFolderDialogNextItem(ByRef destWebDAV As WebDAV, ByRef item As ASObject) As Boolean
        Return wd.copyProjectFolderDialogNextItem(destWebDAV, item)
    End Function

    ''' <summary>
    ''' fileID is used only when it is not empty and the backend is not Amazon; otherwise the
    ''' formatted path is used. For example, fileID "abc" on a Dropbox backend sends "abc", but on
    ''' Amazon it sends wd.formatPath(path, ""). IIf evaluates both branches, so formatPath runs in
    ''' every case.
    ''' </summary>
    Public Function copyAttachmentToProject(ByVal path As String, ByVal fileName As String, Optional ByVal fileID As String = "") As Boolean
        'this function moved an attachment to a projects attachments folder
        '- errors added to response will be returned and ajax user
        '- all returns from webdav and copyFile are thredsafe and therefore will succeed
        copyAttachmentToProject = wd.copyAttachmentToProject(IIf(fileID.Length > 0 And Not TypeOf wd Is AmazonWebDAV, fileID, wd.formatPath(path, "")), fileName)

    End Function


    ''' <summary>
    ''' Returns the backend's String result. ignoreError is passed on to the backend unchanged.
    ''' </summary>
    Public Function newFolder(ByVal path As String, ByVal folderName As String, Optional ByVal folderID As String = "", Optional relativePath As Boolean = True, Optional ignoreError As Boolean = False) As String
        newFolder = wd.newFolder(wd.formatPath(path, folderID), folderName, relativePath, ignoreError)
    End Function


    Public Function getTotalSize() As ASObject
        getTotalSize = wd.getTotalSize()
    End Function
    ''' <summary>
    ''' entityList, deleteDate and allTypes are passed to the backend unchanged.
    ''' </summary>
    Public Function getAttachmentFolders(ByVal entityList As Hashtable, ByVal deleteDate As Date, ByVal allTypes As Boolean) As Array
        getAttachmentFolders = wd.getAttachmentFolders(entityList, deleteDate, allTypes)
    End Function
    Public Function getAttachmentFolderSize(ByVal folder As String) As Long
        getAttachmentFolderSize = wd.getAttachmentFolderSize(folder)
    End Function
    Public Function getAttachmentList(Optional ByVal entity As String = "", Optional ByVal entityKey As String = "") As Array
        Return wd.getAttachmentList(entity, entityKey)
    End Function
    Public Function syncAttachments() As Boolean
        Return wd.syncAttachments()
    End Function

    Public Function getAttachmentURL(ByVal path As String, ByVal fileName As String, ByVal fileID As String) As String
        getAttachmentURL = wd.getAttachmentURL(path, fileName, fileID)
    End Function
    Public Function getServerFolderOptions() As WebDAVServerOptions
        getServerFolderOptions = wd.getServerFolderOptions()
    End Function

    Public Function getServerVersion() As String
        Return wd.getServerVersion()
    End Function

    ''' <summary>
    ''' The assignment casts the base type to MacWebDAV. A non-Mac backend throws an
    ''' InvalidCastException, and a wd of Nothing fails when testServer is called; both cases return
    ''' "error".
    ''' </summary>
    Public Function testMac() As String
        Dim mwd As MacWebDAV
        Try
            mwd = wd
            testMac = mwd.testServer()
        Catch ex As Exception
            testMac = "error"
        End Try
    End Function

    Sub clearReviewFolder(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long)
        wd.clearReviewFolder(reviewDeliverableKey, reviewRoundKey)
    End Sub


    ''' <summary>
    ''' generateImages is pushed to the backend first, so the flag in effect is the one set on this
    ''' facade at call time.
    ''' </summary>
    Function generateReviewFile(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal filePath As String, ByVal isURL As Boolean, ByVal reviewRoundFileKey As Long, ByVal prevResponse As GenerateReviewResponse) As GenerateReviewResponse
        wd.generateImages = generateImages
        generateReviewFile = wd.generateReviewFile(reviewDeliverableKey, reviewRoundKey, filePath, isURL, reviewRoundFileKey, prevResponse)
    End Function

    Function getReviewThumbnailIDs(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal files As Array, ByVal fromReviewSourceFolder As Boolean) As Array
        getReviewThumbnailIDs = wd.getReviewThumbnailIDs(reviewDeliverableKey, reviewRoundKey, files, fromReviewSourceFolder)
    End Function

    Function getReviewRoundFileURL(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal fileName As String, Optional ByVal inSourceFolder As Boolean = False, Optional ByVal includeExtension As Boolean = False, Optional ByVal metadata As ASObject = Nothing) As String
        Return wd.getReviewRoundFileURL(reviewDeliverableKey, reviewRoundKey, fileName, inSourceFolder, includeExtension, metadata)
    End Function

    Function search(ByVal searchText As String, Optional ByVal searchAllProjects As Boolean = False) As Array
        search = wd.search(searchText, searchAllProjects)
    End Function

    ''' <summary>
    ''' newClientKey defaults to -1 when no new client is given. The result comes straight from the
    ''' backend.
    ''' </summary>
    Function projectChanged(ByVal newProjectNumber As String, ByVal newProjectName As String, Optional newClientKey As Long = -1) As Boolean
        Return wd.projectChanged(newProjectNumber, newProjectName, newClientKey)
    End Function

    Sub clientChanged(ByVal oldClientID As String, ByVal newClientID As String, ByVal oldClientName As String, ByVal newClientName As String)
        Call wd.clientChanged(oldClientID, newClientID, oldClientName, newClientName)
    End Sub

    Sub renameClient(ByVal oldClientNode As String, ByVal newClientNode As String)
        Call wd.renameClient(oldClientNode, newClientNode)
    End Sub

    ''' <summary>
    ''' Always passes False to the backend's archiveToggle.
    ''' </summary>
    Public Function archiveToggle() As Boolean
        Return wd.archiveToggle(False)
    End Function

    Public Function setPath(ByVal path As String) As String
        Return wd.setPath(path)
    End Function

    Public Function getFullPath(ByVal path As String, Optional ByVal relativePath As Boolean = True) As String
        Return wd.getFullPath(path, relativePath)
    End Function

    Function pathEndsWith(ByVal path As String, Optional ByVal extraSpace As Boolean = False) As String
        Return wd.pathEndsWith(path, extraSpace)
    End Function

    ''' <summary>
    ''' Does nothing when response is Nothing. It creates the "errors" ArrayList on first use and
    ''' adds one ASObject per call. The constructors pass only a message, so entity and errorType
    ''' are empty and rowIndex is 0.
    ''' </summary>
    Private Sub appendError(ByVal message As String, Optional ByVal entity As String = "", Optional ByVal rowindexOrKey As Long = 0, Optional ByVal errorType As String = "")
        If response Is Nothing Then Exit Sub
        'make sure errors array is created
        If Not response.ContainsKey("errors") Then response("errors") = New ArrayList

        Dim item As New ASObject
        Dim errors As ArrayList = response.Item("errors")

        item.Add("message", message)
        item.Add("entity", entity)
        item.Add("rowIndex", rowindexOrKey)
        item.Add("errorType", errorType)
        errors.Add(item)

    End Sub

    ''' <summary>
    ''' Joins the entity, the key, and the year, month, day, hour, minute, second and millisecond of
    ''' Now with underscores. The numbers are not zero-padded, so the names vary in length. Now is
    ''' read again for each part.
    ''' </summary>
    Public Shared Function getAttachmentFolder(ByVal entity As String, ByVal entityKey As String) As String
        Return entity & "_" & entityKey & "_" & Now.Year.ToString & "_" & Now.Month.ToString & "_" & Now.Day.ToString & "_" & Now.Hour.ToString & "_" & Now.Minute & "_" & Now.Second & "_" & Now.Millisecond.ToString
    End Function

    ''' <summary>
    ''' Applies the replacements in order only when useSafeFileName is set, then trims leading
    ''' spaces and collapses runs of dots. For example, "R&amp;D: plan (v2).pdf" becomes "R_and_D_
    ''' plan  v2 .pdf". The "&amp;" and "%" replacements make the name longer.
    ''' </summary>
    Public Shared Function safeFileName(fileName As String, opt As WebDAVServerOptions) As String
        If opt.useSafeFileName Then
            Return replaceMultipleDots(fileName.Replace("&", "_and_") _
                      .Replace("%", "_percent_") _
                      .Replace("$", "_") _
                   .Replace("*", "-") _
                   .Replace(":", "_") _
                   .Replace(";", "_") _
                   .Replace("#", "_") _
                   .Replace("""", "_") _
                   .Replace("<", "_") _
                   .Replace(">", "_") _
                   .Replace("?", "_") _
                   .Replace("\", "_") _
                   .Replace("/", "_") _
                   .Replace("|", " ") _
                   .Replace("'", "_") _
                   .Replace("(", " ") _
                   .Replace(")", " ") _
                   .Replace("+", " ") _
                   .Replace(",", "_") _
                   .TrimStart(" "))
        Else
            Return fileName
        End If
    End Function
    Private Shared Function replaceMultipleDots(fileName As String) As String
        ' The first run of two or more dots sets the length to replace, and the function
        ' repeats until no such run is left. "a...b" becomes "a.b", and "a..b...c" becomes
        ' "a.b.c".
        Dim startIndex = fileName.IndexOf("..")
        If startIndex < 0 Then Return fileName
        ' If the dots run to the end of the name, endIndex stays at Length. For example, "file.."
        ' has a run of 2 and becomes "file.".
        Dim endIndex As Integer = fileName.Length
        For i As Integer = startIndex To fileName.Length - 1
            Dim isDot As Boolean = fileName.Substring(i, 1) = "."
            If Not isDot Then
                endIndex = i
                Exit For
            End If
        Next

        Dim dotLength As Integer = endIndex - startIndex
        Dim replaceString = StrDup(dotLength, ".")

        ' Each pass replaces runs of two or more dots with one dot, so the string gets shorter
        ' every time and the recursion ends once IndexOf("..") finds nothing.
        Return replaceMultipleDots(fileName.Replace(replaceString, "."))
    End Function
    Public Shared Function requiresDialog(serverOptions As WebDAVServerOptions) As Boolean

        ' Nothing means no options are loaded and gives False.
        If serverOptions Is Nothing Then Return False

        With serverOptions

            ' Only AMAZON, BOX_NET and DROPBOX need a dialog. DORLEMEX Amazon types (100 and
            ' up) return False.
            Return .type = ServerType.AMAZON Or .type = ServerType.BOX_NET Or .type = ServerType.DROPBOX

        End With

    End Function

    ''' <summary>
    ''' True only for DORLEMEX Amazon types: type 103 gives True, and AMAZON (4) gives False.
    ''' </summary>
    Public Shared Function usingDORLEMEXAmazon(serverOptions As WebDAVServerOptions) As Boolean

        If serverOptions Is Nothing Then Return False

        With serverOptions
            Return .type >= ServerType.DORLEMEX_AMAZON_BASE
        End With

    End Function

    'WebDAV File History
    Private Sub wd_DeleteComplete(type As WebDAVListItem.ListItemType, path As String) Handles wd.DeleteComplete
        ' Files are removed from history by path with an empty second argument, and folders by
        ' path alone.
        If Not processFileHistory Then Exit Sub
        Select Case type
            Case WebDAVListItem.ListItemType.FILE
                fh.deleteFile(path, "")
            Case WebDAVListItem.ListItemType.FOLDER
                fh.deleteFolder(path)
        End Select
    End Sub
    ''' <summary>
    ''' The type, mode and both paths go to FileHistory.moveCopy unchanged, for both moves and
    ''' copies.
    ''' </summary>
    Private Sub wd_MoveCopyComplete(type As WebDAVListItem.ListItemType, mode As WebDAVBase.moveCopyMode, srcPath As String, destPath As String) Handles wd.MoveCopyComplete
        If Not processFileHistory Then Exit Sub
        fh.moveCopy(type, mode, srcPath, destPath)
    End Sub
    Private Sub wd_RenameComplete(type As WebDAVListItem.ListItemType, path As String, newName As String) Handles wd.RenameComplete
        ' Files and folders use separate FileHistory rename calls. Any other item type is ignored.
        If Not processFileHistory Then Exit Sub
        Select Case type
            Case WebDAVListItem.ListItemType.FILE
                fh.renameFile(path, newName)
            Case WebDAVListItem.ListItemType.FOLDER
                fh.renameFolder(path, newName)
        End Select
    End Sub

    ''' <summary>
    ''' Reads projectKey through the backend rather than from fh, so any backend reporting 0 or less
    ''' skips every file-history update in the handlers above.
    ''' </summary>
    Private ReadOnly Property processFileHistory As Boolean
        Get
            Return projectKey > 0
        End Get
    End Property


#End Region

End Class
