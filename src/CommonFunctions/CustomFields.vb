Imports com.TheSilentGroup.Fluorine

Namespace CommonFunctions
Public Class CustomFields
    Inherits RemoteObjectHandler

    Public Function loadFields(ByVal request As ASObject) As ASObject
        If Not initRequest(request) Then Return response

        d.RemoveParameters()
        d.AddParameter("@EntityKey", parms.Item("entityKey"))
        d.AddParameter("@AssociatedEntity", parms.Item("entity"))
        addTable(d.ExecuteDataTable("spCF_tFieldSetGetEntityFields"), "fieldDefinition")

        setEndTime()

        Return response
    End Function

    ''' <summary>
    ''' Any failure from initRequest returns response unchanged, with no query run; otherwise every
    ''' DataRow from spCF_GetFieldData is read below.
    ''' </summary>
    Public Function loadValues(ByVal request As ASObject) As ASObject
        If Not initRequest(request) Then Return response

        d.RemoveParameters()
        d.AddParameter("@ObjectFieldSetKey", SqlDbType.Int, 16, parms.Item("customFieldKey"))
        dt = d.ExecuteDataTable("spCF_GetFieldData")

        Dim values As New ASObject
        Dim valueKeys As New ASObject
        ' Builds two maps, both keyed by FieldDefKey: one maps to the field's value, the other to
        ' its FieldValueKey. A FieldDefKey repeated in the result would make Add throw on the
        ' duplicate key.
        For Each dr As DataRow In dt.Rows
            values.Add(dr.Item("FieldDefKey"), dr.Item("FieldValue"))
            valueKeys.Add(dr.Item("FieldDefKey"), dr.Item("FieldValueKey"))
        Next

        data.Add("fieldValues", values)
        data.Add("fieldKeys", valueKeys)

        setEndTime()

        Return response
    End Function
End Class
End Namespace
