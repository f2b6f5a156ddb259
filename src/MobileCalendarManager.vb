Imports com.TheSilentGroup.Fluorine

''' <summary>
''' A calendar manager usable outside a remoting request (ListManager.getBlockOutOnScheduleAll).
''' </summary>
Public Class MobileCalendarManager

    Public Sub New(ByVal companyKey As Long, ByVal userKey As Long, ByVal app As HttpApplicationState, ByVal callerName As String, ByVal timeZoneIndex As Integer, ByVal culture As Integer, ByVal flag1 As Boolean, ByVal text1 As String, ByVal text2 As String, ByVal flag2 As Boolean)
        Throw New NotImplementedException("Standard lists issue (J17)")
    End Sub

    Public Sub updateDisplayCalendar(ByVal calendarIDs As ArrayList, ByVal CMFolderKey As Long, ByVal display As Boolean, ByVal calendar As ASObject)
        Throw New NotImplementedException("Standard lists issue (J17)")
    End Sub

    Public Function getEvents(ByVal calendarIDs As Object(), ByVal startDate As Date, ByVal endDate As Date, ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean, ByVal b4 As Boolean, ByVal b5 As Boolean, ByVal b6 As Boolean, ByVal b7 As Boolean, ByVal b8 As Boolean, ByVal specialBlockout As Boolean) As Array
        Throw New NotImplementedException("Standard lists issue (J17)")
    End Function

End Class
