Imports GALTEVIO.Framework.CommonFunctions

''' <summary>
''' The type-ahead lookups, each run behind the licence check as user 6001 of company 6000,
''' and the ledger-company branches as user 6901 of company 6900, whose preferences restrict users to
''' their ledger companies and who may see ledger company 61 only.
''' </summary>
Public Class LookupTests
    Implements IClassFixture(Of LookupTests.Owners)

    ''' <summary>
    ''' xUnit builds one Owners instance for the whole class. These owner companies, users and
    ''' ledger-company links are therefore inserted once, before any test of the class runs, and
    ''' every test relies on them.
    ''' </summary>
    Public Class Owners
        Public Sub New()
            ' Company 6900 turns on ledger-company restriction both in its preferences and in the
            ' session row of user 6901. That user's only access row is ledger company 61. Clients
            ' 6910 and 6911 belong to 6900 and are shared by the two ledger tests.
            Sql("INSERT INTO tCompany (CompanyKey, CompanyName, Active) VALUES (6000, 'Lookup Owner', 1), (6900, 'Ledger Owner', 1)",
                "INSERT INTO tPreference (CompanyKey, CurrencyID, MultiCurrency) VALUES (6000, 'USD', 1)",
                "INSERT INTO tPreference (CompanyKey, RestrictToGLCompany, UseGLCompany) VALUES (6900, 1, 1)",
                "INSERT INTO tUser (UserKey, CompanyKey, FirstName, LastName) VALUES (6001, 6000, 'Lou', 'Kup'), (6901, 6900, 'Led', 'Ger')",
                "INSERT INTO tUserGLCompanyAccess (UserKey, GLCompanyKey) VALUES (6901, 61)",
                "INSERT INTO tSession (Entity, EntityKey, Data) VALUES ('user', 6901, '{""GL_UseGLCompany"":1,""RestrictToGLCompany"":1}')",
                "INSERT INTO tCompany (CompanyKey, CompanyName, CustomerID, VendorID, OwnerCompanyKey, BillableClient, Vendor) VALUES (6910, 'Gamma One', 'GM1', 'GM1', 6900, 1, 1), (6911, 'Gamma Two', 'GM2', 'GM2', 6900, 1, 1)")
        End Sub
    End Class

    ''' <summary>The lookup service behind the check, as user 6001 (company 6000) or 6901 (company 6900).</summary>
    Private Shared Function Look(Optional ByVal userKey As Long = 6001) As Lookup
        ' The company key is derived from the user key. User 6001 gives company 6000 and user 6901
        ' gives company 6900, matching the fixture, so any other user key would need a company one
        ' lower.
        Dim service As Lookup = Behind(New Lookup)
        service.userKey = userKey
        service.companyKey = userKey - 1
        Return service
    End Function

    Private Shared Function Rows(ByVal response As ASObject) As DataRow()
        ' Lookup replies put their rows in data.table. This helper fails if that member is missing
        ' or is not a DataTable, so use it only where rows are expected.
        Return DirectCast(response("data")("table"), DataTable).Rows.Cast(Of DataRow).ToArray()
    End Function

    ''' <summary>The first column (or the named one) of each row, in the order returned.</summary>
    Private Shared Function Keys(ByVal response As ASObject, Optional ByVal column As String = Nothing) As Long()
        ' Without a column name the first column is read; lookups whose key is not first must pass
        ' the key column. CLng fails on a non-numeric value.
        Return Rows(response).Select(Function(r) CLng(If(column Is Nothing, r(0), r(column)))).ToArray()
    End Function

    <Fact>
    Public Sub ProjectsByNumberNameClientAndAssignment()
        Sql("INSERT INTO tProjectStatus (ProjectStatusKey, ProjectStatus) VALUES (6200, 'Open')",
            "INSERT INTO tCompany (CompanyKey, CompanyName, CustomerID, ParentCompanyKey) VALUES (6201, 'Acme Foods', 'ACM', NULL), (6202, 'Acme Kids', 'ACK', 6201), (6203, 'Bolt', 'BLT', NULL)",
            "INSERT INTO tProject (ProjectKey, CompanyKey, ProjectNumber, ProjectName, ClientKey, ProjectStatusKey, Active, NonBillable, BillingMethod, AnyoneChargeTime) VALUES " &
            "(6210, 6000, '1010', 'Spring Launch', 6201, 6200, 1, 0, 2, 1), (6211, 6000, '1011', 'Kids Launch', 6202, 6200, 1, 0, 1, 0), (6212, 6000, '1012', 'Old Launch', 6201, 6200, 0, 0, 1, 0), " &
            "(6213, 6000, '1013', 'Bolt Launch', 6203, 6200, 1, 0, 1, 0), (6214, 6000, '1014', 'Free Launch', 6201, 6200, 1, 1, 1, 0)",
            "INSERT INTO tAssignment (AssignmentKey, ProjectKey, UserKey) VALUES (6220, 6213, 6001)")

        ' Client 6201 also takes in its child 6202, so 6211 comes back. Of the other projects,
        ' 6212 is inactive, 6213 belongs to another client, and non-billable 6214 is left out.
        Dim billing As ASObject = Look().project(Request("value", "launch", "activeOption", 1, "clientKey", 6201, "updateBilling", True))
        Assert.Equal({6211L, 6210L}, Keys(billing))
        ' Row 1 is project 6210. Its billing method 2 reads Fixed Fee, and its full name is the
        ' number, a space and the name.
        Assert.Equal("Fixed Fee", Rows(billing)(1)("BillingMethodName"))
        Assert.Equal("1010 Spring Launch", Rows(billing)(1)("ProjectFullName"))
        ' validateInput matches the project number exactly, giving only 6210.
        Assert.Equal({6210L}, Keys(Look().project(Request("value", "1010", "validateInput", True))))
        ' Restricted to assigned projects, plus those anyone may charge time to.
        Assert.Equal({6210L, 6213L}, Keys(Look().project(Request("value", "launch", "restrictToAssigned", True))))
    End Sub

    <Fact>
    Public Sub ClientsCompaniesDivisionsAndProducts()
        Sql("INSERT INTO tCompany (CompanyKey, CompanyName, CustomerID, OwnerCompanyKey, BillableClient, Active, PrimaryContact, ContactOwnerKey) VALUES " &
            "(6250, 'Delta Foods', 'DLF', 6000, 1, 1, 6001, NULL), (6251, 'Delta Old', 'DLO', 6000, 1, 0, NULL, NULL), (6252, 'Dune Ltd', 'DUN', 6000, 1, 1, NULL, NULL), (6253, 'Delta Vendor', 'DLV', 6000, 0, 1, NULL, 9999)",
            "INSERT INTO tClientDivision (ClientDivisionKey, CompanyKey, ClientKey, DivisionName, Active) VALUES (6260, 6000, 6250, 'East', 1), (6261, 6000, 6250, 'West', 0), (6262, 6000, 6252, 'North', 1)",
            "INSERT INTO tClientProduct (ClientProductKey, ClientKey, ClientDivisionKey, ProductName) VALUES (6263, 6250, NULL, 'Soup'), (6264, 6250, 6260, 'Bread'), (6265, 6250, 6261, 'Cake')")

        ' Three companies match delta, but 6251 is inactive and 6253 is not a billable client, so
        ' only 6250 remains.
        Dim clients As ASObject = Look().client(Request("value", "delta"))
        Assert.Equal({6250L}, Keys(clients))
        ' The primary contact, user 6001, is resolved to first and last name.
        Assert.Equal("Lou Kup", Rows(clients)(0)("PrimaryContactName"))
        ' validateInput compares the whole name without regard to case, giving 6252.
        Assert.Equal({6252L}, Keys(Look().client(Request("value", "dune ltd", "validateInput", True))))
        ' The company lookup keeps inactive 6251 but drops 6253, whose contact owner 9999 is
        ' another user. With viewOtherCompaniesRight, 6253 returns and activeOnly removes 6251.
        Assert.Equal({6250L, 6251L}, Keys(Look().company(Request("value", "delta"))))
        Assert.Equal({6250L, 6253L}, Keys(Look().company(Request("value", "delta", "viewOtherCompaniesRight", True, "activeOnly", True))))
        ' Division 6261 is inactive and 6262 belongs to another client.
        Assert.Equal({6260L}, Keys(Look().clientDivision(Request("clientKey", 6250, "activeOnly", True))))
        ' Products with no division (6263) come back with those of the asked division (6264),
        ' while 6265 of the other division does not. The keys are sorted so the assertion ignores
        ' the returned order.
        Assert.Equal({6263L, 6264L}, Keys(Look().clientProduct(Request("clientKey", 6250, "clientDivisionKey", 6260))).OrderBy(Function(k) k))
        ' User 6901 works in company 6900, so company 6000's divisions and products are not
        ' returned to it.
        Assert.Empty(Keys(Look(6901).clientDivision(Request("clientKey", 6250))))
        Assert.Empty(Keys(Look(6901).clientProduct(Request("clientKey", 6250, "clientDivisionKey", 6260))))
    End Sub

    <Fact>
    Public Sub CampaignsAndSegments()
        Sql("INSERT INTO tCompany (CompanyKey, CompanyName, CustomerID, Active) VALUES (6300, 'Acme Foods', 'ACM', 1)",
            "INSERT INTO tCampaign (CampaignKey, CompanyKey, ClientKey, CampaignID, CampaignName, Active) VALUES (6310, 6000, 6300, 'SPR24', 'Spring Sale', 1), (6311, 6000, 6300, 'SPR23', 'Spring Old', 0)",
            "INSERT INTO tCampaignSegment (CampaignSegmentKey, CampaignKey, SegmentName, DisplayOrder) VALUES (6320, 6310, 'Radio', 2), (6321, 6310, 'Print', 1)")

        ' Inactive campaign 6311 is left out even without activeOnly, and SegmentCount counts the
        ' two segments of 6310.
        Dim byName As ASObject = Look().campaign(Request("value", "spring"))
        Assert.Equal({6310L}, Keys(byName))
        Assert.Equal(2L, CLng(Rows(byName)(0)("SegmentCount")))
        ' validateInput matches the campaign ID rather than the name.
        Assert.Equal({6310L}, Keys(Look().campaign(Request("value", "spr24", "validateInput", True))))
        ' Segments come back by DisplayOrder: 6321 (order 1) before 6320 (order 2).
        Assert.Equal({6321L, 6320L}, Keys(Look().campaignSegment(Request("campaignKey", 6310))))
    End Sub

    <Fact>
    Public Sub PeopleInEachSearchMode()
        ' Company 6350 is owned by 6000 and has 6356 as its child. Users 6351 to 6353 are staff of
        ' 6000, while 6354, 6355 and 6357 are contacts; of those, only 6354 and 6357 are owned by
        ' user 6001.
        Sql("INSERT INTO tCompany (CompanyKey, CompanyName, OwnerCompanyKey, ParentCompanyKey) VALUES (6350, 'Smith & Co', 6000, NULL), (6356, 'Junior Ltd', 6000, 6350)",
            "INSERT INTO tUser (UserKey, CompanyKey, OwnerCompanyKey, OwnerKey, UserID, FirstName, LastName, Email, Title, Active, Contractor) VALUES " &
            "(6351, 6000, NULL, NULL, 'ssmith', 'Sam', 'Smith', NULL, NULL, 1, 0), (6352, 6000, NULL, NULL, 'ssmithers', 'Sally', 'Smithers', NULL, NULL, 0, 0), " &
            "(6353, 6000, NULL, NULL, NULL, 'Carl', 'Cole', NULL, NULL, 1, 1), (6354, 6350, 6000, 6001, NULL, 'Sue', 'Smith', 'sue@smith.example', 'Buyer', 1, 0), " &
            "(6355, 6350, 6000, 9999, NULL, 'Tom', 'Jones', NULL, NULL, 1, 0), (6357, 6356, 6000, 6001, NULL, 'Pat', 'Parker', NULL, NULL, 1, 0)",
            "INSERT INTO tProject (ProjectKey, CompanyKey) VALUES (6360, 6000)",
            "INSERT INTO tAssignment (ProjectKey, UserKey) VALUES (6360, 6351), (6360, 6352), (6360, 6354)",
            "INSERT INTO tTask (TaskKey, ProjectKey) VALUES (6361, 6360)",
            "INSERT INTO tTaskUser (TaskKey, UserKey) VALUES (6361, 6351)",
            "INSERT INTO tGLAccount (GLAccountKey, CompanyKey) VALUES (6362, 6000)",
            "INSERT INTO tGLAccountUser (GLAccountKey, UserKey) VALUES (6362, 6351)")

        ' Of the three users assigned to project 6360, 6352 is inactive, leaving staff 6351 and
        ' contact 6354.
        Assert.Equal({6351L, 6354L}, Keys(Look().contact(Request("searchMode", "currentlyAssignedUsers", "value", "smi", "activeOnly", True))))
        ' The default mode lists contacts, so staff 6351 is absent. Contact 6355, owned by user
        ' 9999, needs viewOtherContactsRight, as the next line shows.
        Assert.Equal({6354L}, Keys(Look().contact(Request("value", "smi"))))
        Assert.Equal({6354L, 6355L}, Keys(Look().contact(Request("value", "smi", "viewOtherContactsRight", True))))
        ' validateInput accepts the e-mail address as an exact match.
        Assert.Equal({6354L}, Keys(Look().contact(Request("value", "sue@smith.example", "validateInput", True))))
        ' includeParentCompany adds contacts of the parent 6350 after those of 6356. Contact 6355
        ' stays out because another user owns it.
        Assert.Equal({6357L, 6354L}, Keys(Look().contact(Request("restictCompanyKey", 6356, "includeParentCompany", True))))
        ' users mode returns the staff user 6351, while inactive 6352 is removed by activeOnly.
        Assert.Equal({6351L}, Keys(Look().contact(Request("searchMode", "users", "value", "smi", "activeOnly", True))))
        ' Without activeOnly the inactive 6352 is listed too, ahead of 6351.
        Assert.Equal({6352L, 6351L}, Keys(Look().contact(Request("searchMode", "staff", "value", "smi"))))
        ' projectTeam limits the search to project 6360, here giving the same people as currently
        ' assigned users.
        Assert.Equal({6351L, 6354L}, Keys(Look().contact(Request("searchMode", "projectTeam", "projectKey", 6360, "value", "smi", "activeOnly", True))))
        ' billingContacts limits the search to company 6350 and returns contact 6354 only.
        Assert.Equal({6354L}, Keys(Look().contact(Request("searchMode", "billingContacts", "restictCompanyKey", 6350, "value", "smi"))))
        ' Staff come first (6352, 6351), then the company's contacts. Contact 6355 is absent even
        ' with the right.
        Assert.Equal({6352L, 6351L, 6354L}, Keys(Look().contact(Request("searchMode", "companyContactsandStaff", "restictCompanyKey", 6350, "value", "smi", "viewOtherContactsRight", True))))
        ' ccUsers lists the users linked to GL account 6362.
        Assert.Equal({6351L}, Keys(Look().contact(Request("searchMode", "ccUsers", "glAccountKey", 6362))))
        ' contractors returns only users flagged Contractor, here matched on the last name.
        Assert.Equal({6353L}, Keys(Look().contact(Request("searchMode", "contractors", "value", "cole"))))
        ' taskUsers and taskUserOnly both return 6351, the only user on task 6361; the latter is
        ' searched by task key alone.
        Assert.Equal({6351L}, Keys(Look().contact(Request("searchMode", "taskUsers", "value", "smi"))))
        Assert.Equal({6351L}, Keys(Look().contact(Request("searchMode", "taskUserOnly", "taskKey", 6361))))
        ' Rows are sorted by UserKey so the assertion does not depend on the returned order.
        Dim vendorContacts As DataRow() = Rows(Look().vendorContact(Request("vendorKey", 6350))).OrderBy(Function(r) r("UserKey")).ToArray()
        ' NameTitle is the first and last name, followed by a hyphen and the title only when a
        ' title exists.
        Assert.Equal({"Sue Smith-Buyer", "Tom Jones"}, vendorContacts.Select(Function(r) CStr(r("NameTitle"))))
        ' User 6901 gets no contacts of company 6000's vendor.
        Assert.Empty(Rows(Look(6901).vendorContact(Request("vendorKey", 6350))))
    End Sub

    <Fact>
    Public Sub LeadsAndOpportunities()
        Sql("INSERT INTO tUserLead (UserLeadKey, CompanyKey, FirstName, LastName, CompanyName, OwnerKey, Active) VALUES " &
            "(6400, 6000, 'Jo', 'Brown', NULL, 6001, 1), (6401, 6000, 'Joan', 'Black', NULL, 6001, 0), (6402, 6000, 'Jon', 'White', NULL, 9999, 1), (6403, 6000, NULL, NULL, 'Jolly Co', 6001, 1)",
            "INSERT INTO tCompany (CompanyKey, CompanyName) VALUES (6420, 'Orbit Ltd'), (6421, 'Other Orbit')",
            "INSERT INTO tLeadStatus (LeadStatusKey, LeadStatusName, Active) VALUES (6430, 'Open', 1), (6431, 'Lost', 0)",
            "INSERT INTO tLeadStage (LeadStageKey, LeadStageName) VALUES (6432, 'Proposal')",
            "INSERT INTO tLead (LeadKey, CompanyKey, Subject, LeadID, ContactCompanyKey, LeadStatusKey, LeadStageKey, AccountManagerKey, SaleAmount) VALUES " &
            "(6410, 6000, 'Website Redesign', 'OP1', 6420, 6430, 6432, 6001, 5000), (6411, 6000, 'Website Hosting', 'OP2', 6420, 6431, NULL, 6001, 0), " &
            "(6412, 6000, 'Website Ads', 'OP3', 6421, 6430, NULL, 6001, 0), (6413, 6000, 'Website Audit', 'OP4', 6420, 6430, NULL, 9999, 0)")

        ' Lead 6403 has no person name, so its company name serves as LeadName. Lead 6401 is
        ' inactive and 6402 belongs to user 9999.
        Dim leads As ASObject = Look().lead(Request("value", "jo", "activeOnly", True))
        ' The key column is named explicitly instead of relying on the first column.
        Assert.Equal({6403L, 6400L}, Keys(leads, "UserLeadKey"))
        Assert.Equal({"Jolly Co", "Jo Brown"}, Rows(leads).Select(Function(r) CStr(r("LeadName"))))
        ' With viewOtherLeadsRight and no activeOnly, all four leads match.
        Assert.Equal({6403L, 6400L, 6401L, 6402L}, Keys(Look().lead(Request("value", "jo", "viewOtherLeadsRight", True)), "UserLeadKey"))
        ' validateInput matches the full first-and-last name.
        Assert.Equal({6400L}, Keys(Look().lead(Request("value", "jo brown", "validateInput", True)), "UserLeadKey"))

        ' 6411 has the inactive status Lost, 6412 belongs to another contact company, and 6413 to
        ' account manager 9999, so only 6410 remains.
        Dim opportunities As ASObject = Look().opportunity(Request("value", "website", "requireCompany", True, "restrictCompanyKey", 6420, "activeOnly", True))
        Assert.Equal({6410L}, Keys(opportunities))
        ' Without activeOnly the lost 6411 returns, placed before 6410.
        Assert.Equal({6411L, 6410L}, Keys(Look().opportunity(Request("value", "website", "requireCompany", True, "restrictCompanyKey", 6420))))
        Assert.Equal("Proposal", Rows(opportunities)(0)("LeadStageName"))
        ' validateInput matches the opportunity ID.
        Assert.Equal({6410L}, Keys(Look().opportunity(Request("value", "op1", "validateInput", True))))
    End Sub

    <Fact>
    Public Sub BillingDocumentsAndCodes()
        Sql("INSERT INTO tCompany (CompanyKey, CompanyName) VALUES (6460, 'Echo Client'), (6461, 'Echo Other')",
            "INSERT INTO tRetainer (RetainerKey, CompanyKey, ClientKey, Title, Active) VALUES (6450, 6000, 6460, 'Monthly Retainer', 1), (6451, 6000, 6460, 'Monthly Old', 0), (6452, 6000, 6461, 'Monthly Other', 1)",
            "INSERT INTO tBillingGroup (BillingGroupKey, CompanyKey, BillingGroupCode, Description, Active) VALUES (6453, 6000, 'BG1', 'Retail', 1), (6454, 6000, 'BG2', 'Retail Old', 0)",
            "INSERT INTO tInvoice (InvoiceKey, CompanyKey, ClientKey, InvoiceNumber, InvoiceTotalAmount, AmountReceived, WriteoffAmount, RetainerAmount) VALUES " &
            "(6455, 6000, 6460, 'INV-1', 1000, 400, 50, 100), (6456, 6000, 6460, 'INV-2', 500, 500, 0, 0), (6457, 6000, 6461, 'INV-3', 900, 0, 0, 0)",
            "INSERT INTO tEstimate (EstimateKey, CompanyKey, ProjectKey, EstimateNumber, EstimateName, EstimateTotal, TaxableTotal, InternalStatus) VALUES " &
            "(6458, 6000, 6462, 'EST1', 'Print Ad', 1000, 80, 4), (6459, 6000, 6463, 'EST2', 'Radio Ad', 500, 0, 1)",
            "INSERT INTO tSalesTax (SalesTaxKey, CompanyKey, SalesTaxID, SalesTaxName, TaxRate, Active) VALUES (6464, 6000, 'NYS', 'New York State', 8.875, 1), (6465, 6000, 'NYC', 'New York City', 4.5, 0)",
            "INSERT INTO tCurrency (CurrencyID, Description) VALUES ('EUR', 'Euro'), ('USD', 'US Dollar'), ('GBP', 'Pound')",
            "INSERT INTO tGLAccount (GLAccountKey, CompanyKey, AccountNumber, AccountName, AccountType, CurrencyID) VALUES " &
            "(6470, 6000, '1010', 'Bank EU', 10, 'EUR'), (6471, 6000, '1011', 'Bank EU 2', 10, 'EUR'), (6472, 6000, '1012', 'Bank US', 10, 'USD'), (6473, 6000, '1100', 'Receivables UK', 11, 'GBP')")

        ' Retainer 6451 is inactive and 6452 belongs to client 6461.
        Assert.Equal({6450L}, Keys(Look().retainer(Request("value", "monthly", "clientKey", 6460))))
        Assert.Equal({6450L}, Keys(Look().retainer(Request("value", "monthly retainer", "validateInput", True))))
        ' Billing groups match on description, and on code under validateInput; inactive 6454 is
        ' left out.
        Assert.Equal({6453L}, Keys(Look().billingGroup(Request("value", "retail"))))
        Assert.Equal({6453L}, Keys(Look().billingGroup(Request("value", "bg1", "validateInput", True))))
        ' Invoice 6456 is fully paid (500 − 500 = 0) and 6457 belongs to another client, so only
        ' 6455 is listed.
        Dim invoices As ASObject = Look().invoice(Request("clientKey", 6460))
        Assert.Equal({6455L}, Keys(invoices))
        ' AmountOpen is the total less received, write-off and retainer amounts: 1000 − 400 − 50 −
        ' 100 = 450.
        Assert.Equal(450D, CDec(Rows(invoices)(0)("AmountOpen")))
        ' Estimate 6459 belongs to project 6463.
        Dim estimates As ASObject = Look().estimate(Request("projectKey", 6462))
        Assert.Equal({6458L}, Keys(estimates))
        ' EstimateTotal adds the taxable total: 1000 + 80 = 1080.
        Assert.Equal(1080D, CDec(Rows(estimates)(0)("EstimateTotal")))
        ' InternalStatus 4 reads Approved.
        Assert.Equal("Approved", Rows(estimates)(0)("EstimateStatus"))
        ' NYC also matches "new york" but is inactive.
        Assert.Equal({6464L}, Keys(Look().salesTax(Request("value", "new york", "activeOnly", True))))
        ' EUR is listed once although two bank accounts use it. USD, the company's currency in its
        ' preferences, and GBP, used only on the account of type 11, are not listed.
        Assert.Equal({"EUR"}, Rows(Look().currency(Request())).Select(Function(r) CStr(r("CurrencyID"))))
    End Sub

    <Fact>
    Public Sub VendorsAndOpenVouchers()
        Sql("INSERT INTO tGLAccount (GLAccountKey, CompanyKey, AccountNumber, AccountName, AccountType) VALUES (6510, 6000, '5000', 'Printing', 51)",
            "INSERT INTO tCompany (CompanyKey, CompanyName, VendorID, OwnerCompanyKey, Vendor, Active, DefaultExpenseAccountKey) VALUES " &
            "(6500, 'Prime Print', 'PRI', 6000, 1, 1, 6510), (6501, 'Pristine Paper', 'PRS', 6000, 1, 0, NULL), (6502, 'Print Hub', 'PHB', 6000, 1, 1, NULL), (6503, 'Pringle', 'PRG', 6000, 1, 1, NULL)",
            "INSERT INTO tCompanyMedia (CompanyMediaKey, CompanyKey, VendorKey) VALUES (6520, 6000, 6500)",
            "INSERT INTO tUser (UserKey, CompanyKey) VALUES (6521, 6502)",
            "INSERT INTO tCompanyMediaContact (CompanyMediaKey, UserKey) VALUES (6520, 6521)",
            "INSERT INTO tVoucher (VoucherKey, CompanyKey, VendorKey, InvoiceNumber, VoucherTotal, AmountPaid, CreditCard) VALUES " &
            "(6530, 6000, 6500, 'V-100', 500, 200, 0), (6531, 6000, 6500, 'V-101', 300, 300, 0), (6532, 6000, 6500, 'V-102', 300, 0, 1), (6533, 6000, 6502, 'V-103', 300, 0, 0)")

        Dim vendors As ASObject = Look().vendor(Request("value", "pri"))
        ' Inactive 6501 is left out, and the rest follow their vendor IDs PHB, PRG, PRI.
        Assert.Equal({6502L, 6503L, 6500L}, Keys(vendors))
        ' Row 2 is 6500, whose default expense account 6510 gives the number 5000.
        Assert.Equal("5000", Rows(vendors)(2)("ExpenseAccountNumber"))
        ' An outlet limits vendors to its own and those of its contacts.
        Assert.Equal({6502L, 6500L}, Keys(Look().vendor(Request("value", "pri", "companyMediaKey", 6520))))
        ' validateInput matches the vendor ID PRI exactly.
        Assert.Equal({6500L}, Keys(Look().vendor(Request("value", "pri", "validateInput", True))))
        ' 6531 is fully paid, 6532 is a credit-card voucher and 6533 belongs to another vendor.
        Dim vouchers As ASObject = Look().voucher(Request("vendorKey", 6500))
        Assert.Equal({6530L}, Keys(vouchers))
        ' The total of 500 less 200 paid leaves 300 open.
        Assert.Equal(300D, CDec(Rows(vouchers)(0)("AmountOpen")))
    End Sub

    <Fact>
    Public Sub PurchaseOrdersTypesAndItems()
        Sql("INSERT INTO tCompany (CompanyKey, CompanyName, VendorID) VALUES (6560, 'Foxtrot Supply', 'FOX'), (6561, 'Foxtrot Other', 'FOO')",
            "INSERT INTO tPurchaseOrder (PurchaseOrderKey, CompanyKey, VendorKey, PurchaseOrderNumber, Status, Closed) VALUES " &
            "(6550, 6000, 6560, 'PO-1', 4, 0), (6551, 6000, 6560, 'PO-2', 1, 0), (6552, 6000, 6560, 'PO-3', 4, 1), (6553, 6000, 6561, 'PO-4', 4, 0)",
            "INSERT INTO tPurchaseOrderDetail (PurchaseOrderKey, TotalCost, AppliedCost) VALUES (6550, 100, 30), (6550, 50, NULL), (6551, 10, 0), (6552, 10, 0), (6553, 10, 0)",
            "INSERT INTO tPurchaseOrderType (PurchaseOrderTypeKey, CompanyKey, PurchaseOrderTypeName, Active) VALUES (6554, 6000, 'Print', 1), (6555, 6000, 'Broadcast', 0)",
            "INSERT INTO tGLAccount (GLAccountKey, CompanyKey, AccountNumber, AccountName) VALUES (6557, 6000, '5100', 'Paper Costs')",
            "INSERT INTO tItem (ItemKey, CompanyKey, ItemID, ItemName, ItemType, ExpenseAccountKey, Active) VALUES " &
            "(6556, 6000, 'PAP', 'Paper', 1, 6557, 1), (6558, 6000, 'PAPX', 'Paper Old', 1, NULL, 0), (6559, 6000, 'PAD', 'Paper Pads', 2, NULL, 1)")

        ' 6551 has status 1 and fails approvedOnly, 6552 is closed, and 6553 belongs to another
        ' vendor.
        Dim orders As ASObject = Look().purchaseOrder(Request("restrictVendorKey", 6560, "approvedOnly", True, "openOnly", True))
        Assert.Equal({6550L}, Keys(orders))
        ' POOpen sums total cost less applied cost over the order's lines, with a NULL applied
        ' cost counting as 0: (100 − 30) + (50 − 0) = 120.
        Assert.Equal(120D, CDec(Rows(orders)(0)("POOpen")))
        ' Without activeOnly the inactive type 6555 is listed, ahead of 6554.
        Assert.Equal({6555L, 6554L}, Keys(Look().purchaseOrderType(Request())))
        Assert.Equal({6554L}, Keys(Look().purchaseOrderType(Request("activeOnly", True))))
        ' 6558 is inactive and 6559 has item type 2.
        Dim items As ASObject = Look().item(Request("itemType", 1, "value", "pap", "activeOnly", True))
        Assert.Equal({6556L}, Keys(items))
        ' Item type 1 reads Print, and expense account 6557 gives the number 5100.
        Assert.Equal("Print", Rows(items)(0)("ItemTypeDesc"))
        Assert.Equal("5100", Rows(items)(0)("ExpenseAccountNumber"))
        ' Without activeOnly the inactive 6558 joins, while type 2 still excludes 6559.
        Assert.Equal({6556L, 6558L}, Keys(Look().item(Request("itemType", 1, "value", "pap"))))
        ' validateInput matches the item ID PAP exactly, so PAPX is not returned.
        Assert.Equal({6556L}, Keys(Look().item(Request("value", "pap", "validateInput", True))))
    End Sub

    <Fact>
    Public Sub GLAccountsByGroupRollupAndLedgerCompany()
        Sql("INSERT INTO tGLAccount (GLAccountKey, CompanyKey, AccountNumber, AccountName, AccountType, Active, Rollup, DisplayOrder, RestrictToGLCompany) VALUES " &
            "(6600, 6000, '4000', 'Sales', 40, 1, 0, 2, 0), (6601, 6000, '4010', 'Sales Total', 41, 1, 1, 1, 0), (6602, 6000, '4020', 'Old Sales', 40, 0, 0, 3, 0), " &
            "(6603, 6000, '4030', 'Sales Costs', 50, 1, 0, 4, 0), (6604, 6000, '4040', 'Sales Abroad', 40, 1, 0, 5, 1)",
            "INSERT INTO tGLCompanyAccess (Entity, EntityKey, GLCompanyKey) VALUES ('tGLAccount', 6604, 66)")

        ' Of the accounts matching 40, 6602 is inactive and 6603 has type 50, outside group 7.
        ' 6604 is limited to ledger company 66, and the transactions mode leaves it out.
        Dim accounts As ASObject = Look().glAccount(Request("value", "40", "accountGroup", 7, "searchMode", "transactions"))
        ' Rollup 6601 comes before 6600, following DisplayOrder 1 before 2.
        Assert.Equal({6601L, 6600L}, Keys(accounts))
        ' Type 41 reads Other Income and type 40 reads Income.
        Assert.Equal({"Other Income", "Income"}, Rows(accounts).Select(Function(r) CStr(r("AccountTypeName"))))
        ' The rollup account is returned but flagged not selectable (0).
        Assert.Equal({0L, 1L}, Keys(accounts, "Selectable"))
        ' includeRollup 0 drops 6601.
        Assert.Equal({6600L}, Keys(Look().glAccount(Request("value", "40", "accountGroup", 7, "includeRollup", 0, "searchMode", "transactions"))))
        ' Reports skip the ledger-company access test.
        Assert.Equal({6600L, 6601L, 6604L}, Keys(Look().glAccount(Request("value", "40", "accountGroup", 7))).OrderBy(Function(k) k))
    End Sub

    <Fact>
    Public Sub CompanySetupLists()
        Sql("INSERT INTO tOffice (OfficeKey, CompanyKey, OfficeID, OfficeName, Active) VALUES (6650, 6000, 'NY', 'New York', 1), (6651, 6000, 'NYW', 'New York West', 0), (6652, 6000, 'LA', 'Los Angeles', 1)",
            "INSERT INTO tTeam (TeamKey, CompanyKey, TeamName, Active) VALUES (6653, 6000, 'Creative', 1), (6654, 6000, 'Creative Old', 0)",
            "INSERT INTO tLayout (LayoutKey, CompanyKey, LayoutName, Entity, Active) VALUES (6655, 6000, 'Invoice Standard', 'billing', 1), (6656, 6000, 'Estimate', 'estimate', 1), (6657, 6000, 'Invoice Old', 'billing', 0)",
            "INSERT INTO tLaborBudget (LaborBudgetKey, CompanyKey, BudgetName, Active) VALUES (6658, 6000, 'FY24 Budget', 1), (6659, 6000, 'FY23 Budget', 0)",
            "INSERT INTO tStandardText (StandardTextKey, CompanyKey, TextName, Type, Active) VALUES (6660, 6000, 'Terms', '1', 1), (6661, 6000, 'Footer', '2', 1), (6662, 6000, 'Old Terms', '1', 0)",
            "INSERT INTO tTimelineSegment (TimelineSegmentKey, CompanyKey, SegmentName) VALUES (6663, 6000, 'Phase B'), (6664, 6000, 'Phase A')")

        ' New York West is inactive. FormattedName is the office name, a hyphen and the office ID.
        Dim offices As ASObject = Look().office(Request("value", "york", "activeOnly", True))
        Assert.Equal({6650L}, Keys(offices))
        Assert.Equal("New York-NY", Rows(offices)(0)("FormattedName"))
        ' Inactive team 6654 is left out.
        Assert.Equal({6653L}, Keys(Look().team(Request("value", "creat", "activeOnly", True))))
        ' With no entity given only billing layouts come back, inactive 6657 included and listed
        ' first.
        Assert.Equal({6657L, 6655L}, Keys(Look().layout(Request())))
        Assert.Equal({6655L}, Keys(Look().layout(Request("entity", "billing", "activeOnly", True))))
        Assert.Equal({6658L}, Keys(Look().laborBudget(Request("value", "budget", "activeOnly", True))))
        ' Text type 1 with activeOnly leaves 6660; 6661 has type 2 and 6662 is inactive.
        Assert.Equal({6660L}, Keys(Look().standardText(Request("textType", 1, "activeOnly", True))))
        ' A row of key 0 leads the list, followed by 6664 and then 6663.
        Assert.Equal({0L, 6664L, 6663L}, Keys(Look().timelineSegment(Request())))
    End Sub

    <Fact>
    Public Sub DeliverablesAndRequests()
        ' Client 6714 gets 26 requests, keys 6720 to 6745, one more than the typed-search limit
        ' tested below.
        Sql("INSERT INTO tReviewDeliverable (ReviewDeliverableKey, CompanyKey, ProjectKey, DeliverableName, Completed) VALUES (6700, 6000, 6710, 'Logo Draft', 0), (6701, 6000, 6710, 'Logo Final', 1), (6702, 6000, 6711, 'Logo Other', 0)",
            "INSERT INTO tCompany (CompanyKey, CompanyName) VALUES (6712, 'Golf Client'), (6713, 'Golf Other'), (6714, 'Golf Busy')",
            "INSERT INTO tRequestDef (RequestDefKey, RequestName) VALUES (6715, 'Creative Brief')",
            "INSERT INTO tRequest (RequestKey, CompanyKey, ClientKey, RequestDefKey, RequestID) VALUES (6703, 6000, 6712, 6715, 'REQ-1'), (6704, 6000, 6713, NULL, 'REQ-2')",
            "INSERT INTO tRequest (RequestKey, CompanyKey, ClientKey, RequestID) VALUES " & String.Join(", ", Enumerable.Range(6720, 26).Select(Function(k) "(" & k & ", 6000, 6714, 'B-" & k & "')")))

        ' Deliverable 6701 is completed and 6702 belongs to project 6711.
        Assert.Equal({6700L}, Keys(Look().deliverable(Request("restrictProjectKey", 6710, "value", "logo"))))
        ' RequestName is taken from request definition 6715.
        Dim requests As ASObject = Look().projectRequest(Request("clientKey", 6712, "lookupMode", "lookupButtonClick"))
        Assert.Equal({6703L}, Keys(requests))
        Assert.Equal("Creative Brief", Rows(requests)(0)("RequestName"))
        ' validateInput matches the request ID without regard to case.
        Assert.Equal({6703L}, Keys(Look().projectRequest(Request("value", "req-1", "validateInput", True))))
        ' A typed search stops at 25 requests; the lookup button lists them all.
        Assert.Equal(25, Rows(Look().projectRequest(Request("clientKey", 6714))).Length)
        Assert.Equal(26, Rows(Look().projectRequest(Request("clientKey", 6714, "lookupMode", "lookupButtonClick"))).Length)
    End Sub

    <Fact>
    Public Sub MediaOutletsContractsEstimatesAndWorksheets()
        Sql("INSERT INTO tCompany (CompanyKey, CompanyName, VendorID) VALUES (6760, 'Hotel Media', 'HMV')",
            "INSERT INTO tCompanyMedia (CompanyMediaKey, CompanyKey, VendorKey, MediaKind, StationID, Name, Active) VALUES " &
            "(6750, 6000, 6760, 1, 'WABC', 'WABC Radio', 1), (6751, 6000, 6760, 2, 'WABD', 'WABD TV', 1), (6752, 6000, 6760, 1, 'WABE', 'WABE Radio', 0), (6753, 6000, NULL, 1, 'WABF', 'WABF Radio', 1)",
            "INSERT INTO tCompanyMediaContract (CompanyMediaContractKey, CompanyKey, CompanyMediaKey, ContractID, ContractName, StartDate, EndDate) VALUES " &
            "(6754, 6000, 6750, 'C1', 'Spring', '2024-01-01', '2024-06-30'), (6755, 6000, 6750, 'C2', 'Last Year', '2023-01-01', '2023-12-31'), " &
            "(6756, 6000, 6750, 'C3', 'Other Client', '2024-01-01', '2024-06-30'), (6757, 6000, 6750, 'C4', 'Our Client', '2024-01-01', '2024-06-30')",
            "INSERT INTO tCompanyMediaContractClient (CompanyMediaContractKey, CompanyKey) VALUES (6756, 6761), (6757, 6762)",
            "INSERT INTO tMediaEstimate (MediaEstimateKey, CompanyKey, ClientKey, EstimateID, EstimateName, Active) VALUES (6758, 6000, 6762, 'ME1', 'Spring Buy', 1), (6759, 6000, 6762, 'ME2', 'Spring Old', 0), (6763, 6000, 6761, 'ME3', 'Spring Other', 1)",
            "INSERT INTO tMediaWorksheet (MediaWorksheetKey, CompanyKey, ClientKey, POKind, WorksheetID, WorksheetName) VALUES (6764, 6000, 6762, 2, 'WS1', 'TV Plan'), (6765, 6000, 6762, 1, 'WS2', 'Print Plan'), (6766, 6000, 6761, 2, 'WS3', 'TV Other')")

        ' Media type 1 keeps outlets 6750 and inactive 6752 of vendor 6760; 6751 has type 2 and
        ' 6753 has no vendor.
        Dim outlets As ASObject = Look().companyMedia(Request("mediaType", 1, "vendorKey", 6760))
        Assert.Equal({6750L, 6752L}, Keys(outlets, "CompanyMediaKey"))
        Assert.Equal("HMV", Rows(outlets)(0)("VendorID"))
        ' validateInput matches the outlet name exactly, and activeOnly applies as well.
        Assert.Equal({6750L}, Keys(Look().companyMedia(Request("value", "wabc radio", "validateInput", True, "activeOnly", True)), "CompanyMediaKey"))
        ' Outlet 6750 has no contacts, and the reply then carries no table rather than an empty
        ' one.
        Assert.Null(Look().companyMediaContacts(Request("companyMediaKey", 6750))("data")("table"))
        ' 6755's period ends before the date filter, and 6756 is tied only to client 6761. That
        ' leaves 6754, which has no client link, and 6757, linked to 6762.
        Assert.Equal({6754L, 6757L}, Keys(Look().companyMediaContract(Request("companyMediaKey", 6750, "dateFilter", "2024-03-01", "clientKey", 6762))))
        ' Estimate 6759 is inactive and 6763 belongs to client 6761.
        Assert.Equal({6758L}, Keys(Look().mediaEstimate(Request("clientKey", 6762, "activeOnly", True, "value", "spring"))))
        ' Worksheet 6765 has POKind 1 and 6766 belongs to client 6761.
        Dim worksheets As ASObject = Look().mediaWorksheet(Request("poKind", 2, "clientKey", 6762))
        Assert.Equal({6764L}, Keys(worksheets))
        ' POKind 2 reads Broadcast.
        Assert.Equal("Broadcast", Rows(worksheets)(0)("POKindLabel"))
    End Sub

    <Fact>
    Public Sub MediaMasterData()
        Sql("INSERT INTO tMediaMarket (MediaMarketKey, CompanyKey, POKind, MarketID, MarketName, Active) VALUES (6800, 6000, 1, 'FULL', 'Full Market', 1), (6801, 6000, NULL, 'FULL2', 'Full Any', 1), (6802, 6000, 2, 'FULL3', 'Full TV', 1), (6803, 6000, 1, 'FULL4', 'Full Old', 0)",
            "INSERT INTO tMediaDayPart (MediaDayPartKey, CompanyKey, POKind, DayPartID, Description, Active) VALUES (6804, 6000, 1, 'AM', 'Morning', 1), (6805, 6000, 1, 'AM2', 'Morning Old', 0)",
            "INSERT INTO tMediaDemographic (MediaDemographicKey, CompanyKey, POKind, DemographicID, DemographicName, Active) VALUES (6806, 6000, 1, 'A25', 'Adults 25-54', 1), (6807, 6000, 2, 'A18', 'Adults 18+', 1)",
            "INSERT INTO tMediaAffiliate (MediaAffiliateKey, CompanyKey, AffiliateID, AffiliateName, Active) VALUES (6808, 6000, 'ABC', 'ABC Network', 1), (6809, 6000, 'ABCX', 'ABC Old', 0)",
            "INSERT INTO tMediaDays (MediaDayKey, CompanyKey, Days, Description) VALUES (6810, 6000, 'MTWTF', 'Weekdays'), (6811, 6000, 'MTWTFSS', 'Every day')",
            "INSERT INTO tMediaCategory (MediaCategoryKey, CompanyKey, POKind, ItemKey, CategoryID, CategoryName) VALUES (6813, 6000, 1, 6812, 'NEWS', 'News'), (6814, 6000, 1, 6899, 'NEWS2', 'News Other')",
            "INSERT INTO tMediaStdComment (MediaStdCommentKey, CompanyKey, POKind, CommentID, Comment, Active) VALUES (6815, 6000, 1, 'RATE', 'Rate card applies', 1), (6816, 6000, 1, 'RATE2', 'Rate old', 0)",
            "INSERT INTO tMediaUnitType (MediaUnitTypeKey, POKind, UnitTypeID, UnitTypeName) VALUES (6817, 1, 'SPOT30', '30 second spot'), (6818, 2, 'SPOT60', '60 second spot')",
            "INSERT INTO tCompanyMedia (CompanyMediaKey, CompanyKey, ItemKey, Name) VALUES (6820, 6000, 6812, 'Daily News')",
            "INSERT INTO tMediaSpace (MediaSpaceKey, CompanyKey, POKind, ItemKey, SpaceID, SpaceName) VALUES (6821, 6000, 1, 6812, 'FP', 'Full Page'), (6822, 6000, 1, 6812, 'HP', 'Half Page'), (6823, 6000, 1, 6899, 'QP', 'Quarter Page')",
            "INSERT INTO tMediaPremium (MediaPremiumKey, CompanyKey, POKind, ItemKey, PremiumID, PremiumName) VALUES (6824, 6000, 1, 6812, 'COL', 'Colour'), (6825, 6000, 1, 6812, 'BW', 'Black and White'), (6826, 6000, 2, 6812, 'SP', 'Sponsor')",
            "INSERT INTO tMediaPosition (MediaPositionKey, CompanyKey, POKind, ItemKey, PositionID, PositionName) VALUES (6827, 6000, 1, 6812, 'FRONT', 'Front'), (6828, 6000, 1, 6812, 'BACK', 'Back')",
            "INSERT INTO tCompanyMediaSpace (CompanyMediaKey, MediaSpaceKey) VALUES (6820, 6821)",
            "INSERT INTO tCompanyMediaPremium (CompanyMediaKey, MediaPremiumKey) VALUES (6820, 6824)",
            "INSERT INTO tCompanyMediaPosition (CompanyMediaKey, MediaPositionKey) VALUES (6820, 6827)")

        ' Market 6801 has no POKind, yet it is returned for kind 1; 6802 has kind 2 and 6803 is
        ' inactive.
        Assert.Equal({6800L, 6801L}, Keys(Look().mediaMarket(Request("poKind", 1, "activeOnly", True, "value", "full"))))
        Assert.Equal({6804L}, Keys(Look().mediaDayPart(Request("value", "morn", "activeOnly", True))))
        ' Both demographics contain "adults", but only 6806 is returned; 6807 has POKind 2.
        Assert.Equal({6806L}, Keys(Look().mediaDemo(Request("value", "adults"))))
        Assert.Equal({6808L}, Keys(Look().mediaAffiliate(Request("value", "abc", "activeOnly", True))))
        ' validateInput compares the whole Days value, so MTWTFSS is not returned.
        Assert.Equal({6810L}, Keys(Look().mediaDays(Request("value", "mtwtf", "validateInput", True))))
        ' Category 6814 is tied to item 6899 instead of 6812.
        Assert.Equal({6813L}, Keys(Look().mediaCategory(Request("poKind", 1, "itemKey", 6812, "value", "news"))))
        Assert.Equal({6815L}, Keys(Look().mediaStdComment(Request("value", "rate", "activeOnly", True))))
        ' Unit type 6818 has POKind 2.
        Assert.Equal({6817L}, Keys(Look().mediaUnitType(Request("value", "spot"))))
        ' With an outlet, its own spaces, premiums and positions come first under its name.
        Dim spaces As ASObject = Look().mediaSpace(Request("companyMediaKey", 6820, "itemKey", 0))
        ' Space 6823 belongs to item 6899 and is left out. 6822 is not linked to the outlet, so it
        ' is listed after 6821.
        Assert.Equal({6821L, 6822L}, Keys(spaces))
        Assert.Equal({"Daily News", "Other Spaces"}, Rows(spaces).Select(Function(r) CStr(r("Publication"))))
        ' Premium 6826 has POKind 2.
        Assert.Equal({6824L, 6825L}, Keys(Look().mediaPremium(Request("companyMediaKey", 6820))))
        Dim positions As ASObject = Look().mediaPosition(Request("companyMediaKey", 6820))
        Assert.Equal({6827L, 6828L}, Keys(positions))
        ' SortOrder joins the outlet name and the position ID with no separator.
        Assert.Equal("Daily NewsFRONT", Rows(positions)(0)("SortOrder"))
    End Sub

    <Fact>
    Public Sub GLRestrictedUserSeesRecordsOfTheirLedgerCompanyOnly()
        ' Offices, teams, items, clients and contact users come in pairs: the first of each is
        ' linked to ledger company 61 and the second to 62. Each restricted lookup below should
        ' therefore return only the first.
        Sql("INSERT INTO tOffice (OfficeKey, CompanyKey, OfficeName) VALUES (6912, 6900, 'Gamma One Office'), (6913, 6900, 'Gamma Two Office')",
            "INSERT INTO tTeam (TeamKey, CompanyKey, TeamName) VALUES (6914, 6900, 'Gamma One Team'), (6915, 6900, 'Gamma Two Team')",
            "INSERT INTO tItem (ItemKey, CompanyKey, ItemName) VALUES (6916, 6900, 'Gamma One Item'), (6917, 6900, 'Gamma Two Item')",
            "INSERT INTO tUser (UserKey, CompanyKey, OwnerCompanyKey, FirstName, LastName) VALUES (6918, 6910, 6900, 'Gina', 'Gamma'), (6919, 6911, 6900, 'Gus', 'Gamma')",
            "INSERT INTO tGLCompanyAccess (Entity, EntityKey, GLCompanyKey) VALUES ('tCompany', 6910, 61), ('tCompany', 6911, 62), ('tOffice', 6912, 61), ('tOffice', 6913, 62), " &
            "('tTeam', 6914, 61), ('tTeam', 6915, 62), ('tItem', 6916, 61), ('tItem', 6917, 62), ('tUser', 6918, 61), ('tUser', 6919, 62)")

        Assert.Equal({6910L}, Keys(Look(6901).client(Request("value", "gamma"))))
        ' Outside reports the ledger company asked for is used, whatever the user's access.
        Assert.Equal({6911L}, Keys(Look(6901).client(Request("value", "gamma", "searchMode", "transactions", "glCompanyKey", 62))))
        ' The company and contact lookups stay limited to ledger company 61 even when the
        ' view-others rights are given.
        Assert.Equal({6910L}, Keys(Look(6901).company(Request("value", "gamma", "viewOtherCompaniesRight", True))))
        Assert.Equal({6910L}, Keys(Look(6901).vendor(Request("value", "gamma"))))
        Assert.Equal({6912L}, Keys(Look(6901).office(Request("value", "gamma"))))
        Assert.Equal({6914L}, Keys(Look(6901).team(Request("value", "gamma"))))
        Assert.Equal({6916L}, Keys(Look(6901).item(Request("value", "gamma"))))
        Assert.Equal({6918L}, Keys(Look(6901).contact(Request("value", "gamma", "viewOtherContactsRight", True))))
    End Sub

    <Fact>
    Public Sub GLRestrictedUserSeesDocumentsOfTheirLedgerCompanyOnly()
        ' Each document type is seeded in pairs, the first in ledger company 61 and the second in
        ' 62.
        Sql("INSERT INTO tProjectStatus (ProjectStatusKey, ProjectStatus) VALUES (6930, 'Open')",
            "INSERT INTO tProject (ProjectKey, CompanyKey, ProjectNumber, ProjectName, ProjectStatusKey, GLCompanyKey, AnyoneChargeTime) VALUES (6920, 6900, 'G-1', 'Gamma Project', 6930, 61, 0), (6921, 6900, 'G-2', 'Gamma Project', 6930, 62, 1)",
            "INSERT INTO tCampaign (CampaignKey, CompanyKey, ClientKey, CampaignID, CampaignName, GLCompanyKey) VALUES (6922, 6900, 6910, 'G1', 'Gamma Campaign', 61), (6923, 6900, 6910, 'G2', 'Gamma Campaign', 62)",
            "INSERT INTO tRetainer (RetainerKey, CompanyKey, ClientKey, Title, GLCompanyKey) VALUES (6924, 6900, 6910, 'Gamma Retainer', 61), (6925, 6900, 6910, 'Gamma Retainer', 62)",
            "INSERT INTO tBillingGroup (BillingGroupKey, CompanyKey, BillingGroupCode, GLCompanyKey) VALUES (6926, 6900, 'GAMMA1', 61), (6927, 6900, 'GAMMA2', 62)",
            "INSERT INTO tMediaEstimate (MediaEstimateKey, CompanyKey, EstimateID, EstimateName, GLCompanyKey) VALUES (6928, 6900, 'GME1', 'Gamma Buy', 61), (6929, 6900, 'GME2', 'Gamma Buy', 62)",
            "INSERT INTO tVoucher (VoucherKey, CompanyKey, VendorKey, InvoiceNumber, VoucherTotal, GLCompanyKey) VALUES (6931, 6900, 6910, 'GV1', 100, 61), (6932, 6900, 6910, 'GV2', 100, 62)",
            "INSERT INTO tInvoice (InvoiceKey, CompanyKey, ClientKey, InvoiceNumber, InvoiceTotalAmount, GLCompanyKey) VALUES (6933, 6900, 6910, 'GI1', 100, 61), (6934, 6900, 6910, 'GI2', 100, 62)")

        ' Project 6921 is left out even though anyone may charge time to it.
        Assert.Equal({6920L}, Keys(Look(6901).project(Request("value", "gamma"))))
        Assert.Equal({6922L}, Keys(Look(6901).campaign(Request("value", "gamma"))))
        Assert.Equal({6924L}, Keys(Look(6901).retainer(Request("value", "gamma"))))
        Assert.Equal({6926L}, Keys(Look(6901).billingGroup(Request("value", "gamma"))))
        Assert.Equal({6928L}, Keys(Look(6901).mediaEstimate(Request("value", "gamma"))))
        ' Asking vouchers for ledger company 61, which the user may access, returns 6931. Asking
        ' invoices for 62 returns nothing.
        Assert.Equal({6931L}, Keys(Look(6901).voucher(Request("glCompanyKey", 61))))
        Assert.Empty(Keys(Look(6901).invoice(Request("glCompanyKey", 62))))
    End Sub

End Class
