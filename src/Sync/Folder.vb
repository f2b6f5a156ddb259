Namespace Sync
    ''' <summary>
    ''' A folder the sync client pairs: the application's folder (a CMFolder of contacts or events) and the data
    ''' store's folder, with how and since when to sync them. folderType: Core.FOLDER_TYPE_*; syncDirection:
    ''' Core.SYNC_DIRECTION_*; deleteTimeframe and startMonth are negative counts back from today.
    ''' </summary>
    Public Class Folder
        Public Property applicationCMFolderKey As Long
        Public Property dataStoreFolderID As String = ""
        Public Property folderType As Integer
        Public Property lastSync As Date
        Public Property syncDirection As Integer
        Public Property firstSync As Boolean
        Public Property deleteMonthsOrDays As String = ""
        Public Property deleteTimeframe As Integer
        Public Property clientVersion As Integer
        Public Property startMonth As Integer
    End Class
End Namespace
