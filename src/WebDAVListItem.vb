Imports com.TheSilentGroup.Fluorine

''' <summary>
''' A file or folder of any storage backend.
''' </summary>
Public Class WebDAVListItem
    Public Enum ListItemType
        FOLDER
        FILE
        VERSION
    End Enum

    ''' <summary>
    ''' The backend's handle: a Box ID, a URL path or a signed URL.
    ''' </summary>
    Public id As String = ""
    Public name As String = ""
    Public type As ListItemType
    Public size As Long
    Public lastModified As Date
    Public downloadURL As String = ""
    Public parentID As String = ""
    ''' <summary>
    ''' WebDAVListItem elements, or Nothing.
    ''' </summary>
    Public children As Array
    Public smallThumbnail As String = ""
    Public mediumThumbnail As String = ""
    Public largeThumbnail As String = ""

    Public ReadOnly Property hasChildren As Boolean
        Get
            Return children IsNot Nothing AndAlso children.Length > 0
        End Get
    End Property

    ''' <summary>
    ''' "folder", "resource" or "version" (the WebDAV.ITEM_TYPE_ names); anything else is a file.
    ''' </summary>
    Public Shared Function getListItemType(ByVal text As String) As ListItemType
        Select Case text
            Case WebDAV.ITEM_TYPE_FOLDER
                Return ListItemType.FOLDER
            Case WebDAV.ITEM_TYPE_VERSION
                Return ListItemType.VERSION
            Case Else
                Return ListItemType.FILE
        End Select
    End Function

    ''' <summary>
    ''' The row of a folder listing, with the keys the DORLEMEX listing uses plus ID and ParentID.
    ''' </summary>
    Public Function getRowObject() As ASObject
        Dim row As New ASObject
        row("ID") = id
        row("ParentID") = parentID
        row("Name") = name
        Select Case type
            Case ListItemType.FOLDER
                row("Type") = WebDAV.ITEM_TYPE_FOLDER
            Case ListItemType.VERSION
                row("Type") = WebDAV.ITEM_TYPE_VERSION
            Case Else
                row("Type") = WebDAV.ITEM_TYPE_RESOURCE
        End Select
        row("Size") = size
        row("LastModified") = lastModified
        Return row
    End Function
End Class
