' Service lookups that feed dropdowns and search boxes with vendors, open vouchers, open invoices
' and company media. Each public function returns response early when initRequest fails, then
' reads its options from parms. The vendor, voucher, invoice and companyMedia functions build a
' SQL string in sql, run it with execQuery and return setResponse. The vendor, voucher and invoice
' lookups branch on restrictToGLCompany and searchMode, adding a join on the user's GL company
' access in the "reports" case. Typed text arrives as dbSafeUpperValue and is compared against
' uppercased columns: exactly when validateInput is set, and as a contains match otherwise.
Imports com.TheSilentGroup

Namespace CommonFunctions
Partial Public Class Lookup
  Inherits RemoteObjectHandler

#Region "  Vendor  "

  ''' <summary>
  ''' Returns vendors of the owning company that match the typed text, with their default expense
  ''' account. Which of three queries runs depends on restrictToGLCompany and searchMode. All three
  ''' append the same text, active and company media filters, and order by VendorID then
  ''' CompanyName.
  ''' </summary>
  Public Function vendor(ByVal request As Fluorine.ASObject) As Fluorine.ASObject
    ' ENTRY POINT FOR SERVICE CALL  
    If Not initRequest(request, True, False) Then Return response

    ' activeOnly is given True as its fallback, so inactive vendors are left out unless the caller
    ' sends False. setIDField picks the column used when restrictSearchToLabelField is set: "Name"
    ' means CompanyName and any other value means VendorID.
    Dim activeOnly As Boolean = utils.OverrideBlank(parms("activeOnly"), True, "")
    Dim glCompanyKey As Long = utils.OverrideBlank(parms("glCompanyKey"), 0, "")
    Dim companyMediaKey As Long = utils.OverrideBlank(parms("companyMediaKey"), 0, "")
    Dim searchMode As String = utils.OverrideBlank(parms("searchMode"), "reports")
    Dim restrictSearchToLabelField As Boolean = utils.OverrideBlank(parms("restrictSearchToLabelField"), False, "")
    Dim setIDField As String = utils.OverrideBlank(parms("setIDField"), "Name")

    ' Holds the vendor keys allowed for the company media record. It is passed to
    ' restrictCompanyMediaVendors to build an extra WHERE condition, and it is only filled when
    ' companyMediaKey is above 0.
    Dim vendorList As New ArrayList

    ' If companyMediaKey passed, limit restriction to vendors in the company media contact list
    If companyMediaKey > 0 Then
      Dim vendorKey As Long
      ' The media record's own VendorKey is added first. A NULL VendorKey is added as 0, while a
      ' missing row adds nothing.
      sql = "SELECT VendorKey FROM tCompanyMedia (nolock) WHERE CompanyMediaKey = " & companyMediaKey
      db.RemoveParameters(False)
      Dim drVendor As DataRow = db.ExecuteDataRow(CommandType.Text, sql)
      If Not drVendor Is Nothing Then
        vendorKey = utils.OverrideNull(drVendor("VendorKey"), 0)
        vendorList.Add(vendorKey)
      End If
      ' Parameters are cleared again before binding @CompanyMediaKey for the stored procedure.
      ' Each returned CompanyKey is added as another allowed vendor, and a key already in the list
      ' can be added a second time.
      db.RemoveParameters(False)
      db.AddParameter("@CompanyMediaKey", companyMediaKey, 0, 0)
      Dim dv As DataView = db.ExecuteDataView("sptCompanyMediaVendorGet")
      If db.Populated Then
        For Each dr As DataRowView In dv
          vendorKey = utils.OverrideNull(dr("CompanyKey"), 0)
          vendorList.Add(vendorKey)
        Next
      End If
    End If

    ' Three branches. "reports" mode under GL restriction limits vendors to GL companies the
    ' current user can access. Any other mode requires access to exactly glCompanyKey. Without GL
    ' restriction, no access tables are joined.
    If restrictToGLCompany() Then
      If searchMode = "reports" Then

        ' DISTINCT is needed because the access joins can yield several rows per vendor, one per
        ' matching access row. The left join on the expense account keeps vendors that have no
        ' default account, with NULL expense columns.
        sql = _
              "SELECT DISTINCT c.CompanyKey, c.CompanyName, c.VendorID, gla.AccountNumber AS ExpenseAccountNumber, gla.AccountName AS ExpenseAccountName, gla.GLAccountKey AS ExpenseAccountKey " & vbCrLf & _
              " FROM tCompany c (nolock) " & _
              "INNER JOIN tGLCompanyAccess glca (nolock) on c.CompanyKey = glca.EntityKey AND glca.Entity = 'tCompany' " & _
              " INNER JOIN tUserGLCompanyAccess uglca (nolock) on glca.GLCompanyKey = uglca.GLCompanyKey " & _
              "LEFT OUTER JOIN tGLAccount gla (nolock) on ISNULL(c.DefaultExpenseAccountKey,0) = gla.GLAccountKey " & _
              " WHERE c.OwnerCompanyKey = " & CStr(companyKey) & _
              " AND c.Vendor = 1 " & _
              " AND uglca.UserKey = " & CStr(userKey)

        ' In reports mode glCompanyKey is optional: a value of 0 keeps every GL company the user
        ' can reach.
        If glCompanyKey > 0 Then
          sql &= " AND glca.GLCompanyKey = " & CStr(glCompanyKey)
        End If

        ' validateInput switches from a contains match to an exact match. For example, with
        ' dbSafeUpperValue "AC", validation needs a column equal to "AC", while a search also
        ' returns "ACME". With restrictSearchToLabelField only the setIDField column is compared;
        ' otherwise either VendorID or CompanyName may match.
        If validateInput Then
          If restrictSearchToLabelField Then
            sql &= " AND UPPER(c." & IIf(setIDField = "Name", "CompanyName", "VendorID") & ") = '" & dbSafeUpperValue & "'"
          Else
            sql &= " AND (UPPER(c.VendorID) = '" & dbSafeUpperValue & "' OR UPPER(c.CompanyName) = '" & dbSafeUpperValue & "')"
          End If
        Else
          If restrictSearchToLabelField Then
            sql &= " AND UPPER(c." & IIf(setIDField = "Name", "CompanyName", "VendorID") & ") LIKE '%" & dbSafeUpperValue & "%'"
          Else
            sql &= " AND (UPPER(c.VendorID) LIKE '%" & dbSafeUpperValue & "%' OR UPPER(c.CompanyName) LIKE '%" & dbSafeUpperValue & "%')"
          End If
        End If

        If activeOnly Then
          sql &= " AND c.Active = 1 "
        End If

        ' The condition from restrictCompanyMediaVendors is ANDed with all the earlier filters, so
        ' a vendor must also be in vendorList.
        If companyMediaKey > 0 Then
          sql &= " AND " & restrictCompanyMediaVendors(vendorList)
        End If

        sql &= " ORDER BY c.VendorID, c.CompanyName"

        execQuery()

      Else

        ' Outside reports mode the GL company filter is mandatory, so a glCompanyKey of 0 only
        ' matches access rows whose GLCompanyKey is 0. The user access table is not joined here.
        sql = _
                      "SELECT DISTINCT c.CompanyKey, c.CompanyName, c.VendorID, gla.AccountNumber AS ExpenseAccountNumber, gla.AccountName AS ExpenseAccountName, gla.GLAccountKey AS ExpenseAccountKey " & vbCrLf & _
                      " FROM tCompany c (nolock) " & _
                      "INNER JOIN tGLCompanyAccess glca (nolock) on c.CompanyKey = glca.EntityKey AND glca.Entity = 'tCompany' " & _
                      "LEFT OUTER JOIN tGLAccount gla (nolock) on ISNULL(c.DefaultExpenseAccountKey,0) = gla.GLAccountKey " & _
                      " WHERE c.OwnerCompanyKey = " & CStr(companyKey) & _
                      " AND c.Vendor = 1 " & _
                      " AND glca.GLCompanyKey = " & CStr(glCompanyKey)

        If validateInput Then
          If restrictSearchToLabelField Then
            sql &= " AND UPPER(c." & IIf(setIDField = "Name", "CompanyName", "VendorID") & ") = '" & dbSafeUpperValue & "'"
          Else
            sql &= " AND (UPPER(c.VendorID) = '" & dbSafeUpperValue & "' OR UPPER(c.CompanyName) = '" & dbSafeUpperValue & "')"
          End If
        Else
          If restrictSearchToLabelField Then
            sql &= " AND UPPER(c." & IIf(setIDField = "Name", "CompanyName", "VendorID") & ") LIKE '%" & dbSafeUpperValue & "%'"
          Else
            sql &= " AND (UPPER(c.VendorID) LIKE '%" & dbSafeUpperValue & "%' OR UPPER(c.CompanyName) LIKE '%" & dbSafeUpperValue & "%')"
          End If
        End If

        If activeOnly Then
          sql &= " AND c.Active = 1 "
        End If

        If companyMediaKey > 0 Then
          sql &= " AND " & restrictCompanyMediaVendors(vendorList)
        End If

        sql &= " ORDER BY c.VendorID, c.CompanyName"

        execQuery()

      End If

    Else

      ' Without GL restriction, only ownership, the vendor flag and the filters below limit the
      ' result.
      sql = _
        "SELECT DISTINCT c.CompanyKey, c.CompanyName, c.VendorID, gla.AccountNumber AS ExpenseAccountNumber, gla.AccountName AS ExpenseAccountName, gla.GLAccountKey AS ExpenseAccountKey " & vbCrLf & _
        " FROM tCompany c (nolock) " & _
        "LEFT OUTER JOIN tGLAccount gla (nolock) on ISNULL(c.DefaultExpenseAccountKey,0) = gla.GLAccountKey " & _
        " WHERE c.OwnerCompanyKey = " & CStr(companyKey) & _
        " AND c.Vendor = 1"

      If validateInput Then
        If restrictSearchToLabelField Then
          sql &= " AND UPPER(c." & IIf(setIDField = "Name", "CompanyName", "VendorID") & ") = '" & dbSafeUpperValue & "'"
        Else
          sql &= " AND (UPPER(c.VendorID) = '" & dbSafeUpperValue & "' OR UPPER(c.CompanyName) = '" & dbSafeUpperValue & "')"
        End If
      Else
        If restrictSearchToLabelField Then
          sql &= " AND UPPER(c." & IIf(setIDField = "Name", "CompanyName", "VendorID") & ") LIKE '%" & dbSafeUpperValue & "%'"
        Else
          sql &= " AND (UPPER(c.VendorID) LIKE '%" & dbSafeUpperValue & "%' OR UPPER(c.CompanyName) LIKE '%" & dbSafeUpperValue & "%')"
        End If
      End If

      If activeOnly Then
        sql &= " AND c.Active = 1 "
      End If

      If companyMediaKey > 0 Then
        sql &= " AND " & restrictCompanyMediaVendors(vendorList)
      End If

      sql &= " ORDER BY c.VendorID, c.CompanyName"

      execQuery()

    End If

    ' Every branch ends in execQuery, so setResponse reflects whichever of the three queries was
    ' built.
    Return setResponse()

  End Function

