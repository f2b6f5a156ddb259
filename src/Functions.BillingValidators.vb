' Resolves names, IDs and labels typed into billing and import data into database keys. Each
' returns the key when it is found, 0 when it is not, and the caller's OverrideIfBlank value
' (default -1) when the input is empty. Most lookups follow one path: check for blank input, call
' d.RemoveParameters(False), add parameters with d.AddParameter, then run one stored procedure.
' The key comes either from ExecNonQuery's ReturnValue or from a column of the row that
' ExecuteDataRow returns. Every database lookup builds its parameters on the same shared d, so one
' method's calls must finish before another method starts its own. A few methods map fixed text to
' enum values without a query, and the Get methods return whole rows instead of keys.
Imports GALTEVIO.Framework.BLL

Imports System
Imports System.Web
Imports System.Web.HttpContext
Imports System.Xml.Xsl
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Math
Imports System.Drawing
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports com.TheSilentGroup.Fluorine
Imports System.Net.Mail
Imports System.DirectoryServices

Partial Public Class Functions

#Region "Validate against database - returns 0 for invalid, >0 (key) for valid"

#Region "Prior Paymaster GL"

  ''' <summary>
  ''' Maps a labor tax label to a TaxType by its upper-cased text, so "Taxable by Task" and "TAXABLE
  ''' BY TASK" both give TaxType.Task. There is no OverrideIfBlank here: an empty label counts as
  ''' not taxable. Any unrecognized text returns -2, including a padded label such as " Taxable by
  ''' Task", because nothing is trimmed.
  ''' </summary>
  Function ValidLaborTaxable(ByVal LaborTaxable As String) As Integer
    ' ToUpper on a Nothing string raises a NullReferenceException, so callers must pass at least
    ' an empty string.
    Select Case LaborTaxable.ToUpper
      Case "NOT TAXABLE", ""
        Return TaxType.NotTaxable

      Case "TAXABLE BY TASK"
        Return TaxType.Task

      Case "TAXABLE BY PROJECT"
        Return TaxType.Project

      Case "TAXABLE BY SERVICE"
        Return TaxType.Service

      Case Else
        Return -2
    End Select
  End Function

