Namespace Sync
    ''' <summary>
    ''' One row of the sync truth table tSyncItem (an application item and the data store item it is paired
    ''' with), with the actions Core works out for both sides in one sync.
    ''' </summary>
    Public Class TruthItem
        Public Property applicationItemKey As Long
        Public Property applicationFolderKey As Long
        Public Property applicationDeletion As Integer
        Public Property applicationSyncAction As Integer
        Public Property applicationItemEventStart As Date
        Public Property applicationItem As ISyncItem
        Public Property dataStoreItemID As String = ""
        Public Property dataStoreFolderID As String = ""
        Public Property dataStoreDeletion As Integer
        Public Property dataStoreSyncAction As Integer
        Public Property dataStoreItem As ISyncItem
        Public Property lastSync As Date
        Public Property updateAction As Integer
        Public Property uid As String = ""
    End Class
End Namespace
