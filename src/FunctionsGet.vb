' Looks up single records by key through stored procedures and turns them into display strings,
' raw DataRows, an ASObject, or HTML option markup for dropdowns. Most methods create a fresh DAL
' per call, add parameters, run ExecuteDataRow and check Populated before reading columns. The
' methods that use the shared d instead call RemoveParameters(False) on it before adding
' parameters. Name lookups fall back to "Unknown", "" or a caller-supplied text. Row methods hand
' back the DataRow with no check. Dropdown fills run a list procedure, pass the DataView to
' u.DDBuildDropDown and then give the result to u.DDSetSelected.
#Region "Namespaces"

Imports com.TheSilentGroup.Fluorine

#End Region

Partial Public Class Functions

#Region " ""Get"" Methods "

#Region " - GL "

    ''' <summary>
    ''' Builds an "AccountNumber - AccountName" label from sptGLAccountGet, so account 4000 named
    ''' Sales gives "4000 - Sales". When dAL.Populated is false after the call, the row is never
    ''' read and "Unknown" is returned.
    ''' </summary>
    Public Function GetAccountName(ByVal lGLAccountKey As Long) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.RemoveParameters(False)
        dAL.AddParameter("@GLAccountKey", SqlDbType.Int, lGLAccountKey)
        dr = dAL.ExecuteDataRow("sptGLAccountGet")
        If dAL.Populated Then Return (dr("AccountNumber") & " - ") & dr("AccountName")

        Return "Unknown"
    End Function

    ''' <summary>
    ''' Returns the sptGLAccountGet row as is, with no Populated check, so callers must handle a
    ''' lookup that found nothing.
    ''' </summary>
    Public Function GetAccountRow(ByVal lGLAccountKey As Long) As DataRow
        Dim dAL As New DAL

        dAL.AddParameter("@GLAccountKey", SqlDbType.Int, lGLAccountKey)

        Return dAL.ExecuteDataRow("sptGLAccountGet")
    End Function

    ''' <summary>
    ''' The status key goes through u.OverrideNull with 0 before being bound as an Int parameter,
    ''' and the row from sptTaskUserStatusGet is returned unchecked.
    ''' </summary>
    Public Function GetTaskUserStatus(ByVal taskUserStatusKey As Long) As DataRow
        Dim dal As New DAL

        dal.AddParameter("@TaskUserStatusKey", SqlDbType.Int, u.OverrideNull(taskUserStatusKey, 0))

        Return dal.ExecuteDataRow("sptTaskUserStatusGet")
    End Function

    ''' <summary>
    ''' Runs sptTaskUserStatusGetDefaultPercComp as a non-query and returns dal.ReturnValue, so the
    ''' result comes from the procedure's return value rather than from a row. Both parameters are
    ''' added without an explicit SqlDbType.
    ''' </summary>
    Public Function GetTaskUserStatusDefaultPercComp(ByVal selectedUserKey As Long, ByVal percComp As Integer) As Long
        Dim dal As New DAL

        dal.RemoveParameters(False)
        dal.AddParameter("@UserKey", selectedUserKey)
        dal.AddParameter("@DefaultPercentComp", percComp)
        dal.ExecNonQuery("sptTaskUserStatusGetDefaultPercComp")

        Return dal.ReturnValue
    End Function

#End Region

