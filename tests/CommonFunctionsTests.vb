Imports GALTEVIO.Framework.CommonFunctions

Public Class CommonFunctionsTests

    <Fact>
    Public Sub DeleteSpecSheetRemovesItsRow()
        ' Two rows are seeded so the assertions can show that only the requested key is removed
        ' and its neighbour survives.
        Sql("INSERT INTO tSpecSheet (SpecSheetKey) VALUES (901), (902)")
        Behind(New SpecSheets).deleteSpecSheet(Request("SpecSheetKey", 901))
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tSpecSheet WHERE SpecSheetKey = 901")))
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM tSpecSheet WHERE SpecSheetKey = 902")))
    End Sub

    <Fact>
    Public Sub CustomFieldsLoadDefinitionsValuesAndKeys()
        ' The definitions are inserted with display orders that run opposite to their keys, so the
        ' order of the result reveals the sort.
        Sql("INSERT INTO tObjectFieldSet (ObjectFieldSetKey, FieldSetKey, AssociatedEntity, EntityKey) VALUES (801, 81, 'tProject', 77)",
            "INSERT INTO tFieldDef (FieldDefKey, FieldSetKey, FieldName, DisplayOrder) VALUES (811, 81, 'Colour', 2), (812, 81, 'Size', 1)",
            "INSERT INTO tFieldValue (FieldValueKey, ObjectFieldSetKey, FieldDefKey, FieldValue) VALUES (821, 801, 811, 'Red')")
        Dim fields As DataTable = Behind(New CustomFields).loadFields(Request("entity", "tProject", "entityKey", 77))("data")("fieldDefinition")
        ' Definitions come back ordered by DisplayOrder, not by key: Size (1) before Colour (2).
        Assert.Equal({"Size", "Colour"}, fields.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("FieldName"))).ToArray())

        ' The custom field key passed here is the object field set key, not a field definition
        ' key.
        Dim data As ASObject = Behind(New CustomFields).loadValues(Request("customFieldKey", 801))("data")
        ' Both maps are indexed by field definition key: fieldValues gives the stored value and
        ' fieldKeys gives the value row's own key.
        Assert.Equal("Red", data("fieldValues")(811))
        Assert.Equal(821, CInt(data("fieldKeys")(811)))
    End Sub

End Class