#End Region

  ''' <summary>
  ''' Finds a voucher by company, vendor and invoice number through sptVoucherValidateNumber,
  ''' reading the key from the procedure's return value rather than from a result row.
  ''' </summary>
  Function ValidVoucher(ByVal CompanyKey As Long, ByVal VendorKey As Long, ByVal InvoiceNumber As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    ' Len treats Nothing as length 0, so a null invoice number returns OverrideIfBlank. A string
    ' of only spaces has a nonzero length, so it is not blank here and reaches the procedure as an
    ' empty value after trimming.
    If Len(InvoiceNumber) = 0 Then
      Return OverrideIfBlank
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@VendorKey", VendorKey)
      ' Trimming happens before truncation: a 120-character number with leading spaces loses the
      ' spaces first, then is cut to its first 100 characters.
      d.AddParameter("@InvoiceNumber", Left(InvoiceNumber.Trim, 100))
      d.ExecNonQuery("sptVoucherValidateNumber")
      ' Any return value of 0 or below is reported as 0, giving callers a single not-found result.
      If d.ReturnValue > 0 Then
        Return d.ReturnValue
      Else
        Return 0
      End If
    End If
  End Function

  ''' <summary>
  ''' Overload for a voucher given as a numeric ID; an ID of zero or below is treated as blank and
  ''' returns OverrideIfBlank without any database call.
  ''' </summary>
  Function ValidVoucher(ByVal CompanyKey As Long, ByVal VendorKey As Long, ByVal VoucherID As Long, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If VoucherID <= 0 Then
      Return OverrideIfBlank
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@VendorKey", VendorKey)
      d.AddParameter("@VoucherID", VoucherID)
      d.ExecNonQuery("sptVoucherValidID")
      If d.ReturnValue > 0 Then
        Return d.ReturnValue
      Else
        Return 0
      End If
    End If
  End Function

  ''' <summary>
  ''' Resolves a team name, trimmed and capped at 200 characters. No row from sptTeamGetByTeamName
  ''' gives 0; otherwise the TeamKey column is passed through u.OverrideNull.
  ''' </summary>
  Function ValidTeamName(ByVal CompanyKey As Long, ByVal TeamName As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(TeamName) = 0 Then
      Return OverrideIfBlank
    Else
      Dim r As DataRow
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@TeamName", Left(TeamName.Trim, 200))
      r = d.ExecuteDataRow("sptTeamGetByTeamName")
      If r Is Nothing Then
        Return 0
      Else
        Return u.OverrideNull(r.Item("TeamKey"))
      End If
    End If
  End Function

  ''' <summary>
  ''' SalesTaxID is sent exactly as given, neither trimmed nor truncated, unlike most lookups here,
  ''' so a padded ID reaches sptSalesTaxGet unchanged.
  ''' </summary>
  Function ValidSalesTax(ByVal CompanyKey As Long, ByVal SalesTaxID As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(SalesTaxID) = 0 Then
      Return OverrideIfBlank
    Else
      Dim r As DataRow
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@SalesTaxID", SalesTaxID)
      r = d.ExecuteDataRow("sptSalesTaxGet")
      If r Is Nothing Then
        Return 0
      Else
        Return u.OverrideNull(r.Item("SalesTaxKey"))
      End If
    End If
  End Function

  ''' <summary>
  ''' Payment terms are matched on their description text, trimmed and capped at 100 characters, not
  ''' on a code.
  ''' </summary>
  Function ValidPaymentTerms(ByVal CompanyKey As Long, ByVal TermsDescription As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(TermsDescription) = 0 Then
      Return OverrideIfBlank
    Else
      Dim r As DataRow
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@TermsDescription", Left(TermsDescription.Trim, 100))
      r = d.ExecuteDataRow("sptPaymentTermsGetByDescription")
      If r Is Nothing Then
        Return 0
      Else
        Return u.OverrideNull(r.Item("PaymentTermsKey"))
      End If
    End If
  End Function


  ''' <summary>
  ''' Returns a BillingBaseKey base on a sting name
  ''' </summary>
  Public Function ValidBillingBase(ByVal CompanyKey As Long, ByVal BillingBaseName As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    ' Resolved in code with no query. The name is matched upper-cased, so "net plus" gives
    ' BillingBase.NetPlus, while any other text, including " Net Plus" with a space, returns 0.
    ' Because .Length is read directly, a Nothing name throws instead of counting as blank.
    If BillingBaseName.Length = 0 Then
      Return OverrideIfBlank
    Else
      Select Case BillingBaseName.ToUpper
        Case "GROSS PLUS"
          Return BillingBase.GrossPlus
        Case "GROSS MINUS"
          Return BillingBase.GrossMinus
        Case "NET PLUS"
          Return BillingBase.NetPlus
        Case "NET MINUS"
          Return BillingBase.NetMinus
        Case Else
          Return 0
      End Select
    End If
  End Function

  ''' <summary>
  ''' Maps "NET" or "GROSS" in any letter case to BillingBaseAdjBase, and unknown text to 0. As in
  ''' ValidBillingBase, a Nothing name throws rather than returning OverrideIfBlank.
  ''' </summary>
  Public Function ValidBillingBaseAdjBase(ByVal CompanyKey As Long, ByVal BillingBaseAdjBaseName As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If BillingBaseAdjBaseName.Length = 0 Then
      Return OverrideIfBlank
    Else
      Select Case BillingBaseAdjBaseName.ToUpper
        Case "NET"
          Return BillingBaseAdjBase.Net
        Case "GROSS"
          Return BillingBaseAdjBase.Gross
        Case Else
          Return 0
      End Select
    End If
  End Function

  'Layout key back from a layout name
  Function ValidLayout(ByVal CompanyKey As Long, ByVal LayoutName As String, Optional ByVal Entity As String = "billing", Optional ByVal OverrideIfBlank As Long = -1) As Long
    ' The Entity argument defaults to "billing" and is sent with the trimmed name, capped at 500
    ' characters, so the same layout name can resolve differently for different entities.
    If Len(LayoutName) = 0 Then
      Return OverrideIfBlank
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@LayoutName", Left(LayoutName.Trim, 500))
      d.AddParameter("@Entity", Entity)
      d.ExecNonQuery("sptLayoutValidName")
      ' The return value is handed back unchanged, without the greater-than-zero filter the other
      ' ExecNonQuery lookups apply, so callers get whatever sptLayoutValidName returns when no
      ' layout matches.
      Return d.ReturnValue
    End If
  End Function
#Region "Estimate Template"
  ''' <summary>
  ''' Same row-lookup shape as ValidInvoiceTemplate, reading EstimateTemplateKey from
  ''' sptEstimateTemplateGetByTemplateName for a trimmed name capped at 100 characters.
  ''' </summary>
  Function ValidEstimateTemplate(ByVal CompanyKey As Long, ByVal TemplateName As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(TemplateName) = 0 Then
      Return OverrideIfBlank
    Else
      Dim r As DataRow
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@TemplateName", Left(TemplateName.Trim, 100))
      r = d.ExecuteDataRow("sptEstimateTemplateGetByTemplateName")
      If r Is Nothing Then
        Return 0
      Else
        Return u.OverrideNull(r.Item("EstimateTemplateKey"))
      End If
    End If
  End Function
#End Region

#Region "Invoice Template"
  ''' <summary>
  ''' Template name is trimmed and capped at 100 characters; no row gives 0, otherwise
  ''' InvoiceTemplateKey passes through u.OverrideNull.
  ''' </summary>
  Function ValidInvoiceTemplate(ByVal CompanyKey As Long, ByVal TemplateName As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(TemplateName) = 0 Then
      Return OverrideIfBlank
    Else
      Dim r As DataRow
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@TemplateName", Left(TemplateName.Trim, 100))
      r = d.ExecuteDataRow("sptInvoiceTemplateByTemplateName")
      If r Is Nothing Then
        Return 0
      Else
        Return u.OverrideNull(r.Item("InvoiceTemplateKey"))
      End If
    End If
  End Function

  ''' <summary>
  ''' Returns the row from sptInvoiceGet with no check on the key, so even an InvoiceKey of 0
  ''' reaches the database. Callers must handle a missing row themselves, as the validators do with
  ''' their Is Nothing test.
  ''' </summary>
  Public Function GetInvoiceRow(ByVal InvoiceKey As Long) As DataRow
    d.RemoveParameters(False)
    d.AddParameter("@InvoiceKey", InvoiceKey)
    Dim dr As DataRow = d.ExecuteDataRow("sptInvoiceGet")

    Return dr
  End Function
#End Region

  ''' <summary>
  ''' One string may hold either a GL company name or an ID, and sptGLCompanyValid is left to match
  ''' either form. The value is trimmed but not length-capped, and .Length throws on Nothing.
  ''' </summary>
  Function ValidGLCompany(ByVal CompanyKey As Long, ByVal GLCompanyNameOrID As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If GLCompanyNameOrID.Length = 0 Then
      Return OverrideIfBlank
    Else
      Dim r As DataRow
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@GLCompanyNameOrID", GLCompanyNameOrID.Trim)
      r = d.ExecuteDataRow("sptGLCompanyValid")
      If r Is Nothing Then
        Return 0
      Else
        Return u.OverrideNull(r.Item("GLCompanyKey"))
      End If
    End If
  End Function

  ''' <summary>
  ''' Validates a GlCOmpany key based on restricitions
  ''' </summary>
  Function ValidGLCompanyRestrict(ByVal CompanyKey As Long, ByVal GLCompanyNameOrID As String, ByVal UserKey As Long, Optional ByVal OverrideIfBlank As Long = -1) As Long
    ' Same lookup as ValidGLCompany with UserKey added for sptGLCompanyRestrictValid. Whenever
    ' that procedure returns no row the result is 0, so callers cannot tell an unknown GL company
    ' from one the procedure declines for this user.
    If GLCompanyNameOrID.Length = 0 Then
      Return OverrideIfBlank
    Else
      Dim r As DataRow
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@GLCompanyNameOrID", GLCompanyNameOrID.Trim)
      d.AddParameter("@UserKey", UserKey)
     
      r = d.ExecuteDataRow("sptGLCompanyRestrictValid")
      If r Is Nothing Then
        Return 0
      Else
        Return u.OverrideNull(r.Item("GLCompanyKey"))
      End If
    End If
  End Function

  ''' <summary>
  ''' Name-only variant of the GL company lookup: the name is trimmed and capped at 100 characters
  ''' before being sent to sptGLCompanyGetByGLCompanyName.
  ''' </summary>
  Function ValidGLCompanyName(ByVal CompanyKey As Long, ByVal GLCompanyName As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(GLCompanyName) = 0 Then
      Return OverrideIfBlank
    Else
      Dim r As DataRow
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@GLCompanyName", Left(GLCompanyName.Trim, 100))
      r = d.ExecuteDataRow("sptGLCompanyGetByGLCompanyName")
      If r Is Nothing Then
        Return 0
      Else
        Return u.OverrideNull(r.Item("GLCompanyKey"))
      End If
    End If
  End Function

  Function ValidItemRateSheet(ByVal CompanyKey As Long, ByVal RateSheetName As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(RateSheetName) = 0 Then
      Return OverrideIfBlank
    Else
      Dim r As DataRow
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@RateSheetName", Left(RateSheetName.Trim, 100))
      r = d.ExecuteDataRow("sptItemRateSheetGetByRateSheetName")
      If r Is Nothing Then
        Return 0
      Else
        Return u.OverrideNull(r.Item("ItemRateSheetKey"))
      End If
    End If
  End Function

  Function ValidServiceRateSheet(ByVal CompanyKey As Long, ByVal RateSheetName As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(RateSheetName) = 0 Then
      Return OverrideIfBlank
    Else
      Dim r As DataRow
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@RateSheetName", Left(RateSheetName.Trim, 100))
      r = d.ExecuteDataRow("sptTimeRateSheetGetByRateSheetName")
      If r Is Nothing Then
        Return 0
      Else
        Return u.OverrideNull(r.Item("TimeRateSheetKey"))
      End If
    End If
  End Function

  Function ValidTitleRateSheet(ByVal CompanyKey As Long, ByVal RateSheetName As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(RateSheetName) = 0 Then
      Return OverrideIfBlank
    Else
      Dim r As DataRow
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@RateSheetName", Left(RateSheetName.Trim, 100))
      r = d.ExecuteDataRow("sptTitleRateSheetGetByRateSheetName")
      If r Is Nothing Then
        Return 0
      Else
        Return u.OverrideNull(r.Item("TitleRateSheetKey"))
      End If
    End If
  End Function

  ''' <summary>
  ''' Account names are trimmed and capped at 200 characters; the key is read from the GLAccountKey
  ''' column of the returned row.
  ''' </summary>
  Function ValidGLAccountIncAccountName(ByVal CompanyKey As Long, ByVal AccountName As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(AccountName) = 0 Then
      Return OverrideIfBlank
    Else
      Dim r As DataRow
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@AccountName", Left(AccountName.Trim, 200))
      r = d.ExecuteDataRow("sptGLAccountIncGetbyAccountName")
      If r Is Nothing Then
        Return 0
      Else
        Return u.OverrideNull(r.Item("GLAccountKey"))
      End If
    End If
  End Function

  Function ValidAddressName(ByVal CompanyKey As Long, ByVal AddressName As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(AddressName) = 0 Then
      Return OverrideIfBlank
    Else
      Dim r As DataRow
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@AddressName", Left(AddressName.Trim, 100))
      r = d.ExecuteDataRow("sptAddressGetByAddressName")
      If r Is Nothing Then
        Return 0
      Else
        ' Unlike the sibling lookups, AddressKey is returned straight from the row without going
        ' through u.OverrideNull, relying on implicit conversion of the column value to Long.
        Return r.Item("AddressKey")
      End If
    End If
  End Function

  ''' <summary>
  ''' Retainer titles are looked up within the given ClientKey as well as the company; the title is
  ''' trimmed and capped at 100 characters.
  ''' </summary>
  Public Function ValidRetainer(ByVal CompanyKey As Long, ByVal ClientKey As Long, ByVal Title As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(Title) = 0 Then
      Return OverrideIfBlank
    Else
      Dim r As DataRow
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@ClientKey", ClientKey)
      d.AddParameter("@Title", Left(Title.Trim, 100))
      r = d.ExecuteDataRow("sptRetainerGetByTitle")
      If r Is Nothing Then
        Return 0
      Else
        Return u.OverrideNull(r.Item("RetainerKey"))
      End If
    End If
  End Function

  Public Function ValidProjectRequest(ByVal CompanyKey As Long, ByVal ClientKey As Long, ByVal ProjectRequestID As String, Optional ByVal OverrideIfBlank As Long = -1, Optional ByVal Status As Integer = 4) As Long
    ' A ClientKey of 0 also counts as blank, so no lookup runs without a client. Or evaluates both
    ' tests, which changes nothing here because neither test has side effects.
    If (Len(ProjectRequestID) = 0) Or (ClientKey = 0) Then
      Return OverrideIfBlank
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@ClientKey", ClientKey)
      d.AddParameter("@RequestID", ProjectRequestID)
      ' Status defaults to 4 and is passed through unchanged to sptRequestValidID alongside the
      ' untrimmed request ID.
      d.AddParameter("@Status", Status)
      d.ExecNonQuery("sptRequestValidID")
      If d.ReturnValue > 0 Then
        Return d.ReturnValue
      Else
        Return 0
      End If
    End If
  End Function

  ''' <summary>
  ''' No return type is declared, so the key or OverrideIfBlank value reaches callers as an Object.
  ''' The ID is sent untrimmed, and unlike ValidProjectRequest no client or status is sent.
  ''' </summary>
  Public Function ValidProjectRequestID(ByVal CompanyKey As Long, ByVal ProjectRequestID As String, Optional ByVal OverrideIfBlank As Long = -1)
    If Len(ProjectRequestID) = 0 Then
      Return OverrideIfBlank
    Else
      Dim r As DataRow
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@RequestID", ProjectRequestID)
      r = d.ExecuteDataRow("sptRequestGetByID")
      If r Is Nothing Then
        Return 0
      Else
        Return u.OverrideNull(r.Item("RequestKey"))
      End If
    End If
  End Function

  ''' <summary>
  ''' CustomerID is trimmed and capped at 50 characters, and the ActiveOnly flag is sent as given to
  ''' sptCompanyValidClient; a return value of 0 or below gives 0.
  ''' </summary>
  Function ValidClient(ByVal CompanyKey As Long, ByVal CustomerID As String, ByVal ActiveOnly As Short, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(CustomerID) = 0 Then
      Return OverrideIfBlank
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@CustomerID", Left(CustomerID.Trim, 50))
      d.AddParameter("@ActiveOnly", ActiveOnly)

      d.ExecNonQuery("sptCompanyValidClient")
      If d.ReturnValue > 0 Then
        Return d.ReturnValue
      Else
        Return 0
      End If
    End If
  End Function

  ''' <summary>
  '''  Validates a client
  ''' </summary>
  Function ValidClientRestrict(ByVal CompanyKey As Long, _
                         ByVal CustomerID As String, _
                         ByVal ActiveOnly As Short, _
                         Optional ByVal OverrideIfBlank As Long = -1, _
                         Optional ByVal GLCompanyKey As Long = 0, _
                         Optional ByVal UserKey As Long = 0, _
                         Optional ByVal SearchMode As String = "transactions") As Long
    ' Extends the client lookup with SearchMode (default "transactions"), GLCompanyKey and
    ' UserKey. The defaults of 0 are still sent as parameters rather than left out, so
    ' sptCompanyRestrictValidClient always receives all six.
    If Len(CustomerID) = 0 Then
      Return OverrideIfBlank
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@CustomerID", Left(CustomerID.Trim, 50))
      d.AddParameter("@SearchMode", SearchMode)
      d.AddParameter("@GLCompanyKey", GLCompanyKey)
      d.AddParameter("@UserKey", UserKey)
      d.AddParameter("@ActiveOnly", ActiveOnly)

      d.ExecNonQuery("sptCompanyRestrictValidClient")
      If d.ReturnValue > 0 Then
        Return d.ReturnValue
      Else
        Return 0
      End If
    End If
  End Function

  ''' <summary>
  ''' Billing groups use the same restricted pattern as ValidClientRestrict: a trimmed code capped
  ''' at 50 characters plus search mode, GL company, user and active flag.
  ''' </summary>
  Function ValidBillingGroup(ByVal CompanyKey As Long, ByVal BillingGroupCode As String, ByVal ActiveOnly As Short, Optional ByVal OverrideIfBlank As Long = -1, Optional ByVal GLCompanyKey As Long = 0, Optional ByVal UserKey As Long = 0, Optional ByVal SearchMode As String = "transactions") As Long
    If Len(BillingGroupCode) = 0 Then
      Return OverrideIfBlank
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@BillingGroupCode", Left(BillingGroupCode.Trim, 50))
      d.AddParameter("@SearchMode", SearchMode)
      d.AddParameter("@GLCompanyKey", GLCompanyKey)
      d.AddParameter("@UserKey", UserKey)
      d.AddParameter("@ActiveOnly", ActiveOnly)

      d.ExecNonQuery("sptBillingGroupValid")
      If d.ReturnValue > 0 Then
        Return d.ReturnValue
      Else
        Return 0
      End If
    End If
  End Function

  ''' <summary>
  ''' MAY BE DEPRICATED. REPLACED BY ValidClientProject
  ''' </summary>
  Function ValidClientProject(ByVal CompanyKey As Long, ByVal ProjectNumber As String, ByVal UserKey As Long, ByVal ClientKey As Long) As Long
    ' This overload has no OverrideIfBlank: a blank project number always gives -1, and other
    ' results follow the usual rule of 0 for not found.
    If Len(ProjectNumber) = 0 Then
      Return -1
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", SqlDbType.Int, CompanyKey)
      ' Parameters here are typed explicitly, and the project number is sent untrimmed as a
      ' VarChar parameter declared with size 50.
      d.AddParameter("@ProjectNumber", SqlDbType.VarChar, 50, ProjectNumber)
      d.AddParameter("@UserKey", SqlDbType.Int, UserKey)
      d.AddParameter("@ClientKey", SqlDbType.Int, ClientKey)

      d.ExecNonQuery("sptProjectValidNumberClient")
      If d.ReturnValue > 0 Then
        Return d.ReturnValue
      Else
        Return 0
      End If
    End If
  End Function

  ''' <summary>
  ''' verses the company key and user key to restrict the project.
  ''' </summary>
  Function ValidClientProject(ByVal CompanyKey As Long, ByVal ProjectNumber As String, ByVal UserKey As Long, ByVal ClientKey As Long, ByVal GLCompanyKey As Long, ByVal ValidateGLCompany As Short, ByVal AccountType As Short) As Long
    ' Calls the same sptProjectValidNumberClient as the four-argument overload, adding
    ' GLCompanyKey and two flags. Blank input again gives a fixed -1.
    If Len(ProjectNumber) = 0 Then
      Return -1
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", SqlDbType.Int, CompanyKey)
      d.AddParameter("@ProjectNumber", SqlDbType.VarChar, 50, ProjectNumber)
      d.AddParameter("@UserKey", SqlDbType.Int, UserKey)
      d.AddParameter("@ClientKey", SqlDbType.Int, ClientKey)
      d.AddParameter("@GLCompanyKey", SqlDbType.Int, GLCompanyKey)
      ' The Short flags are widened with CLng before being sent as Int parameters;
      ' ValidateGLCompany and AccountType are passed through without interpretation.
      d.AddParameter("@ValidateGLCompany", SqlDbType.Int, CLng(ValidateGLCompany))
      d.AddParameter("@AccountingType", SqlDbType.Int, CLng(AccountType))
      d.ExecNonQuery("sptProjectValidNumberClient")
      If d.ReturnValue > 0 Then
        Return d.ReturnValue
      Else
        Return 0
      End If
    End If
  End Function

  ''' <summary>
  ''' Campaign IDs are looked up within the given ClientKey, trimmed and capped at 50 characters,
  ''' with the ActiveOnly flag sent as given.
  ''' </summary>
  Function ValidCampaign(ByVal CompanyKey As Long, ByVal ClientKey As Long, ByVal CampaignID As String, ByVal ActiveOnly As Short, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(CampaignID) = 0 Then
      Return OverrideIfBlank
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@ClientKey", ClientKey)
      d.AddParameter("@CampaignID", Left(CampaignID.Trim, 50))
      d.AddParameter("@ActiveOnly", ActiveOnly)

      d.ExecNonQuery("sptCampaignValidID")
      If d.ReturnValue > 0 Then
        Return d.ReturnValue
      Else
        Return 0
      End If
    End If
  End Function

  ''' <summary>
  ''' Scoped by the CampaignKey passed in rather than by CompanyKey; segment names are trimmed and
  ''' capped at 500 characters.
  ''' </summary>
  Function ValidCampaignSegment(ByVal CampaignKey As Long, ByVal SegmentName As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(SegmentName) = 0 Then
      Return OverrideIfBlank
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CampaignKey", CampaignKey)
      d.AddParameter("@SegmentName", Left(SegmentName.Trim, 500))

      d.ExecNonQuery("sptCampaignSegmentValid")
      If d.ReturnValue > 0 Then
        Return d.ReturnValue
      Else
        Return 0
      End If
    End If
  End Function

  ''' <summary>
  ''' Timeline segments are matched at company level, with the same trimming and 500-character cap
  ''' as campaign segments.
  ''' </summary>
  Public Function ValidTimelineSegment(ByVal CompanyKey As Long, ByVal SegmentName As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(SegmentName) = 0 Then
      Return OverrideIfBlank
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@SegmentName", Left(SegmentName.Trim, 500))

      d.ExecNonQuery("sptTimelineSegmentValid")
      If d.ReturnValue > 0 Then
        Return d.ReturnValue
      Else
        Return 0
      End If
    End If
  End Function

#Region "Prior Paymaster Item ID function"

  Function ValidItem(ByVal CompanyKey As Long, _
                     ByVal ItemNameOrID As String, _
                     ByVal ItemType As ItemType, _
                     Optional ByVal OverrideIfBlank As Long = -1) As Long
    ' One string may hold either an item name or an ID. It is trimmed but not capped and is sent
    ' with ItemType to sptItemValid; .Length throws on a Nothing value.
    If ItemNameOrID.Length = 0 Then
      Return OverrideIfBlank
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@ItemNameOrID", ItemNameOrID.Trim)
      d.AddParameter("@ItemType", ItemType)

      d.ExecNonQuery("sptItemValid")
      If d.ReturnValue > 0 Then
        Return d.ReturnValue
      Else
        Return 0
      End If
    End If
  End Function

#End Region

#Region "New TFS Item ID function"

  ''' <summary>
  ''' ID-only item lookup: the ID is trimmed and capped at 50 characters, and ItemType narrows the
  ''' match in sptItemValidID.
  ''' </summary>
  Function ValidItemID(ByVal CompanyKey As Long, ByVal ItemID As String, ByVal ItemType As ItemType, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(ItemID) = 0 Then
      Return OverrideIfBlank
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@ItemID", Left(ItemID.Trim, 50))
      d.AddParameter("@ItemType", ItemType)

      d.ExecNonQuery("sptItemValidID")
      If d.ReturnValue > 0 Then
        Return d.ReturnValue
      Else
        Return 0
      End If
    End If
  End Function

#End Region

  Function ValidItemRestrict(ByVal CompanyKey As Long, _
                      ByVal ItemID As String, _
                      ByVal ItemType As ItemType, _
                      Optional ByVal OverrideIfBlank As Long = -1, _
                      Optional ByVal GLCompanyKey As Long = 0, _
                      Optional ByVal UserKey As Long = 0, _
                      Optional ByVal SearchMode As String = "transactions") As Long
    Dim r As DataRow

    ' ItemID is sent exactly as given, neither trimmed nor capped, and .Length throws on Nothing
    ' instead of treating it as blank.
    If ItemID.Length = 0 Then
      Return OverrideIfBlank
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@ItemID", ItemID)
      d.AddParameter("@ItemType", ItemType)
      d.AddParameter("@SearchMode", SearchMode)
      d.AddParameter("@GLCompanyKey", GLCompanyKey)
      d.AddParameter("@UserKey", UserKey)

      r = d.ExecuteDataRow("sptItemRestrictValid")
      If r Is Nothing Then
        Return 0
      Else
        ' The key column goes through u.OverrideBlank here, where the other row lookups use
        ' u.OverrideNull.
        Return u.OverrideBlank(r.Item("ItemKey"))
      End If
    End If
  End Function

  ''' <summary>
  ''' Returns Nothing for a blank ID without a query; otherwise it returns the row from
  ''' sptItemGetByID, matched on a trimmed ID capped at 50 characters and on no item type.
  ''' </summary>
  Function GetItem(ByVal CompanyKey As Long, ByVal ItemID As String) As System.Data.DataRow
    Dim dr As DataRow

    If Len(ItemID) = 0 Then
      Return Nothing
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@ItemID", Left(ItemID.Trim, 50))

      dr = d.ExecuteDataRow("sptItemGetByID")
    End If
    Return dr
  End Function

  ''' <summary>
  ''' Returns an assigned project user
  ''' </summary>
  Public Function GetAssignedProjectUser(ByVal ProjectKey As Long, ByVal UserKey As Long) As DataRow
    ' No blank checks are made: both keys always go to sptAssignmentGetUser, and the row it gives,
    ' possibly Nothing, is returned unchanged.
    Dim dr As DataRow

    d.RemoveParameters(False)
    d.AddParameter("@ProjectKey", ProjectKey)
    d.AddParameter("@UserKey", UserKey)

    dr = d.ExecuteDataRow("sptAssignmentGetUser")

    Return dr
  End Function

  ''' <summary>
  ''' Market IDs are trimmed and capped at 50 characters; a return value of 0 or below from
  ''' sptMediaMarketValidID gives 0.
  ''' </summary>
  Function ValidMarket(ByVal CompanyKey As Long, ByVal MarketID As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(MarketID) = 0 Then
      Return OverrideIfBlank
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@MarketID", Left(MarketID.Trim, 50))

      d.ExecNonQuery("sptMediaMarketValidID")
      If d.ReturnValue > 0 Then
        Return d.ReturnValue
      Else
        Return 0
      End If
    End If
  End Function


  ''' <summary>
  ''' Mirrors ValidClient for vendors, sending a trimmed ID capped at 50 characters and the
  ''' ActiveOnly flag to sptCompanyValidVendor.
  ''' </summary>
  Function ValidVendor(ByVal CompanyKey As Long, ByVal VendorID As String, ByVal ActiveOnly As Short, Optional ByVal OverrideIfBlank As Long = -1) As Long
    If Len(VendorID) = 0 Then
      Return OverrideIfBlank
    Else
      d.RemoveParameters(False)
      d.AddParameter("@CompanyKey", CompanyKey)
      d.AddParameter("@VendorID", Left(VendorID.Trim, 50))
      d.AddParameter("@ActiveOnly", ActiveOnly)

      d.ExecNonQuery("sptCompanyValidVendor")
      If d.ReturnValue > 0 Then
        Return d.ReturnValue
      Else
        Return 0
      End If
    End If
  End Function
#End Region

End Class
