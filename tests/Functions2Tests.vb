Imports System.Net
Imports GALTEVIO.Framework

''' <summary>
''' Helper library, part 2, on company 18000 (Eastern time, Monday to Friday)
''' and its project 18001: task chain 18011 → 18012 → 18013.
''' </summary>
Public Class Functions2Tests

    Private ReadOnly f As New Functions
    Private ReadOnly u As New Utilities

    ''' <summary>
    ''' Runs once before the class is first used, so every test shares this company, its child, the
    ''' user, the project and the task chain, and each test adds its own rows with keys in the same
    ''' range.
    ''' </summary>
    Shared Sub New()
        Sql("INSERT INTO tCompany (CompanyKey, CompanyName, CustomerID, TimeZoneIndex, WebDavClientID) VALUES (18000, 'Acme 18000', 'AC18', 35, 'ACME'), (18003, 'Acme Child', 'AC19', 35, NULL)",
            "UPDATE tCompany SET ParentCompanyKey = 18000 WHERE CompanyKey = 18003",
            "INSERT INTO tPreference (CompanyKey, MultiCurrency, EmailLinkExpirationDays) VALUES (18000, 1, 7)",
            "INSERT INTO tUser (UserKey, CompanyKey, UserID, FirstName, LastName, Email, TimeZoneIndex) VALUES (18002, 18000, 'pm18', 'Pat', 'Moss', 'pm@acme.example', 35)",
            "INSERT INTO tProject (ProjectKey, CompanyKey, ProjectNumber, ProjectName, ClientKey, StartDate) VALUES (18001, 18000, '1001', 'Launch', 18000, '2024-03-06')",
            "INSERT INTO tTask (TaskKey, ProjectKey, TaskID, TaskName, PlanDuration, ProjectOrder, TimelineSegmentKey) VALUES (18011, 18001, 'T1', 'Design', 2, 1, 18031), (18012, 18001, 'T2', 'Build', 3, 2, 18031), (18013, 18001, 'T3', 'Ship', 1, 3, NULL)",
            "INSERT INTO tTaskPredecessor (TaskKey, PredecessorKey, Lag) VALUES (18012, 18011, 2), (18013, 18012, 0)",
            "INSERT INTO tTimelineSegment (TimelineSegmentKey, CompanyKey, DisplayName, SegmentColor) VALUES (18031, 18000, 'Production', '#3366FF')")
    End Sub

    <Fact>
    Public Sub RescheduleFollowsPredecessorsOverWorkingDaysAndSpreadsAssignedHours()
        ' Friday 15 March is a company block-out day (00:00 to 24:00 Eastern daylight time).
        Sql("INSERT INTO tCalendar (CalendarKey, CompanyKey, EventStart, EventEnd, BlockOutOnSchedule) VALUES (18041, 18000, '2024-03-15 04:00', '2024-03-16 04:00', 1)",
            "INSERT INTO tTaskUser (TaskUserKey, TaskKey, UserKey, Hours) VALUES (18021, 18012, 18002, 10)")
        ' Rescheduling writes PlanStart and PlanComplete on each task of the project, which the
        ' lambda below reads back.
        f.RescheduleProject(18001)

        Dim plan = Function(taskKey As Integer) CDate(Scalar("SELECT PlanStart FROM tTask WHERE TaskKey = " & taskKey)).ToString("ddd dd") & "-" &
            CDate(Scalar("SELECT PlanComplete FROM tTask WHERE TaskKey = " & taskKey)).ToString("ddd dd")
        ' The project starts on a Wednesday and the first task lasts two working days, so it ends
        ' on Thursday.
        Assert.Equal("Wed 06-Thu 07", plan(18011))
        ' The lag of two working days after Thursday skips the weekend: Friday and Monday.
        Assert.Equal("Tue 12-Thu 14", plan(18012))
        ' With no lag, Ship would start on the Friday after Build, but that day is blocked out, so
        ' its one working day falls on Monday.
        Assert.Equal("Mon 18-Mon 18", plan(18013))

        ' Build's ten assigned hours are spread over its three working days.
        f.recalcProjectAssignmentBuckets(18001, 18000, 18002)
        ' Ten hours over three days gives 3.33 on each of the first two days, and the last day
        ' takes the remainder, 3.34, so the total stays exactly 10.
        Assert.Equal("3.33,3.33,3.34", Scalar("SELECT GROUP_CONCAT(Hours ORDER BY WorkDate) FROM tTaskUserHour WHERE TaskUserKey = 18021"))
        ' The last bucket is Build's completion day, Thursday, so no hours spill onto the
        ' blocked-out Friday.
        Assert.Equal(#3/14/2024#, CDate(Scalar("SELECT MAX(WorkDate) FROM tTaskUserHour WHERE TaskUserKey = 18021")))
    End Sub

    <Fact>
    Public Sub ScheduleKeepsConstraintsWeeksLagsSummariesAndTellsWhoMayStart()
        ' Phase is a summary over Brief and Draft and is the only task that tracks budget, Brief
        ' is fully complete, and Print may work on any day.
        Sql("INSERT INTO tProject (ProjectKey, CompanyKey, ProjectNumber, StartDate) VALUES (18101, 18000, '1002', '2024-03-04')",
            "INSERT INTO tTask (TaskKey, ProjectKey, SummaryTaskKey, TaskName, PlanDuration, TaskConstraint, ConstraintDate, PercComp, WorkAnyDay, TrackBudget) VALUES " &
            "(18110, 18101, NULL, 'Phase', 1, 0, NULL, 0, 0, 1), (18111, 18101, 18110, 'Brief', 1, 0, NULL, 100, 0, 0), " &
            "(18112, 18101, 18110, 'Draft', 2, 3, '2024-03-29', 0, 0, 0), (18113, 18101, NULL, 'Print', 3, 0, NULL, 0, 1, 0)",
            "INSERT INTO tTaskPredecessor (TaskKey, PredecessorKey, Lag, InWeeks) VALUES (18112, 18111, 0, 0), (18113, 18110, 1, 1)")
        Dim sched As New ScheduleMgr
        ' Scheduling writes plan dates, budget task keys and predecessor completion flags, all
        ' read back below.
        sched.ScheduleProject(18101, True)

        Dim plan = Function(taskKey As Integer) Scalar("SELECT CONCAT(DATE(PlanStart), '/', DATE(PlanComplete)) FROM tTask WHERE TaskKey = " & taskKey)
        ' Must finish on Friday 29 March; the summary spans its children; a week's lag after it.
        Assert.Equal("2024-03-28/2024-03-29", plan(18112))
        Assert.Equal("2024-03-04/2024-03-29", plan(18110))
        ' A lag of one week after the summary's Friday finish puts the start on a Saturday, and
        ' because Print may work any day its three days run Saturday, Sunday and Monday.
        Assert.Equal("2024-04-06/2024-04-08", plan(18113))
        ' Draft takes its budget task from its summary, the one task in the chain that tracks
        ' budget.
        Assert.Equal(18110L, CLng(Scalar("SELECT BudgetTaskKey FROM tTask WHERE TaskKey = 18112")))
        ' Draft's only predecessor, Brief, is fully complete, so its flag is set.
        Assert.Equal(1L, CLng(Scalar("SELECT PredecessorsComplete FROM tTask WHERE TaskKey = 18112")))

        ' Asking which tasks follow Brief returns one row, Draft, its only successor.
        Dim notify As DataView = sched.GetNotificationDV(18101, 18111)
        Assert.Equal(1, notify.Count)
        Assert.Equal(18112L, notify(0)("TaskKey"))
    End Sub

    <Fact>
    Public Sub ProjectRollupFollowsANewTimeEntry()
        Sql("INSERT INTO tTime (TimeKey, UserKey, ProjectKey, ActualHours, ActualRate, Status) VALUES ('18000000-0000-0000-0000-000000000001', 18002, 18001, 2, 100, 4)")
        ' The key list is pipe-separated; the non-numeric entry and the trailing empty entry do
        ' not stop project 18001 from being rolled up, and the four flags ask for all four totals.
        f.ProjectRollup(18000, "18001|x|", Functions.ProjectRollupTranType.Time, 1, 1, 1, 1)
        Dim totals = Function() Scalar("SELECT CONCAT(Quantity + 0e0, '/', Amount + 0e0, '/', ApprovedAmount + 0e0, '/', UnbilledAmount + 0e0) FROM tProjectRollup WHERE ProjectKey = 18001 AND TranType = 3")
        ' Two hours at a rate of 100 give a quantity of 2 and amounts of 200 in every column.
        Assert.Equal("2/200/200/200", totals())

        Sql("INSERT INTO tTime (TimeKey, UserKey, ProjectKey, ActualHours, ActualRate, Status) VALUES ('18000000-0000-0000-0000-000000000002', 18002, 18001, 1.5, 100, 1)")
        ' Only the base totals are recomputed; the approved and unbilled ones stand.
        f.ProjectRollup(18000, "18001", Functions.ProjectRollupTranType.Time, 1, 0, 0, 0)
        ' Adding 1.5 hours gives 3.5 hours and 350, while the approved and unbilled columns keep
        ' the 200 from the first call.
        Assert.Equal("3.5/350/200/200", totals())
        ' With no keys the company's active projects are rolled up.
        Sql("UPDATE tTime SET Status = 4 WHERE ProjectKey = 18001")
        f.ProjectRollup(18000, "", Functions.ProjectRollupTranType.Time, 1, 1, 1, 1)
        ' Once both entries share the first entry's status and all totals are requested, the
        ' approved and unbilled columns reach 350 as well.
        Assert.Equal("3.5/350/350/350", totals())
    End Sub

    <Fact>
    Public Sub NamesAndRowsByKey()
        ' Project names are the number, a backslash and the name; an unknown key gives "Unknown"
        ' rather than an error.
        Assert.Equal("1001 \ Launch", f.GetProjectName(18001))
        Assert.Equal("Unknown", f.GetProjectName(18999))
        Dim summary As ASObject = f.GetProjectSummary(18001)
        Assert.Equal("Acme 18000", summary("ClientName"))
        ' Task names join TaskID and TaskName with a dash.
        Assert.Equal("T2 - Build", f.GetTaskName(18012))
        Assert.Equal("Pat Moss", f.UserName(18002))
        Assert.Equal(35L, f.GetTimeZoneIndex(18002))
        Assert.Equal("ACME", f.GetWebDavProjectFolderRow(18001)("WebDavClientID"))
        ' A company name that matches nothing gives 0.
        Assert.Equal(18000L, f.GetCompanyKey("Acme 18000"))
        Assert.Equal(0L, f.GetCompanyKey("No such company"))
        ' The child company gives its parent's key; with the second argument True, the parent,
        ' which has no parent of its own, gives its own key.
        Assert.Equal(18000L, f.GetParentCompanyKey(18003))
        Assert.Equal(18000L, f.GetParentCompanyKey(18000, True))
        Assert.Equal("Expense Report", f.ItemTypeName(3))
        Sql("INSERT INTO tInvoice (InvoiceKey, CompanyKey, ClientKey, InvoiceNumber) VALUES (18071, 18000, 18000, 'INV-18071')",
            "INSERT INTO tAssignment (ProjectKey, UserKey) VALUES (18001, 18002)")
        Assert.Equal("INV-18071", f.GetInvoiceRow(18071)("InvoiceNumber"))
        Assert.Equal(18002, CInt(f.GetAssignedProjectUser(18001, 18002)("UserKey")))
        ' With no assignment row for the user, the result is Nothing.
        Assert.Null(f.GetAssignedProjectUser(18001, 1))
    End Sub

    <Fact>
    Public Sub PreferencesLabsAndSwitches()
        Sql("INSERT INTO tLab (LabID) VALUES ('Lab18000')",
            "INSERT INTO tLabCompany (CompanyKey, LabID) VALUES (18000, 'Lab18000')",
            "INSERT INTO tAppFavorite (ActionID, ActionKey) VALUES ('projects.edit', 18001)")
        ' The preference is returned as a string even though the column holds a number.
        Assert.Equal("7", f.GetPreference(18000, "EmailLinkExpirationDays"))
        Assert.Equal("system@notifications.example", f.SystemEmail(18000))
        Assert.True(f.multiCurrencyEnabled(18000))
        Assert.False(f.restrictToGLCompany(18002))
        Assert.True(f.hasLab(18000, 18002, "Lab18000"))
        ' The same company lab reports False when asked with user key 1.
        Assert.False(f.hasLab(18000, 1, "Lab18000"))
        ' Without a user the lab is the company's: the new layout's table 4 reads "Billing Item and Item" as 9, table 1 as 8.
        Sql("INSERT INTO tLabCompany (CompanyKey, LabID) VALUES (18000, 'NewLayoutDesign')")
        Assert.Equal(9, f.validOneLinePer(0, "Billing Item and Item", 18000))
        Assert.Equal(8, f.validOneLinePer(0, "Billing Item and Item", 18003))
        ' IsFavorite returns the integer 1, not a Boolean.
        Assert.Equal(1, f.IsFavorite("projects.edit", 18001))
        Assert.Equal(25000L, f.getReportApiLimit(4))
    End Sub

    <Fact>
    Public Sub DropDownListsMarkTheSelectedRow()
        Sql("INSERT INTO tOffice (OfficeKey, CompanyKey, OfficeName, Active) VALUES (18051, 18000, 'Boston', 1), (18052, 18000, 'Austin', 1), (18053, 18000, 'Closed', 0)")
        ' The selected key and the label for the empty first option are passed in.
        Dim dd As String = f.GetOfficeDD(18000, 1, "Select...", 18051)
        ' The inactive office is left out, the others are sorted by name, and only the matching
        ' key carries "selected".
        Assert.Equal("<option value="""">Select...</option><option value=""18052"">Austin</option><option value=""18051"" selected>Boston</option>", dd)
        ' The script submits the opener's form named by the argument and then closes the window.
        Assert.Equal("<script language=javascript>window.opener.document.f1.submit();window.close();</script>", f.CloseScript("f1"))
    End Sub

    <Fact>
    Public Sub LinksListAndDelete()
        ' Two URL links and one file link belong to the project; the first URL has no scheme, and
        ' the file name holds an ampersand.
        Sql("INSERT INTO tLink (LinkKey, AssociatedEntity, EntityKey, Type, URL, URLName) VALUES (18061, 'tProject', 18001, 2, 'example.com/brief', 'Brief'), (18062, 'tProject', 18001, 2, 'https://x.example', 'Site'), (18063, 'tProject', 18001, 1, NULL, NULL)",
            "UPDATE tLink SET FileKey = 7, FileName = 'a&b.pdf' WHERE LinkKey = 18063")
        WebContext(registered:=False)
        Dim html As String = f.GetLinks("tProject", 18001, 1, "&edit=1")
        Assert.Contains("href=""http://example.com/brief""", html)
        Assert.Contains("LinkKey=18062", html)
        Assert.Contains("FileKey=7", html)
        ' File names are HTML-encoded in the markup.
        Assert.Contains("a&amp;b.pdf", html)
        f.DeleteLink(18061)
        Assert.DoesNotContain("Brief", f.GetLinks("tProject", 18001, 1))
        f.DeleteLinks("tProject", 18001)
        ' With every link of the entity deleted, the result is an empty string.
        Assert.Equal("", f.GetLinks("tProject", 18001, 1))
    End Sub

    <Fact>
    Public Sub PlatinumRedirectNeedsTheLab()
        Sql("INSERT IGNORE INTO tLab (LabID) VALUES ('platRedirectMobile')",
            "INSERT INTO tLabCompany (CompanyKey, LabID) VALUES (18000, 'platRedirectMobile')")
        ' Sets up a request context, so HttpContext.Current supplies the response used below.
        WebContext(registered:=False)
        Dim response As HttpResponse = HttpContext.Current.Response
        ' The child company does not have the lab, so no redirect is made and RedirectLocation
        ' stays Nothing.
        f.platinumRedirect(18003, response, Functions.redirectEntity.Activity, 55)
        Assert.Null(response.RedirectLocation)
        ' Response.Redirect ends the response by aborting the thread, so the abort is caught and
        ' reset to let the assertions run.
        Try
            f.platinumRedirect(18000, response, Functions.redirectEntity.Expense, 55, optionalParms:="a=1")
        Catch ex As Threading.ThreadAbortException
            Threading.Thread.ResetAbort()
        End Try
        ' The relative address is resolved against the request's path.
        Assert.Equal("/platinum/?aid=user.expenses.edit&k=55&io=%7Ba%3A1%7D", response.RedirectLocation)
    End Sub

    <Fact>
    Public Sub TokensAuthStringsAndShortLinksThatExpire()
        Dim token As String = f.CreateUserToken(18002, 18000)
        Dim privateToken As String = Scalar("SELECT PrivateUserToken FROM tUserPreference WHERE UserKey = 18002")
        ' The returned token is the hash of the private token stored in the user's preferences.
        Assert.Equal(u.ComputeHash(privateToken), token)
        Assert.EndsWith("|18002|18000", u.Decrypt(privateToken, True, True))
        ' The auth token carries a two-character prefix before the encrypted "user|company|extra"
        ' text.
        Assert.Equal("18002|18000|later", u.Decrypt(f.getEncryptedAuthToken(18002, 18000, "later").Substring(2), True))

        ' The expiry is the company's seven days from now in UTC, checked with a tolerance of a
        ' tenth of a day.
        Dim expires As Date = f.getCompanyEmailExpirationDaysDefault(18000)
        Assert.InRange(expires, Date.UtcNow.AddDays(6.9), Date.UtcNow.AddDays(7.1))
        Dim link As String = f.insertUrl(18000, 18002, "https://files.example/x.pdf", expires)
        Assert.StartsWith("http://127.0.0.1:8080/platinum/launch.aspx?link=", link)
        ' The encrypted URL key follows the first "=" of the launch link.
        Dim key As String = u.Decrypt(link.Substring(link.IndexOf("=") + 1), True)
        Assert.Equal("https://files.example/x.pdf", f.getUrl(key))
        Sql("UPDATE tUrl SET DateExpires = UTC_TIMESTAMP() - INTERVAL 1 MINUTE WHERE UrlKey = " & key)
        ' Once DateExpires has passed, getUrl returns the expired-link page instead of the stored
        ' URL.
        Assert.Equal("http://127.0.0.1:8080/platinum/errors/LinkExpired.html", f.getUrl(key))
    End Sub

    <Fact>
    Public Sub TimesConvertBetweenZonesAcrossDaylightSaving()
        ' Eastern time changes to daylight time on 10 March 2024.
        Assert.Equal(#3/5/2024 9:00:00 AM#, f.ToLocalTime(#3/5/2024 2:00:00 PM#, 35))
        Assert.Equal(#3/12/2024 10:00:00 AM#, f.ToLocalTime(#3/12/2024 2:00:00 PM#, 35))
        Assert.Equal(#3/12/2024 2:00:00 PM#, f.ToUTCTime(#3/12/2024 10:00:00 AM#, 35))
        ' Pacific time changes on the same day, so the gap stays three hours; Arizona keeps standard time.
        Assert.Equal(TimeSpan.FromHours(-3), f.getTimeZoneDelta(#3/12/2024#, 35, 4))
        Assert.Equal(TimeSpan.FromHours(-3), f.getTimeZoneDelta(#3/12/2024#, 35, 15))
        Assert.Equal(TimeSpan.FromHours(-2), f.getTimeZoneDelta(#3/5/2024#, 35, 15))
        Assert.Equal(#3/12/2024 7:00:00 AM#, f.ToLocalTime(#3/12/2024 2:00:00 PM#, 4, 35))
        ' An unknown zone index gives "???".
        Assert.Equal("???", f.TimeZoneName(999))
    End Sub

    <Fact>
    Public Sub TimeZoneChangeKeepsEventsAtTheirLocalTimes()
        ' Using next year keeps both new events in the future, and the third event lies a year in
        ' the past.
        Dim y As Integer = Now.Year + 1
        Sql("INSERT INTO tCalendar (CalendarKey, CompanyKey, EventStart, EventEnd) VALUES " &
                $"(18071, 18000, '{y}-01-15 14:00', '{y}-01-15 15:00'), (18072, 18000, '{y}-07-15 14:00', '{y}-07-15 15:00'), (18073, 18000, '{Now.Year - 1}-07-15 14:00', '{Now.Year - 1}-07-15 15:00')",
            "INSERT INTO tCalendarAttendee (CalendarKey, Entity, EntityKey) VALUES (18071, 'Organizer', 18002), (18072, 'Organizer', 18002), (18073, 'Organizer', 18002)")
        ' From Eastern to Arizona (standard time all year): three hours later in summer, two in winter.
        f.ChangeTimeZoneCalendarEvents(18002, 35, 15)
        Dim start = Function(calendarKey As Integer) CDate(Scalar("SELECT EventStart FROM tCalendar WHERE CalendarKey = " & calendarKey)).Hour
        ' Moving from Eastern to Arizona adds two hours in winter (14 to 16) and three in summer
        ' (14 to 17), so each event keeps its local wall time.
        Assert.Equal(16, start(18071))
        Assert.Equal(17, start(18072))
        ' The past event keeps its stored hour.
        Assert.Equal(14, start(18073))
    End Sub

    <Fact>
    Public Sub CulturesFontsAndPostingErrors()
        Dim cultures As DataTable = f.getCultureList()
        ' The culture list holds the culture identifier as a string in "data" and the display name
        ' in "label".
        Assert.Equal("English (United States)", cultures.Select("data = '1033'")(0)("label"))
        Assert.True(f.getFontList().Rows.Count > 0)
        ' The posting type matches regardless of case.
        Assert.Equal("One of the GL accounts used is a rollup account", f.GetPostingErrorMessage("INVOICE", -204, ""))
        Assert.Equal("The discount account is invalid", f.GetPostingErrorMessage("voucher", -16, ""))
        ' The third argument is put into the message text.
        Assert.Equal("You can not post a receipt earlier than 3/31/2024", f.GetPostingErrorMessage("RECEIPT", -100, "3/31/2024"))
        ' A non-negative code gives an empty string, while an unknown posting type gives Nothing.
        Assert.Equal("", f.GetPostingErrorMessage("INVOICE", 5, ""))
        Assert.Null(f.GetPostingErrorMessage("ORDER", -16, ""))
    End Sub

    <Fact>
    Public Sub GoogleSheetsFormulaAndProjectTimelines()
        ' The user's session must hold a logged-in company key, because the auth value in the
        ' formula is built from it.
        Dim user As New DBSession
        user.Load("user", 18002)
        user.SetValue("LoggedCompanyKey", 18000, False)
        user.Save()
        Dim parms As New ASObject
        parms("AsOfDate") = "3/31/2024"
        parms("GLCompanyKeys") = "1|2"
        parms("Range") = 4
        parms("BudgetMonth") = "2"
        parms("BudgetYear") = "2024"
        Dim formula As String = f.getGoogleFinancialsQueryString(18002, "BalanceSheet", parms)
        ' With these parameters the formula asks for budget figures for the second month of the
        ' year, 1 to 29 February in a leap year, and turns the pipe-separated GL companies into a
        ' comma list.
        Assert.Matches("^=ImportData\(""http://127.0.0.1:8080//Services/googleFinancials.aspx\?Auth=[^&]+&Action=BalanceSheet&AsOfDate=[^&]+&GLCompanyKeys=1,2&DisplayMode=Budget&StartDate=2/1/2024&EndDate=2/29/2024&BudgetMonth=2&BudgetYear=2024""\)$", formula)
        Dim auth As String = formula.Split({"Auth="}, StringSplitOptions.None)(1).Split("&"c)(0)
        Assert.Equal("18002|18000", u.Decrypt(auth, True))

        ' Rescheduling first gives the tasks plan dates for the timeline rows.
        f.RescheduleProject(18001)
        Dim timelines As DataTable = f.getProjectTimelines("18001,18101")
        ' Only tasks with a timeline segment are returned, so Ship is left out, and project 18101
        ' adds no rows.
        Assert.Equal("Design,Build", String.Join(",", timelines.Rows.Cast(Of DataRow).Select(Function(r) r("TaskName"))))
        ' The task colour comes from its timeline segment.
        Assert.Equal("#3366FF", timelines.Rows(0)("TaskColor"))
        Assert.Equal(2, f.getProjectTimelines("18001").Rows.Count)
    End Sub

    <Fact>
    Public Sub HttpServiceSendsAndRethrowsErrorsWithBodyAndCode()
        Using listener As New HttpListener
            listener.Prefixes.Add("http://127.0.0.1:18080/")
            listener.Start()
            ' Each run serves exactly one request, echoing the method, the X-Test header and the
            ' body, and returns 404 only for the /missing path.
            Dim serve = Sub()
                            Dim ctx As HttpListenerContext = listener.GetContext()
                            Dim body As String = New IO.StreamReader(ctx.Request.InputStream).ReadToEnd()
                            ctx.Response.StatusCode = If(ctx.Request.Url.AbsolutePath = "/missing", 404, 200)
                            Dim reply As Byte() = Text.Encoding.UTF8.GetBytes(ctx.Request.HttpMethod & " " & ctx.Request.Headers("X-Test") & " " & body)
                            ctx.Response.OutputStream.Write(reply, 0, reply.Length)
                            ctx.Response.Close()
                        End Sub
            Dim server = Threading.Tasks.Task.Run(serve)
            ' The echo shows that the POST body, including the accented character, round-trips
            ' through UTF-8 and that the extra header string is sent as a header.
            Assert.Equal("POST a b=é", HTTPService.Send("http://127.0.0.1:18080/x", "b=é", HTTPService.HTTPMethod.HTTP_POST, "", "X-Test: a"))
            ' Waiting for the server task ensures the listener has finished before the next
            ' request is served.
            server.Wait()
            server = Threading.Tasks.Task.Run(serve)
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() HTTPService.Send("http://127.0.0.1:18080/missing"))
            server.Wait()
            ' A default call is a GET with no header and no body, hence two spaces; the exception
            ' message carries the response body and ends with the status code.
            Assert.StartsWith("GET  ", ex.Message)
            Assert.EndsWith("; CODE: 404", ex.Message)
        End Using
    End Sub

End Class
