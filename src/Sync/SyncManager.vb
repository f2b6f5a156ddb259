Imports com.TheSilentGroup.Fluorine

Namespace Sync
    ''' <summary>
    ''' Runs a user's pending calendar synchronisation: the changes that CalendarManager queued for sync
    ''' (sptSyncCalendarInsert) on events in the user's calendars that are linked to an outside calendar.
    ''' </summary>
    Public Class SyncManager
        Inherits RemoteObjectHandler

        Public Function processSync(ByVal request As ASObject) As ASObject
            If initRequest(request) = False Then Return response
            d.RemoveParameters()
            d.AddParameter("@UserKey", userKey)
            If d.ExecuteDataView("sptSyncCalendarGetPending").Count > 0 Then
                Throw New NotImplementedException("Exchange and Google sync engine issue (10)")
            End If
            Return setResponse()
        End Function
    End Class
End Namespace
