''' <summary>
''' The task filter of a calendar subscription: TaskType 1 tasks, 2 subtasks, 3 those not hidden from the
''' client, 4 one roll-up a project; and, when given, the project number and the client's ID.
''' </summary>
Public Class SubcriptionTaskOpts
    Public Property TaskType As Integer
    Public Property ProjectNumber As String = ""
    Public Property ClientID As String = ""
End Class
