' Resolves names, codes and IDs from imported or entered records into database keys for the
' current company, and adds a few helpers for project rollups, colours, parent companies,
' currency, mobile redirects and user tokens. Most valid* functions follow one contract: blank
' input returns overrideIfBlank (default -1), input that matches nothing returns 0, and a match
' returns its key, so callers can tell "not supplied" from "supplied but unknown". Each lookup
' first calls d.RemoveParameters and then adds its own parameters, so calls through the shared d
' must not interleave. The lookups either read a key column from the first returned row, filter a
' fetched list in memory with DataView.RowFilter, or take d.ReturnValue.
Imports log4net
Imports System.Web
Imports System.Reflection
Imports Newtonsoft.Json

Partial Public Class Functions

#Region "Coersion: Returns WJKey if finds, otherwise created from lookup value OR throws error"

    ''' <summary>
    ''' Looks up a company owned by companyKey by its phone text; the result is 0 when no row comes
    ''' back, otherwise CompanyKey read through u.OverrideNull.
    ''' </summary>
    Public Function validCompanyPhone(ByVal companyKey As Int64, ByVal CompanyPhone As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        ' Len treats Nothing as length 0, so a Nothing phone is blank here. A phone of only spaces
        ' is not blank: it is trimmed to an empty string and still looked up.
        If Len(CompanyPhone) > 0 Then
            d.RemoveParameters()
            ' The phone is trimmed and then cut to 100 characters, so a 120-character value is
            ' matched on its first 100.
            d.AddParameter("@Phone", Left(CompanyPhone.Trim, 100))
            d.AddParameter("@OwnerCompanyKey", companyKey)
            Dim dr As DataRow = d.ExecuteDataRow("sptCompanyGetbyPhone")
            If dr Is Nothing Then
                Return 0
            Else
                Return u.OverrideNull(dr("CompanyKey"))
            End If
        Else
            Return overrideIfBlank
        End If
    End Function

    ''' <summary>
    ''' Same contract as validCompanyPhone, keyed on a field set ID cut to 50 characters and
    ''' returning FieldSetKey.
    ''' </summary>
    Public Function validFieldSetID(ByVal companyKey As Int64, ByVal FieldSetID As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If Len(FieldSetID) > 0 Then
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@FSID", Left(FieldSetID.Trim, 50))
            Dim dr As DataRow = d.ExecuteDataRow("spCF_tFieldSetGetByFSID")
            If dr Is Nothing Then
                Return 0
            Else
                Return u.OverrideNull(dr("FieldSetKey"))
            End If
        Else
            Return overrideIfBlank
        End If
    End Function

    ''' <summary>
    ''' Resolves a lead status name, cut to 100 characters, to LeadStatusKey for the company; blank
    ''' gives overrideIfBlank and no row gives 0.
    ''' </summary>
    Public Function validLeadStatusName(ByVal companyKey As Int64, ByVal LeadStatusName As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If Len(LeadStatusName) > 0 Then
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@LeadStatusName", Left(LeadStatusName.Trim, 100))
            Dim dr As DataRow = d.ExecuteDataRow("sptLeadStatusGetByName")
            If dr Is Nothing Then
                Return 0
            Else
                Return u.OverrideNull(dr("LeadStatusKey"))
            End If
        Else
            Return overrideIfBlank
        End If
    End Function

    ''' <summary>
    ''' Resolves a lead stage name to LeadStageKey with the same blank, not-found and truncation
    ''' rules as validLeadStatusName.
    ''' </summary>
    Public Function validLeadStageName(ByVal companyKey As Int64, ByVal LeadStageName As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If Len(LeadStageName) > 0 Then
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@LeadStageName", Left(LeadStageName.Trim, 100))
            Dim dr As DataRow = d.ExecuteDataRow("sptLeadStageGetByName")
            If dr Is Nothing Then
                Return 0
            Else
                Return u.OverrideNull(dr("LeadStageKey"))
            End If
        Else
            Return overrideIfBlank
        End If
    End Function

    ''' <summary>
    ''' Resolves a lead outcome name to LeadOutcomeKey, with the same blank, not-found and
    ''' 100-character rules.
    ''' </summary>
    Public Function validLeadOutcome(ByVal companyKey As Int64, ByVal LeadOutcome As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If Len(LeadOutcome) > 0 Then
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@LeadOutcome", Left(LeadOutcome.Trim, 100))
            Dim dr As DataRow = d.ExecuteDataRow("sptLeadOutcomeGetByName")
            If dr Is Nothing Then
                Return 0
            Else
                Return u.OverrideNull(dr("LeadOutcomeKey"))
            End If
        Else
            Return overrideIfBlank
        End If
    End Function

    ''' <summary>
    ''' Finds a lead either by an explicit localLeadKey or by subject. A positive localLeadKey takes
    ''' precedence over the subject. Only an empty subject together with localLeadKey = 0 counts as
    ''' blank.
    ''' </summary>
    Public Function validLeadSubject(ByVal companyKey As Int64, ByVal LeadSubject As String, Optional ByVal overrideIfBlank As Int64 = -1, Optional ByVal ContactCompanyKey As Int64 = -1, Optional ByVal localLeadKey As Int64 = 0) As Int64
        Dim dv As DataView
        If Len(LeadSubject) = 0 And localLeadKey = 0 Then
            Return overrideIfBlank
        ElseIf localLeadKey > 0 Then
            ' Key path: the lead is fetched by key and rejected with 0 when its CompanyKey differs
            ' from companyKey. A blank CompanyKey becomes 0 and so fails for any positive
            ' companyKey.
            d.RemoveParameters()
            d.AddParameter("@LeadKey", localLeadKey)
            dv = d.ExecuteDataView("sptLeadGet")
            If d.Populated Then
                If Not u.OverrideBlank(dv.Table.Rows(0)("CompanyKey"), 0) = companyKey Then
                    Return 0
                End If
            End If
        Else
            ' Subject path: the subject is trimmed, cut to 100 characters and looked up within
            ' companyKey. Several rows may come back.
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@LeadSubject", Left(LeadSubject.Trim, 100))
            dv = d.ExecuteDataView("sptLeadGetBySubject")
        End If
        ' This check covers both paths, so a key lookup that returned no rows also yields 0.
        If Not d.Populated Then
            Return 0
        End If
        ' A positive ContactCompanyKey keeps only the rows for that contact company. For example,
        ' with 5 it filters on "ContactCompanyKey = 5" and the first surviving row wins.
        If ContactCompanyKey > 0 Then
            dv.RowFilter = "ContactCompanyKey = " & ContactCompanyKey.ToString
        End If
        If dv.Count = 0 Then
            Return 0
        End If
        Return u.OverrideNull(dv(0)("LeadKey"), 0)
    End Function

    ''' <summary>
    ''' Finds a user lead by key or by full name, using the same precedence and company check as
    ''' validLeadSubject. The name is passed untrimmed and uncut, and the key comes from the single
    ''' row returned.
    ''' </summary>
    Public Function validUserLead(ByVal companyKey As Int64, ByVal FullNameOrEmail As String, Optional ByVal overrideIfBlank As Int64 = -1, Optional ByVal localUserLeadKey As Int64 = 0) As Int64
        Dim dr As DataRow
        If FullNameOrEmail.Length = 0 And localUserLeadKey = 0 Then
            Return overrideIfBlank
        ElseIf localUserLeadKey > 0 Then
            d.RemoveParameters()
            d.AddParameter("@UserLeadKey", localUserLeadKey)
            dr = d.ExecuteDataRow("sptUserLeadGet")
            If d.Populated Then
                If Not u.OverrideBlank(dr("CompanyKey"), 0) = companyKey Then
                    Return 0
                End If
            End If
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@FullName", FullNameOrEmail)
            dr = d.ExecuteDataRow("sptUserLeadGetByFullName")
        End If
        If Not d.Populated Then
            Return 0
        End If
        Return dr("UserLeadKey")
    End Function


    'Client related
    Public Function validClientDivision(ByVal companyKey As Int64, ByVal clientKey As Int64, ByVal ClientDivisionName As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        Dim dr As DataRow
        ' Division names are matched within both companyKey and clientKey. An empty name returns
        ' overrideIfBlank, and no row returns 0.
        If ClientDivisionName.Length = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@ClientKey", clientKey)
            d.AddParameter("@DivisionName", ClientDivisionName)
            dr = d.ExecuteDataRow("sptClientDivisionGetByName")
            If Not d.Populated Then
                Return 0
            End If
            Return dr("ClientDivisionKey")
        End If
    End Function

    ''' <summary>
    ''' Products are looked up under a client division, so a named product with no division key
    ''' returns 0 without querying. An empty product name still returns overrideIfBlank first.
    ''' </summary>
    Public Function validClientProduct(ByVal companyKey As Int64, ByVal clientKey As Int64, ByVal clientDivisionKey As Int64, ByVal ClientProductName As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        Dim dr As DataRow
        If ClientProductName.Length = 0 Then
            Return overrideIfBlank
        ElseIf (ClientProductName.Length > 0 And clientDivisionKey = 0) Then
            Return 0
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@ClientKey", clientKey)
            ' The division key goes through u.DBValue before it is passed as a parameter.
            d.AddParameter("@ClientDivisionKey", u.DBValue(clientDivisionKey))
            d.AddParameter("@ProductName", ClientProductName)
            dr = d.ExecuteDataRow("sptClientProductGetByName")
            If Not d.Populated Then
                Return 0
            End If
            Return dr("ClientProductKey")
        End If
    End Function


    ''' <summary>
    ''' Runs sptCMFolderAddValid for the user's folder name, cut to 200 characters, and entity.
    ''' d.ReturnValue is returned as it stands, so unlike validMarketingList a zero or negative
    ''' value passes through to the caller.
    ''' </summary>
    Public Function validFolderAdd(ByVal userKey As Int64, ByVal folderName As String, ByVal entity As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If Len(folderName) = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@UserKey", userKey)
            d.AddParameter("@FolderName", Left(folderName.Trim, 200))
            d.AddParameter("@Entity", entity)
            d.ExecNonQuery("sptCMFolderAddValid")
            Return d.ReturnValue
        End If
    End Function

    ''' <summary>
    ''' Resolves a marketing list name, cut to 500 characters, through the return value of
    ''' sptMarketingListValid. Any non-positive return is reported as 0.
    ''' </summary>
    Public Function validMarketingList(ByVal companyKey As Int64, ByVal listName As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If Len(listName) = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@ListName", Left(listName.Trim, 500))
            d.ExecNonQuery("sptMarketingListValid")
            If d.ReturnValue > 0 Then
                Return d.ReturnValue
            Else
                Return 0
            End If
        End If
    End Function

    Public Function validSecurityGroup(ByVal companyKey As Int64, ByVal securityGroup As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If securityGroup.Length = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@Active", 1)
            Dim dv As DataView = d.ExecuteDataView("sptSecurityGroupGetCompanyList")
            ' Single quotes are doubled for the RowFilter expression, so O'Neil becomes 'O''Neil'
            ' instead of ending the string literal early.
            dv.RowFilter = "GroupName = '" & securityGroup.Replace("'", "''") & "'"
            If dv.Count = 0 Then
                Return 0
            Else
                Return dv(0)("SecurityGroupKey")
            End If
        End If
    End Function

    Public Function validService(ByVal companyKey As Int64, ByVal serviceCode As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If serviceCode.Length = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@ServiceNameOrCode", serviceCode)
            d.ExecNonQuery("sptServiceValid")
            If d.ReturnValue > 0 Then
                Return d.ReturnValue
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Resolves a title by name or ID through sptTitleValid's return value; values of 0 or less are
    ''' reported as 0.
    ''' </summary>
    Public Function validTitle(ByVal companyKey As Int64, ByVal titleNameOrID As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If titleNameOrID.Length = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@TitleNameOrID", titleNameOrID)
            d.ExecNonQuery("sptTitleValid")
            If d.ReturnValue > 0 Then
                Return d.ReturnValue
            Else
                Return 0
            End If
        End If
    End Function


    ''' <summary>
    ''' Resolves a skill name, trimmed and cut to 300 characters, through sptSkillValid's return
    ''' value, mapping anything not above 0 to 0.
    ''' </summary>
    Public Function validSkill(ByVal companyKey As Int64, ByVal skillName As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If Len(skillName) = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@SkillName", Left(skillName.Trim, 300))
            d.ExecNonQuery("sptSkillValid")
            If d.ReturnValue > 0 Then
                Return d.ReturnValue
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Looks up a purchase order by number, optionally restricted to one POKind. The parameter
    ''' order puts restrictToKind before overrideIfBlank, which is unlike the other valid*
    ''' functions, so callers must pass them positionally in that order.
    ''' </summary>
    Public Function validPurchaseOrder(ByVal companyKey As Int64, ByVal purchaseOrderNumber As String, Optional ByVal restrictToKind As Integer = 0, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If purchaseOrderNumber.Length = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@PurchaseOrderNumber", purchaseOrderNumber)
            Dim dv As DataView = d.ExecuteDataView("sptPurchaseOrderValid")
            If d.Populated Then
                ' The default restrictToKind of 0 still filters, keeping only POKind = 0 rows.
                ' Only a negative value such as -1 turns the filter off, so the first row of any
                ' kind is returned.
                If Not restrictToKind < 0 Then
                    dv.RowFilter = "POKind = " & u.OverrideBlank(restrictToKind, 0)
                End If
                If dv.Count > 0 Then
                    Return dv(0)("PurchaseOrderKey")
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End If

    End Function


    ''' <summary>
    ''' Resolves a spec sheet ID to the first row's SpecSheetKey; an unpopulated result or an empty
    ''' view gives 0.
    ''' </summary>
    Public Function validSpecSheet(ByVal companyKey As Int64, ByVal id As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If id.Length = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@ID", id)
            Dim dv As DataView = d.ExecuteDataView("sptSpecSheetValid")
            If d.Populated Then
                If dv.Count > 0 Then
                    Return dv(0)("SpecSheetKey")
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Finds a journal entry by number within the company and returns JournalEntryKey from the
    ''' single row, or 0 when d.Populated is false.
    ''' </summary>
    Public Function validJournalEntry(ByVal companyKey As Int64, ByVal journalNumber As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If journalNumber.Length = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@JournalNumber", journalNumber)
            d.AddParameter("@CompanyKey", companyKey)
            Dim dr As DataRow = d.ExecuteDataRow("sptJournalEntryGet")
            If d.Populated Then
                Return dr("JournalEntryKey")
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Loads the company's purchase order types and matches PurchaseOrderTypeName exactly in
    ''' memory, with quotes doubled for RowFilter.
    ''' </summary>
    Public Function validPurchaseOrderType(ByVal companyKey As Int64, ByVal purchaseOrderTypeName As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If purchaseOrderTypeName.Length = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            Dim dv As DataView = d.ExecuteDataView("sptPurchaseOrderTypeGetList")
            If d.Populated Then
                dv.RowFilter = "PurchaseOrderTypeName = '" & purchaseOrderTypeName.Replace("'", "''") & "'"
                If dv.Count > 0 Then
                    Return dv(0)("PurchaseOrderTypeKey")
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Purchase order line types are field sets associated with PO_Detail under the company, and
    ''' the match is by FieldSetName.
    ''' </summary>
    Public Function validPurchaseOrderLineType(ByVal companyKey As Int64, ByVal lineTypeName As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        ' "General" is handled like a blank value and returns overrideIfBlank. The comparison is
        ' case-sensitive, so "general" is still looked up.
        If lineTypeName.Length = 0 Or lineTypeName = "General" Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@OwnerEntityKey", companyKey)
            d.AddParameter("@AssociatedEntity", "PO_Detail")
            Dim dv As DataView = d.ExecuteDataView("spCF_tFieldSetGetList")
            If d.Populated Then
                dv.RowFilter = "FieldSetName = '" & lineTypeName.Replace("'", "''") & "'"
                If dv.Count > 0 Then
                    Return dv(0)("FieldSetKey")
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End If

    End Function

    Public Function validCheckMethod(ByVal companyKey As Int64, ByVal checkMethod As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If checkMethod.Length = 0 Then
            Return overrideIfBlank
        Else
            ' Assigning to the function name sets the result without returning, so every path that
            ' finds no match ends with 0.
            validCheckMethod = 0
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            Dim dv As DataView = d.ExecuteDataView("sptCheckMethodGetList")
            If d.Populated Then
                dv.RowFilter = "CheckMethod = '" & checkMethod.Replace("'", "''") & "'"
                If dv.Count > 0 Then
                    validCheckMethod = dv(0)("CheckMethodKey")
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Matches a standard text by TextName against the company's full list and returns
    ''' StandardTextKey of the first match, or 0.
    ''' </summary>
    Public Function validStandardText(ByVal companyKey As Int64, ByVal standardTextName As String, Optional ByVal overrideIfBlank As Int64 = -1) As Int64
        If standardTextName.Length = 0 Then
            Return overrideIfBlank
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            Dim dv As DataView = d.ExecuteDataView("sptStandardTextGetList")
            If d.Populated Then
                dv.RowFilter = "TextName = '" & standardTextName.Replace("'", "''") & "'"
                If dv.Count > 0 Then
                    Return dv(0)("StandardTextKey")
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Normalises credit card transaction type aliases without regard to case; for example "dr"
    ''' gives "Debit" and "pymt" gives "Payment". Unknown text gives an empty string, and value must
    ''' not be Nothing because ToUpper is called on it.
    ''' </summary>
    Public Function validCCTransType(ByVal value As String) As String
        Select Case value.ToUpper
            Case "DEBIT", "DR"
                Return "Debit"
            Case "CREDIT", "CR"
                Return "Credit"
            Case "PAYMENT", "PMT", "PYMT"
                Return "Payment"
            Case "FI FEE"
                Return "FI Fee"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Maps traffic-light colour words to taskStatus values, accepting the spelling "YELLO" as
    ''' well. Any other word returns -1.
    ''' </summary>
    Public Function validTaskStatus(ByVal value As String) As Integer
        Select Case value.ToUpper
            Case "GREEN"
                Return taskStatus.InProcess
            Case "YELLOW", "YELLO"
                Return taskStatus.Alert
            Case "RED"
                Return taskStatus.Stop
            Case Else
                Return -1
        End Select
    End Function

#End Region

#Region "Project Rollups"


    Public Enum ProjectRollupTranType
        Activity
        Expense
        Task
        Time
        Purchase
        Advance
        Journal
        CreditCard
    End Enum


    ''' <summary>
    ''' Updates rollups either per project or company-wide. A non-empty sProjectKeys takes
    ''' precedence, and lCompanyKey is then ignored.
    ''' </summary>
    Public Sub ProjectRollup(ByVal lCompanyKey As Int64, ByVal sProjectKeys As String, ByVal TranType As ProjectRollupTranType, ByVal iBaseRollup As Integer, ByVal iApproved As Integer, ByVal iUnbilled As Integer, ByVal iWriteOff As Integer, Optional ByVal iCompanyActiveOnly As Integer = 1, Optional ByVal iCompanyPurchasingOnly As Integer = 0)
        ' Keys are pipe-separated; for example "12||abc|34" runs sptProjectRollupUpdate for 12 and
        ' 34 and skips the empty and non-numeric parts.
        Dim projectKeys As String() = Split(sProjectKeys, "|")
        If Len(sProjectKeys) > 0 Then
            Dim lProjectKey As Int64
            Dim sProjectKey As String
            For Each sProjectKey In projectKeys
                If Len(sProjectKey) > 0 Then
                    If IsNumeric(sProjectKey) Then
                        lProjectKey = CLng(sProjectKey)
                        ' The 600 timeout and the parameters are set again before each call,
                        ' because d.RemoveParameters clears the previous project's parameters.
                        d.CommandTimeOut = 600
                        d.RemoveParameters()
                        d.AddParameter("@ProjectKey", lProjectKey)
                        d.AddParameter("@TranType", TranType)
                        d.AddParameter("@BaseRollup", iBaseRollup)
                        d.AddParameter("@Approved", iApproved)
                        d.AddParameter("@Unbilled", iUnbilled)
                        d.AddParameter("@WriteOff", iWriteOff)
                        d.ExecNonQuery("sptProjectRollupUpdate")
                    End If
                End If
            Next
        Else
            ' With no project keys, a positive company key rolls up that one company, filtered by
            ' the active-only and purchasing-only flags.
            If lCompanyKey > 0 Then
                d.CommandTimeOut = 600
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", lCompanyKey)
                d.AddParameter("@ActiveOnly", iCompanyActiveOnly)
                d.AddParameter("@PurchasingOnly", iCompanyPurchasingOnly)
                d.ExecNonQuery("sptProjectRollupUpdateCompany")
            End If
            ' -1 sends DBNull as @CompanyKey to the same company procedure. Zero and other
            ' negative keys do nothing.
            If lCompanyKey = -1 Then
                d.CommandTimeOut = 600
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", DBNull.Value)
                d.AddParameter("@ActiveOnly", iCompanyActiveOnly)
                d.AddParameter("@PurchasingOnly", iCompanyPurchasingOnly)
                d.ExecNonQuery("sptProjectRollupUpdateCompany")
            End If

        End If

    End Sub

#End Region

#Region "Color"

    ''' <summary>
    ''' Rejects pure black and pure white, matched without regard to case, and accepts any other
    ''' non-empty text without checking its format. An empty string returns False because the
    ''' function's result is never assigned on that path.
    ''' </summary>
    Function IsValidColor(ByRef CompanyKey As Int64, ByVal ProjectColor As String) As Boolean
        If ProjectColor <> "" Then
            Select Case UCase(ProjectColor)
                Case "#000000", "#FFFFFF"
                    IsValidColor = False
                    Exit Function
            End Select
            IsValidColor = True
        End If
        Exit Function
    End Function

#End Region

#Region "Company Module - Applies to Many Modules"

    ''' <summary>
    ''' Returns the company's ParentCompanyKey, or 0 when it has none. If no company row is found,
    ''' the function ends without a Return and so yields 0.
    ''' </summary>
    Public Function GetParentCompanyKey(ByVal CompanyKey As Int64, Optional ByVal IncludeSelf As Boolean = False) As Int64
        Dim dr As DataRow = GetCompanyRow(CompanyKey)
        Dim pck As Int64
        If Not IsNothing(dr) Then
            pck = u.OverrideNull(dr("ParentCompanyKey"), 0)
            ' With IncludeSelf, a top-level company returns its own key only when
            ' sptCompanyGetChildren returns rows, meaning it heads a group. A standalone company
            ' still returns 0.
            If pck = 0 And IncludeSelf Then
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", CompanyKey)
                Dim dv As DataView = d.ExecuteDataView("sptCompanyGetChildren")
                If d.Populated Then
                    Return CompanyKey
                End If
            End If
            Return pck
        End If
    End Function


#End Region

#Region " Multi-Currency "

    ''' <summary>
    ''' Returns sptCurrencyValid's return value unchanged. There is no blank handling or mapping to
    ''' 0, unlike the valid* lookups above.
    ''' </summary>
    Public Function validCurrency(ByVal companyKey As Int64, ByVal currencyID As String) As Int64
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        d.AddParameter("@CurrencyID", currencyID)
        d.ExecNonQuery("sptCurrencyValid")
        Return d.ReturnValue
    End Function

    ''' <summary>
    ''' Any non-zero return value from spMultiCurrencyEnabled counts as enabled.
    ''' </summary>
    Public Function multiCurrencyEnabled(ByVal companyKey As Int64) As Boolean
        'Call the validation function to find out if it is enabled
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        d.ExecNonQuery("spMultiCurrencyEnabled")
        Return (d.ReturnValue <> 0)
    End Function

#End Region

#Region "Platinum"

    ''' <summary>
    ''' Each member selects a route in platinumRedirect's Select Case. Every member except Activity
    ''' also gets an "aid=" prefix.
    ''' </summary>
    Public Enum redirectEntity
        Activity
        Expense
        Estimate
        Task
        Meeting
        Time
        PurchaseOrder
        ProjectRequest
    End Enum


    ''' <summary>
    ''' Redirects the response to the mobile app when hasLab allows it for the company; otherwise it
    ''' returns without redirecting. approvalPage is accepted but not read.
    ''' </summary>
    Public Sub platinumRedirect(ByVal companyKey As Int64, ByRef moduleResponse As HttpResponse, Optional entity As redirectEntity = redirectEntity.Activity, Optional entityKey As Int64 = 0, Optional approvalPage As Boolean = False, Optional optionalParms As String = "")
        Dim mobilePathLadder As String = "../platinum/"
        Dim url As String = ""
        Dim parmString As String = ""
        Dim AndAR As String = ""
        Dim redirect As Boolean = hasLab(companyKey, "platRedirectMobile")
        If entity = redirectEntity.ProjectRequest Then
            ' Project requests may redirect under either platRedirectMobile or platProjectRequest,
            ' while every other entity needs platRedirectMobile.
            If Not (hasLab(companyKey, "platRedirectMobile") Or hasLab(companyKey, "platProjectRequest")) Then
                Exit Sub
            End If
        Else
            If Not hasLab(companyKey, "platRedirectMobile") Then
                Exit Sub
            End If
        End If

        ' A development InstallLocation points the base path at ../../WJApp/ instead of
        ' ../platinum/.
        If u.GetAppSetting("InstallLocation").ToLower = "development" Then
            mobilePathLadder = "../../WJApp/"
        End If


        If entityKey > 0 Then
            url = "k=" & entityKey.ToString
        End If

        If entity <> redirectEntity.Activity Then
            parmString = "aid="
        End If

        ' Both "=" and ":" are percent-encoded as %3A and "," as %2C, and the whole value is
        ' wrapped in %7B and %7D, which are encoded braces. For example, "a=1,b=2" becomes
        ' io=%7Ba%3A1%2Cb%3A2%7D.
        optionalParms = optionalParms.Replace("=", "%3A").Replace(":", "%3A").Replace(",", "%2C")
        If optionalParms.Length Then
            optionalParms = "io=%7B" & optionalParms & "%7D"
            ' The io parameter is added only when an entity key has already produced url. With
            ' entityKey 0, optionalParms is encoded but never used.
            If url.Length Then
                url = url & "&" & optionalParms
            End If
        End If


        Select Case entity
            Case redirectEntity.Activity
                parmString = parmString & "cm.activities.edit"
            Case redirectEntity.Expense
                parmString = parmString & "user.expenses.edit"
            Case redirectEntity.Estimate
                parmString = parmString & "projects.estimates.edit"
            Case redirectEntity.Task
                parmString = parmString & "projects.production.assignment"
            Case redirectEntity.Meeting
                parmString = parmString & "user.meeting"
            Case redirectEntity.Time
                parmString = parmString & "approvals.timesheets.edit"
            Case redirectEntity.PurchaseOrder
                parmString = parmString & "approvals.purchaseorders.list"
            Case redirectEntity.ProjectRequest
                parmString = parmString & "projects.request.edit"
        End Select
        ' Worked example: Expense with key 42 and optionalParms "a=1" yields
        ' ../platinum/?aid=user.expenses.edit&k=42&io=%7Ba%3A1%7D.
        If parmString.Length > 0 Or url.Length > 0 Then
            mobilePathLadder = mobilePathLadder & "?"
        End If
        If parmString.Length > 0 And url.Length > 0 Then
            AndAR = "&"
        End If
        ' HttpResponse.Redirect with a single argument ends the current response, so code after
        ' this call does not run.
        moduleResponse.Redirect(mobilePathLadder & parmString & AndAR & url)
    End Sub


    ''' <summary>
    ''' Builds a private token from the current ticks, the user key and the company key, and derives
    ''' the public token from it with u.ComputeHash. Both are stored for the user through
    ''' sptUserPreferenceUpdateToken, and only the public token is returned.
    ''' </summary>
    Public Function CreateUserToken(ByVal UserKey As Int64, ByVal CompanyKey As Int64) As String
        ' Now.Ticks makes each token differ between calls for the same user and company.
        Dim UserToken As String = u.Encrypt(Now.Ticks & "|" & UserKey & "|" & CompanyKey, True, True)
        Dim publicUserToken As String = u.ComputeHash(UserToken)
        d.RemoveParameters()
        d.AddParameter("UserKey", UserKey)
        d.AddParameter("PrivateUserToken", UserToken)
        d.AddParameter("PublicUserToken", publicUserToken)
        d.ExecNonQuery("sptUserPreferenceUpdateToken")
        Return publicUserToken
    End Function

#End Region

End Class
