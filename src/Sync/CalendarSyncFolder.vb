Namespace Sync
    ''' <summary>
    ''' A calendar folder as CalendarSync resolves it (a CMFolder, or the virtual folder of a user's
    ''' activities), with the user's rights on it. folderLoaded stays False when no folder was found.
    ''' </summary>
    Public Class CalendarSyncFolder
        Public Property CMFolderKey As Long
        Public Property canView As Boolean
        Public Property canEdit As Boolean
        Public Property folderColor As String = ""
        Public Property folderName As String = ""
        Public Property folderLoaded As Boolean
    End Class
End Namespace
