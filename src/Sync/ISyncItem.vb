Namespace Sync
    ''' <summary>
    ''' An item that Core syncs: a contact or an event, on the application's side or as the data store (the
    ''' client's Exchange or Google folder) has it. itemAction carries the UPDATE_* action Core decided.
    ''' </summary>
    Public Interface ISyncItem
        Property applicationItemKey As Long
        Property dataStoreItemID As String
        Property exchangeInstanceType As Integer
        Property lastSync As Date
        Property itemAction As String
        Property UID As String
    End Interface
End Namespace
