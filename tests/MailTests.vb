Imports System.IO
Imports GALTEVIO.Framework
Imports GALTEVIO.Framework.CommonFunctions
Imports MimeKit

''' <summary>
''' Mail against the servers that mail/start-mail.sh starts at the web.config settings: the SMTP sink keeps
''' what it receives in .data/mail/sink, dovecot serves the test mailbox from .data/mail/&lt;MailboxUserID&gt;.
''' </summary>
Public Class MailTests

    ''' <summary>
    ''' Shared because both Shared helpers below read their app settings through it; FillMailbox and
    ''' Mailbox read the same MailboxUserID setting, so the folder filled and the account logged
    ''' into match.
    ''' </summary>
    Private Shared ReadOnly u As New Utilities

    ''' <summary>
    ''' xUnit builds a new instance of the test class for every test, so each test starts with an
    ''' unregistered web context set up here.
    ''' </summary>
    Public Sub New()
        WebContext(registered:=False)
    End Sub

    ''' <summary>Empties the test mailbox and puts one message in it for each subject.</summary>
    Private Shared Sub FillMailbox(ByVal ParamArray subjects() As String)
        ' The mailbox folder under MailRoot is named after the login user ID, which ties the files
        ' written here to the account the mail servers serve.
        Dim box As String = u.GetAppSetting("MailboxUserID")
        ' Clearing first means later counts, such as the two IDs expected after filling with two
        ' subjects, see only the messages written by this call.
        ClearFolder(box)
        For i As Integer = 0 To subjects.Length - 1
            ' Messages go into the "new" subfolder, one file each, named by a GUID in "N" format
            ' so names never collide; the body carries the index, so subjects ("First", "Second")
            ' give bodies "Body 0" and "Body 1".
            File.WriteAllText(Path.Combine(MailRoot, box, "new", Guid.NewGuid().ToString("N") & ".test"),
                "From: ann@demo.example" & vbCrLf & "To: mailbox@demo.example" & vbCrLf & "Subject: " & subjects(i) & vbCrLf & vbCrLf & "Body " & i & vbCrLf)
        Next
    End Sub

    ''' <summary>
    ''' Constrained to Pop3 and returning T, so callers get a Pop3Core or Pop3Imap back without a
    ''' cast; portSetting names the app setting holding the port, letting one helper point both
    ''' protocols at the same account.
    ''' </summary>
    Private Shared Function Mailbox(Of T As Pop3)(ByVal p As T, ByVal portSetting As String) As T
        p.Server = u.GetAppSetting("MailboxServer")
        p.UserID = u.GetAppSetting("MailboxUserID")
        p.Password = u.GetAppSetting("MailboxPassword")
        p.Port = u.GetAppSetting(portSetting)
        Return p
    End Function

    <Fact>
    Public Sub SendPasswordMailsTheUserTheirPassword()
        ' Received() reads everything in the sink folder, so each sending test empties it first
        ' and counts only its own mail.
        ClearFolder("sink")
        WebContext(registered:=False)
        ' The reply is indexed by "data", and a null ErrorString there is how success is reported.
        Dim reply As ASObject = New Login().sendPassword(Request("UserID", "jdoe"))("data")
        Assert.Null(reply("ErrorString"))
        ' Single() fails on zero or several mails, so this also proves exactly one message was
        ' sent.
        Dim mail As MimeMessage = Received().Single()
        Assert.Equal("jdoe@demo.example", Addresses(mail.To))
        Assert.Equal("Missing Password", mail.Subject)
        Assert.Contains("Your password is Secret1!", mail.TextBody)
        Assert.Contains("default.aspx?CK=1 to log in", mail.TextBody)
        ' Only the newest tEmailLog row for the address is checked (highest EmailLogKey), so rows
        ' left by earlier runs do not matter.
        Assert.Equal("Email successfully sent", Scalar("SELECT Status FROM tEmailLog WHERE ToAddress = 'jdoe@demo.example' ORDER BY EmailLogKey DESC LIMIT 1"))
        ' An unknown user ID comes back as an ErrorString in the reply rather than as an
        ' exception.
        Assert.Equal("The User ID was not found on file", New Login().sendPassword(Request("UserID", "nobody"))("data")("ErrorString"))
    End Sub

    <Fact>
    Public Sub SendMailSendsEachRecipientTheHtmlMailWithItsIcsAttachment()
        ClearFolder("sink")
        ' The constructor argument is the company key that tPreference rows are matched on, as the
        ' queue test with company 11001 shows.
        Dim s As New SMTP(1)
        ' One AddTo call accepts several addresses separated by semicolons.
        s.AddTo("ann@demo.example;bob@demo.example")
        ' The three-recipient assertion below shows an invalid address is dropped without making
        ' SendMail return False.
        s.AddTo("not-an-address")
        s.AddCc("cat@demo.example")
        s.From = "Pat <pat@demo.example>"
        s.Subject = "Meeting [DAY]"
        s.SetHTMLBody("<p>Agenda</p>")
        s.AltTextBody("Agenda")
        ' ReplaceText runs after Subject is set, and the "Meeting Monday" assertion shows
        ' placeholders in the subject are replaced as well as in the body.
        s.ReplaceText("[DAY]", "Monday")
        s.AddDataAttachment("Event11001.ics", System.Text.Encoding.UTF8.GetBytes("BEGIN:VCALENDAR" & vbCrLf & "END:VCALENDAR" & vbCrLf))
        Assert.True(s.SendMail())

        Dim mails As List(Of MimeMessage) = Received()
        ' With SendIndividual left at its default, each To and Cc address gets its own message, so
        ' three arrive; arrival order is not fixed, hence the sort.
        Assert.Equal({"ann@demo.example", "bob@demo.example", "cat@demo.example"}, mails.Select(Function(m) Addresses(m.To)).OrderBy(Function(a) a).ToArray())
        For Each mail As MimeMessage In mails
            Assert.Equal("Meeting Monday", mail.Subject)
            Assert.Equal("pat@demo.example", Addresses(mail.From))
            Assert.Equal("<p>Agenda</p>", mail.HtmlBody.Trim())
            Assert.Equal("Agenda", mail.TextBody.Trim())
            ' OfType(Of MimePart) skips the body parts, and Single() requires exactly one
            ' attachment, whose MIME type follows from the .ics name.
            Dim ics As MimePart = mail.Attachments.OfType(Of MimePart)().Single()
            Assert.Equal("Event11001.ics", ics.FileName)
            Assert.Equal("text/calendar", ics.ContentType.MimeType)
        Next
    End Sub

    <Fact>
    Public Sub SendMailToAllAtOnceCopiesCcAndBlindCopiesBcc()
        ClearFolder("sink")
        Dim s As New SMTP(1)
        ' Turning SendIndividual off sends one message addressed to everyone.
        s.SendIndividual = False
        s.AddTo("ann@demo.example")
        s.AddCc("bob@demo.example")
        s.AddBcc("cat@demo.example")
        ' An empty From falls back to the company's system address, which is what the From
        ' assertion below expects.
        s.From = ""
        s.Subject = "Team"
        s.Body = "Hi"
        Assert.True(s.SendMail())

        Dim mail As MimeMessage = Received().Single()
        Assert.Equal("system@demo.example", Addresses(mail.From))
        Assert.Equal("bob@demo.example", Addresses(mail.Cc))
        ' The Bcc header is stripped from the delivered copy, while X-RcptTo as the sink stores it
        ' still lists all three envelope recipients.
        Assert.Empty(mail.Bcc)
        Assert.Equal("ann@demo.example, bob@demo.example, cat@demo.example", mail.Headers("X-RcptTo"))
    End Sub

    <Fact>
    Public Sub SendMailToARefusingServerFailsAndLogsTheError()
        ClearFolder("sink")
        Dim s As New SMTP(1)
        ' Nothing listens on port 1, so the connection is refused.
        s.SMTPPort = "1"
        s.AddTo("ann@demo.example")
        s.Subject = "Refused"
        s.Body = "Hi"
        Assert.False(s.SendMail())
        Assert.NotEqual("", s.LastError)
        ' The log Status holds the same error text as LastError, possibly followed by colons,
        ' which TrimEnd(":"c) removes before comparing.
        Assert.Equal(s.LastError, Scalar("SELECT Status FROM tEmailLog WHERE Subject = 'Refused' ORDER BY EmailLogKey DESC LIMIT 1").ToString().TrimEnd(":"c))
        Assert.Empty(Received())
    End Sub

    <Fact>
    Public Sub CompanySmtpServerQueuesTheMailAsAFileInsteadOfSending()
        ClearFolder("sink")
        ' Company 11001 has its own SMTPServer preference, which switches SendMail from sending to
        ' writing a queue file.
        Sql("INSERT INTO tCompany (CompanyKey, CompanyName) VALUES (11001, 'Queue Co')",
            "INSERT INTO tPreference (CompanyKey, SystemEmail, SMTPServer, SMTPPort) VALUES (11001, 'queue@demo.example', 'relay.queue.example', 587)")
        Dim queue As String = u.GetAppSetting("SMTPPath")
        ' Deleting the queue folder lets GetFiles find only this test's file, and shows SendMail
        ' recreates the folder itself.
        If Directory.Exists(queue) Then Directory.Delete(queue, True)
        Dim s As New SMTP(11001)
        s.AddTo("ann@demo.example")
        s.From = ""
        s.Subject = "Queued"
        s.Body = "Hi"
        Assert.True(s.SendMail())

        ' Queue files are named with the company key, then 0, then a varying part, with the .WML
        ' extension.
        Dim wml As String = File.ReadAllText(Directory.GetFiles(queue, "11001_0_*.WML").Single())
        ' The file opens with server and port lines copied from the company's tPreference row.
        Assert.StartsWith("server:relay.queue.example" & vbCrLf & "port:587" & vbCrLf, wml)
        ' The MIME message begins right after the first "=" that ends a line; +3 skips "=", CR and
        ' LF, so if "=" is at index 40 the message starts at 41+2 = 43.
        Dim mail As MimeMessage = MimeMessage.Load(New MemoryStream(System.Text.Encoding.UTF8.GetBytes(wml.Substring(wml.IndexOf("=" & vbCrLf) + 3))))
        Assert.Equal("Queued", mail.Subject)
        ' The empty From fell back to SystemEmail from tPreference for company 11001.
        Assert.Equal("queue@demo.example", Addresses(mail.From))
        Assert.Empty(Received())
    End Sub

    <Fact>
    Public Sub GetBodyFromURLTakesTheFetchedPage()
        Using listener As New Net.HttpListener
            listener.Prefixes.Add("http://127.0.0.1:18085/")
            listener.Start()
            ' The task serves exactly one request; AbsolutePath excludes the query string, so the
            ' ProjectKey=77 request still gets 200 with the page.
            Dim serve As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub()
                                             Dim c As Net.HttpListenerContext = listener.GetContext()
                                             Dim page As Byte() = System.Text.Encoding.UTF8.GetBytes("<h1>Project 77</h1>")
                                             c.Response.StatusCode = If(c.Request.Url.AbsolutePath = "/emails/project_setup.aspx", 200, 404)
                                             If c.Response.StatusCode = 200 Then c.Response.OutputStream.Write(page, 0, page.Length)
                                             c.Response.Close()
                                         End Sub)
            Dim s As New SMTP(1)
            ' GetBodyFromURL returns True and stores the fetched content in Body.
            Assert.True(s.GetBodyFromURL("http://127.0.0.1:18085/emails/project_setup.aspx?ProjectKey=77"))
            Assert.Equal("<h1>Project 77</h1>", s.Body)
            ' Waiting on the task makes sure the one request was served and rethrows any error
            ' raised in it.
            serve.Wait()
        End Using
        ' The listener is already closed here, so this request gets no answer and GetBodyFromURL
        ' reports False.
        Assert.False(New SMTP(1).GetBodyFromURL("http://127.0.0.1:18085/emails/missing.aspx"))
    End Sub

    <Fact>
    Public Sub Pop3CoreReadsTheMailboxAndTransfersItsMessages()
        FillMailbox("First", "Second")
        Dim p As Pop3Core = Mailbox(New Pop3Core, "POP3Port")
        Dim ids As Chilkat.StringArray = p.GetMailIDs()
        Assert.Equal(2, ids.Count)
        ' The server's ID order is not fixed, so subjects are sorted before comparing.
        Assert.Equal({"First", "Second"}, {p.FetchByID(ids.GetString(0)).Subject, p.FetchByID(ids.GetString(1)).Subject}.OrderBy(Function(x) x).ToArray())

        ' In Debug mode ReadMail fills bundle but leaves the messages on the server, so the count
        ' stays 2.
        p.Debug = True
        p.ReadMail()
        Assert.Equal(2, p.bundle.MessageCount)
        Assert.Equal(2, p.GetMessageCount())
        ' Without Debug, ReadMail loads the same two messages and removes them from the server,
        ' leaving 0; this step must come second or nothing would be left to read.
        p.Debug = False
        p.ReadMail()
        Assert.Equal(2, p.bundle.MessageCount)
        Assert.Equal(0, p.GetMessageCount())
        p.Dispose()
    End Sub

    <Fact>
    Public Sub Pop3ImapReadsTheInboxAndDeletesAMessage()
        FillMailbox("First", "Second")
        Dim p As Pop3Imap = Mailbox(New Pop3Imap, "IMAPPort")
        Dim ids As Chilkat.StringArray = p.GetMailIDs()
        Assert.Equal(2, ids.Count)
        Assert.Equal(2, p.GetMessageCount())
        ' Finds the one ID whose message has subject "First"; Single() fails if none or both
        ' match.
        Dim first As String = Enumerable.Range(0, 2).Select(Function(i) ids.GetString(i)).Single(Function(id) p.FetchByID(id).Subject = "First")
        Assert.True(p.DeleteByID(first))
        ' IDs are fetched again after the delete, and the only one left must be "Second".
        ids = p.GetMailIDs()
        Assert.Equal("Second", p.FetchByID(ids.GetString(0)).Subject)
        p.ReadMail()
        Assert.Equal(1, p.bundle.MessageCount)
        ' After a failed login GetMailIDs returns Nothing rather than throwing.
        p.Password = "wrong"
        Assert.Null(p.GetMailIDs())
        p.Dispose()
    End Sub

    <Fact>
    Public Sub MailSettingsAreTestedAgainstTheServers()
        Dim s As New SMTP(1)
        ' Connecting and logging in are tested separately: the SMTP sink accepts the connection
        ' while CanLogin reports False.
        Assert.True(s.CanConnect)
        Assert.False(s.CanLogin)
        s.SMTPPort = "1"
        Assert.False(s.CanConnect)

        ' Both protocol classes run the same checks through the base Pop3 type.
        For Each p As Pop3 In {Mailbox(New Pop3Core, "POP3Port"), Mailbox(New Pop3Imap, "IMAPPort")}
            Assert.True(p.CanConnect())
            Assert.True(p.CanLogin())
            p.Password = "wrong"
            Assert.False(p.CanLogin())
            ' A failed login leaves its reason in ErrorString.
            Assert.NotEqual("", p.ErrorString)
        Next
    End Sub

    <Fact>
    Public Sub AssignmentNotificationMailsEachAssigneeTheirTasks()
        ClearFolder("sink")
        ' User 11001 is on T1 for 5 hours; user 11002 is on T1 for 3 hours and on T2 for 8.
        Sql("INSERT INTO tUser (UserKey, CompanyKey, UserID, FirstName, LastName, Email) VALUES (11001, 1, 'ann11001', 'Ann', 'Lee', 'ann@demo.example'), (11002, 1, 'bob11002', 'Bob', 'Ray', 'bob@demo.example')",
            "INSERT INTO tProject (ProjectKey, CompanyKey, ProjectNumber, ProjectName) VALUES (11001, 1, 'P-11001', 'Launch')",
            "INSERT INTO tTask (TaskKey, ProjectKey, TaskID, TaskName, PlanStart, PlanComplete) VALUES (11001, 11001, 'T1', 'Design', '2024-03-01', '2024-03-08'), (11002, 11001, 'T2', 'Build', '2024-03-11', '2024-03-15')",
            "INSERT INTO tTaskUser (TaskUserKey, TaskKey, UserKey, Hours) VALUES (11001, 11001, 11001, 5), (11002, 11001, 11002, 3), (11003, 11002, 11002, 8)")
        Dim f As New Functions
        f.SendAssignmentNotification(11001, 0, "New assignment", "Please start", 1, "pm@demo.example", 1033, 1)

        ' ToDictionary throws on a repeated recipient, so this also checks each assignee gets
        ' exactly one mail.
        Dim mails As Dictionary(Of String, MimeMessage) = Received().ToDictionary(Function(m) Addresses(m.To))
        Assert.Equal(2, mails.Count)
        Dim ann As String = mails("ann@demo.example").TextBody
        Assert.Contains("P-11001 - Launch", ann)
        Assert.Contains("T1 - Design", ann)
        ' User 11001's mail lists the co-assignee on T1 with that user's hours, and leaves out T2,
        ' which user 11001 is not on.
        Assert.Contains("Bob Ray - Hours Allocated: 3", ann)
        Assert.DoesNotContain("T2 - Build", ann)
        Assert.Contains("T2 - Build", mails("bob@demo.example").TextBody)
        Assert.Equal("pm@demo.example", Addresses(mails("bob@demo.example").From))
        ' One 'Sent Notification' action is logged per mail sent, two here.
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM tActionLog WHERE ProjectKey = 11001 AND Action = 'Sent Notification'"))

        ClearFolder("sink")
        ' With sendPlatinumAssignmentEmail set, the HTML body must hold the "view your assignment"
        ' text exactly once.
        f.SendAssignmentNotification(11001, 0, "New assignment", "Please start", 1, "pm@demo.example", 1033, 1, sendPlatinumAssignmentEmail:=True)
        Dim html As String = Received().Single(Function(m) Addresses(m.To) = "ann@demo.example").HtmlBody
        Assert.Equal(1, System.Text.RegularExpressions.Regex.Matches(html, "view your assignment").Count)
    End Sub

    <Fact>
    Public Sub TaskChangeAndNewClientMailsGoToTheSubscribersTheirRulesPick()
        ClearFolder("sink")
        ' TASKUPDATE values 1, 2 and 3 are given to users with different ties to project 11011;
        ' the two value-3 users sit in offices 7 and 8, and the project is in office 7.
        Sql("INSERT INTO tUser (UserKey, CompanyKey, UserID, Email, OfficeKey) VALUES (11011, 1, 'u11011', 'assigned@demo.example', NULL), (11012, 1, 'u11012', 'manager@demo.example', NULL), (11013, 1, 'u11013', 'office@demo.example', 7), (11014, 1, 'u11014', 'other@demo.example', 8), (11015, 1, 'u11015', 'worker@demo.example', NULL)",
            "INSERT INTO tUserNotification (UserKey, NotificationID, Value) VALUES (11011, 'TASKUPDATE', 1), (11012, 'TASKUPDATE', 2), (11013, 'TASKUPDATE', 3), (11014, 'TASKUPDATE', 3), (11015, 'NEWCLIENT', 1)",
            "INSERT INTO tProject (ProjectKey, CompanyKey, ProjectNumber, ProjectName, OfficeKey, AccountManager) VALUES (11011, 1, 'P-11011', 'Rebrand', 7, 11012)",
            "INSERT INTO tAssignment (ProjectKey, UserKey) VALUES (11011, 11011)",
            "INSERT INTO tTask (TaskKey, ProjectKey, TaskName, PercComp) VALUES (11011, 11011, 'Logo', 40)",
            "INSERT INTO tTaskUser (TaskKey, UserKey) VALUES (11011, 11015)")
        Dim f As New Functions
        f.SendTaskChangeNotification(11011, 11011, "pm@demo.example", "Pat", 1)

        Dim mails As List(Of MimeMessage) = Received()
        Dim subscribers As String() = mails.Where(Function(m) m.TextBody.Contains("Update 1")).Select(Function(m) Addresses(m.To)).OrderBy(Function(a) a).ToArray()
        ' Value 1 picks the user assigned to the project, value 2 the account manager, and value 3
        ' only the user in the project's office, so the office-8 user gets nothing.
        Assert.Equal({"assigned@demo.example", "manager@demo.example", "office@demo.example"}, subscribers)
        ' The user on the task through tTaskUser gets a separate "Update 2" mail, with no
        ' TASKUPDATE row needed.
        Assert.Equal("worker@demo.example", Addresses(mails.Single(Function(m) m.TextBody.Contains("Update 2")).To))
        Assert.Contains("% Complete           : 40%", mails(0).TextBody)

        ClearFolder("sink")
        ' Only the NEWCLIENT subscriber is mailed, and the client name is HTML-encoded, so "&"
        ' appears as "&amp;".
        f.NotifyNewClient(1, "pm@demo.example", "Pat", "ACME & Co", "ACM")
        Dim mail As MimeMessage = Received().Single()
        Assert.Equal("worker@demo.example", Addresses(mail.To))
        Assert.Equal("A new client has been added", mail.Subject)
        Assert.Contains("Name         : ACME &amp; Co<br />", mail.HtmlBody)
    End Sub

    <Fact>
    Public Sub ProjectStatusMailTellsTheSubscribersTheOldAndNewStatusFromTheApplicationsPage()
        ClearFolder("sink")
        Sql("INSERT INTO tUser (UserKey, CompanyKey, UserID, FirstName, LastName, Email) VALUES (11021, 1, 'u11021', 'Sue', 'Park', 'status@demo.example')",
            "INSERT INTO tUserNotification (UserKey, NotificationID, Value) VALUES (11021, 'UPDATESTATUS', 4)",
            "INSERT INTO tProjectStatus (ProjectStatusKey, CompanyKey, ProjectStatus) VALUES (11021, 1, 'On Hold')",
            "INSERT INTO tProject (ProjectKey, CompanyKey, ProjectNumber, ProjectName, ProjectStatusKey) VALUES (11021, 1, 'P-11021', 'Relaunch', 11021)")
        Dim proj As New DataTable
        ' The row holds only the columns NotifyProjectStatusUsers reads; AccountManager and
        ' OfficeKey are DBNull, so the row names neither.
        proj.Columns.AddRange({New DataColumn("ProjectKey"), New DataColumn("ProjectNumber"), New DataColumn("ProjectStatus"), New DataColumn("StatusNotes"),
                               New DataColumn("AccountManager"), New DataColumn("OfficeKey")})
        proj.Rows.Add(11021, "P-11021", "On Hold", "", DBNull.Value, DBNull.Value)
        Call New Functions().NotifyProjectStatusUsers(proj.Rows(0), "Active", 11020, 1, 11021, 11021, "pm@demo.example")

        Dim mail As MimeMessage = Received().Single()
        Assert.Equal("status@demo.example", Addresses(mail.To))
        Assert.Equal("Updated Project Status", mail.Subject)
        ' The prior status comes from the "Active" argument, the current one from the row, and the
        ' changer's name from user 11021's tUser row.
        Assert.Contains("<p>P-11021 \ Relaunch</p><p>Prior Status: Active<br />Current Status: On Hold</p><p>Changed by Sue Park</p>", mail.HtmlBody)
    End Sub

End Class
