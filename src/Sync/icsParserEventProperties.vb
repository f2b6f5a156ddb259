Namespace Sync
    ''' <summary>
    ''' One calendar event as a sync item. Properties rather than fields, since the sync engine copies
    ''' items by reflection. Holds the members that ICS.BuildICS reads; the CalDAV and sync parts add theirs.
    ''' </summary>
    Public Class icsParserEventProperties
        Public Property applicationItemKey As Long
        Public Property parentApplicationItemKey As Long
        Public Property UID As String = ""
        Public Property subject As String = ""
        Public Property description As String = ""
        Public Property location As String = ""
        Public Property eventStart As Date
        Public Property eventEnd As Date
        Public Property originalStart As String = ""
        Public Property recurringEndDate As Object = ""
        Public Property lastModified As Date
        Public Property allDay As Integer
        Public Property showTimeAs As Integer
        Public Property reminderTime As Integer
        Public Property deleted As Integer
        Public Property sequence As Integer
        Public Property recurring As Integer
        Public Property freq As String = ""
        Public Property recurringEndType As String = ""
        Public Property recurringCount As Integer
        Public Property interval As Integer
        Public Property bySetPos As Integer
        Public Property byMonthDay As Integer
        Public Property byMonth As Integer
        Public Property su As Integer
        Public Property mo As Integer
        Public Property tu As Integer
        Public Property we As Integer
        Public Property th As Integer
        Public Property fr As Integer
        Public Property sa As Integer
    End Class
End Namespace
