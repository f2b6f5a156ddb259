Imports com.TheSilentGroup.Fluorine

''' <summary>
''' A remoting request envelope (tranID, authentication, parameters) for calls made inside the
''' server, and the helpers that read a service response.
''' </summary>
Public Class RemoteObjectRequest
    Inherits ASObject

    ''' <summary>
    ''' Builds a new envelope for a call made as the given user: transaction id 0, an authentication
    ''' token made by encrypting the text "userKey|companyKey", and an empty parameter bag for
    ''' addParam to fill.
    ''' </summary>
    Public Sub New(ByVal companyKey As Long, ByVal userKey As Long)
        Me("tranID") = 0
        Me("authentication") = New Utilities().Encrypt(userKey & "|" & companyKey, True)
        Me("parameters") = New ASObject
    End Sub

    ''' <summary>
    ''' Copies each top-level entry of the incoming request into this envelope. Nested objects are
    ''' shared, not copied. It then makes sure a parameter bag exists, so that addParam needs no
    ''' null check.
    ''' </summary>
    Public Sub New(ByVal request As ASObject)
        For Each entry As DictionaryEntry In request
            Me(entry.Key) = entry.Value
        Next
        If Me("parameters") Is Nothing Then Me("parameters") = New ASObject
    End Sub

    ''' <summary>
    ''' Puts a new bag in place instead of emptying the old one, so a bag read out earlier keeps its
    ''' entries.
    ''' </summary>
    Public Sub clearParams()
        Me("parameters") = New ASObject
    End Sub

    ''' <summary>
    ''' Writes into whatever object currently sits under "parameters". A second call with the same
    ''' name overwrites the first value.
    ''' </summary>
    Public Sub addParam(ByVal name As String, ByVal value As Object)
        Me("parameters")(name) = value
    End Sub

    ''' <summary>
    ''' Reads response("data")(tableName). It returns Nothing when the response or its data entry is
    ''' missing, or when that entry is not a DataTable.
    ''' </summary>
    Public Shared Function getDataTable(ByVal response As ASObject, Optional ByVal tableName As String = "table") As DataTable
        If response Is Nothing OrElse response("data") Is Nothing Then Return Nothing
        Return TryCast(response("data")(tableName), DataTable)
    End Function

    ''' <summary>
    ''' Returns the first row of the named table, or Nothing when the table is absent or has no
    ''' rows.
    ''' </summary>
    Public Shared Function getDataRow(ByVal response As ASObject, Optional ByVal tableName As String = "table") As DataRow
        Dim dt As DataTable = getDataTable(response, tableName)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function

    Public Shared Function getASObjectFromFirstRow(ByVal response As ASObject, Optional ByVal tableName As String = "table") As ASObject
        Return getASObjectFromDataRow(getDataRow(response, tableName))
    End Function

    ''' <summary>
    ''' Each row becomes an object mapping column name to value. A null table gives an empty array
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function getArrayFromDataTable(ByVal dt As DataTable) As Array
        Dim rows As New ArrayList
        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                rows.Add(getASObjectFromDataRow(row))
            Next
        End If
        Return rows.ToArray
    End Function

    Public Shared Function getArrayFromDataTable(ByVal response As ASObject, Optional ByVal tableName As String = "table") As Array
        Return getArrayFromDataTable(getDataTable(response, tableName))
    End Function

    ''' <summary>
    ''' Every column of the row's table becomes a key, including columns that hold DBNull.
    ''' </summary>
    Public Shared Function getASObjectFromDataRow(ByVal row As DataRow) As ASObject
        If row Is Nothing Then Return Nothing
        Dim obj As New ASObject
        For Each col As DataColumn In row.Table.Columns
            obj(col.ColumnName) = row(col)
        Next
        Return obj
    End Function

    Public Shared Function getASObjectFromDataRow(ByVal tbl As DataTable) As ASObject
        If tbl Is Nothing OrElse tbl.Rows.Count = 0 Then Return Nothing
        Return getASObjectFromDataRow(tbl.Rows(0))
    End Function

    Public Shared Function getASObjectFromDataRow(ByVal row As DataRowView) As ASObject
        If row Is Nothing Then Return Nothing
        Return getASObjectFromDataRow(row.Row)
    End Function

    ''' <summary>
    ''' One entry a row, keyed by the row's position in the list.
    ''' </summary>
    Public Shared Function getASObjectFromDataRows(ByVal listOfRows As ArrayList) As ASObject
        ' Keys are Integer positions: a list of three rows gives keys 0, 1 and 2.
        Dim obj As New ASObject
        For i As Integer = 0 To listOfRows.Count - 1
            ' A null element gives a Nothing entry. An element that is not a DataRow makes CType
            ' throw.
            obj(i) = getASObjectFromDataRow(CType(listOfRows(i), DataRow))
        Next
        Return obj
    End Function

    ''' <summary>
    ''' True only when "errors" holds an ArrayList with at least one entry. A missing entry, or one
    ''' of another type, counts as no errors.
    ''' </summary>
    Public Shared Function responseErrorsExist(ByVal response As ASObject) As Boolean
        If response Is Nothing Then Return False
        Dim errors As ArrayList = TryCast(response("errors"), ArrayList)
        Return errors IsNot Nothing AndAlso errors.Count > 0
    End Function

    ''' <summary>
    ''' Joins each error's "message" with CRLF: two errors "A" and "B" give "A" CRLF "B". The result
    ''' is an empty string when there are no errors.
    ''' </summary>
    Public Shared Function getResponseErrorMessage(ByVal response As ASObject) As String
        Dim message As String = ""
        If Not responseErrorsExist(response) Then Return message
        For Each err As ASObject In response("errors")
            If message.Length > 0 Then message &= vbCrLf
            message &= CStr(err("message"))
        Next
        Return message
    End Function

End Class
