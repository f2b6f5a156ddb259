Namespace Sync
    ''' <summary>
    ''' What the sync client can choose from: the kinds of folder that Core syncs and the servers (Core's modes)
    ''' it syncs them with.
    ''' </summary>
    Public Class Communications
        Public Function getFolderList() As Object
            Return New ArrayList From {New Hashtable From {{"folderType", Core.FOLDER_TYPE_CONTACTS}, {"name", "Contacts"}},
                                       New Hashtable From {{"folderType", Core.FOLDER_TYPE_EVENTS}, {"name", "Calendar"}}}
        End Function

        Public Function getServerList() As Object
            Return New ArrayList From {Core.MODE_EXCHANGE, Core.MODE_EXCHANGE2010, Core.MODE_EXCHANGE2013, Core.MODE_EXCHANGE2016, Core.MODE_GOOGLE, Core.MODE_GOOGLECONTACTS}
        End Function
    End Class
End Namespace
