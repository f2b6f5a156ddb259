' Provides lookups, validations, audit logging and dropdown markup for projects, tasks, users,
' companies and accounting defaults, as part of the partial Functions class. Most methods share
' the data object d in the same way: they clear its parameters, add their own, run one stored
' procedure, then read d.ReturnValue, d.Populated or the returned row, with u converting values
' and building dropdown markup. Because d is shared, each call replaces the previous call's
' parameters and results, so a caller must read one result before making the next call on d. Most
' Valid* functions turn a typed number or ID into a key, returning OverrideIfBlank for empty input
' and 0 when the procedure gives no positive key.
Imports System.Math
Imports System.Net.Mail

Imports GALTEVIO.Framework.EDI

Partial Public Class Functions

#Region "  Validation & Business Rules  "

    ''' <summary>
    ''' Returns True when the text holds any of six characters: ampersand, plus, question mark,
    ''' comma, single quote or double quote. Nothing and empty strings return False before any
    ''' search. InStr is 1-based and returns 0 when the character is absent, so "A&amp;B" gives 2
    ''' and returns True. Because VB's Or does not short-circuit, all six searches run even after a
    ''' match.
    ''' </summary>
    Public Function HasSpecialCharacters(ByVal sVal As String) As Boolean
        If sVal Is Nothing Then Return False
        If sVal.Length = 0 Then Return False

        If InStr(1, sVal, "&") > 0 Or _
            InStr(1, sVal, "+") > 0 Or _
            InStr(1, sVal, "?") > 0 Or _
            InStr(1, sVal, ",") > 0 Or _
            InStr(1, sVal, "'") > 0 Or _
            InStr(1, sVal, """") > 0 Then
            Return True
        End If

        Return False
    End Function

#End Region


    Public Sub SetTaskOrder(ByVal ProjectKey As Int64)
    End Sub


#Region "  Local 'Get' Methods  "

    ''' <summary>
    ''' The right comes back as the procedure's return value rather than as a row, and u.DBBool
    ''' converts that value to Boolean.
    ''' </summary>
    Public Function GetUserRight(ByVal UserKey As Int64, ByVal RightID As String) As Boolean
        d.RemoveParameters()
        d.AddParameter("@UserKey", SqlDbType.Int, UserKey)
        d.AddParameter("@RightID", RightID)
        d.ExecNonQuery("sptUserGetRight")
        Return u.DBBool(d.ReturnValue)
    End Function


    ''' <summary>
    ''' The name is sent as VarChar(50). When d.Populated is false the function returns Nothing,
    ''' which is 0 for Int64, so callers must treat 0 as "company not found".
    ''' </summary>
    Public Function GetCompanyKey(ByVal CompanyName As String) As Int64
        d.RemoveParameters()
        d.AddParameter("@CompanyName", SqlDbType.VarChar, 50, CompanyName)
        d.ExecNonQuery("sptCompanyGetKey")
        If d.Populated Then
            Return u.DBValue(d.ReturnValue)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Each call builds a new ScheduleMgr and schedules the whole project. setBudgetTaskKeys is
    ''' passed straight through to ScheduleProject.
    ''' </summary>
    Public Sub RescheduleProject(ByVal ProjectKey As Int64, Optional ByVal s As DBSession = Nothing, Optional ByVal setBudgetTaskKeys As Boolean = False)
        Dim scheduleManager As New ScheduleMgr
        scheduleManager.ScheduleProject(ProjectKey, setBudgetTaskKeys)
        scheduleManager = Nothing
    End Sub
    ''' <summary>
    ''' Delegates to TaskUserHour.recalcProjectBuckets and fixes its last two arguments to False and
    ''' an empty string. Only forceRecalc can be chosen by the caller.
    ''' </summary>
    Public Sub recalcProjectAssignmentBuckets(ByVal projectKey As Int64, ByVal companyKey As Int64, ByVal userKey As Int64, Optional ByVal forceRecalc As Boolean = False)
        TaskUserHour.recalcProjectBuckets(projectKey, companyKey, userKey, forceRecalc, False, "")
    End Sub

    ''' <summary>
    ''' Writes one row through sptActionLogInsert, taking the company key, the user name (ActionBy)
    ''' and the user key from the session. ActionDate is the current time converted to UTC, so log
    ''' times do not depend on the server's time zone. When the optional ProjectKey and CampaignKey
    ''' are omitted they are 0 (Nothing for Int64) and pass through u.OverrideBlank before they are
    ''' sent.
    ''' </summary>
    Public Sub LogEvent(ByVal s As DBSession, ByVal Entity As String _
        , ByVal EntityKey As Int64, ByVal Action As String, Optional ByVal ProjectKey As Int64 = Nothing _
        , Optional ByVal Comments As String = "", Optional ByVal Reference As String = "" _
        , Optional ByVal SourceCompanyID As String = "", Optional ByVal CampaignKey As Int64 = Nothing)
        d.RemoveParameters()
        d.AddParameter("@Entity", Entity)
        d.AddParameter("@EntityKey", EntityKey)
        d.AddParameter("@CompanyKey", s.CompanyKey)
        d.AddParameter("@ProjectKey", u.OverrideBlank(ProjectKey, Nothing, ""))
        d.AddParameter("@Action", Action)
        d.AddParameter("@ActionDate", Now.ToUniversalTime)
        d.AddParameter("@ActionBy", s.UserName)
        d.AddParameter("@Comments", u.OverrideBlank(Comments, String.Empty))
        d.AddParameter("@Reference", u.OverrideBlank(Reference, String.Empty))
        d.AddParameter("@SourceCompanyID", u.OverrideBlank(SourceCompanyID, String.Empty))
        d.AddParameter("@UserKey", s.UserKey)
        d.AddParameter("@CampaignKey", u.OverrideBlank(CampaignKey, Nothing, ""))
        d.ExecNonQuery("sptActionLogInsert")
    End Sub
    ''' <summary>
    ''' This overload has no session, so CompanyKey and ActionBy are sent as DBNull and only the
    ''' user key identifies who acted. VB picks it over the three-key overload because its second
    ''' argument is a String, so LogEvent(5, "Task", 9, "Add") resolves here.
    ''' </summary>
    Public Sub LogEvent(ByVal UserKey As Int64, ByVal Entity As String _
        , ByVal EntityKey As Int64, ByVal Action As String, Optional ByVal ProjectKey As Int64 = Nothing _
        , Optional ByVal Comments As String = "", Optional ByVal Reference As String = "" _
        , Optional ByVal SourceCompanyID As String = "", Optional ByVal CampaignKey As Int64 = Nothing)
        d.RemoveParameters()
        d.AddParameter("@Entity", Entity)
        d.AddParameter("@EntityKey", EntityKey)
        d.AddParameter("@CompanyKey", DBNull.Value)
        d.AddParameter("@ProjectKey", u.OverrideBlank(ProjectKey, Nothing, ""))
        d.AddParameter("@Action", Action)
        d.AddParameter("@ActionDate", Now.ToUniversalTime)
        d.AddParameter("@ActionBy", DBNull.Value)
        d.AddParameter("@Comments", u.OverrideBlank(Comments, String.Empty))
        d.AddParameter("@Reference", u.OverrideBlank(Reference, String.Empty))
        d.AddParameter("@SourceCompanyID", u.OverrideBlank(SourceCompanyID, String.Empty))
        d.AddParameter("@UserKey", UserKey)
        d.AddParameter("@CampaignKey", u.OverrideBlank(CampaignKey, Nothing, ""))
        d.ExecNonQuery("sptActionLogInsert")
    End Sub
    ''' <summary>
    ''' This overload takes an explicit company key and user key. ActionBy is still sent as DBNull
    ''' because no user name is available.
    ''' </summary>
    Public Sub LogEvent(ByVal companyKey As Int64, ByVal userKey As Int64, ByVal Entity As String _
        , ByVal EntityKey As Int64, ByVal Action As String, Optional ByVal ProjectKey As Int64 = Nothing _
        , Optional ByVal Comments As String = "", Optional ByVal Reference As String = "" _
        , Optional ByVal SourceCompanyID As String = "", Optional ByVal CampaignKey As Int64 = Nothing)
        d.RemoveParameters()
        d.AddParameter("@Entity", Entity)
        d.AddParameter("@EntityKey", EntityKey)
        d.AddParameter("@CompanyKey", companyKey)
        d.AddParameter("@ProjectKey", u.OverrideBlank(ProjectKey, Nothing, ""))
        d.AddParameter("@Action", Action)
        d.AddParameter("@ActionDate", Now.ToUniversalTime)
        d.AddParameter("@ActionBy", DBNull.Value)
        d.AddParameter("@Comments", u.OverrideBlank(Comments, String.Empty))
        d.AddParameter("@Reference", u.OverrideBlank(Reference, String.Empty))
        d.AddParameter("@SourceCompanyID", u.OverrideBlank(SourceCompanyID, String.Empty))
        d.AddParameter("@UserKey", userKey)

        d.AddParameter("@CampaignKey", u.OverrideBlank(CampaignKey, Nothing, ""))
        d.ExecNonQuery("sptActionLogInsert")
    End Sub

    ''' <summary>
    ''' Most account types read one column from the company's preference row (sptPreferenceGet).
    ''' Expense and Sales call their own procedures instead. A type that matches no Case returns
    ''' "???", while a type whose procedure returns no row returns "". Callers can therefore tell an
    ''' unsupported type apart from a missing setting.
    ''' </summary>
    Public Function DefaultAccountNumber(ByVal CompanyKey As Int64, ByVal AccountType As DefaultAccountType, Optional ByVal ContactKey As Int64 = Nothing _
            , Optional ByVal ItemKey As Int64 = Nothing) As String
        d.RemoveParameters()
        Select Case AccountType
            Case DefaultAccountType.AdvanceBilling
                d.AddParameter("@CompanyKey", CompanyKey)
                Dim dr As DataRow = d.ExecuteDataRow("sptPreferenceGet")
                If d.Populated Then
                    Return u.OverrideNull(dr("AdvBillAccountNumber"))
                Else
                    Return ""
                End If
            Case DefaultAccountType.AP
                d.AddParameter("@CompanyKey", CompanyKey)
                Dim dr As DataRow = d.ExecuteDataRow("sptPreferenceGet")
                If d.Populated Then
                    Return u.OverrideNull(dr("DefaultAPAccountNumber"))
                Else
                    Return ""
                End If
            Case DefaultAccountType.AR
                d.AddParameter("@CompanyKey", CompanyKey)
                Dim dr As DataRow = d.ExecuteDataRow("sptPreferenceGet")
                If d.Populated Then
                    Return u.OverrideNull(dr("DefaultARAccountNumber"))
                Else
                    Return ""
                End If
            Case DefaultAccountType.Cash
                d.AddParameter("@CompanyKey", CompanyKey)
                Dim dr As DataRow = d.ExecuteDataRow("sptPreferenceGet")
                If d.Populated Then
                    Return u.OverrideNull(dr("DefaultCashAccountNumber"))
                Else
                    Return ""
                End If
            ' The expense lookup is keyed by vendor (ContactKey) and item only; CompanyKey is not
            ' sent.
            Case DefaultAccountType.Expense
                d.AddParameter("@VendorKey", ContactKey)
                d.AddParameter("@ItemKey", ItemKey)
                Dim dr As DataRow = d.ExecuteDataRow("spGetDfltExpenseGLAcct")
                If d.Populated Then

                    ' The nested OverrideNull calls prefer the item's account, then the vendor's,
                    ' then the company's. For example, a null item account with vendor account
                    ' "5000" returns "5000".
                    Return u.OverrideNull(dr("ItemAcctNum"), u.OverrideNull(dr("VendorAcctNum"), u.OverrideNull(dr("CompanyAcctNum"))))
                Else
                    Return ""
                End If
            Case DefaultAccountType.PurchaseDiscounts
                d.AddParameter("@CompanyKey", CompanyKey)
                Dim dr As DataRow = d.ExecuteDataRow("sptPreferenceGet")
                If d.Populated Then
                    Return u.OverrideNull(dr("DiscountAccountNumber"))
                Else
                    Return ""
                End If
            ' The sales lookup sends both the company and the client (ContactKey) to its
            ' procedure.
            Case DefaultAccountType.Sales
                d.AddParameter("@CompanyKey", CompanyKey)
                d.AddParameter("@ClientKey", ContactKey)
                Dim dr As DataRow = d.ExecuteDataRow("spGetDfltSalesGLAcct")
                If d.Populated Then
                    Return u.OverrideNull(dr("AccountNumber"))
                Else
                    Return ""
                End If
            Case DefaultAccountType.UnappliedCash
                d.AddParameter("@CompanyKey", CompanyKey)
                Dim dr As DataRow = d.ExecuteDataRow("sptPreferenceGet")
                If d.Populated Then
                    Return u.OverrideNull(dr("UnappliedCashAccountNumber"))
                Else
                    Return ""
                End If
            Case DefaultAccountType.WriteOff
                d.AddParameter("@CompanyKey", CompanyKey)
                Dim dr As DataRow = d.ExecuteDataRow("sptPreferenceGet")
                If d.Populated Then
                    Return u.OverrideNull(dr("WriteOffAccountNumber"))
                Else
                    Return ""
                End If
            Case DefaultAccountType.WIPExpense
                d.AddParameter("@CompanyKey", CompanyKey)
                Dim dr As DataRow = d.ExecuteDataRow("sptPreferenceGet")
                If d.Populated Then
                    Return u.OverrideNull(dr("WIPExpenseAssetAccountNumber"))
                Else
                    Return ""
                End If
            Case Else
                Return "???"
        End Select
    End Function

    ''' <summary>
    ''' Takes the class ID from the project first and falls back to the company default. For
    ''' example, with lProjectKey 0 (Nothing) the project query is skipped and the preference row
    ''' supplies the value. If neither source has one, the result is "".
    ''' </summary>
    Public Function DefaultClassID(ByVal lCompanyKey As Int64, Optional ByVal lProjectKey As Int64 = Nothing) As String
        Dim dr As DataRow
        Dim sClassID As String = ""
        ' Comparing with Nothing compares with 0 here, so only positive project keys are looked
        ' up.
        If lProjectKey > Nothing Then
            d.RemoveParameters()
            d.AddParameter("@ProjectKey", lProjectKey)
            dr = d.ExecuteDataRow("sptProjectGetBasic")
            If d.Populated Then
                sClassID = u.OverrideNull(dr("ClassID"), "")
            End If
        End If
        ' Len of an empty string is 0, which equals Nothing, so the company default is read only
        ' when the project gave no class ID.
        If Len(sClassID) = Nothing Then
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", lCompanyKey)
            dr = d.ExecuteDataRow("sptPreferenceGet")
            If d.Populated Then
                sClassID = u.OverrideNull(dr("DefaultClassID"), "")
            End If
        End If
        DefaultClassID = sClassID
    End Function

    ''' <summary>
    ''' Returns HTML option markup for status codes 1 to 5. IncludeAllOption adds an extra value 0,
    ''' "All Statuses", at the top. StatusName maps 0 to "???".
    ''' </summary>
    Public Function StatusList(Optional ByVal IncludeAllOption As Boolean = False) As String

        If IncludeAllOption Then
            StatusList = "<option value='0'>All Statuses</option>" & _
                "<option value='1'>Not Sent For Approval</option>" & _
                "<option value='2'>Sent for Approval</option>" & _
                "<option value='3'>Rejected</option>" & _
                "<option value='4'>Approved</option>" & _
                "<option value='5'>Posted</option>"
        Else
            StatusList = "<option value='1'>Not Sent For Approval</option>" & _
                "<option value='2'>Sent for Approval</option>" & _
                "<option value='3'>Rejected</option>" & _
                "<option value='4'>Approved</option>" & _
                "<option value='5'>Posted</option>"
        End If

    End Function

    ''' <summary>
    ''' Int16 codes outside 1 to 5, including 0, fall to Case Else.
    ''' </summary>
    Public Function StatusName(ByVal iStatus As Int16) As String

        ' Codes 1 to 5 share their text with StatusList; any other code gives "???".
        Select Case iStatus
            Case 1 : StatusName = "Not Sent For Approval"
            Case 2 : StatusName = "Sent for Approval"
            Case 3 : StatusName = "Rejected"
            Case 4 : StatusName = "Approved"
            Case 5 : StatusName = "Posted"
            Case Else : StatusName = "???"
        End Select

    End Function

    Public Function ActiveUserList(ByVal CompanyKey As Int64, _
                                   Optional ByVal PromptText As String = "", _
                                   Optional ByVal PromptValue As String = "", _
                                   Optional ByVal UserKey As Int64 = Nothing, _
                                   Optional ByVal GLCompanyKey As Int64 = Nothing) As String

        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@Name", DBNull.Value)
        d.AddParameter("@Active", 1)
        d.AddParameter("@UserKey", UserKey)
        'This includes departmental security
        d.AddParameter("@GLCompanyKey", u.DBValue(GLCompanyKey, Nothing))
        Return u.DDBuildDropDown(d.ExecuteDataView("sptUserGetCompanyList"), "UserName", "UserKey", PromptText, PromptValue)

    End Function

    ''' <summary>
    ''' Builds the same UserName/UserKey dropdown from the registered-user procedure, with no prompt
    ''' option.
    ''' </summary>
    Public Function RegisteredUserList(ByVal CompanyKey As Int64) As String
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        Return u.DDBuildDropDown(d.ExecuteDataView("sptUserGetRegisteredList"), "UserName", "UserKey", "", "")

    End Function
    ''' <summary>
    ''' Only a return value of exactly 1 counts as registered; any other code returns False.
    ''' </summary>
    Public Function RegisteredUser(ByVal UserKey As Int64) As Boolean

        d.RemoveParameters()
        d.AddParameter("@UserKey", SqlDbType.Int, UserKey)
        d.ExecNonQuery("sptUserRegistered")
        If d.ReturnValue = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' By default only active work types (iActive 1) are listed. An omitted lWorkTypeKey is 0 and
    ''' goes through u.DBValue(…, Nothing) before it is sent.
    ''' </summary>
    Public Function BillingItemList(ByVal CompanyKey As Int64, _
                                Optional ByVal lWorkTypeKey As Int64 = Nothing, _
                                Optional ByVal iActive As Integer = 1) As String
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@WorkTypeKey", u.DBValue(lWorkTypeKey, Nothing))
        d.AddParameter("@Active", iActive)

        Return u.DDBuildDropDown(d.ExecuteDataView("sptWorkTypeGetList"), "WorkTypeName", "WorkTypeKey", "", "")

    End Function
    ''' <summary>
    ''' Empty input returns OverrideIfBlank (-1 by default) without querying, and no matching row
    ''' returns 0. A caller can therefore tell "nothing typed" (-1) apart from "typed but unknown"
    ''' (0).
    ''' </summary>
    Public Function ValidBillingItem(ByVal WorkTypeNameOrID As String, ByVal CompanyKey As Int64, Optional ByVal OverrideIfBlank As Integer = -1) As Int64
        If WorkTypeNameOrID.Length = 0 Then Return OverrideIfBlank
        d.RemoveParameters()
        d.AddParameter("@WorkTypeNameOrID", SqlDbType.VarChar, WorkTypeNameOrID)
        d.AddParameter("@CompanyKey", CompanyKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptWorkTypeValid")
        If d.Populated Then
            Return u.OverrideBlank(dr("WorkTypeKey"))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' When ItemType is not given, the list defaults to purchase items.
    ''' </summary>
    Public Function ActiveItemList(ByVal CompanyKey As Int64, Optional ByVal ItemType As ItemType = ItemType.Purchase) As String

        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@ItemType", ItemType)
        Return u.DDBuildDropDown(d.ExecuteDataView("sptItemGetActiveList"), "ItemName", "ItemKey", "", "")

    End Function

    ''' <summary>
    ''' Lists every user assigned to the project as UserName/UserKey options.
    ''' </summary>
    Public Function AssignedUserList(ByVal ProjectKey As Long) As String
        d.RemoveParameters()
        d.AddParameter("@ProjectKey", ProjectKey)
        Return u.DDBuildDropDown(d.ExecuteDataView("sptAssignmentProjectAllList"), "UserName", "UserKey", "", "")
    End Function


    ''' <summary>
    ''' Returns the procedure's return value as is. Each key goes through u.DBValue(…, Nothing), so
    ''' an omitted task or item key is not sent as a plain 0.
    ''' </summary>
    Public Function ProjectOverBudget(ByVal lProjectKey As Int64, _
                    ByVal lTaskKey As Int64, ByVal lItemKey As Int64) As Integer
        d.RemoveParameters()
        d.AddParameter("@ProjectKey", u.DBValue(lProjectKey, Nothing))
        d.AddParameter("@TaskKey", u.DBValue(lTaskKey, Nothing))
        d.AddParameter("@ItemKey", u.DBValue(lItemKey, Nothing))
        d.ExecNonQuery("spProjectOverBudget")
        ProjectOverBudget = d.ReturnValue
    End Function

    ''' <summary>
    ''' A task key of 0 returns False without a database call. Otherwise only a return value of 1
    ''' means the constraint is valid.
    ''' </summary>
    Public Function ValidTaskConstraint(ByVal TaskKey As Int64) As Boolean

        If TaskKey = Nothing Then Return False

        d.RemoveParameters()
        d.AddParameter("@TaskKey", SqlDbType.Int, TaskKey)
        d.ExecNonQuery("spTaskConstraintValidate")

        If d.ReturnValue = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The ID is trimmed and then cut to 30 characters, so "  T-100 " is sent as "T-100".
    ''' Len(Nothing) is 0, so both a null and an empty ID return OverrideIfBlank.
    ''' </summary>
    Public Function ValidTask(ByVal ProjectKey As Int64, ByVal TaskID As String, ByVal Restrict As TaskRestriction, Optional ByVal OverrideIfBlank As Int64 = -1) As Int64

        If Len(TaskID) = Nothing Then Return OverrideIfBlank

        d.RemoveParameters()
        d.AddParameter("@TaskID", Left(TaskID.Trim, 30))
        d.AddParameter("@ProjectKey", ProjectKey)
        d.AddParameter("@Restrict", Restrict)
        d.ExecNonQuery("spTaskIDValidate")

        ' Only a positive return value is treated as a task key. Zero and negative codes both
        ' collapse to 0, so the caller never sees the procedure's specific failure code.
        If d.ReturnValue > Nothing Then
            Return d.ReturnValue
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Identifies the task by project key plus task ID, while the ValidTaskPercentComplete overload
    ''' identifies it by task key. Both call spTaskValidatePercComp, each sending DBNull for the
    ''' fields it does not use.
    ''' </summary>
    Public Function ValidTaskIDPercentComplete(ByVal Entity As String, ByVal EntityKey As Int64, ByVal EntityGUID As String, ByVal ProjectKey As Int64, ByVal TaskID As String _
                                   , ByVal UserKey As Int64 _
                                   , Optional ByVal OverrideIfBlank As Int64 = -1) As Int64

        ' An empty entity, a project key of 0 or less, or an empty task ID each return
        ' OverrideIfBlank before any query runs.
        If Len(Entity) = Nothing Then Return OverrideIfBlank

        If ProjectKey <= Nothing Then Return OverrideIfBlank

        If Len(TaskID) = Nothing Then Return OverrideIfBlank

        d.RemoveParameters()
        d.AddParameter("@Entity", Left(Entity.Trim, 50))
        d.AddParameter("@EntityKey", u.DBValue(EntityKey))
        ' An empty EntityGUID is sent as DBNull instead of being converted by u.cGUID.
        If Len(EntityGUID) = Nothing Then
            d.AddParameter("@EntityGUID", SqlDbType.UniqueIdentifier, DBNull.Value)
        Else
            d.AddParameter("@EntityGUID", SqlDbType.UniqueIdentifier, u.cGUID(EntityGUID))
        End If
        d.AddParameter("@NewProjectKey", ProjectKey)
        d.AddParameter("@NewTaskID", Left(TaskID.Trim, 30))
        d.AddParameter("@NewTaskKey", DBNull.Value)
        d.AddParameter("@UserKey", UserKey)
        d.ExecNonQuery("spTaskValidatePercComp")

        ' Unlike ValidTask, this returns the procedure's code unfiltered, so zero and negative
        ' values reach the caller.
        Return d.ReturnValue

    End Function

    Public Function ValidTaskPercentComplete(ByVal Entity As String, ByVal EntityKey As Int64, ByVal EntityGUID As String, ByVal TaskKey As Int64 _
                                    , ByVal UserKey As Int64 _
                                    , Optional ByVal OverrideIfBlank As Int64 = -1) As Int64

        If Len(Entity) = Nothing Then Return OverrideIfBlank

        d.RemoveParameters()
        d.AddParameter("@Entity", Left(Entity.Trim, 50))
        d.AddParameter("@EntityKey", u.DBValue(EntityKey))
        If Len(EntityGUID) = Nothing Then
            d.AddParameter("@EntityGUID", SqlDbType.UniqueIdentifier, DBNull.Value)
        Else
            d.AddParameter("@EntityGUID", SqlDbType.UniqueIdentifier, u.cGUID(EntityGUID))
        End If
        d.AddParameter("@NewProjectKey", DBNull.Value)
        d.AddParameter("@NewTaskID", DBNull.Value)
        d.AddParameter("@NewTaskKey", TaskKey)
        d.AddParameter("@UserKey", UserKey)
        d.ExecNonQuery("spTaskValidatePercComp")

        Return d.ReturnValue

    End Function
    ''' <summary>
    ''' Calls the delete variant of the percent-complete check for a single entity (by key and
    ''' optional GUID) and returns its code unfiltered.
    ''' </summary>
    Public Function ValidTaskPercentCompleteDelete(ByVal Entity As String, ByVal EntityKey As Int64, ByVal EntityGUID As String _
                                     , ByVal UserKey As Int64 _
                                     , Optional ByVal OverrideIfBlank As Int64 = -1) As Int64

        If Len(Entity) = Nothing Then Return OverrideIfBlank

        d.RemoveParameters()
        d.AddParameter("@Entity", Left(Entity.Trim, 50))
        d.AddParameter("@EntityKey", u.DBValue(EntityKey))
        If Len(EntityGUID) = Nothing Then
            d.AddParameter("@EntityGUID", SqlDbType.UniqueIdentifier, DBNull.Value)
        Else
            d.AddParameter("@EntityGUID", SqlDbType.UniqueIdentifier, u.cGUID(EntityGUID))
        End If
        d.AddParameter("@UserKey", UserKey)
        d.ExecNonQuery("spTaskValidatePercCompDelete")

        Return d.ReturnValue

    End Function
    ''' <summary>
    ''' Checks a whole header entity by key alone, with no GUID, through the header-delete
    ''' procedure.
    ''' </summary>
    Public Function ValidTaskPercentCompleteDeleteHeader(ByVal Entity As String, ByVal EntityKey As Int64 _
                                           , ByVal UserKey As Int64 _
                                           , Optional ByVal OverrideIfBlank As Int64 = -1) As Int64

        If Len(Entity) = Nothing Then Return OverrideIfBlank

        d.RemoveParameters()
        d.AddParameter("@Entity", Left(Entity.Trim, 50))
        d.AddParameter("@EntityKey", u.DBValue(EntityKey))
        d.AddParameter("@UserKey", UserKey)
        d.ExecNonQuery("spTaskValidatePercCompDeleteHeader")

        Return d.ReturnValue

    End Function

    ''' <summary>
    ''' Works like ValidTask but restricts by user instead of by task restriction. The same
    ''' 30-character cut applies, and any non-positive result becomes 0.
    ''' </summary>
    Public Function ValidUserTask(ByVal ProjectKey As Int64, ByVal TaskID As String, ByVal UserKey As Int64, Optional ByVal OverrideIfBlank As Int64 = -1) As Int64

        If Len(TaskID) = Nothing Then Return OverrideIfBlank

        d.RemoveParameters()
        d.AddParameter("@TaskID", Left(TaskID.Trim, 30))
        d.AddParameter("@ProjectKey", ProjectKey)
        d.AddParameter("@UserKey", UserKey)
        d.ExecNonQuery("spTaskIDUserValidate")

        If d.ReturnValue > Nothing Then
            Return d.ReturnValue
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns OverrideIfBlank only when the project number is empty and ValidateProjectKey is 0.
    ''' For example, ProjectNumber "" with ValidateProjectKey 42 still queries, sending "" as the
    ''' number. The number is trimmed and cut to 50 characters, and AccountingType defaults to 1.
    ''' </summary>
    Public Function ValidProject(ByVal CompanyKey As Int64, ByVal ProjectNumber As String, ByVal UserKey As Int64, ByVal ActiveOnly As ProjectActiveStatus _
                    , Optional ByVal OverrideIfBlank As Int64 = -1, Optional ByVal AccountingType As Long = 1 _
                    , Optional ByVal ValidateProjectKey As Long = 0) As Int64

        If Len(ProjectNumber) = Nothing And ValidateProjectKey = 0 Then Return OverrideIfBlank

        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@ProjectNumber", Left(ProjectNumber.Trim, 50))
        d.AddParameter("@UserKey", UserKey)
        d.AddParameter("@ActiveOnly", ActiveOnly)
        d.AddParameter("@AccountingType", AccountingType)
        d.AddParameter("@ValidateProjectKey", ValidateProjectKey)
        d.ExecNonQuery("sptProjectValidNumber")

        If d.ReturnValue > Nothing Then
            Return d.ReturnValue
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Success is judged by d.Populated (rows came back), not by the return value. ReturnData is
    ''' set to a DataSet or a DataView, according to UseDataSet, on both success and failure.
    ''' </summary>
    Public Function ValidProjectTask(ByVal CompanyKey As Int64, ByVal ProjectNumber As String, ByVal ProjectRestriction As ProjectActiveStatus _
                    , ByVal UserKey As Int64, ByVal TaskID As String, ByVal TaskRestriction As TaskRestriction _
                    , ByRef ErrorMsg As String, ByRef ReturnData As Object, Optional ByVal UseDataSet As Boolean = False) As Boolean


        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@ProjectNumber", ProjectNumber)
        d.AddParameter("@ProjectRestriction", ProjectRestriction)
        d.AddParameter("@UserKey", UserKey)
        d.AddParameter("@TaskID", TaskID)
        d.AddParameter("@TaskRestriction", TaskRestriction)

        If UseDataSet Then
            ReturnData = d.ExecuteDataset("spValidateProjectAndTask")
        Else
            ReturnData = d.ExecuteDataView("spValidateProjectAndTask")
        End If

        If d.Populated Then
            Return True
        Else
            ' On failure, -2 means the task ID was invalid and -1 means the project number was
            ' invalid. Any other code leaves ErrorMsg as the caller passed it.
            Select Case d.ReturnValue
                Case -2 : ErrorMsg = "Invalid Task ID"
                Case -1 : ErrorMsg = "Invalid Project Number"
            End Select
            Return False
        End If

    End Function

    ''' <summary>
    ''' Unlike ValidProject, success here depends on d.ErrorCount being 0, and the return value is
    ''' passed back unfiltered. A zero or negative code is returned as is, while a database error
    ''' returns 0.
    ''' </summary>
    Public Function ValidProjectGLCompany(ByVal CompanyKey As Int64, ByVal ProjectNumber As String, ByVal UserKey As Int64, ByVal ActiveOnly As ProjectActiveStatus, ByVal GLCompanyKey As Int64 _
                    , Optional ByVal OverrideIfBlank As Int64 = -1, Optional ByVal AccountingType As Long = 1) As Int64

        If Len(ProjectNumber) = Nothing Then Return OverrideIfBlank


        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@ProjectNumber", Left(ProjectNumber.Trim, 50))
        d.AddParameter("@UserKey", UserKey)
        d.AddParameter("@ActiveOnly", ActiveOnly)
        d.AddParameter("@GLCompanyKey", GLCompanyKey)
        d.AddParameter("@AccountingType", AccountingType)
        d.ExecNonQuery("sptProjectValidNumberGLCompany")

        If d.ErrorCount = 0 Then
            Return d.ReturnValue
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' The invoice number is trimmed and cut to 35 characters. Only a positive return value counts
    ''' as a key; otherwise the result is 0.
    ''' </summary>
    Public Function ValidInvoice(ByVal CompanyKey As Int64, ByVal InvoiceNumber As String, Optional ByVal OverrideIfBlank As Int64 = -1) As Int64

        If Len(InvoiceNumber) = Nothing Then Return OverrideIfBlank


        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@InvoiceNumber", Left(InvoiceNumber.Trim, 35))
        d.ExecNonQuery("sptInvoiceValidNumber")

        If d.ReturnValue > Nothing Then
            Return d.ReturnValue
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' The estimate number is trimmed and cut to 50 characters, and non-positive results become 0.
    ''' </summary>
    Public Function ValidEstimate(ByVal CompanyKey As Int64, ByVal EstimateNumber As String, Optional ByVal OverrideIfBlank As Int64 = -1) As Int64

        If Len(EstimateNumber) = Nothing Then Return OverrideIfBlank

        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@EstimateNumber", Left(EstimateNumber.Trim, 50))
        d.ExecNonQuery("sptEstimateValidNumber")

        If d.ReturnValue > Nothing Then
            Return d.ReturnValue
        Else
            Return Nothing
        End If

    End Function

    Public Function ValidEstimateType(ByVal CompanyKey As Int64, ByVal EstimateType As String, Optional ByVal OverrideIfBlank As Int64 = -1) As Int64

        ' NOTE: companyKey parameter not currently used (Given there are no custom "estimate types", this will make things go a little faster)
        If EstimateType.Length = 0 Then Return OverrideIfBlank

        ' The match ignores case because of ToUpper, but the input is not trimmed and must be the
        ' whole phrase. "by task only" gives 1, while " By Task Only" (with a leading space)
        ' matches nothing and returns 0.
        Select Case EstimateType.ToUpper
            Case "BY TASK ONLY" : Return 1
            Case "BY TASK AND SERVICE" : Return 2
            Case "BY TASK AND PERSON" : Return 3
            Case "BY SERVICE ONLY" : Return 4
        End Select

        Return Nothing

    End Function

#End Region
End Class
