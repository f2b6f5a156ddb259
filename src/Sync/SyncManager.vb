Imports com.TheSilentGroup.Fluorine

Namespace Sync
    ''' <summary>
    ''' Runs a user's pending calendar synchronisation: the changes that CalendarManager queued for sync
    ''' (sptSyncCalendarInsert) on events in the user's calendars that are linked to an outside calendar. The sync
    ''' client reaches the outside calendar through Core, which gives it every event changed since the event's
    ''' truth row was written; so the queued changes are handed on by marking their events changed at the time
    ''' they were queued (an answer to an invitation changes no event row by itself), and the queue rows done.
    ''' </summary>
    Public Class SyncManager
        Inherits RemoteObjectHandler

        Public Function processSync(ByVal request As ASObject) As ASObject
            If initRequest(request) = False Then Return response
            d.RemoveParameters()
            d.AddParameter("@UserKey", userKey)
            If d.ExecuteDataView("sptSyncCalendarGetPending").Count > 0 Then
                d.RemoveParameters()
                d.AddParameter("@UserKey", userKey)
                d.ExecNonQuery("sptSyncCalendarProcess")
            End If
            Return setResponse()
        End Function
    End Class
End Namespace
