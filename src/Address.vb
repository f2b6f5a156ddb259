''' <summary>
''' The addresses (tAddress) of one contact, entityKey its UserKey: the address manager that Sync.Core is given.
''' A row handed in holds tAddress's columns.
''' </summary>
Public Class Address
    Private d As New DAL

    Public Property entityKey As Long

    Public Function insertAddress(ByVal row As DataRow) As Long
        save(row, "sptAddressInsert")
        Return d.ReturnValue
    End Function

    Public Sub updateAddress(ByVal row As DataRow)
        save(row, "sptAddressUpdate")
    End Sub

    Public Sub deleteAddress(ByVal addressKey As Long)
        d.RemoveParameters()
        d.AddParameter("@AddressKey", addressKey)
        d.AddParameter("@EntityKey", entityKey)
        d.ExecNonQuery("sptAddressDelete")
    End Sub

    Private Sub save(ByVal row As DataRow, ByVal procedure As String)
        d.RemoveParameters()
        For Each column As DataColumn In row.Table.Columns
            d.AddParameter("@" & column.ColumnName, row(column))
        Next
        d.AddParameter("@EntityKey", entityKey)
        d.ExecNonQuery(procedure)
    End Sub
End Class