#End Region

#Region "  Voucher  "

  ''' <summary>
  ''' Lookup a list of vouchers (used for check dropdown list)
  ''' </summary>
  Public Function voucher(ByVal request As Fluorine.ASObject) As Fluorine.ASObject

    ' ENTRY POINT FOR SERVICE CALL  
    If Not initRequest(request, True, False) Then Return response

    ' multiGLCompany is set only when GL restriction applies and searchMode is "reports". It adds
    ' the user's GL company access join and makes the GL company filter mandatory.
    Dim vendorKey As Long = utils.OverrideBlank(parms("vendorKey"), 0, "")
    Dim searchMode As String = utils.OverrideBlank(parms("searchMode"), "reports")
    Dim glCompanyKey As Long = utils.OverrideBlank(parms("glCompanyKey"), 0, "")
    Dim multiGLCompany As Boolean = False

    If restrictToGLCompany() And searchMode = "reports" Then
      multiGLCompany = True
    End If


    'Closed vouchers are not listed in the lookup.
    If multiGLCompany Then

      ' AmountOpen is VoucherTotal minus AmountPaid with NULLs taken as 0; for example, a 500
      ' total with 200 paid gives 300. DISTINCT removes duplicate rows introduced by the user
      ' access join.
      sql &= "select distinct v.VoucherKey, v.InvoiceNumber, v.InvoiceDate, VendorID, CompanyName, " & vbCrLf & _
             "  ISNULL(v.VoucherTotal, 0) As  VoucherTotal, " & vbCrLf & _
             "  ISNULL(v.VoucherTotal, 0) - ISNULL(v.AmountPaid, 0) As AmountOpen " & vbCrLf & _
             " from tVoucher v (nolock) " & vbCrLf & _
             " inner join tUserGLCompanyAccess uglca (nolock) on v.GLCompanyKey = uglca.GLCompanyKey " & vbCrLf & _
             " inner join tCompany c (nolock) on v.VendorKey = c.CompanyKey" & vbCrLf & _
             " Where v.CompanyKey = " & companyKey & vbCrLf

      If vendorKey > 0 Then
        sql &= " and v.VendorKey = " & vendorKey & vbCrLf
      End If
      ' Vouchers with a nonzero CreditCard flag are excluded; a NULL flag counts as 0.
      sql &= " and isnull(v.CreditCard, 0) = 0 " & vbCrLf

      ' This branch keeps only vouchers with a positive open amount. A fully paid voucher (500
      ' total, 500 paid) and an overpaid one are both dropped, whereas the other branch uses <> 0
      ' and keeps negative balances.
      sql &= " AND ISNULL(v.VoucherTotal, 0) - ISNULL(v.AmountPaid, 0) > 0 " & vbCrLf
      sql &= " and uglca.UserKey = " & userKey & vbCrLf
      ' The GL company filter always applies here, so a glCompanyKey of 0 selects vouchers whose
      ' GLCompanyKey is NULL or 0.
      sql &= " and ISNULL(v.GLCompanyKey, 0) = " & glCompanyKey & vbCrLf
      ' With no typed text, no invoice number filter is added, and every open voucher in scope is
      ' listed.
      If dbSafeUpperValue.Length > 0 Then
        If validateInput Then
          sql &= " AND UPPER(v.InvoiceNumber) = '" & dbSafeUpperValue & "' " & vbCrLf
        Else
          sql &= " AND UPPER(v.InvoiceNumber) like '%" & dbSafeUpperValue & "%' " & vbCrLf
        End If
      End If
      sql &= " order by v.InvoiceNumber" & vbCrLf


    Else

      sql &= "select v.VoucherKey, v.InvoiceNumber, v.InvoiceDate, VendorID, CompanyName, " & vbCrLf & _
            "  ISNULL(v.VoucherTotal, 0) As  VoucherTotal, " & vbCrLf & _
            "  ISNULL(v.VoucherTotal, 0) - ISNULL(v.AmountPaid, 0) As AmountOpen " & vbCrLf & _
            " from tVoucher v (nolock) " & vbCrLf & _
            " inner join tCompany c (nolock) on v.VendorKey = c.CompanyKey" & _
            " Where v.CompanyKey = " & companyKey & vbCrLf
      If vendorKey > 0 Then
        sql &= " and v.VendorKey = " & vendorKey & vbCrLf
      End If
      sql &= " and isnull(v.CreditCard, 0) = 0 " & vbCrLf

      ' Here any nonzero open amount qualifies, including negative ones; for example, a 100 total
      ' with 150 paid gives -50.
      sql &= " AND ISNULL(v.VoucherTotal, 0) - ISNULL(v.AmountPaid, 0) <> 0 " & vbCrLf
      ' Outside reports mode, a glCompanyKey of 0 means no GL company filter.
      If glCompanyKey > 0 Then
        sql &= " and ISNULL(v.GLCompanyKey, 0) = " & glCompanyKey & vbCrLf
      End If
      If dbSafeUpperValue.Length > 0 Then
        If validateInput Then
          sql &= " AND UPPER(v.InvoiceNumber) = '" & dbSafeUpperValue & "' " & vbCrLf
        Else
          sql &= " AND UPPER(v.InvoiceNumber) like '%" & dbSafeUpperValue & "%' " & vbCrLf
        End If
      End If
      sql &= " order by v.InvoiceNumber" & vbCrLf

    End If

    ' Both branches only build sql; this single execQuery runs whichever one was built.
    execQuery()
    Return setResponse()

  End Function

#End Region

#Region "  Invoice  "

  ''' <summary>
  ''' Lookup a list of invoices (used for retainers drop down lists)
  ''' </summary>
  Public Function invoice(ByVal request As Fluorine.ASObject) As Fluorine.ASObject

    ' ENTRY POINT FOR SERVICE CALL  
    If Not initRequest(request, True, False) Then Return response

    ' A clientKey of 0 lists invoices for all clients. The choice of branch follows the same rule
    ' as the voucher lookup.
    Dim clientKey As Long = utils.OverrideBlank(parms("clientKey"), 0, "")
    Dim searchMode As String = utils.OverrideBlank(parms("searchMode"), "reports")
    Dim glCompanyKey As Long = utils.OverrideBlank(parms("glCompanyKey"), 0, "")
    Dim multiGLCompany As Boolean = False

    If restrictToGLCompany() And searchMode = "reports" Then
      multiGLCompany = True
    End If

    If multiGLCompany Then

      ' AmountOpen subtracts the received, written-off and retainer amounts from the invoice
      ' total, with NULLs taken as 0. For example, a 1000 total with 600 received, 50 written off
      ' and 100 retainer gives 250.
      sql &= "select distinct i.InvoiceKey, i.InvoiceNumber, i.InvoiceDate,c.CustomerID,c.CompanyName, " & vbCrLf & _
          "  ISNULL(i.InvoiceTotalAmount, 0) As  InvoiceTotal, " & vbCrLf & _
          "  ISNULL(i.InvoiceTotalAmount, 0) - ISNULL(AmountReceived, 0) - ISNULL(WriteoffAmount, 0) - ISNULL(i.RetainerAmount, 0) As AmountOpen " & vbCrLf & _
          " from tInvoice i (nolock) " & vbCrLf & _
          " inner join tUserGLCompanyAccess uglca (nolock) on i.GLCompanyKey = uglca.GLCompanyKey " & vbCrLf & _
          " inner join tCompany c (nolock) on i.ClientKey = c.CompanyKey" & vbCrLf & _
          " Where i.CompanyKey = " & companyKey & vbCrLf

      If clientKey > 0 Then
        sql &= " and i.ClientKey = " & clientKey & vbCrLf
      End If
        ' Both invoice branches keep any nonzero open amount, so negative balances are listed too,
        ' unlike the reports branch of the voucher lookup.
        sql &= " AND ISNULL(i.InvoiceTotalAmount, 0) - ISNULL(AmountReceived, 0) - ISNULL(WriteoffAmount, 0) - ISNULL(i.RetainerAmount, 0) <> 0 " & vbCrLf

      sql &= " and uglca.UserKey = " & userKey & vbCrLf
      ' As with vouchers, the GL company filter is mandatory in reports mode, and 0 matches
      ' invoices whose GLCompanyKey is NULL or 0.
      sql &= " and ISNULL(i.GLCompanyKey, 0) = " & glCompanyKey & vbCrLf
      If dbSafeUpperValue.Length > 0 Then
        If validateInput Then
          sql &= " AND UPPER(i.InvoiceNumber) = '" & dbSafeUpperValue & "' " & vbCrLf
        Else
          sql &= " AND UPPER(i.InvoiceNumber) like '%" & dbSafeUpperValue & "%' " & vbCrLf
        End If
      End If
      sql &= " order by i.InvoiceNumber" & vbCrLf


    Else

      sql &= "select i.InvoiceKey, i.InvoiceNumber, i.InvoiceDate,c.CustomerID,c.CompanyName, " & vbCrLf & _
          "  ISNULL(i.InvoiceTotalAmount, 0) As  InvoiceTotal, " & vbCrLf & _
          "  ISNULL(i.InvoiceTotalAmount, 0) - ISNULL(AmountReceived, 0) - ISNULL(WriteoffAmount, 0) - ISNULL(i.RetainerAmount, 0) As AmountOpen " & vbCrLf & _
          " from tInvoice i (nolock) " & vbCrLf & _
          " inner join tCompany c (nolock) on i.ClientKey = c.CompanyKey" & vbCrLf & _
          " Where i.CompanyKey = " & companyKey & vbCrLf

      If clientKey > 0 Then
        sql &= " and i.ClientKey = " & clientKey & vbCrLf
      End If
        sql &= " AND ISNULL(i.InvoiceTotalAmount, 0) - ISNULL(AmountReceived, 0) - ISNULL(WriteoffAmount, 0) - ISNULL(i.RetainerAmount, 0) <> 0 " & vbCrLf

      If glCompanyKey > 0 Then
        sql &= " and ISNULL(i.GLCompanyKey, 0) = " & glCompanyKey & vbCrLf
      End If
      If dbSafeUpperValue.Length > 0 Then
        If validateInput Then
          sql &= " AND UPPER(i.InvoiceNumber) = '" & dbSafeUpperValue & "' " & vbCrLf
        Else
          sql &= " AND UPPER(i.InvoiceNumber) like '%" & dbSafeUpperValue & "%' " & vbCrLf
        End If
      End If
      sql &= " order by i.InvoiceNumber" & vbCrLf

    End If

    ' Whichever branch built sql, this single execQuery runs it.
    execQuery()
    Return setResponse()

  End Function

