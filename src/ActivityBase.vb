Imports com.TheSilentGroup.Fluorine

''' <summary>
''' The activity service: one activity's row (data.table), its save (a new activity when ActivityKey is
''' not given; the key comes back as ActivityKey in the response and in data) and its delete.
''' </summary>
Public Class ActivityBase
    Inherits RemoteObjectHandler

    Public Function getData(ByVal request As ASObject) As ASObject
        If initRequest(request) = False Then Return response
        d.RemoveParameters()
        d.AddParameter("@ActivityKey", u.OverrideBlank(parms("ActivityKey"), 0, ""))
        addTable(d.ExecuteDataTable("sptActivityGet"))
        Return setResponse()
    End Function

    Public Function update(ByVal request As ASObject) As ASObject
        If initRequest(request) = False Then Return response
        Dim activity As ASObject = parms("activity")
        d.RemoveParameters()
        For Each name As String In {"ActivityKey", "CompanyKey", "Subject", "Notes", "ActivityDate", "StartTime", "EndTime", "ReminderMinutes", "OriginatorUserKey", "AssignedUserKey"}
            d.AddParameter("@" & name, activity(name))
        Next
        d.AddParameter("@UID", parms("UID"))
        d.ExecNonQuery("sptActivityUpdate")
        data("ActivityKey") = d.ReturnValue
        response("ActivityKey") = d.ReturnValue
        Return setResponse()
    End Function

    Public Function delete(ByVal request As ASObject) As ASObject
        If initRequest(request) = False Then Return response
        d.RemoveParameters()
        d.AddParameter("@ActivityKey", u.OverrideBlank(parms("ActivityKey"), 0, ""))
        d.ExecNonQuery("sptActivityDelete")
        Return setResponse()
    End Function

End Class
