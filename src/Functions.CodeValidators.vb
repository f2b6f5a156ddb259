' Maps imported or typed text values to the numeric keys and codes the application stores.
' Company-scoped lookups (sources, types, report groups, project types and statuses, users,
' companies) pass trimmed, length-capped text and the company key to a stored procedure and read
' back a key. Fixed-vocabulary values (contact method, billing method, invoice grouping, rate and
' markup sources, 1099 form and box, bill-at type) map through literal Select Case tables. Most
' functions separate three outcomes: a blank input returns the caller's overrideIfBlank (default
' -1), an unrecognised value returns 0 or -2, and a match returns a positive key or code. Each
' database lookup begins with d.RemoveParameters before its AddParameter calls, so parameters from
' an earlier lookup on d are not carried into the next procedure.
Option Explicit On
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Web
Imports System.Web.Mail
Imports System.Web.HttpContext
Imports Google.GData
Imports Google.GData.Client
Imports Google.GData.Extensions
Imports Google.GData.Calendar
Imports Google.GData.Contacts
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports EWSoftware.PDI
Imports EWSoftware.PDI.Data
Imports EWSoftware.PDI.Strings
Imports Newtonsoft.Json

Partial Public Class Functions

    ''' <summary>
    ''' Len treats Nothing as length 0, so a Nothing or empty name returns overrideIfBlank. A name
    ''' of only spaces is not blank here; it is trimmed to "" and looked up. The name is cut to 200
    ''' characters after trimming.
    ''' </summary>
    Public Function validCompanySourceName(companyKey As Long, sourceName As String, Optional overrideIfBlank As Long = -1) As Long
        If Len(sourceName) = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@SourceName", Left(sourceName.Trim, 200))
            d.ExecNonQuery("sptSourceGetByName")
            Dim row As DataRow = d.ExecuteDataRow("sptSourceGetByName")
            If row Is Nothing Then
                ' Returning False from a Long function yields 0, so "not found" comes back as 0
                ' and stays distinct from the -1 blank default.
                Return False
            Else
                ' The key read from the row passes through u.OverrideNull before CLng converts it.
                Return CLng(u.OverrideNull(row("SourceKey")))
            End If
        End If
    End Function

    ''' <summary>
    ''' The key comes from the procedure's return value rather than from a row. Any result of 0 or
    ''' below is reported as 0 (not found).
    ''' </summary>
    Public Function validCompanyType(companyKey As Long, companyTypeName As String, Optional overrideIfBlank As Long = -1) As Long
        If Len(companyTypeName) = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@CompanyTypeName", Left(companyTypeName.Trim, 50))
            d.ExecNonQuery("sptCompanyTypeValid")
            If d.ReturnValue > 0 Then
                Return d.ReturnValue
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Same pattern as validCompanyType, with the group name capped at 100 characters before it is
    ''' passed to sptReportGroupValid.
    ''' </summary>
    Public Function validReportGroup(companyKey As Long, groupName As String, Optional overrideIfBlank As Long = -1) As Long
        If Len(groupName) = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@GroupName", Left(groupName.Trim, 100))
            d.ExecNonQuery("sptReportGroupValid")
            If d.ReturnValue > 0 Then
                Return d.ReturnValue
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Same return-value pattern, with the type name capped at 100 characters.
    ''' </summary>
    Public Function validProjectType(companyKey As Long, projectTypeName As String, Optional overrideIfBlank As Long = -1) As Long
        If Len(projectTypeName) = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@ProjectTypeName", Left(projectTypeName.Trim, 100))
            d.ExecNonQuery("sptProjectTypeValid")
            If d.ReturnValue > 0 Then
                Return d.ReturnValue
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' The status text is passed as an ID capped at 30 characters. Success is judged by d.Populated
    ''' rather than by checking the row for Nothing.
    ''' </summary>
    Public Function validProjectStatus(companyKey As Long, projectStatus As String, Optional overrideIfBlank As Long = -1) As Long
        If Len(projectStatus) = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@ProjectStatusID", Left(projectStatus.Trim, 30))
            Dim row As DataRow = d.ExecuteDataRow("sptProjectStatusGetByID")
            If Not d.Populated Then
                ' False converts to 0, meaning no matching status.
                Return False
            Else
                Return CLng(row("ProjectStatusKey"))
            End If
        End If
    End Function

    ''' <summary>
    ''' Blankness is tested on u.OverrideBlank's result instead of Len, unlike the lookups above.
    ''' The ID is capped at 30 characters.
    ''' </summary>
    Public Function validProjectBillingStatus(companyKey As Long, projectBillingStatus As String, Optional overrideIfBlank As Long = -1) As Long
        If u.OverrideBlank(projectBillingStatus).Length = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@ProjectBillingStatusID", Left(projectBillingStatus.Trim, 30))
            d.ExecNonQuery("sptProjectBillingStatusValid")
            ' The return value is not tested for > 0 here. It goes through u.OverrideNull with a
            ' 0L fallback, so a negative return value is passed straight back to the caller.
            Return u.OverrideNull(d.ReturnValue, 0L)
        End If
    End Function

    ''' <summary>
    ''' The match is case-insensitive, so "EMAIL" gives 3. An empty string gives -1 and any other
    ''' text gives -2, which lets callers tell a missing value from a bad one.
    ''' </summary>
    Public Function validContactMethod(value As String) As Integer
        Select Case value.ToLower
            Case ""
                Return -1
            Case "phone"
                Return 1
            Case "fax"
                Return 2
            Case "email"
                Return 3
            Case "mail"
                Return 4
            Case Else
                Return -2
        End Select
    End Function

    ''' <summary>
    ''' The Long override is narrowed with CInt, so the default -1 comes back as Integer -1.
    ''' Matching is case-insensitive: "T&amp;M" and "Time and Materials" both give 1. Unknown text
    ''' gives 0.
    ''' </summary>
    Public Function validBillingMethod(value As String, Optional overrideIfBlank As Long = -1) As Integer
        If u.OverrideBlank(value).Length = 0 Then
            Return CInt(overrideIfBlank)
        Else
            Select Case value.ToLower
                Case "t&m", "time and materials"
                    Return 1
                Case "fixed fee"
                    Return 2
                Case "retainer"
                    Return 3
                Case Else
                    Return 0
            End Select
        End If
    End Function

    ''' <summary>
    ''' The match is case-sensitive, and there is no blank case. Empty or unrecognised text, and
    ''' "contemplating" in lower case, all fall to level 1.
    ''' </summary>
    Public Function validWWPLevel(value As String) As Integer
        Select Case value
            Case "Contemplating"
                Return 2
            Case "Planning"
                Return 3
            Case "Action"
                Return 4
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>
    ''' The match is case-sensitive and the codes run 0 to 5. Empty gives -1 and unknown text gives
    ''' -2, as in validContactMethod.
    ''' </summary>
    Public Function validOneInvoicePer(value As String) As Integer
        Select Case value
            Case ""
                Return -1
            Case "Project"
                Return 0
            Case "Client"
                Return 1
            Case "Parent Client"
                Return 2
            Case "Division"
                Return 3
            Case "Product"
                Return 4
            Case "Campaign"
                Return 5
            Case Else
                Return -2
        End Select
    End Function

    ''' <summary>
    ''' The line-grouping code depends on the invoice grouping and on whether hasLab is true for
    ''' "NewLayoutDesign". The same text can map differently in each of the four tables. For
    ''' example, "Project and Billing Item" under the old layout with InvoicePer 1 gives 3, but -2
    ''' under the new layout, where that label has no case.
    ''' </summary>
    Public Function validOneLinePer(InvoicePer As Integer, value As String, companyKey As Long) As Integer
        ' With the lab false and a negative InvoicePer, this stays 0. No inner table then matches,
        ' and only the four trailing labels can change the -2 default.
        Dim CalculatedInvoicePer As Integer
        Dim result As Integer = -2
        If hasLab(companyKey, 0, "NewLayoutDesign") Then
            ' New layout: per-project invoices (InvoicePer 0) use table 4 and every other grouping
            ' uses table 3. For example, InvoicePer 0 with "Invoice" gives 0.
            If InvoicePer = 0 Then
                CalculatedInvoicePer = 4
            Else
                CalculatedInvoicePer = 3
            End If
        Else
            If InvoicePer = 0 Then
                CalculatedInvoicePer = 1
            ElseIf InvoicePer > 0 Then
                CalculatedInvoicePer = 2
            End If
        End If
        ' An empty value gives -1 before any table is consulted. The trailing Select below cannot
        ' match "", so the -1 survives.
        If value.Length = 0 Then
            result = -1
        Else
            ' A label missing from the chosen table leaves result at -2. For example, "Task" in
            ' table 2 gives -2 even though it gives 1 in tables 1, 3 and 4.
            Select Case CalculatedInvoicePer
                Case 1
                    Select Case value
                        Case "Invoice"
                            result = 0
                        Case "Task"
                            result = 1
                        Case "Project and Task"
                            result = 1
                        Case "Service"
                            result = 2
                        Case "Project and Service"
                            result = 2
                        Case "Billing Item"
                            result = 3
                        Case "Billing Item and Item"
                            result = 8
                    End Select
                Case 2
                    Select Case value
                        Case "Project"
                            result = 0
                        Case "Project and Task"
                            result = 1
                        Case "Service"
                            result = 2
                        Case "Project and Service"
                            result = 2
                        Case "Project and Billing Item"
                            result = 3
                        Case "Project then Billing Item and Item"
                            result = 8
                    End Select
                Case 3
                    Select Case value
                        Case "Project"
                            result = 0
                        Case "Project and Task"
                            result = 1
                        Case "Task"
                            result = 1
                        Case "Service"
                            result = 2
                        Case "Project and Service"
                            result = 2
                        Case "Billing Item and Item"
                            result = 9
                        Case "Project then Billing Item and Item"
                            result = 8
                    End Select
                Case 4
                    Select Case value
                        Case "Invoice"
                            result = 0
                        Case "Project and Task"
                            result = 1
                        Case "Task"
                            result = 1
                        Case "Service"
                            result = 2
                        Case "Billing Item and Item"
                            result = 9
                        Case "Project then Billing Item and Item"
                            result = 8
                    End Select
            End Select
        End If
        ' These four labels are checked after the layout tables and override them in every layout
        ' and grouping. For example, "Billing Title" always gives 11, even when
        ' CalculatedInvoicePer is 0.
        Select Case value
            Case "Service/Item"
                result = 14
            Case "Billing Title"
                result = 11
            Case "Billing Title and Service"
                result = 12
            Case "Service and Billing Title"
                result = 13
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Numeric text is accepted directly only if it equals one of the codes 1–6, 9 or 10. "2.0"
    ''' passes and CInt turns it into 2. Other numbers, such as "7" or "-1", fall through to the
    ''' name table and end in Case Else as 0.
    ''' </summary>
    Public Function validRateFrom(value As String, Optional OverrideIfBlank As Long = -1) As Integer
        If IsNumeric(value) Then
            If CDbl(value) > 0 And (CDbl(value) = 1 Or CDbl(value) = 2 Or CDbl(value) = 3 Or CDbl(value) = 4 Or
                    CDbl(value) = 5 Or CDbl(value) = 6 Or CDbl(value) = 9 Or CDbl(value) = 10) Then Return CInt(value)
        End If
        ' Name matching is case-insensitive here, unlike validMarkupFrom. An empty string is not
        ' numeric, so it reaches this table and returns the override.
        Select Case value.ToLower
            Case ""
                Return CInt(OverrideIfBlank)
            Case "client"
                Return 1
            Case "project"
                Return 2
            Case "project user"
                Return 3
            Case "service"
                Return 4
            Case "service rate sheet"
                Return 5
            Case "task"
                Return 6
            Case "billing title"
                Return 9
            Case "billing title rate sheet"
                Return 10
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' The match is case-sensitive and has no numeric shortcut. "client" or "1" returns 0, not 1.
    ''' </summary>
    Public Function validMarkupFrom(value As String, Optional OverrideIfBlank As Long = -1) As Integer
        Select Case value
            Case ""
                Return CInt(OverrideIfBlank)
            Case "Client"
                Return 1
            Case "Project"
                Return 2
            Case "Item"
                Return 3
            Case "Item Rate Sheet"
                Return 4
            Case "Task"
                Return 5
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' The match is case-insensitive through ToUpper, so "misc" gives 1. Unknown forms give -1, and
    ''' valid1099Box relies on that to reject them.
    ''' </summary>
    Public Function valid1099Form(value As String) As Integer
        Select Case value.ToUpper
            Case "NONE"
                Return 0
            Case "MISC"
                Return 1
            Case "INT"
                Return 2
            Case Else
                Return -1
        End Select
    End Function

    ''' <summary>
    ''' Type1099 may be a form code (0–2) or a form name. Names are turned into codes through
    ''' valid1099Form, and anything outside 0–2 is rejected before the box check. For example,
    ''' ("07", "MISC") resolves to 1 and returns True, while ("04", "MISC") returns False.
    ''' </summary>
    Public Function valid1099Box(value As String, Type1099 As Object) As Boolean
        ' Numeric strings such as "1" take this branch. A fractional code such as 1.5 passes the
        ' range test but matches no Case below, so it returns False.
        If IsNumeric(Type1099) Then
            If Type1099 < 0 Or Type1099 > 2 Then Return False
        Else
            Type1099 = valid1099Form(CStr(Type1099))
            If Type1099 < 0 Then Return False
        End If
        Select Case Type1099
            Case 0
                ' For form 0 (NONE), only an empty box is valid.
                Select Case value
                    Case ""
                        Return True
                    ' The empty Case Else branches do not return. Unmatched boxes fall through to
                    ' the final Return False.
                    Case Else
                End Select
            Case 1
                Select Case value
                    ' Box numbers must be two-digit strings, so "7" does not match "07".
                    Case "01", "02", "03", "05", "06", "07", "08", "10", "13", "14"
                        Return True
                    Case Else
                End Select
            Case 2
                Select Case value
                    Case "01", "02", "03", "05", "06"
                        Return True
                    Case Else
                End Select
        End Select
        Return False
    End Function

    ''' <summary>
    ''' The match is exact and case-sensitive on the labels as written. Empty gives -1 and unknown
    ''' text gives -2.
    ''' </summary>
    Public Function validBillAtType(value As String) As Integer
        Select Case value
            Case ""
                Return -1
            Case "Gross"
                Return 0
            Case "Net"
                Return 1
            Case "Commisson Only"
                Return 2
            Case Else
                Return -2
        End Select
    End Function

    ''' <summary>
    ''' The ID is capped at 100 characters. A return value of 0 or below from sptUserValid is
    ''' reported as 0.
    ''' </summary>
    Public Function validUserID(companyKey As Long, userID As String, Optional overrideIfBlank As Long = -1) As Long
        If Len(userID) = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@UserID", Left(userID.Trim, 100))
            d.ExecNonQuery("sptUserValid")
            If d.ReturnValue > 0 Then
                Return d.ReturnValue
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' A positive localUserKey takes priority: the user is fetched by key and FullNameOrEmail is
    ''' ignored. Otherwise the trimmed name (up to 100 characters) is searched within companyKey.
    ''' The override is returned only when the name is blank and localUserKey is exactly 0.
    ''' </summary>
    Public Function validUser(companyKey As Long, FullNameOrEmail As String, Optional ByVal UserType As UserType = UserType.All,
            Optional overrideIfBlank As Long = -1, Optional localUserKey As Long = 0) As Long
        If Len(FullNameOrEmail) = 0 And localUserKey = 0 Then
            Return overrideIfBlank
        Else
            Dim rows As DataView
            If localUserKey > 0 Then
                d.RemoveParameters()
                d.AddParameter("@UserKey", SqlDbType.Int, localUserKey)
                rows = d.ExecuteDataView("sptUserGet")
            Else
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", companyKey)
                d.AddParameter("@FullName", Left(FullNameOrEmail.Trim, 100))
                rows = d.ExecuteDataView("sptUserGetByFullName")
            End If
            If Not d.Populated Then
                ' False converts to 0, meaning no user found.
                Return False
            Else
                ' The company filter is applied after the fetch. Contact matches OwnerCompanyKey
                ' and Employee matches CompanyKey. All tries CompanyKey first and only falls back
                ' to OwnerCompanyKey when that leaves no rows, so an employee match wins over a
                ' contact.
                Select Case UserType
                    Case UserType.Contact
                        rows.RowFilter = "OwnerCompanyKey = " & companyKey
                    Case UserType.Employee
                        rows.RowFilter = "CompanyKey = " & companyKey
                    Case UserType.All
                        rows.RowFilter = "CompanyKey = " & companyKey
                        If rows.Count = 0 Then rows.RowFilter = "OwnerCompanyKey = " & companyKey
                End Select
            End If
            If rows.Count > 0 Then
                ' When several rows pass the filter, the first row's UserKey is returned.
                Return u.OverrideNull(rows(0)("UserKey"), 0L)
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' A positive localCompanyKey fetches that company directly. Otherwise the name (trimmed,
    ''' capped at 100 characters) is searched among companies owned by companyKey. A blank name with
    ''' localCompanyKey 0 returns the override.
    ''' </summary>
    Public Function validCompanyName(companyKey As Long, CompanyName As String, Optional overrideIfBlank As Long = -1, Optional localCompanyKey As Long = 0) As Long
        If Len(CompanyName) = 0 And localCompanyKey = 0 Then
            Return overrideIfBlank
        Else
            Dim row As DataRow
            If localCompanyKey > 0 Then
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", localCompanyKey)
                row = d.ExecuteDataRow("sptCompanyGet")
                If d.Populated() Then
                    ' A company found by key is rejected with 0 unless its OwnerCompanyKey, passed
                    ' through u.OverrideBlank, equals companyKey. This keeps a direct key lookup
                    ' limited to companies owned by the caller's company.
                    If u.OverrideBlank(row("OwnerCompanyKey"), 0, "") <> companyKey Then Return False
                End If
            Else
                d.RemoveParameters()
                d.AddParameter("@OwnerCompanyKey", companyKey)
                d.AddParameter("@CompanyName", Left(CompanyName.Trim, 100))
                row = d.ExecuteDataRow("sptCompanyGetbyCompanyName")
            End If
            ' Both paths share this check. A missing row gives False, which converts to 0.
            If row Is Nothing Then
                Return False
            Else
                Return CLng(u.OverrideNull(row("CompanyKey")))
            End If
        End If
    End Function

End Class