#End Region

#Region "  Company Media  "

  ''' <summary>
  ''' Lookup company media (stations, newspapers, etc.)
  ''' </summary>
  Public Function companyMedia(ByVal request As Fluorine.ASObject) As Fluorine.ASObject

    ' ENTRY POINT FOR SERVICE CALL  
    If Not initRequest(request, True, False) Then Return response

    ' activeOnly is given False as its fallback and mediaType is given 1. A mediaType of 0 or less
    ' removes the MediaKind filter, and a vendorKey or mediaMarketKey of 0 or less removes its own
    ' filter.
    Dim activeOnly As Boolean = utils.OverrideBlank(parms("activeOnly"), False, "")
    Dim mediaType As Integer = utils.OverrideBlank(parms("mediaType"), 1, "")
    Dim vendorKey As Long = utils.OverrideBlank(parms("vendorKey"), 0, "")
    Dim mediaMarketKey As Long = utils.OverrideBlank(parms("mediaMarketKey"), 0, "")

    ' The left join keeps media records with no matching vendor company, returning NULL VendorID
    ' and CompanyName. cm.* adds every media column after those two.
    sql = _
      "SELECT c.VendorID, c.CompanyName, cm.* FROM tCompanyMedia cm (nolock) " & _
      "LEFT OUTER JOIN tCompany c (nolock) on c.CompanyKey = cm.VendorKey "

    sql &= " WHERE cm.CompanyKey = " & CStr(companyKey)

    If vendorKey > 0 Then
      sql &= " AND cm.VendorKey = " & CStr(vendorKey)
    End If

    If mediaType > 0 Then
      sql &= " AND cm.MediaKind = " & CStr(mediaType)
    End If

    If activeOnly Then
      sql &= " AND cm.Active = 1"
    End If

    If mediaMarketKey > 0 Then
      sql &= " AND cm.MediaMarketKey = " & CStr(mediaMarketKey)
    End If

    ' Unlike the vendor lookup, the text filter is skipped when value is blank after trimming. It
    ' compares StationID or Name, exactly when validateInput is set and as a contains match
    ' otherwise.
    If value.Trim.Length > 0 Then
      If validateInput Then
        sql &= " AND (UPPER(StationID) = '" & dbSafeUpperValue & "' OR UPPER(Name) = '" & dbSafeUpperValue & "')"
      Else
        sql &= " AND (UPPER(StationID) LIKE '%" & dbSafeUpperValue & "%' OR UPPER(Name) LIKE '%" & dbSafeUpperValue & "%')"
      End If
    End If

    sql &= " ORDER BY StationID"

    execQuery()
    Return setResponse()

  End Function

  ''' <summary>
  ''' Lookup company media contacts
  ''' </summary>
  Public Function companyMediaContacts(ByVal request As Fluorine.ASObject) As Fluorine.ASObject

    ' ENTRY POINT FOR SERVICE CALL  
    If Not initRequest(request, True, False) Then Return response

    ' The key is read from parms with 0 as its fallback and bound as @CompanyMediaKey after the
    ' earlier parameters are cleared.
    Dim companyMediaKey As Long = utils.OverrideBlank(parms("companyMediaKey"), 0, "")

    db.RemoveParameters(False)
    db.AddParameter("@CompanyMediaKey", companyMediaKey, 0, 0)

    Return setResponse()

  End Function

#End Region

End Class
End Namespace
