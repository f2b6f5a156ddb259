Imports com.TheSilentGroup.Fluorine

''' <summary>
''' The client's start-up session values of one user, and the module settings the client saved
''' under a group name (saveSessionValues with Entity = the group and EntityKey = the user).
''' </summary>
Public Class AppSession
    Private userKey As Long
    Private u As New Utilities

    Public Sub New(ByVal userKey As String)
        Me.userKey = CLng(userKey)
    End Sub

    ''' <summary>
    ''' The "|"-listed values of the user's session, plus the settings of groupID when given.
    ''' </summary>
    Public Function getValues(ByVal sessionIDs As String, ByVal groupID As String) As ASObject
        Dim result As New ASObject
        Dim sess As New DBSession
        sess.Load("user", userKey)
        For Each id As String In Split(sessionIDs, "|")
            If id.Length > 0 Then result(id) = sess.Session(id)
        Next
        If groupID.Length > 0 Then u.mergeASObjects(getSettings(userKey, groupID), result)
        Return result
    End Function

    Public Function getSettings(ByVal userKey As Long, ByVal groups As String) As ASObject
        Dim result As New ASObject
        Dim sess As New DBSession
        For Each group As String In Split(groups, "|")
            If group.Length = 0 Then Continue For
            sess.Load(group, userKey)
            For Each entry As DictionaryEntry In sess.values
                result(entry.Key) = entry.Value
            Next
        Next
        Return result
    End Function

End Class