#Region " - User/Person "

    ''' <summary>
    ''' Joins FirstName and LastName with one space, e.g. "Ann Lee", or returns "Unknown" when
    ''' sptUserGet populates nothing.
    ''' </summary>
    Public Function GetUserName(ByVal lUserKey As Long) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@UserKey", SqlDbType.Int, lUserKey)
        dr = dAL.ExecuteDataRow("sptUserGet")
        If dAL.Populated Then Return dr("FirstName") & " " & dr("LastName")

        Return "Unknown"
    End Function

    ''' <summary>
    ''' Gets whether a given user is an admin.
    ''' </summary>
    ''' <param name="userKey">Key of the user to check.</param>
    ''' <returns>True if admin, otherwise false.</returns>
    ''' <remarks>If the lookup fails (ie: user doesn't exist), it will return false.</remarks>
    Public Function UserIsAdmin(ByVal userKey As Long) As Boolean
        Dim dal As New DAL
        Dim dr As DataRow

        dal.AddParameter("@UserKey", SqlDbType.Int, userKey)
        dr = dal.ExecuteDataRow("sptUserGet")
        If dal.Populated Then
            ' Any Administrator value greater than zero counts as admin. The column passes through
            ' u.OverrideNull with 0 before the comparison.
            Return u.OverrideNull(dr("Administrator"), 0) > 0
        End If

        Return False
    End Function

    ''' <summary>
    ''' Raw sptUserGet row with no Populated check. DefaultServiceKey builds on this and tests the
    ''' row with IsNothing instead.
    ''' </summary>
    Public Function GetUserRow(ByVal lUserKey As Long) As DataRow
        Dim dAL As New DAL

        dAL.AddParameter("@UserKey", SqlDbType.Int, lUserKey)

        Return dAL.ExecuteDataRow("sptUserGet")
    End Function

    ''' <summary>
    ''' Finds a user by email within one company through sptUserGetByEmail and returns the row
    ''' unchecked.
    ''' </summary>
    Public Function GetUserRowByEmail(ByVal companyKey As Long, ByVal email As String) As DataRow
        Dim dAL As New DAL

        dAL.AddParameter("@Email", SqlDbType.VarChar, email)
        dAL.AddParameter("@CompanyKey", SqlDbType.Int, companyKey)

        Return dAL.ExecuteDataRow("sptUserGetByEmail")
    End Function

    ''' <summary>
    ''' Reads the TimeZone column of the user's sptUserGet row. Because the function returns Long,
    ''' the fallback Return Nothing yields 0, so a missing user and a stored zone of 0 look the same
    ''' to callers.
    ''' </summary>
    Public Function GetTimeZoneIndex(ByVal lUserKey As Long) As Long
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@UserKey", SqlDbType.Int, lUserKey)
        dr = dAL.ExecuteDataRow("sptUserGet")

        If dAL.Populated Then Return dr("TimeZone")

        Return Nothing
    End Function

    ''' <summary>
    ''' Goes through GetUserRow and tests the row with IsNothing rather than a Populated flag.
    ''' Return Nothing in this Long function gives 0, the same fallback value that is passed to
    ''' u.OverrideNull for the DefaultServiceKey column.
    ''' </summary>
    Public Function DefaultServiceKey(ByVal UserKey As Long) As Long
        Dim drUser As DataRow

        drUser = Me.GetUserRow(UserKey)
        If Not IsNothing(drUser) Then
            Return u.OverrideNull(drUser("DefaultServiceKey"), 0)
        End If

        Return Nothing
    End Function

#End Region

#Region "Get rounds per project file"

    ''' <summary>
    ''' Review round row for one key from sptReviewRoundGet, returned without a Populated check.
    ''' </summary>
    Public Function GetRound(ByVal ReviewRoundKey As Long) As DataRow
        Dim dAL As New DAL

        dAL.AddParameter("@ReviewRoundKey", SqlDbType.Int, ReviewRoundKey)

        Return dAL.ExecuteDataRow("sptReviewRoundGet")
    End Function

    ''' <summary>
    ''' Takes an approval step key and returns the row from sptApprovalStepGetDelAllDetails
    ''' unchecked.
    ''' </summary>
    Public Function GetRoundStepDetail(ByVal ApprovalStepKey As Long) As DataRow
        Dim dAL As New DAL

        dAL.AddParameter("@ApprovalStepKey", SqlDbType.Int, ApprovalStepKey)

        Return dAL.ExecuteDataRow("sptApprovalStepGetDelAllDetails")
    End Function

#End Region

#Region " - Project/Campaign "

    ''' <summary>
    ''' Basic project row from sptProjectGetBasic. GetProjectSummary, GetProjectName and
    ''' GetProjectNumber use the same procedure.
    ''' </summary>
    Public Function GetProjectRow(ByVal lProjectKey As Long) As DataRow
        Dim dAL As New DAL

        dAL.AddParameter("@ProjectKey", SqlDbType.Int, lProjectKey)

        Return dAL.ExecuteDataRow("sptProjectGetBasic")
    End Function

    Public Function GetProjectRequestRow(ByVal lRequestKey As Long) As DataRow
        Dim dAL As New DAL

        dAL.AddParameter("@RequestKey", SqlDbType.Int, 16, lRequestKey)

        Return dAL.ExecuteDataRow("sptRequestGet")
    End Function

    ''' <summary>
    ''' Copies nine named columns from sptProjectGetBasic into an ASObject under the same names.
    ''' When nothing is populated, an empty ASObject is returned rather than Nothing, so callers
    ''' cannot count on the keys being present. Only GLCompanyKey goes through u.OverrideNull with
    ''' 0.
    ''' </summary>
    Public Function GetProjectSummary(ByVal lProjectKey As Long) As ASObject
        Dim dAL As New DAL
        Dim dr As DataRow
        Dim ao As New ASObject

        dAL.AddParameter("@ProjectKey", SqlDbType.Int, lProjectKey)
        dr = dAL.ExecuteDataRow("sptProjectGetBasic")
        If dAL.Populated Then
            ao("ProjectKey") = dr("ProjectKey")
            ao("ProjectNumber") = dr("ProjectNumber")
            ao("ProjectName") = dr("ProjectName")
            ao("ClientName") = dr("ClientName")
            ao("CustomerID") = dr("CustomerID")
            ao("ClientKey") = dr("ClientKey")
            ao("GLCompanyKey") = u.OverrideNull(dr("GLCompanyKey"), 0)
            ao("GLCompanyID") = dr("GLCompanyID")
            ao("GLCompanyName") = dr("GLCompanyName")
        End If

        Return ao
    End Function

    Public Function GetWebDavProjectFolderRow(ByVal lProjectKey As Long) As DataRow
        Dim dAL As New DAL

        If lProjectKey < 0 Then
            dAL.AddParameter("@CampaignKey", SqlDbType.Int, -lProjectKey) '/ Marketing projects has their keys coming as negative but their campaignkeys are positive, so let's pass the right key
            Return dAL.ExecuteDataRow("sptCampaignGetWebDavFolderNames")
        Else
            dAL.AddParameter("@ProjectKey", SqlDbType.Int, lProjectKey)
            Return dAL.ExecuteDataRow("sptProjectGetWebDavFolderNames")
        End If

    End Function

#End Region

#Region " - Activity "

    ''' <summary>
    ''' Activity row by key from sptActivityGet, returned without a Populated check.
    ''' </summary>
    Public Function GetActivityRow(ByVal lActivityKey As Long) As DataRow
        Dim dAL As New DAL

        dAL.AddParameter("@ActivityKey", SqlDbType.Int, lActivityKey)

        Return dAL.ExecuteDataRow("sptActivityGet")
    End Function

    Public Function GetActivitySubject(ByVal activityKey As Long) As String
        Dim dr As DataRow

        d.RemoveParameters(False)
        d.AddParameter("@ActivityKey", activityKey)

        dr = d.ExecuteDataRow("sptActivityGet")
        If d.Populated Then Return u.OverrideNull(dr("Subject"))

        Return ""
    End Function

    ''' <summary>
    ''' Activity status row by key from sptActivityStatusGet, unchecked.
    ''' </summary>
    Public Function GetActivityStatusRow(ByVal lActivityStatusKey As Long) As DataRow
        Dim dAL As New DAL

        dAL.AddParameter("@ActivityStatusKey", SqlDbType.Int, lActivityStatusKey)

        Return dAL.ExecuteDataRow("sptActivityStatusGet")
    End Function

#End Region

#Region " - Media "

    Public Function GetMediaEstimateRow(ByVal lEstimateKey As Long) As DataRow
        Dim dAL As New DAL

        dAL.AddParameter("@MediaEstimateKey", SqlDbType.Int, lEstimateKey)

        Return dAL.ExecuteDataRow("sptMediaEstimateGet")
    End Function

    Public Function GetEstimateRow(ByVal lEstimateKey As Long) As DataRow
        Dim dAL As New DAL

        dAL.AddParameter("@EstimateKey", SqlDbType.Int, lEstimateKey)

        Return dAL.ExecuteDataRow("sptEstimateGet")
    End Function

#End Region

#Region " - Item "

    ''' <summary>
    ''' Maps allocation codes 1 to 5 to fixed labels with no database call, e.g. 3 gives "Labor
    ''' Cost". Zero, negatives and anything above 5 fall through to "???".
    ''' </summary>
    Public Function GetAllocatedByName(ByVal lAllocatedByKey As Long) As String
        Select Case lAllocatedByKey
            Case 1
                Return "AGI"
            Case 2
                Return "Hours"
            Case 3
                Return "Labor Cost"
            Case 4
                Return "Total Bill"
            Case 5
                Return "None"
        End Select

        Return "???"
    End Function

#End Region

#Region " - Office "

    ''' <summary>
    ''' Office name by key, or "Unknown" when sptOfficeGet populates nothing. GetOfficeID below runs
    ''' the same procedure and reads OfficeID instead.
    ''' </summary>
    Public Function GetOfficeName(ByVal lOfficeKey As Long) As String
        Dim dAL As New DAL
        Dim drOffice As DataRow

        dAL.AddParameter("@OfficeKey", SqlDbType.Int, lOfficeKey)
        drOffice = dAL.ExecuteDataRow("sptOfficeGet")
        If dAL.Populated Then Return drOffice("OfficeName")

        Return "Unknown"
    End Function

    Public Function GetOfficeID(ByVal lOfficeKey As Long) As String
        Dim dAL As New DAL
        Dim drOffice As DataRow

        dAL.AddParameter("@OfficeKey", SqlDbType.Int, lOfficeKey)
        drOffice = dAL.ExecuteDataRow("sptOfficeGet")
        If dAL.Populated Then Return drOffice("OfficeID")

        Return "Unknown"
    End Function

#End Region

#Region " - Budget "

    ''' <summary>
    ''' The budget key is added without an explicit SqlDbType, unlike most lookups here. The method
    ''' returns BudgetName or "Unknown".
    ''' </summary>
    Public Function GetGLBudgetName(ByVal lGLBudgetKey As Long) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@GLBudgetKey", lGLBudgetKey)
        dr = dAL.ExecuteDataRow("sptGLBudgetGet")
        If dAL.Populated Then Return dr("BudgetName")

        Return "Unknown"
    End Function

#End Region

#Region " - Department "

    ''' <summary>
    ''' Department name from sptDepartmentGet, or "Unknown" when nothing is populated.
    ''' </summary>
    Public Function GetDepartmentName(ByVal lDepartmentKey As Long) As String
        Dim dAL As New DAL
        Dim drDepartment As DataRow

        dAL.AddParameter("@DepartmentKey", SqlDbType.Int, lDepartmentKey)
        drDepartment = dAL.ExecuteDataRow("sptDepartmentGet")
        If dAL.Populated Then Return drDepartment("DepartmentName")

        Return "Unknown"
    End Function

#End Region

#Region "- Item department"

    ''' <summary>
    ''' Item department row keyed by item key, from sptItemDepartmentGet, returned unchecked.
    ''' </summary>
    Public Function GetItemDepartmentRow(ByVal lItemKey As Long) As DataRow
        Dim dal As New DAL

        dal.AddParameter("@ItemKey", SqlDbType.Int, lItemKey)

        Return dal.ExecuteDataRow("sptItemDepartmentGet")
    End Function

#End Region

#Region " - Project "

    ''' <summary>
    ''' Joins number and name with " \ ", e.g. "1024 \ Spring Launch", unlike the " - " separator
    ''' used for accounts, tasks and classes.
    ''' </summary>
    Public Function GetProjectName(ByVal lProjectKey As Long) As String
        Dim dal As New DAL
        Dim dr As DataRow

        dal.AddParameter("@ProjectKey", SqlDbType.Int, lProjectKey)
        dr = dal.ExecuteDataRow("sptProjectGetBasic")
        If dal.Populated Then Return dr("ProjectNumber") & " \ " & dr("ProjectName")

        Return "Unknown"
    End Function

    ''' <summary>
    ''' Only the ProjectNumber column from the same sptProjectGetBasic row, or "Unknown".
    ''' </summary>
    Public Function GetProjectNumber(ByVal lProjectKey As Long) As String
        Dim dal As New DAL
        Dim dr As DataRow

        dal.AddParameter("@ProjectKey", SqlDbType.Int, lProjectKey)
        dr = dal.ExecuteDataRow("sptProjectGetBasic")
        If dal.Populated Then Return dr("ProjectNumber")

        Return "Unknown"
    End Function

#End Region

#Region " - Team "

    ''' <summary>
    ''' Team name from sptTeamGet, or "Unknown" when nothing is populated.
    ''' </summary>
    Public Function GetTeamName(ByVal lTeamKey As Long) As String
        Dim dAL As New DAL
        Dim drTeam As DataRow

        dAL.AddParameter("@TeamKey", SqlDbType.Int, lTeamKey)
        drTeam = dAL.ExecuteDataRow("sptTeamGet")
        If dAL.Populated Then Return drTeam("TeamName")

        Return "Unknown"
    End Function

#End Region

#Region " - Task "

    ''' <summary>
    ''' The label is "TaskID - TaskName". TaskID passes through u.OverrideNull with "" before
    ''' concatenation, while TaskName is used directly.
    ''' </summary>
    Public Function GetTaskName(ByVal lTaskKey As Long) As String
        Dim dal As New DAL
        Dim dr As DataRow

        dal.AddParameter("@TaskKey", SqlDbType.Int, lTaskKey)
        dr = dal.ExecuteDataRow("sptTaskGet")
        If dal.Populated Then Return (u.OverrideNull(dr("TaskID"), "") & " - ") & dr("TaskName")

        Return "Unknown"
    End Function

    ''' <summary>
    ''' The task user row comes from sptTaskUserGetMobileDetail rather than a plain get procedure.
    ''' </summary>
    Public Function GetTaskUser(ByVal lTaskUserKey As Long) As DataRow
        Dim dAL As New DAL

        dAL.AddParameter("@TaskUserKey", SqlDbType.Int, lTaskUserKey)

        Return dAL.ExecuteDataRow("sptTaskUserGetMobileDetail")
    End Function

    ''' <summary>
    ''' Loads every task user row for the task and returns True at the first row whose UserKey,
    ''' after u.OverrideNull with 0, is above zero. For keys 0, 0, 17 it returns True on the third
    ''' row. An empty table, or rows whose keys are all zero, give False.
    ''' </summary>
    Public Function GetTaskUserHasAssigned(ByVal lTaskKey As Long) As Boolean
        Dim dAL As New DAL
        Dim dt As DataTable

        dAL.AddParameter("@TaskKey", SqlDbType.Int, lTaskKey)
        dt = dAL.ExecuteDataTable("sptTaskUserGetListForTask")
        ' The Count check only separates the empty case; both branches end in False when no row
        ' has a positive UserKey.
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                If u.OverrideNull(dr("UserKey"), 0) > 0 Then
                    Return True
                End If
            Next

            Return False
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Task row from sptTaskGet, the procedure GetTaskName also uses, returned unchecked.
    ''' </summary>
    Public Function GetTaskRow(ByVal lTaskKey As Long) As DataRow
        Dim dAL As New DAL

        dAL.AddParameter("@TaskKey", SqlDbType.Int, lTaskKey)

        Return dAL.ExecuteDataRow("sptTaskGet")
    End Function

#End Region

#Region " - Miscellaneous "

    ''' <summary>
    ''' The item, service and title lookups return the caller's sNotFound text instead of a fixed
    ''' "Unknown", so each caller picks its own fallback.
    ''' </summary>
    Public Function GetItemName(ByVal lItemKey As Long, ByVal sNotFound As String) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@ItemKey", SqlDbType.Int, lItemKey)
        dr = dAL.ExecuteDataRow("sptItemGet")
        If dAL.Populated Then Return dr("ItemName")

        Return sNotFound
    End Function

    ''' <summary>
    ''' Service Description column from sptServiceGet, or sNotFound when nothing is populated.
    ''' </summary>
    Public Function GetServiceDescription(ByVal lServiceKey As Long, ByVal sNotFound As String) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@ServiceKey", SqlDbType.Int, lServiceKey)
        dr = dAL.ExecuteDataRow("sptServiceGet")
        If dAL.Populated Then Return dr("Description")

        Return sNotFound
    End Function

    Public Function GetTitleName(ByVal lTitleKey As Long, ByVal sNotFound As String) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@TitleKey", SqlDbType.Int, lTitleKey)
        dr = dAL.ExecuteDataRow("sptTitleGet")
        ' Unlike the item and service lookups, the title name passes through u.OverrideNull with
        ' "" before being returned.
        If dAL.Populated Then Return u.OverrideNull(dr("TitleName"), "")

        Return sNotFound
    End Function

    ''' <summary>
    ''' Form definition name, or "Unknown". GetFormDefRow returns the whole sptFormDefGet row
    ''' instead.
    ''' </summary>
    Public Function GetFormDefName(ByVal lFormDefKey As Long) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@FormDefKey", SqlDbType.Int, lFormDefKey)
        dr = dAL.ExecuteDataRow("sptFormDefGet")
        If dAL.Populated Then Return dr("FormName")

        Return "Unknown"
    End Function

    Public Function GetFormDefRow(ByVal lFormDefKey As Long) As DataRow
        Dim dAL As New DAL

        dAL.AddParameter("@FormDefKey", SqlDbType.Int, lFormDefKey)

        Return dAL.ExecuteDataRow("sptFormDefGet")
    End Function

    ''' <summary>
    ''' The label is "ClassID - ClassName", with both columns passed through u.OverrideNull.
    ''' GetClassID returns only the ID part.
    ''' </summary>
    Public Function GetClassName(ByVal lClassKey As Long) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@ClassKey", SqlDbType.Int, lClassKey)
        dr = dAL.ExecuteDataRow("sptClassGet")
        If dAL.Populated Then Return u.OverrideNull(dr("ClassID")) & " - " & u.OverrideNull(dr("ClassName"))

        Return "Unknown"
    End Function

    Public Function GetClassID(ByVal lClassKey As Long) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@ClassKey", SqlDbType.Int, lClassKey)
        dr = dAL.ExecuteDataRow("sptClassGet")
        If dAL.Populated Then Return u.OverrideNull(dr("ClassID"))

        Return "Unknown"
    End Function

    ''' <summary>
    ''' Same sptProjectStatusGet lookup as GetProjectStatus, but without the option to append the
    ''' status ID.
    ''' </summary>
    Public Function GetStatusName(ByVal lProjectStatusKey As Long) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@ProjectStatusKey", SqlDbType.Int, lProjectStatusKey)
        dr = dAL.ExecuteDataRow("sptProjectStatusGet")
        If dAL.Populated Then Return dr("ProjectStatus")

        Return "Unknown"
    End Function

    ''' <summary>
    ''' Billing status name from sptProjectBillingStatusGet, or "Unknown".
    ''' </summary>
    Public Function GetBillingStatusName(ByVal lProjectBillingStatusKey As Long) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@ProjectBillingStatusKey", SqlDbType.Int, lProjectBillingStatusKey)
        dr = dAL.ExecuteDataRow("sptProjectBillingStatusGet")
        If dAL.Populated Then Return dr("ProjectBillingStatus")

        Return "Unknown"
    End Function

    ''' <summary>
    ''' Time, item and title rate sheets each have their own procedure, but all three read a
    ''' RateSheetName column and fall back to "Unknown".
    ''' </summary>
    Public Function GetTimeRateSheetName(ByVal lTimeRateSheetKey As Long) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@TimeRateSheetKey", SqlDbType.Int, lTimeRateSheetKey)
        dr = dAL.ExecuteDataRow("sptTimeRateSheetGet")
        If dAL.Populated Then Return dr("RateSheetName")

        Return "Unknown"
    End Function

    Public Function GetItemRateSheetName(ByVal lItemRateSheetKey As Long) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@ItemRateSheetKey", SqlDbType.Int, lItemRateSheetKey)
        dr = dAL.ExecuteDataRow("sptItemRateSheetGet")
        If dAL.Populated Then Return dr("RateSheetName")

        Return "Unknown"
    End Function

    Public Function GetTitleRateSheetName(ByVal lTitleRateSheetKey As Long) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@TitleRateSheetKey", SqlDbType.Int, lTitleRateSheetKey)
        dr = dAL.ExecuteDataRow("sptTitleRateSheetGet")
        If dAL.Populated Then Return dr("RateSheetName")

        Return "Unknown"
    End Function

    ''' <summary>
    ''' GL company name, or "Unknown". GetGLCompanyRow runs the same procedure through the shared d.
    ''' </summary>
    Public Function GetGLCompanyName(ByVal GLCompanyKey As Long) As String
        Dim dal As New DAL
        Dim dr As DataRow

        dal.AddParameter("@GLCompanyKey", SqlDbType.Int, GLCompanyKey)
        dr = dal.ExecuteDataRow("sptGLCompanyGet")
        If dal.Populated Then Return u.OverrideNull(dr("GLCompanyName"))

        Return "Unknown"
    End Function

    Public Function GetGLCompanyRow(ByVal GLCompanyKey As Long) As DataRow
        Dim dr As DataRow

        d.RemoveParameters(False)
        d.AddParameter("@GLCompanyKey", SqlDbType.Int, GLCompanyKey)

        dr = d.ExecuteDataRow("sptGLCompanyGet")

        Return dr
    End Function

    ''' <summary>
    ''' Same reset-then-add order on d, and the raw sptLeadGet row is returned.
    ''' </summary>
    Public Function GetLeadRow(ByVal LeadKey As Long) As DataRow
        d.RemoveParameters(False)
        d.AddParameter("@LeadKey", SqlDbType.Int, LeadKey)

        Return d.ExecuteDataRow("sptLeadGet")
    End Function

    ''' <summary>
    ''' Lead subject, or "" when nothing is populated, mirroring GetActivitySubject.
    ''' </summary>
    Public Function GetLeadSubject(ByVal LeadKey As Long) As String
        Dim dr As DataRow

        d.RemoveParameters(False)
        d.AddParameter("@LeadKey", LeadKey)

        dr = d.ExecuteDataRow("sptLeadGet")
        If d.Populated Then Return u.OverrideNull(dr("Subject"))

        Return ""
    End Function

    ''' <summary>
    ''' Company media Name column through u.OverrideNull, or "Unknown".
    ''' </summary>
    Public Function GetCompanyMediaName(ByVal CompanyMediaKey As Long) As String
        Dim dal As New DAL
        Dim dr As DataRow

        dal.AddParameter("@CompanyMediaKey", SqlDbType.Int, CompanyMediaKey)
        dr = dal.ExecuteDataRow("sptCompanyMediaGet")
        If dal.Populated Then Return u.OverrideNull(dr("Name"))

        Return "Unknown"
    End Function

    ''' <summary>
    ''' Market name. GetMediaMarketID reads MarketID from the same sptMediaMarketGet row.
    ''' </summary>
    Public Function GetMediaMarketName(ByVal MediaMarketKey As Long) As String
        Dim dal As New DAL
        Dim dr As DataRow

        dal.AddParameter("@MediaMarketKey", SqlDbType.Int, MediaMarketKey)
        dr = dal.ExecuteDataRow("sptMediaMarketGet")
        If dal.Populated Then Return u.OverrideNull(dr("MarketName"))

        Return "Unknown"
    End Function

    Public Function GetMediaMarketID(ByVal MediaMarketKey As Long) As String
        Dim dal As New DAL
        Dim dr As DataRow

        dal.AddParameter("@MediaMarketKey", SqlDbType.Int, MediaMarketKey)
        dr = dal.ExecuteDataRow("sptMediaMarketGet")
        If dal.Populated Then Return u.OverrideNull(dr("MarketID"))

        Return "Unknown"
    End Function

    ''' <summary>
    ''' Sales tax name from sptSalesTaxGet, or "Unknown".
    ''' </summary>
    Public Function GetSalesTaxName(ByVal lSalesTaxKey As Long) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@SalesTaxKey", SqlDbType.Int, lSalesTaxKey)
        dr = dAL.ExecuteDataRow("sptSalesTaxGet")
        If dAL.Populated Then Return dr("SalesTaxName")

        Return "Unknown"
    End Function

    ''' <summary>
    ''' Lead status name from sptLeadStatusGet, or "Unknown".
    ''' </summary>
    Public Function GetLeadStatusName(ByVal lLeadStatusKey As Long) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@LeadStatusKey", SqlDbType.Int, lLeadStatusKey)
        dr = dAL.ExecuteDataRow("sptLeadStatusGet")
        If dAL.Populated Then Return dr("LeadStatusName")

        Return "Unknown"
    End Function

    ''' <summary>
    ''' Project type name from sptProjectTypeGet, or "Unknown".
    ''' </summary>
    Public Function GetProjectTypeName(ByVal lProjectTypeKey As Long) As String
        Dim dAL As New DAL
        Dim dr As DataRow

        dAL.AddParameter("@ProjectTypeKey", SqlDbType.Int, lProjectTypeKey)
        dr = dAL.ExecuteDataRow("sptProjectTypeGet")
        If dAL.Populated Then Return dr("ProjectTypeName")

        Return "Unknown"
    End Function

    ''' <summary>
    ''' With includeID, the status and its ID are joined by a single hyphen with no spaces, e.g.
    ''' "Active-ACT". Otherwise only the status is returned. Both paths fall back to "Unknown".
    ''' </summary>
    Public Function GetProjectStatus(ByVal projectStatusKey As Long, Optional ByVal includeID As Boolean = False) As String
        Dim dal As New DAL
        Dim dr As DataRow

        dal.AddParameter("@ProjectStatusKey", SqlDbType.Int, projectStatusKey)
        dr = dal.ExecuteDataRow("sptProjectStatusGet")
        If dal.Populated Then
            If includeID Then
                Return u.OverrideNull(dr("ProjectStatus")) & "-" & u.OverrideNull(dr("ProjectStatusID"))
            Else
                Return u.OverrideNull(dr("ProjectStatus"))
            End If
        End If

        Return "Unknown"
    End Function

    ''' <summary>
    ''' Skill name through u.OverrideNull, or "Unknown".
    ''' </summary>
    Public Function GetSkillName(ByVal skillKey As Long) As String
        Dim dal As New DAL
        Dim dr As DataRow

        dal.AddParameter("@SkillKey", SqlDbType.Int, skillKey)
        dr = dal.ExecuteDataRow("sptSkillGet")
        If dal.Populated Then Return u.OverrideNull(dr("SkillName"))

        Return "Unknown"
    End Function

#End Region

#End Region

#Region " DropDown Fills "

#Region " - Person\User "

    ''' <summary>
    ''' Builds address options from sptAddressGetDDList through the shared d. With
    ''' bShowDefaultOption, DDBuildDropDown receives "Default from Company" and "0" as an extra
    ''' entry. Otherwise it receives False. The selection is applied only when lAddressKey is above
    ''' zero, so zero or negative keys skip DDSetSelected.
    ''' </summary>
    Public Function GetAddressDD(ByVal lAddressKey As Long, ByVal lCompanyKey As Long, ByVal sEntity As String,
                                 ByVal sEntityName As String, ByVal lEntityKey As Long, Optional ByVal bShowDefaultOption As Boolean = True) As String
        Dim dv As DataView
        Dim sDD As String

        d.RemoveParameters(False)
        ' The address key and entity pass through u.DBValue before binding, while the other three
        ' parameters go in as given.
        d.AddParameter("@AddressKey", u.DBValue(lAddressKey, 0))
        d.AddParameter("@CompanyKey", lCompanyKey)
        d.AddParameter("@Entity", u.DBValue(sEntity))
        d.AddParameter("@EntityName", sEntityName)
        d.AddParameter("@EntityKey", lEntityKey)

        dv = d.ExecuteDataView("sptAddressGetDDList")

        If bShowDefaultOption Then
            sDD = u.DDBuildDropDown(dv, "DDAddressName", "AddressKey", "Default from Company", "0")
        Else
            sDD = u.DDBuildDropDown(dv, "DDAddressName", "AddressKey", False)
        End If
        If lAddressKey > 0 Then sDD = u.DDSetSelected(sDD, lAddressKey)

        Return sDD
    End Function

#End Region

#Region " - Misc "

    ''' <summary>
    ''' SalesTaxKey is sent to sptSalesTaxGetList and also used to mark the selected option.
    ''' DDSetSelected runs even when the key is 0.
    ''' </summary>
    Public Function GetSalesTaxDD(ByVal CompanyKey As Long, ByVal Active As Long, Optional ByVal PromptText As String = "", Optional ByVal SalesTaxKey As Long = 0) As String
        Dim sdd As String
        Dim dv As DataView

        d.RemoveParameters(False)
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@Active", Active)
        d.AddParameter("@SalesTaxKey", SalesTaxKey)
        dv = d.ExecuteDataView("sptSalesTaxGetList")
        sdd = u.DDBuildDropDown(dv, "FormattedName", "SalesTaxKey", PromptText)

        Return u.DDSetSelected(sdd, SalesTaxKey)
    End Function

    ''' <summary>
    ''' Builds GL company options for the session's company and user. With bAddAllCompanies,
    ''' DDBuildDropDown gets an extra 0 argument, the selection is applied, and then an "All" option
    ''' with value -1 is prepended. That option appears first and is never the one DDSetSelected
    ''' marks.
    ''' </summary>
    Public Function GetGLCompanyDD(ByVal s As DBSession, Optional ByVal Active As Integer = 1, Optional ByVal PromptText As String = "", Optional ByVal GLCompanyKey As Long = 0, Optional ByVal bAddAllCompanies As Boolean = False) As String
        Dim dv As DataView
        Dim sdd As String = ""

        d.RemoveParameters(False)
        d.AddParameter("@CompanyKey", s.CompanyKey)
        d.AddParameter("@UserKey", s.UserKey)
        d.AddParameter("@Active", Active)
        d.AddParameter("@GLCompanyKey", GLCompanyKey)
        dv = d.ExecuteDataView("sptGLCompanyGetList")

        If bAddAllCompanies = True Then
            sdd = u.DDSetSelected(u.DDBuildDropDown(dv, "GLCompanyName", "GLCompanyKey", PromptText, 0), GLCompanyKey)
            sdd = "<option value=-1>All</option>" & sdd
        Else
            sdd = u.DDSetSelected(u.DDBuildDropDown(dv, "GLCompanyName", "GLCompanyKey", PromptText), GLCompanyKey)
        End If

        Return sdd

    End Function

#End Region

#Region " - Org "

    ''' <summary>
    ''' ClassKey is used only to mark the selection and is not sent to sptClassGetList, unlike
    ''' OfficeKey in GetOfficeDD.
    ''' </summary>
    Public Function GetClassDD(ByVal CompanyKey As Long, Optional ByVal PromptText As String = "", Optional ByVal ClassKey As Long = 0) As String
        Dim sdd As String
        Dim dv As DataView

        d.RemoveParameters(False)
        d.AddParameter("@CompanyKey", CompanyKey)
        dv = d.ExecuteDataView("sptClassGetList")
        sdd = u.DDBuildDropDown(dv, "ClassName", "ClassKey", PromptText)

        Return u.DDSetSelected(sdd, ClassKey)
    End Function

    ''' <summary>
    ''' Office options are filtered by Active, which defaults to 1. OfficeKey is both sent to
    ''' sptOfficeGetList and marked as selected afterwards.
    ''' </summary>
    Public Function GetOfficeDD(ByVal CompanyKey As Long, Optional ByVal Active As Integer = 1, Optional ByVal PromptText As String = "", Optional ByVal OfficeKey As Long = 0) As String
        Dim sdd As String
        Dim dv As DataView

        d.RemoveParameters(False)
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@Active", Active)
        d.AddParameter("@OfficeKey", OfficeKey)
        dv = d.ExecuteDataView("sptOfficeGetList")
        sdd = u.DDBuildDropDown(dv, "OfficeName", "OfficeKey", PromptText)

        Return u.DDSetSelected(sdd, OfficeKey)
    End Function

#End Region

#End Region

End Class
