Imports GALTEVIO.Framework.CommonFunctions

Public Class CommonFunctionsTests

    <Fact>
    Public Sub DeleteSpecSheetRemovesItsRow()
        Sql("INSERT INTO tSpecSheet (SpecSheetKey) VALUES (901), (902)")
        Behind(New SpecSheets).deleteSpecSheet(Request("SpecSheetKey", 901))
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tSpecSheet WHERE SpecSheetKey = 901")))
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM tSpecSheet WHERE SpecSheetKey = 902")))
    End Sub

    <Fact>
    Public Sub CustomFieldsLoadDefinitionsValuesAndKeys()
        Sql("INSERT INTO tObjectFieldSet (ObjectFieldSetKey, FieldSetKey, AssociatedEntity, EntityKey) VALUES (801, 81, 'tProject', 77)",
            "INSERT INTO tFieldDef (FieldDefKey, FieldSetKey, FieldName, DisplayOrder) VALUES (811, 81, 'Colour', 2), (812, 81, 'Size', 1)",
            "INSERT INTO tFieldValue (FieldValueKey, ObjectFieldSetKey, FieldDefKey, FieldValue) VALUES (821, 801, 811, 'Red')")
        Dim fields As DataTable = Behind(New CustomFields).loadFields(Request("entity", "tProject", "entityKey", 77))("data")("fieldDefinition")
        Assert.Equal({"Size", "Colour"}, fields.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("FieldName"))).ToArray())

        Dim data As ASObject = Behind(New CustomFields).loadValues(Request("customFieldKey", 801))("data")
        Assert.Equal("Red", data("fieldValues")(811))
        Assert.Equal(821, CInt(data("fieldKeys")(811)))
    End Sub

    <Fact>
    Public Sub CampaignLookupsFindByIdAndNameAndLeaveInactiveOut()
        Sql("INSERT INTO tCompany (CompanyKey, CompanyName, CustomerID, Active) VALUES (701, 'Acme Foods', 'ACM', 1)",
            "INSERT INTO tCampaign (CampaignKey, CompanyKey, ClientKey, CampaignID, CampaignName, Active) VALUES (711, 1, 701, 'SPR24', 'Spring Sale', 1), (712, 1, 701, 'SPR23', 'Spring Old', 0)",
            "INSERT INTO tCampaignSegment (CampaignSegmentKey, CampaignKey, SegmentName, DisplayOrder) VALUES (721, 711, 'Radio', 2), (722, 711, 'Print', 1)")

        Dim byName As DataTable = Behind(New Lookup).campaign(Request("value", "spring"))("data")("table")
        Assert.Equal({711}, byName.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("CampaignKey"))).ToArray())
        Assert.Equal(2L, CLng(byName.Rows(0)("SegmentCount")))
        Dim byID As DataTable = Behind(New Lookup).campaign(Request("value", "spr24", "validateInput", True))("data")("table")
        Assert.Equal(1, byID.Rows.Count)

        Dim segments As DataTable = Behind(New Lookup).campaignSegment(Request("campaignKey", 711))("data")("table")
        Assert.Equal({"Print", "Radio"}, segments.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SegmentName"))).ToArray())
    End Sub

End Class
