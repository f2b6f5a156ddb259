Imports GALTEVIO.Framework

''' <summary>The helper library's validators, rates, defaults, task rules, working days, rights and action log.</summary>
Public Class FunctionsTests

    ''' <summary>
    ''' ValidClient returns the company key for a match, -1 for a blank ID and 0 when nothing
    ''' matches. ValidClientRestrict adds a check against the client's tGLCompanyAccess rows.
    ''' </summary>
    <Fact>
    Public Sub ClientValidatorAnswersKeyOverrideAndZero()
        ' Both clients are owned by 17001, which the first argument must match. 17010 is active
        ' and linked to GL company 17020. 17011 is inactive, so the third argument decides whether
        ' it can be found.
        Sql("INSERT INTO tCompany (CompanyKey, OwnerCompanyKey, CompanyName, CustomerID, BillableClient, Active) VALUES (17010, 17001, 'Acme', 'ACME17', 1, 1), (17011, 17001, 'Old', 'OLD17', 1, 0)",
            "INSERT INTO tGLCompanyAccess (Entity, EntityKey, GLCompanyKey) VALUES ('tCompany', 17010, 17020)")
        Dim f As New Functions
        ' The ID is matched after trimming and regardless of case, so " acme17 " finds 'ACME17'.
        Assert.Equal(17010L, f.ValidClient(17001, " acme17 ", 1))
        ' A blank ID gives -1, which is distinct from the 0 returned for an ID that matches
        ' nothing.
        Assert.Equal(-1L, f.ValidClient(17001, "", 1))
        Assert.Equal(0L, f.ValidClient(17001, "NOPE17", 1))
        ' Owner key 1 does not own the client, so an existing customer ID still gives 0.
        Assert.Equal(0L, f.ValidClient(1, "ACME17", 1))
        ' With the third argument 1 the inactive client is refused; with 0 the same lookup returns
        ' its key.
        Assert.Equal(0L, f.ValidClient(17001, "OLD17", 1))
        Assert.Equal(17011L, f.ValidClient(17001, "OLD17", 0))
        ' The last argument must match a tGLCompanyAccess row for the client. 17020 is linked,
        ' while 17021 is not and gives 0.
        Assert.Equal(17010L, f.ValidClientRestrict(17001, "ACME17", 1, -1, 17020))
        Assert.Equal(0L, f.ValidClientRestrict(17001, "ACME17", 1, -1, 17021))
    End Sub

    <Fact>
    Public Sub ProjectAndTaskValidatorsHonourActiveAndBudgetRestrictions()
        ' Project 1002 is inactive and task T200 does not track budget, so each restriction has
        ' exactly one row to reject.
        Sql("INSERT INTO tProject (ProjectKey, CompanyKey, ProjectNumber, ProjectName, Active) VALUES (17100, 17001, '1001', 'Launch', 1), (17101, 17001, '1002', 'Old', 0)",
            "INSERT INTO tTask (TaskKey, ProjectKey, TaskID, TaskName, TrackBudget) VALUES (17110, 17100, 'T100', 'Design', 1), (17111, 17100, 'T200', 'Admin', 0)")
        Dim f As New Functions
        Assert.Equal(17100L, f.ValidProject(17001, "1001", 5, ProjectActiveStatus.All))
        ' ProjectActiveStatus.All returns the inactive project, while status value 1 leaves it out
        ' and gives 0.
        Assert.Equal(17101L, f.ValidProject(17001, "1002", 5, ProjectActiveStatus.All))
        Assert.Equal(0L, f.ValidProject(17001, "1002", 5, CType(1, ProjectActiveStatus)))
        ' BudgetOnly rejects T200 because its TrackBudget is 0; restriction 0 accepts it.
        Assert.Equal(0L, f.ValidTask(17100, "T200", TaskRestriction.BudgetOnly))
        Assert.Equal(17111L, f.ValidTask(17100, "T200", 0))

        Dim errorMsg As String = "", data As Object = Nothing
        ' On success the call returns True and fills data with a DataView whose first row carries
        ' the task key. On failure, errorMsg names the part that was rejected.
        Assert.True(f.ValidProjectTask(17001, "1001", ProjectActiveStatus.All, 5, "T100", TaskRestriction.BudgetOnly, errorMsg, data))
        Assert.Equal(17110, CInt(CType(data, DataView)(0)("TaskKey")))
        Assert.False(f.ValidProjectTask(17001, "1001", ProjectActiveStatus.All, 5, "T999", TaskRestriction.BudgetOnly, errorMsg, data))
        Assert.Equal("Invalid Task ID", errorMsg)
        ' Here only the project number is wrong, since T100 exists under 1001, so the project
        ' message comes back.
        Assert.False(f.ValidProjectTask(17001, "1009", ProjectActiveStatus.All, 5, "T100", TaskRestriction.BudgetOnly, errorMsg, data))
        Assert.Equal("Invalid Project Number", errorMsg)
    End Sub

    <Fact>
    Public Sub GLAccountAndChargeBackValidators()
        ' 4900 is a rollup account of the same account type as 4000. CB-9 is the only external
        ' charge-back code for the company.
        Sql("INSERT INTO tGLAccount (GLAccountKey, CompanyKey, AccountNumber, AccountName, AccountType, Rollup) VALUES (17210, 17001, '4000', 'Sales', 40, 0), (17211, 17001, '4900', 'All income', 40, 1)",
            "INSERT INTO tCBCodeExternal (CompanyKey, CBCode) VALUES (17001, 'CB-9')")
        Dim f As New Functions
        Assert.Equal(17210L, f.ValidGLAccount(17001, "4000", GLAccountType.Income, False))
        ' The account type must match: 4000 is an income account, so asking for Expenses gives 0.
        Assert.Equal(0L, f.ValidGLAccount(17001, "4000", GLAccountType.Expenses, False))
        ' The rollup account is refused with the False flag. Of these calls, only the one with
        ' GLAccountType.All and True returns it.
        Assert.Equal(0L, f.ValidGLAccount(17001, "4900", GLAccountType.Income, False))
        Assert.Equal(17211L, f.ValidGLAccount(17001, "4900", GLAccountType.All, True))

        ' An unknown code (CB-8) gives 0, and so does any client string other than "LLNL", even
        ' with a known code.
        Assert.Equal(0L, f.ValidateChargeBack(17001, "LLNL", "CB-8", True))
        Assert.Equal(0L, f.ValidateChargeBack(17001, "OTHER", "CB-9", True))
        ' With the last argument False, a valid code returns 1 but adds no tCBCode row, as the
        ' count below shows. The two failed calls added none either.
        Assert.Equal(1L, f.ValidateChargeBack(17001, "LLNL", "CB-9", False))
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tCBCode WHERE CompanyKey = 17001")))
        ' With True, the same code is accepted and copied into tCBCode for the company, exactly
        ' once.
        Assert.Equal(1L, f.ValidateChargeBack(17001, "LLNL", "CB-9", True))
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM tCBCode WHERE CompanyKey = 17001 AND CBCode = 'CB-9'")))
    End Sub

    <Fact>
    Public Sub PurchaseOrderValidatorKeepsToItsKind()
        ' Both orders belong to the same company and vendor and differ in POKind: 0 for PO-1001
        ' and 1 for IO-1001.
        Sql("INSERT INTO tPurchaseOrder (PurchaseOrderKey, CompanyKey, VendorKey, PurchaseOrderNumber, POKind) VALUES (17300, 17001, 17302, 'PO-1001', 0), (17301, 17001, 17302, 'IO-1001', 1)")
        Dim f As New Functions
        ' Without the third argument only kind 0 is searched, so IO-1001 gives 0. Passing its kind
        ' 1, or -1, finds it.
        Assert.Equal(17300L, f.validPurchaseOrder(17001, "PO-1001"))
        Assert.Equal(0L, f.validPurchaseOrder(17001, "IO-1001"))
        Assert.Equal(17301L, f.validPurchaseOrder(17001, "IO-1001", 1))
        Assert.Equal(17301L, f.validPurchaseOrder(17001, "IO-1001", -1))
    End Sub

    <Fact>
    Public Sub CodeWordsMapToNumbers()
        Dim f As New Functions
        ' 10080 is one week counted in minutes: 7 × 24 × 60.
        Assert.Equal(10080, f.validReminder("1 Week Before"))
        Assert.Equal(2, f.validBillingMethod("Fixed Fee"))
        Assert.Equal(2, f.validContactMethod("fax"))
        Assert.Equal(GLAccountType.AR, f.ValidGLAccountType("Accounts Receivable"))
    End Sub

    <Fact>
    Public Sub PurchaseMarkupFollowsTheSourceTheProjectNames()
        ' Each markup source holds a different value, so the result shows which one was used:
        ' client company 11, project 12, item 13, rate sheet detail 14, task 15.
        Sql("INSERT INTO tCompany (CompanyKey, OwnerCompanyKey, CompanyName, ItemMarkup) VALUES (17230, 17002, 'Client', 11)",
            "INSERT INTO tItem (ItemKey, CompanyKey, ItemID, ItemType, Markup, UnitRate) VALUES (17240, 17002, 'PAPER17', 0, 13, 2.5)",
            "INSERT INTO tItemRateSheetDetail (ItemRateSheetKey, ItemKey, Markup, UnitRate, UseUnitRate) VALUES (17250, 17240, 14, 3.5, 0)",
            "INSERT INTO tProject (ProjectKey, CompanyKey, ProjectNumber, ClientKey, ItemMarkup, ItemRateSheetKey) VALUES (17260, 17002, '2001', 17230, 12, 17250)",
            "INSERT INTO tTask (TaskKey, ProjectKey, TaskID, Markup, TrackBudget) VALUES (17270, 17260, 'T100', 15, 1)")
        Dim f As New Functions
        ' GetMarkupFrom mode n picks the source whose value is 10 + n; for example, mode 3 returns
        ' the item's 13. MarkupMode then reports the mode that was used.
        For mode As Integer = 1 To 5
            Sql("UPDATE tProject SET GetMarkupFrom = " & mode & " WHERE ProjectKey = 17260")
            Assert.Equal(10.0 + mode, f.GetPurchaseMarkup(17002, 17260, "T100", "PAPER17"))
            Assert.Equal(CShort(mode), f.MarkupMode)
        Next
        ' With no mode on the project, the task's markup 15 is used. GetExpenseItemMarkup, which
        ' takes the item key instead of its ID, gives the same value.
        Sql("UPDATE tProject SET GetMarkupFrom = NULL WHERE ProjectKey = 17260")
        Assert.Equal(15.0, f.GetPurchaseMarkup(17002, 17260, "T100", "PAPER17"))
        Assert.Equal(15.0, f.GetExpenseItemMarkup(17002, 17260, "T100", 17240))
        ' With project key 0, the item's own markup 13 is returned.
        Assert.Equal(13.0, f.GetPurchaseMarkup(17002, 0, "T100", "PAPER17"))
        Assert.Equal(2.5, f.GetPurchaseUnitRate(17002, "PAPER17"))

        ' With the rate-sheet source and UseUnitRate set, the sheet's unit rate 3.5 is returned in
        ' place of its markup 14.
        Sql("UPDATE tProject SET GetMarkupFrom = 4 WHERE ProjectKey = 17260", "UPDATE tItemRateSheetDetail SET UseUnitRate = 1 WHERE ItemKey = 17240")
        Assert.Equal(3.5, f.GetPurchaseMarkup(17002, 17260, "T100", "PAPER17"))
        ' An item ID that is not in tItem gives 0 rather than an error.
        Assert.Equal(0.0, f.GetPurchaseMarkup(17002, 17260, "T100", "INK17"))
    End Sub

    <Fact>
    Public Sub DefaultAccountAndClassComeFromTheirSources()
        ' Item FREIGHT points to account 6100, vendor 17420 to 6200, and vendor 17421 to none.
        ' Preferences give AR 1200, expense 6000 and class GEN, but no AP account.
        Sql("INSERT INTO tPreference (CompanyKey, DefaultARAccountNumber, DefaultExpenseAccountNumber, DefaultClassID) VALUES (17400, '1200', '6000', 'GEN')",
            "INSERT INTO tGLAccount (GLAccountKey, CompanyKey, AccountNumber) VALUES (17410, 17400, '6100'), (17411, 17400, '6200')",
            "INSERT INTO tCompany (CompanyKey, OwnerCompanyKey, CompanyName, DefaultExpenseAccountKey) VALUES (17420, 17400, 'Vendor', 17411), (17421, 17400, 'Vendor 2', NULL)",
            "INSERT INTO tItem (ItemKey, CompanyKey, ItemID, ExpenseAccountKey) VALUES (17430, 17400, 'FREIGHT', 17410)",
            "INSERT INTO tClass (ClassKey, CompanyKey, ClassID) VALUES (17440, 17400, 'ADV')",
            "INSERT INTO tProject (ProjectKey, CompanyKey, ProjectNumber, ClassKey) VALUES (17450, 17400, '4001', 17440), (17451, 17400, '4002', NULL)")
        Dim f As New Functions
        Assert.Equal("1200", f.DefaultAccountNumber(17400, DefaultAccountType.AR))
        ' With no AP default in tPreference, the result is an empty string.
        Assert.Equal("", f.DefaultAccountNumber(17400, DefaultAccountType.AP))
        ' The item's expense account wins over the vendor's (6100, not 6200). Without the item,
        ' the vendor's 6200 is used. A vendor with no account falls back to the preference's 6000.
        Assert.Equal("6100", f.DefaultAccountNumber(17400, DefaultAccountType.Expense, 17420, 17430))
        Assert.Equal("6200", f.DefaultAccountNumber(17400, DefaultAccountType.Expense, 17420))
        Assert.Equal("6000", f.DefaultAccountNumber(17400, DefaultAccountType.Expense, 17421))
        ' The project's own class ADV is used. A project without a class gets the preference
        ' default GEN.
        Assert.Equal("ADV", f.DefaultClassID(17400, 17450))
        Assert.Equal("GEN", f.DefaultClassID(17400, 17451))
    End Sub

    <Fact>
    Public Sub TaskProgressConstraintAndBudgetRules()
        ' OPEN is half done, DONE is complete, and DATED has constraint 2 with a date. Detail
        ' 17530 costs 150 against OPEN's budget of 100, and 17531 costs 50 against DONE's 900.
        Sql("INSERT INTO tProject (ProjectKey, CompanyKey, ProjectNumber, BudgetExpenses) VALUES (17500, 17001, '5001', 1000)",
            "INSERT INTO tTask (TaskKey, ProjectKey, TaskID, PercComp, BudgetExpenses, TaskConstraint, ConstraintDate) VALUES (17510, 17500, 'OPEN', 50, 100, 0, NULL), (17511, 17500, 'DONE', 100, 900, 2, NULL), (17512, 17500, 'DATED', 0, 0, 2, '2024-03-01')",
            "INSERT INTO tPurchaseOrder (PurchaseOrderKey, CompanyKey, VendorKey, PurchaseOrderNumber) VALUES (17520, 17001, 17521, 'PO-5001')",
            "INSERT INTO tPurchaseOrderDetail (PurchaseOrderDetailKey, PurchaseOrderKey, ProjectKey, TaskKey, TotalCost) VALUES (17530, 17520, 17500, 17510, 150), (17531, 17520, 17500, 17511, 50)")
        Dim f As New Functions
        ' The result is 1 for a task that is not complete, -1 for a task at 100 percent and 0 for
        ' an unknown task ID.
        Assert.Equal(1L, f.ValidTaskIDPercentComplete("tTime", 0, "", 17500, "OPEN", 5))
        Assert.Equal(-1L, f.ValidTaskPercentComplete("tTime", 0, "", 17511, 5))
        Assert.Equal(0L, f.ValidTaskIDPercentComplete("tTime", 0, "", 17500, "NONE", 5))
        ' An empty entity name gives -1, even for the open task.
        Assert.Equal(-1L, f.ValidTaskIDPercentComplete("", 0, "", 17500, "OPEN", 5))
        ' The delete checks look at the task of an existing detail row. 17530 on OPEN is allowed,
        ' 17531 on DONE gives -1, and the header gives -1 because one of its details is on the
        ' completed task.
        Assert.Equal(1L, f.ValidTaskPercentCompleteDelete("tPurchaseOrderDetail", 17530, "", 5))
        Assert.Equal(-1L, f.ValidTaskPercentCompleteDelete("tPurchaseOrderDetail", 17531, "", 5))
        Assert.Equal(-1L, f.ValidTaskPercentCompleteDeleteHeader("tPurchaseOrder", 17520, 5))

        ' Constraint 0 is valid. With constraint 2, DONE has no ConstraintDate and fails, while
        ' DATED has one and passes. Task key 0 gives False.
        Assert.True(f.ValidTaskConstraint(17510))
        Assert.False(f.ValidTaskConstraint(17511))
        Assert.True(f.ValidTaskConstraint(17512))
        Assert.False(f.ValidTaskConstraint(0))

        ' OPEN's purchase cost of 150 exceeds its budget of 100, giving 1. DONE's 50 stays under
        ' 900. With task 0 the result is 0, and the project's 1000 budget covers the 200 total.
        Assert.Equal(1, f.ProjectOverBudget(17500, 17510, 0))
        Assert.Equal(0, f.ProjectOverBudget(17500, 17511, 0))
        Assert.Equal(0, f.ProjectOverBudget(17500, 0, 0))
    End Sub

    <Fact>
    Public Sub BlackoutDayIsNoCompanyWorkingDayAndProjectsKeepTheirWeek()
        ' Event 17610 blocks the schedule and 17611 does not. Project 17620 works Monday to
        ' Friday, 17621 works Saturday only, and 17622 has no working day flagged.
        Sql("INSERT INTO tCompany (CompanyKey, CompanyName, TimeZoneIndex) VALUES (17600, 'Tenant', 35)",
            "INSERT INTO tCalendar (CalendarKey, CompanyKey, Subject, EventStart, EventEnd, BlockOutOnSchedule) VALUES (17610, 17600, 'Christmas', '2024-12-25 05:00', '2024-12-26 05:00', 1), (17611, 17600, 'Party', '2024-12-27 05:00', '2024-12-28 05:00', 0)",
            "INSERT INTO tProject (ProjectKey, CompanyKey, ProjectNumber, WorkMon, WorkTue, WorkWed, WorkThur, WorkFri, WorkSat, WorkSun) VALUES (17620, 17600, '6001', 1, 1, 1, 1, 1, 0, 0), (17621, 17600, '6002', 0, 0, 0, 0, 0, 1, 0), (17622, 17600, '6003', 0, 0, 0, 0, 0, 0, 0)")
        Dim f As New Functions
        ' Only the blocking event's day is refused. The following day, and the day of the
        ' non-blocking event, remain working days.
        Assert.False(f.ValidCompanyDate(17600, #12/25/2024#))
        Assert.True(f.ValidCompanyDate(17600, #12/26/2024#))
        Assert.True(f.ValidCompanyDate(17600, #12/27/2024#))
        ' The Saturday is refused for the weekday project and accepted for the Saturday-only one.
        ' A project with no day flagged accepts any day, and an unknown project key gives False.
        Assert.False(f.ValidProjectDate(17620, #3/9/2024#))
        Assert.True(f.ValidProjectDate(17620, #3/8/2024#))
        Assert.True(f.ValidProjectDate(17621, #3/9/2024#))
        Assert.True(f.ValidProjectDate(17622, #3/8/2024#))
        Assert.False(f.ValidProjectDate(17699, #3/8/2024#))
    End Sub

    <Fact>
    Public Sub RightsRegistrationAdminAndAttendance()
        ' The right reaches user 17720 only through security group 17710. User 17721 is in group
        ' 17711, has no UserID and is not an administrator.
        Sql("INSERT INTO tRight (RightKey, RightID) VALUES (17700, 'prj_edit17')",
            "INSERT INTO tRightAssigned (EntityType, EntityKey, RightKey) VALUES ('Security Group', 17710, 17700)",
            "INSERT INTO tUser (UserKey, CompanyKey, UserID, SecurityGroupKey, Administrator, Active) VALUES (17720, 17001, 'pat17', 17710, 1, 1), (17721, 17001, NULL, 17711, 0, 1)")
        Dim f As New Functions
        Assert.True(f.GetUserRight(17720, "prj_edit17"))
        Assert.False(f.GetUserRight(17721, "prj_edit17"))
        ' RegisteredUser and UserIsAdmin are True only for 17720, the user that has both a UserID
        ' and Administrator set.
        Assert.True(f.RegisteredUser(17720))
        Assert.False(f.RegisteredUser(17721))
        Assert.True(f.UserIsAdmin(17720))
        Assert.False(f.UserIsAdmin(17721))
        ' Adding a fifth argument of False turns this call's True into False.
        Assert.True(f.IsAttendee(2, 1, 1, 0))
        Assert.False(f.IsAttendee(2, 1, 1, 0, False))
    End Sub

    <Fact>
    Public Sub LogEventWritesTheActionLogInUtc()
        ' Rows left by an earlier run are removed, so ExecuteDataRow reads this run's row for key
        ' 17810.
        Sql("DELETE FROM tActionLog WHERE EntityKey IN (17810, 17811)")
        ' The window is built from UtcNow, so ActionDate must be written in UTC to fall inside it.
        Dim before As Date = Date.UtcNow.AddSeconds(-2)
        Dim f As New Functions
        ' This overload takes no company key. It stores the action, project key and comments, and
        ' leaves CompanyKey NULL.
        f.LogEvent(17800, "tProject", 17810, "Update Project Status", 17810, "Active")
        ' The overload that starts with a company key stores 17001 in CompanyKey.
        f.LogEvent(17001, 17800, "tProject", 17811, "Deleted")
        Dim row As DataRow = New DAL().ExecuteDataRow(CommandType.Text, "SELECT * FROM tActionLog WHERE EntityKey = 17810")
        Assert.Equal("Update Project Status", row("Action"))
        Assert.Equal(17810, CInt(row("ProjectKey")))
        Assert.Equal("Active", row("Comments"))
        Assert.True(IsDBNull(row("CompanyKey")))
        Assert.InRange(CDate(row("ActionDate")), before, Date.UtcNow.AddSeconds(2))
        Assert.Equal(17001L, CLng(Scalar("SELECT CompanyKey FROM tActionLog WHERE EntityKey = 17811")))
    End Sub

End Class
