Imports GALTEVIO.Framework
Imports GALTEVIO.Framework.Common
Imports GALTEVIO.Framework.Common.ApprovalProcessV2
Imports MimeKit

''' <summary>
''' Approval routing over the rounds of deliverable 15000 (company 15000, project 15000 working Monday to Friday, owned
''' by Ann 15001), with approvers Bob 15002, Cy 15003 and Di 15004. The mail bodies come from the application's
''' e-mail pages (web/platinum/emails/) at PublicSiteAddress, served as start.sh serves them.
''' </summary>
Public Class ApprovalTests

    ''' <summary>
    ''' xUnit creates a fresh instance for each Fact, so this seeding runs before every test. INSERT
    ''' IGNORE keeps rows already left by an earlier test or run instead of failing on their
    ''' duplicate keys.
    ''' </summary>
    Public Sub New()
        WebContext(registered:=False)
        Sql("INSERT IGNORE INTO tCompany (CompanyKey, CompanyName, TimeZoneIndex) VALUES (15000, 'Approvals Co', 35)",
            "INSERT IGNORE INTO tPreference (CompanyKey, SystemEmail) VALUES (15000, 'system@approvals.example')",
            "INSERT IGNORE INTO tUser (UserKey, CompanyKey, FirstName, LastName, Email) VALUES (15001, 15000, 'Ann', 'Owner', 'ann@approvals.example'), " &
                "(15002, 15000, 'Bob', 'Ray', 'bob@approvals.example'), (15003, 15000, 'Cy', 'Lu', 'cy@approvals.example'), (15004, 15000, 'Di', 'Fox', 'di@approvals.example')",
            "INSERT IGNORE INTO tProject (ProjectKey, CompanyKey, ProjectName, WorkMon, WorkTue, WorkWed, WorkThur, WorkFri, WorkSat, WorkSun) VALUES (15000, 15000, 'Launch', 1, 1, 1, 1, 1, 0, 0)",
            "INSERT IGNORE INTO tReviewDeliverable (ReviewDeliverableKey, CompanyKey, ProjectKey, DeliverableName, OwnerKey) VALUES (15000, 15000, 15000, 'Poster', 15001)")
    End Sub

    ''' <summary>
    ''' Round r anew with one step a list of approvers (step keys r+100, r+200, ...), all-approve and routed as given, each
    ''' due in two working days; the first step is active with its approvers (only the first one on a routed step).
    ''' </summary>
    Private Shared Sub Process(ByVal r As Integer, ByVal allApprove As Integer, ByVal routing As Integer, ByVal ParamArray approvers()() As Integer)
        Dim a As New ApprovalProcessV2
        ' Deleting the round first removes the steps of an earlier run, so the fixed step keys
        ' inserted below can be reused. REPLACE INTO does the same for the round row itself.
        a.Delete("tReviewRound", r)
        Sql($"REPLACE INTO tReviewRound (ReviewRoundKey, ReviewDeliverableKey) VALUES ({r}, 15000)")
        For i As Integer = 0 To approvers.Length - 1
            ' For r = 15102 the first step gets key 15202 and the second 15302. Only the first (i
            ' = 0) starts as the active step, and every step has Action 1 and two days to approve.
            Sql($"INSERT INTO tApprovalStep (ApprovalStepKey, Entity, EntityKey, DisplayOrder, Subject, Action, EnableRouting, AllApprove, DaysToApprove, ActiveStep) " &
                $"VALUES ({r + 100 * (i + 1)}, 'tReviewRound', {r}, {i + 1}, 'Step {i + 1}', 1, {routing}, {allApprove}, 2, {If(i = 0, 1, 0)})")
            For j As Integer = 0 To approvers(i).Length - 1
                ' Only first-step approvers start active. On a step without routing all of them
                ' do; on a routed one only the first in display order does. For example,
                ' Process(15104, 1, 1, {15002, 15003}) makes 15002 active and leaves 15003
                ' waiting.
                Sql($"INSERT INTO tApprovalStepUser (ApprovalStepKey, AssignedUserKey, DisplayOrder, ActiveUser) " &
                    $"VALUES ({r + 100 * (i + 1)}, {approvers(i)(j)}, {j + 1}, {If(i = 0 AndAlso (routing = 0 OrElse j = 0), 1, 0)})")
            Next
        Next
    End Sub

    ''' <summary>Each approver of the step as "user:" then active, completed and action (- for none).</summary>
    Private Shared Function State(ByVal stepKey As Integer) As String
        ' GROUP_CONCAT in display order gives strings such as "15002:011,15003:10-": Bob inactive,
        ' completed, action 1, and Cy active, not completed, no action yet. The tests below expect
        ' approve stored as 1, reject as 2 and skip as 3.
        Return Scalar("SELECT GROUP_CONCAT(CONCAT(AssignedUserKey, ':', ActiveUser, CompletedUser, IFNULL(Action, '-')) ORDER BY DisplayOrder) " &
                      "FROM tApprovalStepUser WHERE ApprovalStepKey = " & stepKey)
    End Function

    ''' <summary>Ann's session in company 15000.</summary>
    Private Shared Function Ann() As DBSession
        ' Only the logged company, user and e-mail are set. The tests expect Ann's address as the
        ' sender of the mails sent with this session.
        Dim s As New DBSession
        s.SetValue("LoggedCompanyKey", 15000, False)
        s.SetValue("LoggedUserKey", 15001, False)
        s.SetValue("LoggedEmail", "ann@approvals.example", False)
        Return s
    End Function

    <Fact>
    Public Sub GetCurrentStepLoadsTheActiveStepItsApproversAndWatchers()
        ' Round 15101 gets step 15201 (Bob and Cy) and step 15301 (Di). Ann watches the first
        ' step, so the current step is 15201 with two approvers and one watcher.
        Process(15101, 1, 0, {15002, 15003}, {15004})
        Sql("INSERT INTO tApprovalStepNotify (ApprovalStepKey, UserKey) VALUES (15201, 15001)")
        Dim a As New ApprovalProcessV2
        Assert.True(a.GetCurrentStep(15101))
        Assert.Equal(15201, a.CurrentStep("ApprovalStepKey"))
        Assert.Equal({15002, 15003}, a.Users.Cast(Of DataRowView).Select(Function(u) CInt(u("AssignedUserKey"))).ToArray())
        Assert.Equal("ann@approvals.example", a.NotifyList.Cast(Of DataRowView).Single()("Email"))
        Assert.Equal(15201, a.GetApprovalStepKey(15101))
        ' Round 15199 has no steps, which GetApprovalStepKey reports as -1.
        Assert.Equal(-1, New ApprovalProcessV2().GetApprovalStepKey(15199))
    End Sub

    <Fact>
    Public Sub AnAllApproveStepMovesOnWhenBothApproveAndEachMoveMailsTheNextApprovers()
        Process(15102, 1, 0, {15002, 15003}, {15004})
        ClearFolder("sink")
        Dim a As New ApprovalProcessV2
        ' On an all-approve step Bob's approval alone does not move the round. He becomes inactive
        ' and completed with action 1 while Cy stays active, so the approve mail goes to Cy only.
        Assert.NotEqual(MoveStatus.NewStep, a.Approve(15102, ActionType.Approve, "Fine", "Round 1", 15001, 15002))
        Assert.Equal("15002:011,15003:10-", State(15202))
        Assert.Equal(NotifyStatus.NoErrors, a.NotifyApprovers("tReviewRound", "15102", MESSAGETYPE_APPROVE, Ann()))
        Assert.Equal("cy@approvals.example", Addresses(Received().Single().To))

        ClearFolder("sink")
        ' Cy's approval completes step 15202, so the round moves to 15302. That step's one
        ' approver, Di, becomes active with a due date and is the only recipient of the new-step
        ' mail.
        Assert.Equal(MoveStatus.NewStep, a.Approve(15102, ActionType.Approve, "Fine too", "Round 1", 15001, 15003))
        Assert.Equal(15302, a.GetApprovalStepKey(15102))
        Assert.Equal("15004:10-", State(15302))
        Assert.NotNull(Scalar("SELECT DueDate FROM tApprovalStepUser WHERE ApprovalStepKey = 15302"))
        Assert.Equal(NotifyStatus.NoErrors, a.NotifyApprovers("tReviewRound", "15102", MESSAGETYPE_NEW_STEP, Ann(), "Your turn"))
        Dim mail As MimeMessage = Received().Single()
        Assert.Equal("di@approvals.example", Addresses(mail.To))
        Assert.Equal("ann@approvals.example", Addresses(mail.From))
        Assert.Equal("Deliverable Review", mail.Subject)
        ' The body comes from the served e-mail page: a greeting with Di's full name, the step
        ' subject, the list of deliverables, then the expiry text.
        Assert.Contains("<p>Di Fox,</p><p>Step 2</p><ul><li>Poster</li></ul><p>This link expires ", mail.HtmlBody)
        Assert.Contains("These deliverables wait for your approval.", mail.HtmlBody)
        Assert.Contains("<p>Your turn</p>", mail.HtmlBody)
    End Sub

    <Fact>
    Public Sub ARejectOnAnAllApproveStepSendsTheStepBackOnceEveryoneActed()
        Process(15103, 1, 0, {15002, 15003}, {15004})
        Dim a As New ApprovalProcessV2
        ' A reject does not end the step while Cy has not acted. Cy's later approval makes the
        ' step's result Reject, which resets both approvers to active, not completed and no
        ' action, and keeps the round on the same step.
        a.Approve(15103, ActionType.Reject, "Wrong colour", "", 15001, 15002)
        Assert.Equal("15002:012,15003:10-", State(15203))
        Assert.Equal(MoveStatus.Reject, a.Approve(15103, ActionType.Approve, "", "", 15001, 15003))
        Assert.Equal("15002:10-,15003:10-", State(15203))
        Assert.Equal(15203, a.GetApprovalStepKey(15103))
    End Sub

    <Fact>
    Public Sub ARoutedStepPassesFromApproverToApproverAndALoneApproverCannotSkip()
        Process(15104, 1, 1, {15002, 15003})
        Dim a As New ApprovalProcessV2
        ' On a routed step Bob's approval hands the step to Cy, who becomes active and gets a due
        ' date. Cy's skip then completes the round, since it has only this step.
        Assert.Equal(MoveStatus.SameStep, a.Approve(15104, ActionType.Approve, "", "", 15001, 15002))
        Assert.Equal("15002:011,15003:10-", State(15204))
        Assert.NotNull(Scalar("SELECT DueDate FROM tApprovalStepUser WHERE ApprovalStepKey = 15204 AND AssignedUserKey = 15003"))
        Assert.Equal(MoveStatus.Complete, a.Approve(15104, ActionType.Skip, "", "", 15001, 15003))
        Assert.Equal("15002:011,15003:013", State(15204))

        ' With one approver, a skip would leave the step without anyone to approve. It is
        ' cancelled with an error, and his row stays untouched.
        Process(15105, 1, 1, {15002})
        Dim b As New ApprovalProcessV2
        Assert.Equal(MoveStatus.Cancelled, b.Approve(15105, ActionType.Skip, "", "", 15001, 15002))
        Assert.Contains("There has to be at least one approver on a step.", b.Errors)
        Assert.Equal("15002:10-", State(15205))
    End Sub

    <Fact>
    Public Sub SetEntityPositionMovesEachRoundToWhereItsApproversStand()
        Process(15106, 1, 0, {15002, 15003}, {15004})
        Process(15107, 1, 1, {15002, 15003})
        ' AND binds tighter than OR, so this marks every approver of step 15206 done but only Bob
        ' on step 15207.
        Sql("UPDATE tApprovalStepUser SET CompletedUser = 1, Action = 1 WHERE ApprovalStepKey = 15206 OR ApprovalStepKey = 15207 AND AssignedUserKey = 15002")
        ' Round 15106 moves on to step 15306 with Di active. Routed round 15107 hands its step to
        ' Cy, leaving the same state a routed approval gives.
        Assert.True(New ApprovalProcessV2().setEntityPosition("15106,15107", 15001))
        Assert.Equal(15306, New ApprovalProcessV2().GetApprovalStepKey(15106))
        Assert.Equal("15004:10-", State(15306))
        Assert.Equal("15002:011,15003:10-", State(15207))
    End Sub

    <Fact>
    Public Sub NotifyApproversSendsEachActiveApproverOneMailForAllTheirRounds()
        ' Both rounds have Cy on step 1 with allApprove 0. Round 15114 is moved to the Flyer
        ' deliverable and Di is made inactive there, so only Cy gets a mail, listing Poster and
        ' Flyer together.
        Process(15113, 0, 0, {15003})
        Process(15114, 0, 0, {15003, 15004})
        Sql("INSERT IGNORE INTO tReviewDeliverable (ReviewDeliverableKey, CompanyKey, ProjectKey, DeliverableName, OwnerKey) VALUES (15001, 15000, 15000, 'Flyer', 15001)",
            "UPDATE tReviewRound SET ReviewDeliverableKey = 15001 WHERE ReviewRoundKey = 15114",
            "UPDATE tApprovalStepUser SET ActiveUser = 0 WHERE ApprovalStepKey = 15214 AND AssignedUserKey = 15004")
        ClearFolder("sink")
        Dim a As New ApprovalProcessV2
        Assert.Equal(NotifyStatus.NoErrors, a.NotifyApprovers("tReviewRound", "15113,15114", MESSAGETYPE_SEND, Ann()))
        Dim mail As MimeMessage = Received().Single()
        Assert.Equal("cy@approvals.example", Addresses(mail.To))
        Assert.Contains("<p>Cy Lu,</p><p>Step 1</p><ul><li>Poster</li><li>Flyer</li></ul>", mail.HtmlBody)
        Assert.Contains("You are asked to review these deliverables.", mail.HtmlBody)

        ClearFolder("sink")
        ' NotifyListOfApprovers is given Di explicitly for round 15114. She is mailed about Flyer
        ' alone and comes out active again, as the state check after the call shows.
        Dim di As New ASObject
        di("AssignedUserKey") = 15004
        di("ApprovalStepKey") = 15214
        a.NotifyListOfApprovers({di}, "tReviewRound", "15114", MESSAGETYPE_APPROVE, Ann())
        Assert.Equal("15003:10-,15004:10-", State(15214))
        Dim invite As MimeMessage = Received().Single()
        Assert.Equal("di@approvals.example", Addresses(invite.To))
        Assert.Contains("<ul><li>Flyer</li></ul>", invite.HtmlBody)

        ' The page of an approval mail over several rounds is chosen from the recipient's first round.
        ClearFolder("sink")
        ' Cy and Di are now both active. Cy's one mail lists both deliverables, Di's lists only
        ' Flyer, and each carries the extra message.
        Assert.Equal(NotifyStatus.NoErrors, a.NotifyApprovers("tReviewRound", "15113,15114", MESSAGETYPE_APPROVE, Ann(), "Both please"))
        Dim mails As Dictionary(Of String, MimeMessage) = Received().ToDictionary(Function(m) Addresses(m.To))
        Assert.Contains("<ul><li>Poster</li><li>Flyer</li></ul>", mails("cy@approvals.example").HtmlBody)
        Assert.Contains("<ul><li>Flyer</li></ul>", mails("di@approvals.example").HtmlBody)
        Assert.All(mails.Values, Sub(m) Assert.Contains("<p>Both please</p>", m.HtmlBody))
    End Sub

    <Fact>
    Public Sub NotifyNotifyUsersMailsTheStepsWatchers()
        Process(15108, 1, 0, {15002})
        Sql("INSERT INTO tApprovalStepNotify (ApprovalStepKey, UserKey) VALUES (15208, 15003), (15208, 15004)")
        ClearFolder("sink")
        Dim a As New ApprovalProcessV2
        ' Step 15208 is loaded as the current step before its watchers, Cy and Di, are mailed.
        ' Each gets a separate mail greeting them by name and sent as Ann.
        a.GetCurrentStep(15108)
        a.NotifyNotifyUsers("tReviewRound", 15108, MESSAGETYPE_COMMENT, Ann(), "New comment")
        Dim mails As List(Of MimeMessage) = Received()
        Assert.Equal({"cy@approvals.example", "di@approvals.example"}, mails.Select(Function(m) Addresses(m.To)).OrderBy(Function(x) x).ToArray())
        Assert.All(mails, Sub(m)
                              Assert.Equal("Deliverable Update", m.Subject)
                              Assert.Equal("ann@approvals.example", Addresses(m.From))
                              Assert.Contains("<p>Step 1</p><ul><li>Poster</li></ul>", m.HtmlBody)
                              Assert.Contains("A comment was added on these deliverables.", m.HtmlBody)
                              Assert.Contains("<p>New comment</p>", m.HtmlBody)
                          End Sub)
        Assert.Contains("<p>Cy Lu,</p>", mails.Single(Function(m) Addresses(m.To) = "cy@approvals.example").HtmlBody)
    End Sub

    <Fact>
    Public Sub CompleteCancelAndDeleteEndAProcess()
        ' With a single approver and allApprove 0, one approval completes the whole round, which
        ' ProcessComplete then reports.
        Process(15109, 0, 0, {15002})
        Dim a As New ApprovalProcessV2
        Assert.False(a.ProcessComplete("tReviewRound", 15109))
        Assert.Equal(MoveStatus.Complete, a.Approve(15109, ActionType.Approve, "", "", 15001, 15002))
        Assert.True(a.ProcessComplete("tReviewRound", 15109))

        Process(15110, 0, 0, {15002}, {15003})
        ' A cancelled round has no current step and does not count as complete. Delete then
        ' removes its steps.
        Assert.True(a.Cancel("tReviewRound", 15110))
        Assert.False(New ApprovalProcessV2().GetCurrentStep(15110))
        Assert.False(a.ProcessComplete("tReviewRound", 15110))
        a.Delete("tReviewRound", 15110)
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tApprovalStep WHERE EntityKey = 15110"))
    End Sub

    <Fact>
    Public Sub InitProcessGivesTheActiveApproversADueDateAndAReminder()
        Process(15111, 1, 0, {15002, 15003})
        ' Reminder type 0 with interval 1 is expected to start each active approver's reminder one
        ' day before their due date. initProcess also sets the round's Platinum flag to 1.
        Sql("UPDATE tApprovalStep SET ReminderType = 0, ReminderInterval = 1 WHERE ApprovalStepKey = 15211")
        Assert.True(New ApprovalProcessV2().initProcess("tReviewRound", "15111", 15001))
        Assert.Equal(1, CInt(Scalar("SELECT Platinum FROM tReviewRound WHERE ReviewRoundKey = 15111")))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM tApprovalStepUser WHERE ApprovalStepKey = 15211 AND DueDate > UTC_TIMESTAMP() AND StartReminder = DueDate - INTERVAL 1 DAY"))
    End Sub

    <Fact>
    Public Sub SetReminderStartsTheActiveApproversRemindersBeforeTheStepsDueDate()
        Process(15112, 1, 0, {15002, 15003})
        ' Type 1 with interval 4 is expected to start reminders four hours before the step's due
        ' date, so 17:00 gives 13:00. Cy is made inactive, so only Bob's row gets a start time,
        ' and SetReminder still returns False here.
        Sql("UPDATE tApprovalStep SET DueDate = '2027-01-15 17:00:00', ReminderType = 1, ReminderInterval = 4 WHERE ApprovalStepKey = 15212",
            "UPDATE tApprovalStepUser SET ActiveUser = 0 WHERE ApprovalStepKey = 15212 AND AssignedUserKey = 15003")
        Assert.False(SetReminder(15212))
        Assert.Equal("15002 2027-01-15 13:00:00,15003 -", Scalar("SELECT GROUP_CONCAT(CONCAT(AssignedUserKey, ' ', IFNULL(StartReminder, '-')) ORDER BY DisplayOrder) FROM tApprovalStepUser WHERE ApprovalStepKey = 15212"))
    End Sub

    <Fact>
    Public Sub DueDatesCountWorkingDaysAndStepOverWeekendsAndCompanyBlackoutDays()
        ' DayOfWeek counts Sunday as 0, so 13 - DayOfWeek lands on Saturday of next week; from a
        ' Wednesday, for example, that is 10 days on. The second blackout day,
        ' saturday.AddDays(2), is the Monday after it.
        Dim saturday As Date = Today.AddDays(13 - Today.DayOfWeek)
        Sql("DELETE FROM tCalendar WHERE CalendarKey IN (15001, 15002)",
            "INSERT IGNORE INTO tProject (ProjectKey, CompanyKey, ProjectName, WorkMon, WorkTue, WorkWed, WorkThur, WorkFri, WorkSat, WorkSun) VALUES (15001, 15000, 'Every day', 1, 1, 1, 1, 1, 1, 1)",
            "INSERT IGNORE INTO tCMFolder (CMFolderKey, CompanyKey, UserKey, FolderName) VALUES (15000, 15000, NULL, 'Holidays')",
            $"INSERT INTO tCalendar (CalendarKey, CompanyKey, Subject, EventStart, EventEnd, BlockOutOnSchedule) VALUES (15001, 15000, 'Closed', '{Today.AddDays(1):yyyy-MM-dd} 08:00', '{Today.AddDays(1):yyyy-MM-dd} 18:00', 1), " &
                $"(15002, 15000, 'Closed', '{saturday.AddDays(2):yyyy-MM-dd} 08:00', '{saturday.AddDays(2):yyyy-MM-dd} 18:00', 1)",
            "INSERT IGNORE INTO tCalendarAttendee (CalendarKey, Entity, EntityKey, CMFolderKey) VALUES (15001, 'Organizer', 15001, 15000), (15002, 'Organizer', 15001, 15000)")
        ' Starting Saturday at 10:00 on the Monday-to-Friday project, the expected due date is
        ' Tuesday at 10:00, past Sunday and the blacked-out Monday.
        Assert.Equal(saturday.AddDays(3).AddHours(10), getReviewStepUserDueDate(0, 15000, 15001, saturday.AddHours(10).ToString(), currentProjectKey:=15000))
        ' On the every-day project with no start and three default days, the expected due date is
        ' today at 5:00 PM local time, converted to UTC, three days on.
        Assert.Equal(CDate(Today.ToShortDateString() & " 5:00PM").ToUniversalTime().AddDays(3), getReviewStepUserDueDate(0, 15000, 15001, currentProjectKey:=15001, prefDefaultApproveDays:=3))
    End Sub

End Class
