Imports com.TheSilentGroup.Fluorine

''' <summary>
''' Applies a client grid's change set to one table: dm("deleted"), dm("updated") and
''' dm("inserted") hold the changed rows as ASObjects. Inserted rows carry a temporary key in the
''' primary key field; the insert call returns the new key, and update returns the old/new pairs.
''' </summary>
Public Class DataManager

    Public Delegate Function UpdateMethodCall(ByVal row As ASObject) As Long
    Public Delegate Function DeleteMethodCall(ByVal row As ASObject) As Boolean

    Private dm As ASObject

    Public Sub New(ByVal dm As ASObject)
        Me.dm = dm
    End Sub

    Public Function update(ByVal tableName As String, ByVal primaryKeyField As String, ByVal insertFunction As UpdateMethodCall, ByVal updateFunction As UpdateMethodCall, ByVal deleteFunction As DeleteMethodCall, Optional ByVal sortInserted As Boolean = False) As Array
        Dim keys As New KeyMap
        For Each row As ASObject In rows("deleted")
            deleteFunction(row)
        Next
        For Each row As ASObject In rows("updated")
            updateFunction(row)
        Next
        Dim inserted As ArrayList = rows("inserted")
        ' Temporary keys count down from -1, so sorting them descending keeps the client's order.
        If sortInserted Then inserted.Sort(New InsertOrder(primaryKeyField))
        For Each row As ASObject In inserted
            keys.addKey(tableName, CLng(row(primaryKeyField)), insertFunction(row))
        Next
        Return keys.getList()
    End Function

    Private Function rows(ByVal name As String) As ArrayList
        If dm Is Nothing OrElse dm(name) Is Nothing Then Return New ArrayList
        Return New ArrayList(CType(dm(name), ICollection))
    End Function

    Private Class InsertOrder
        Implements IComparer
        Private keyField As String
        Public Sub New(ByVal keyField As String)
            Me.keyField = keyField
        End Sub
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Return CLng(y(keyField)).CompareTo(CLng(x(keyField)))
        End Function
    End Class

End Class
