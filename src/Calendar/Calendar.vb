Namespace Calendar
    ''' <summary>
    ''' A user's or resource's events over a date range, for conflict and block-out checks: one row of
    ''' moRSEvents (Key, StartTime, EndTime, ShowTimeAs ...) per event or occurrence added.
    ''' </summary>
    Public Class Calendar
        ''' <summary>
        ''' Start of the range this calendar covers; AddEvent does not check event times against it.
        ''' </summary>
        Public StartDate As Date
        Public EndDate As Date
        ''' <summary>
        ''' A view over the Events table built in New. AddEvent writes through its Table, so new
        ''' rows land in the table, and any RowFilter or Sort set on this view applies to them when
        ''' they are read.
        ''' </summary>
        Public moRSEvents As DataView

        Public Sub New()
            Dim dt As New DataTable("Events")
            dt.Columns.Add("Seq", GetType(Integer))
            dt.Columns.Add("Key", GetType(Long))
            dt.Columns.Add("Subject", GetType(String))
            dt.Columns.Add("Options", GetType(String))
            dt.Columns.Add("Location", GetType(String))
            dt.Columns.Add("StartTime", GetType(Date))
            dt.Columns.Add("EndTime", GetType(Date))
            dt.Columns.Add("Color", GetType(String))
            dt.Columns.Add("Message", GetType(String))
            dt.Columns.Add("Sequence", GetType(Integer))
            dt.Columns.Add("Link", GetType(String))
            dt.Columns.Add("ShowTimeAs", GetType(Integer))
            moRSEvents = dt.DefaultView
        End Sub

        ''' <summary>
        ''' Rows.Add fills values by position, so the arguments must stay in the same order as the
        ''' columns declared in New. key must convert to Long, and an omitted showTimeAs is stored
        ''' as DBNull.
        ''' </summary>
        Public Sub AddEvent(ByVal seq As Integer, ByVal key As Object, ByVal subject As String, ByVal options As String, ByVal location As String, ByVal startTime As Date, ByVal endTime As Date, ByVal color As String, ByVal message As String, ByVal sequence As Integer, Optional ByVal link As String = "", Optional ByVal showTimeAs As Object = Nothing)
            moRSEvents.Table.Rows.Add(seq, key, subject, options, location, startTime, endTime, color, message, sequence, link, If(showTimeAs, DBNull.Value))
        End Sub
    End Class
End Namespace
