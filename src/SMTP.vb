Imports System.IO
Imports System.Web
Imports System.Web.HttpContext

Imports Google.GData.Extensions

Imports com.TheSilentGroup.Fluorine

Imports nsoftware.IPWorksSSL

''' <summary>
''' Builds a single Chilkat email and collects its recipients in three address-keyed tables. It then
''' either sends the message through Chilkat's MailMan or writes it as a .WML file into a queue
''' folder. Server settings start from app settings and are overridden by a company's preferences
''' when that company defines its own SMTP server.
''' </summary>
Public Class SMTP

#Region " Shared Properties "
    ''' <summary>
    ''' Defaults read from app settings in every constructor; the company branches below replace all
    ''' six together, never some of them.
    ''' </summary>
    Private msSmtpServer As String = ""
    Private msSmtpUserID As String = ""
    Private msSmtpPassword As String = ""
    Private msSmtpAuthMethod As String = ""
    Private msSmtpPort As String = ""
    ''' <summary>
    ''' SSL mode used by the send and test paths: 1 turns on implicit SmtpSsl, 2 turns on StartTLS,
    ''' and any other value uses neither.
    ''' </summary>
    Private miSmtpSSL As Short = 0

#End Region

#Region " Instance Properties "

    ''' <summary>
    ''' Keyed by address with the display name (or the address again) as value; the Add methods
    ''' check Contains first, so a repeated address keeps the first display name given.
    ''' </summary>
    Public Recipients As New Hashtable
    Public Ccs As New Hashtable
    Public Bccs As New Hashtable
    ''' <summary>
    ''' Every body, subject, sender and attachment member reads or writes this one object, so
    ''' replacing it through the Email property discards everything set before.
    ''' </summary>
    Private moEmail As Chilkat.Email
    Private msBody As String
    Private msSubject As String
    ''' <summary>
    ''' When True, SendMail sends one message per distinct address across To, Cc and Bcc; when False
    ''' it sends one message carrying all three lists.
    ''' </summary>
    Public SendIndividual As Boolean = True
    Public sLastError As String = ""

    ''' <summary>
    ''' Sender used by the From setter when the value is blank or the company forces the system
    ''' sender; the constructors overwrite it from preferences.
    ''' </summary>
    Private systemEmail As String = "system@company.example"
    ''' <summary>
    ''' Only the value 1 forces the system sender in the From setter; 0 is the default when no
    ''' preference is loaded.
    ''' </summary>
    Private forceSystemAsFrom As Short
    ''' <summary>
    ''' When True, the From setter and the user constructor leave ReplyTo alone.
    ''' </summary>
    Private excludeReplyTo As Boolean = False
    ''' <summary>
    ''' Only the session-based constructor fills this, with the Customizations preference text.
    ''' </summary>
    Private prefVal As String = String.Empty
    Dim f As New Functions


#End Region

    Public s As DBSession
    ''' <summary>
    ''' Company preference row; stays Nothing when no company key is resolved, which makes SendMail
    ''' skip the SSO prefix rewrite and SetEmailFooter skip the footer.
    ''' </summary>
    Dim rPref As System.Data.DataRow
    ''' <summary>
    ''' Written into every email log row and into the queue file name; 0 when no company was
    ''' resolved.
    ''' </summary>
    Private _companyKey As Long = 0
    ''' <summary>
    ''' Only the session- and Rights-based constructors set this, so mail built through the other
    ''' constructors logs user key 0.
    ''' </summary>
    Private _userKey As Long = 0
    Dim u As New Utilities
    ''' <summary>
    ''' Empty means SendMail talks to the SMTP server directly; non-empty means it writes .WML files
    ''' into this folder instead. The constructors set it only when the company has its own SMTP
    ''' server, and SendMail can also set it from the ForceSMTPPath setting.
    ''' </summary>
    Dim msSMTPPath As String = ""

#Region " Constructors "

    ''' <summary>
    ''' Company-only constructor: loads app-setting defaults, then applies the company's preference
    ''' row when the key is positive and a row comes back.
    ''' </summary>
    Public Sub New(Optional ByVal companyKey As Long = 0)
        _companyKey = companyKey

        msSmtpServer = u.GetAppSetting("SMTPServer")
        msSmtpUserID = u.GetAppSetting("SMTPUserID")
        msSmtpPassword = u.GetAppSetting("SMTPPassword")
        msSmtpAuthMethod = u.GetAppSetting("SMTPAuthMethod")
        ' Port is kept as text with 25 when the setting is blank; SSL mode falls back to 0
        ' (neither SSL nor StartTLS).
        msSmtpPort = u.OverrideBlank(u.GetAppSetting("SMTPPort"), 25)
        miSmtpSSL = u.OverrideBlank(u.GetAppSetting("SMTPSSL"), 0)

        moEmail = New Chilkat.Email

        ' A key of 0 or less keeps the app-setting server, the default system sender and no queue
        ' folder.
        If _companyKey > 0 Then 'retrieve company SMTP settings if present
            rPref = f.GetPreferenceRow(_companyKey)
            If Not rPref Is Nothing Then
                systemEmail = u.OverrideNull(rPref.Item("SystemEmail"), "system@company.example")
                forceSystemAsFrom = u.OverrideNull(rPref.Item("ForceSystemAsFrom"), 0)

                ' Any occurrence of the word inside the Customizations text turns the flag on; it
                ' is never turned off here.
                If u.OverrideNull(rPref.Item("Customizations")).Contains("ExcludeReplyTo") Then
                    excludeReplyTo = True
                End If

                ' A blank SMTPServer preference keeps all six app-setting values; a non-blank one
                ' replaces all of them, including user ID and password even when those are blank.
                If u.OverrideNull(rPref.Item("SMTPServer")).Length > 0 Then
                    msSmtpServer = u.OverrideNull(rPref.Item("SMTPServer"))
                    msSmtpUserID = u.OverrideNull(rPref.Item("SMTPUserID"))
                    ' The stored company password is passed through u.Decrypt, while the
                    ' app-setting password is used as read.
                    msSmtpPassword = u.Decrypt(u.OverrideNull(rPref.Item("SMTPPassword")), True)
                    msSmtpAuthMethod = u.OverrideNull(rPref.Item("SMTPAuthMethod"))
                    msSmtpPort = u.OverrideNull(rPref.Item("SMTPPort"), 25)
                    miSmtpSSL = u.OverrideNull(rPref.Item("SMTPSSL"), 0)

                    ' Only companies with their own server get the queue folder, so their mail is
                    ' written to disk rather than sent directly.
                    msSMTPPath = u.OverrideBlank(u.GetAppSetting("SMTPPath"), "C:\SMTP\queue")
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same setup as the company-only constructor, then takes the sender from the user row; userKey
    ''' is used only for that lookup and is not stored in _userKey.
    ''' </summary>
    Public Sub New(ByVal companyKey As Long, ByVal userKey As Long)
        _companyKey = companyKey
        Dim user As DataRow = f.GetUserRow(userKey)
        msSmtpServer = u.GetAppSetting("SMTPServer")
        msSmtpUserID = u.GetAppSetting("SMTPUserID")
        msSmtpPassword = u.GetAppSetting("SMTPPassword")
        msSmtpAuthMethod = u.GetAppSetting("SMTPAuthMethod")
        msSmtpPort = u.OverrideBlank(u.GetAppSetting("SMTPPort"), 25)
        miSmtpSSL = u.OverrideBlank(u.GetAppSetting("SMTPSSL"), 0)

        moEmail = New Chilkat.Email

        If _companyKey > 0 Then 'retrieve company SMTP settings if present
            rPref = f.GetPreferenceRow(_companyKey)
            If Not rPref Is Nothing Then
                systemEmail = u.OverrideNull(rPref.Item("SystemEmail"), "system@company.example")
                forceSystemAsFrom = u.OverrideNull(rPref.Item("ForceSystemAsFrom"), 0)

                If u.OverrideNull(rPref.Item("Customizations")).Contains("ExcludeReplyTo") Then
                    excludeReplyTo = True
                End If

                If u.OverrideNull(rPref.Item("SMTPServer")).Length > 0 Then
                    msSmtpServer = u.OverrideNull(rPref.Item("SMTPServer"))
                    msSmtpUserID = u.OverrideNull(rPref.Item("SMTPUserID"))
                    msSmtpPassword = u.Decrypt(u.OverrideNull(rPref.Item("SMTPPassword")), True)
                    msSmtpAuthMethod = u.OverrideNull(rPref.Item("SMTPAuthMethod"))
                    msSmtpPort = u.OverrideNull(rPref.Item("SMTPPort"), 25)
                    miSmtpSSL = u.OverrideNull(rPref.Item("SMTPSSL"), 0)

                    msSMTPPath = u.OverrideBlank(u.GetAppSetting("SMTPPath"), "C:\SMTP\queue")
                End If
            End If

        End If
        ' Must run after the preferences load, because the From setter reads systemEmail,
        ' forceSystemAsFrom and excludeReplyTo; a blank user email makes the setter fall back to
        ' systemEmail.
        Me.From = u.OverrideBlank(user("Email"))
        ' If forceSystemAsFrom is 1 the From setter has already put the user's address into
        ' ReplyTo; this sets it again from the user row with Me.From passed as the fallback
        ' argument.
        If Not excludeReplyTo Then Me.ReplyTo = u.OverrideBlank(user("Email"), Me.From)
    End Sub

    ''' <summary>
    ''' Session constructor: with a Rights object the company, user and preferences come from it;
    ''' without one they come from the session and the preference row.
    ''' </summary>
    Public Sub New(ByVal session As DBSession, Optional ByVal r As Rights = Nothing)
        msSmtpServer = u.GetAppSetting("SMTPServer")
        msSmtpUserID = u.GetAppSetting("SMTPUserID")
        msSmtpPassword = u.GetAppSetting("SMTPPassword")
        msSmtpAuthMethod = u.GetAppSetting("SMTPAuthMethod")
        msSmtpPort = u.OverrideBlank(u.GetAppSetting("SMTPPort"), 25)
        miSmtpSSL = u.OverrideBlank(u.GetAppSetting("SMTPSSL"), 0)

        moEmail = New Chilkat.Email


        If Not IsNothing(r) Then ' eliminates other pages that haven't been refactored yet calling the SMTP with a form but no rights object.
            _companyKey = u.OverrideNull(r.user("CompanyKey"), 0)
            ' Example: a client user with CompanyKey 7 and OwnerCompanyKey 3 sends with company
            ' 3's preferences and server.
            If r.ClientLogin Then 'use owner when a client is logged in
                _companyKey = r.user("OwnerCompanyKey")
            End If
            If _companyKey > 0 Then
                ' The row is loaded for the footer and SSO rewrite in SendMail, but the sender and
                ' server settings below are read from r.Pref instead.
                rPref = f.GetPreferenceRow(_companyKey)
                _userKey = u.OverrideNull(r.user("UserKey"), 0)

                systemEmail = u.OverrideNull(r.Pref("SystemEmail"), "system@company.example")
                forceSystemAsFrom = u.OverrideNull(r.Pref("ForceSystemAsFrom"), 0)

                ' Here the flag is assigned outright, so it can be False even after a default of
                ' True would have been set elsewhere.
                excludeReplyTo = r.hasCustomization("ExcludeReplyTo")

                'retrieve company SMTP settings if present
                If u.OverrideNull(r.Pref("SMTPServer")).Length > 0 Then
                    msSmtpServer = u.OverrideNull(r.Pref("SMTPServer"))
                    msSmtpUserID = u.OverrideNull(r.Pref("SMTPUserID"))
                    msSmtpPassword = u.Decrypt(u.OverrideNull(r.Pref("SMTPPassword")), True)
                    msSmtpAuthMethod = u.OverrideNull(r.Pref("SMTPAuthMethod"))
                    msSmtpPort = u.OverrideNull(r.Pref("SMTPPort"), 25)
                    miSmtpSSL = u.OverrideNull(r.Pref("SMTPSSL"), 0)
                    msSMTPPath = u.OverrideBlank(u.GetAppSetting("SMTPPath"), "C:\SMTP\queue")
                End If
            End If
        Else
            ' No Rights object: company and user come straight from the session; a key of 0 leaves
            ' every default in place.
            _companyKey = session.CompanyKey
            If _companyKey > 0 Then
                _userKey = session.UserKey
                rPref = f.GetPreferenceRow(_companyKey)
                If Not rPref Is Nothing Then
                    systemEmail = u.OverrideNull(rPref.Item("SystemEmail"), "system@company.example")
                    forceSystemAsFrom = u.OverrideNull(rPref.Item("ForceSystemAsFrom"), 0)

                    'retrieve company SMTP settings if present
                    If u.OverrideNull(rPref.Item("SMTPServer")).Length > 0 Then
                        msSmtpServer = u.OverrideNull(rPref.Item("SMTPServer"))
                        msSmtpUserID = u.OverrideNull(rPref.Item("SMTPUserID"))
                        msSmtpPassword = u.Decrypt(u.OverrideNull(rPref.Item("SMTPPassword")), True)
                        msSmtpAuthMethod = u.OverrideNull(rPref.Item("SMTPAuthMethod"))
                        msSmtpPort = u.OverrideNull(rPref.Item("SMTPPort"), 25)
                        miSmtpSSL = u.OverrideNull(rPref.Item("SMTPSSL"), 0)
                        msSMTPPath = u.OverrideBlank(u.GetAppSetting("SMTPPath"), "C:\SMTP\queue")
                    End If
                End If

                ' ExcludeReplyTo is read through a separate preference lookup, so it applies even
                ' when GetPreferenceRow returned Nothing.
                prefVal = f.GetPreference(_companyKey, "Customizations")
                excludeReplyTo = u.OverrideNull(prefVal.Contains("ExcludeReplyTo"))
            End If
        End If
    End Sub

#Region " SMTP Server "

    ''' <summary>
    ''' The six settings properties let callers override the server after construction; SendMail and
    ''' the test properties read the backing fields at call time.
    ''' </summary>
    Public Property SMTPServer() As String
        Get
            Return msSmtpServer
        End Get
        Set(ByVal Value As String)
            msSmtpServer = Value
        End Set
    End Property

    Public Property SMTPUserID() As String
        Get
            Return msSmtpUserID
        End Get
        Set(ByVal Value As String)
            msSmtpUserID = Value
        End Set
    End Property

    Public Property SMTPPassword() As String
        Get
            Return msSmtpPassword
        End Get
        Set(ByVal Value As String)
            msSmtpPassword = Value
        End Set
    End Property

    Public Property SMTPAuthMethod() As String
        Get
            Return msSmtpAuthMethod
        End Get
        Set(ByVal Value As String)
            msSmtpAuthMethod = Value
        End Set
    End Property

    Public Property SMTPPort() As String
        Get
            Return msSmtpPort
        End Get
        Set(ByVal Value As String)
            msSmtpPort = Value
        End Set
    End Property

    Public Property SMTPSSL() As Short
        Get
            Return miSmtpSSL
        End Get
        Set(ByVal Value As Short)
            miSmtpSSL = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this swaps the whole message object; Body, Subject, From and the rest then operate
    ''' on the new object.
    ''' </summary>
    Public Property Email() As Chilkat.Email
        Get
            Return moEmail
        End Get
        Set(ByVal Value As Chilkat.Email)
            moEmail = Value
        End Set
    End Property

#End Region

#End Region

#Region " Methods and Read/Write Properties "

    ''' <summary>
    ''' Opens a connection to the configured host and port without authenticating; user name and
    ''' password are applied only when non-empty.
    ''' </summary>
    Public ReadOnly Property CanConnect() As Boolean
        Get
            Dim oMailer As New Chilkat.MailMan
            Try
            ' The Finally block disposes the mailer even though the result is returned from inside
            ' the With block.
            With oMailer
                .UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
                .SmtpHost = msSmtpServer
                If msSmtpUserID.Length > 0 Then .SmtpUsername = msSmtpUserID
                If msSmtpPassword.Length > 0 Then .SmtpPassword = msSmtpPassword
                ' The port is stored as a string and assigned here through Visual Basic's implicit
                ' conversion, so non-numeric text raises an InvalidCastException.
                .SmtpPort = msSmtpPort
                If miSmtpSSL = 1 Then
                    .SmtpSsl = True
                ElseIf miSmtpSSL = 2 Then
                    .StartTLS = True
                End If
                Return .VerifySmtpConnection
            End With
            Finally
                oMailer.Dispose()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Unlike CanConnect, this always applies user name and password (even blank ones) and checks
    ''' that the server accepts the login.
    ''' </summary>
    Public ReadOnly Property CanLogin() As Boolean
        Get
            Dim oMailer As New Chilkat.MailMan
            Try
            With oMailer
                .UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
                .SmtpHost = msSmtpServer
                .SmtpUsername = msSmtpUserID
                .SmtpPassword = msSmtpPassword
                .SmtpPort = msSmtpPort
                ' With no configured method, MailMan's own authentication choice is left in place.
                If Len(msSmtpAuthMethod) > 0 Then
                    .SmtpAuthMethod = msSmtpAuthMethod
                End If
                If miSmtpSSL = 1 Then
                    .SmtpSsl = True
                ElseIf miSmtpSSL = 2 Then
                    .StartTLS = True
                End If
                Return .VerifySmtpLogin
            End With
            Finally
                oMailer.Dispose()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Sends or queues the current message to the collected recipients; returns False on a missing
    ''' server, a failed send or an exception, and True otherwise.
    ''' </summary>
    Public Function SendMail() As Boolean

        ' Frame 1 is the caller of SendMail; its "Type.Method" name and one ID from
        ' u.logEmailGetUniqueID tag every log row and queue file written by this call.
        Dim trace As New StackTrace : Dim method As String = trace.GetFrame(1).GetMethod().DeclaringType.Name & "." & trace.GetFrame(1).GetMethod().Name : Dim eid As String = u.logEmailGetUniqueID()


        Dim oMailer As New Chilkat.MailMan

        Try


            Dim recipEnum As IDictionaryEnumerator = Recipients.GetEnumerator
            Dim ccEnum As IDictionaryEnumerator = Ccs.GetEnumerator
            Dim bccEnum As IDictionaryEnumerator = Bccs.GetEnumerator

            With oMailer

                ' Without a server nothing is logged or sent; the Finally block still disposes the
                ' mailer.
                If msSmtpServer.Length = 0 Then
                    Return False
                End If

                .UnlockComponent("YOUR_CHILKAT_MAIL_UNLOCK_CODE")
                .SmtpHost = msSmtpServer

                If msSmtpUserID.Length > 0 Then .SmtpUsername = msSmtpUserID
                If msSmtpPassword.Length > 0 Then .SmtpPassword = msSmtpPassword
                If Len(msSmtpAuthMethod) > 0 Then .SmtpAuthMethod = msSmtpAuthMethod

                .SmtpPort = msSmtpPort

                If miSmtpSSL = 1 Then
                    .SmtpSsl = True
                ElseIf miSmtpSSL = 2 Then
                    .StartTLS = True
                End If
            End With

            ' Appends the company footer to the current body; each SendMail call appends it again,
            ' so a second send on the same instance would carry it twice.
            SetEmailFooter()

            ' Rewrites links only when both prefixes are non-blank: with non-SSO prefix "A" and
            ' SSO prefix "B", every "//A" in the body becomes "//B".
            If Not rPref Is Nothing Then
                Dim ssoPrefix As String = u.OverrideNull(rPref.Item("SSOURLPrefix"))
                Dim nonSSOprefix As String = u.OverrideBlank(u.GetAppSetting("NonSSOPrefix"))
                If ssoPrefix.Length > 0 And nonSSOprefix.Length > 0 Then
                    moEmail.Body = moEmail.Body.Replace("//" & nonSSOprefix, "//" & ssoPrefix)
                End If
            End If

            ' Turns every CR+LF pair into a lone LF before the header is added and the message is
            ' rendered or sent.
            moEmail.Body = moEmail.Body.Replace(ChrW(13) & ChrW(10), Chr(10))

            moEmail.AddHeaderField("content-transfer-encoding", "base64")

            ' Lets an app setting route all mail through the queue folder, even for companies
            ' without their own server, where msSMTPPath would otherwise be empty.
            If u.OverrideBlank(u.GetAppSetting("ForceSMTPPath"), False) Then msSMTPPath = u.OverrideBlank(u.GetAppSetting("SMTPPath"), "C:\SMTP\queue")

            If SendIndividual Then
                ' Merged copy of the To table; Cc and Bcc entries are added only when their
                ' address is not already present, so an address in both To and Cc receives one
                ' message with the To display name.
                Dim individualRecips As New Hashtable(Recipients)
                For Each de As DictionaryEntry In Ccs
                    If Not individualRecips.Contains(de.Key) Then individualRecips.Add(de.Key, de.Value)
                Next
                For Each de As DictionaryEntry In Bccs
                    If Not individualRecips.Contains(de.Key) Then individualRecips.Add(de.Key, de.Value)
                Next
                recipEnum = individualRecips.GetEnumerator
                ' Each pass puts exactly one To address on the message, so GetToAddr(0) below is
                ' that recipient; Cc and Bcc addresses travel here as plain To recipients.
                While recipEnum.MoveNext
                    ' Chilkat's AddTo takes the display name first and the address second,
                    ' matching the table's value and key.
                    moEmail.AddTo(CStr(recipEnum.Value), CStr(recipEnum.Key))
                    Try
                        If msSMTPPath.Length > 0 Then

                            ' Queue mode writes a "ready to send" log row and a file per
                            ' recipient; no SMTP connection is made here.
                            u.logEmailToDB(eid, _companyKey, _userKey, FromAddress.ToString, moEmail.GetToAddr(0).ToString, moEmail.Subject.ToString, moEmail.Body.ToString, method, "Email ready to send")

                            Dim sWMLFILE As String

                            ' Queue file layout: one "key:value" line each for server, port, auth,
                            ' user, password, SSL mode, time, company, user, ID and caller, then a
                            ' separator line, then the full MIME rendering of the message.
                            sWMLFILE = "server:" & SMTPServer & vbCrLf
                            sWMLFILE &= "port:" & SMTPPort & vbCrLf
                            sWMLFILE &= "auth:" & SMTPAuthMethod & vbCrLf
                            sWMLFILE &= "uid:" & SMTPUserID & vbCrLf
                            sWMLFILE &= "pw:" & SMTPPassword & vbCrLf
                            sWMLFILE &= "protocol:" & SMTPSSL & vbCrLf
                            sWMLFILE &= "sent:" & Now().ToShortDateString & " " & Now().ToLongTimeString & vbCrLf
                            sWMLFILE &= "companyKey:" & _companyKey & vbCrLf
                            sWMLFILE &= "userKey:" & _userKey & vbCrLf
                            sWMLFILE &= "id:" & eid & vbCrLf
                            sWMLFILE &= "method:" & method & vbCrLf
                            sWMLFILE &= "==================================================" & vbCrLf
                            sWMLFILE &= oMailer.RenderToMime(moEmail)

                            If u.FolderExists(msSMTPPath, True) Then
                                ' The file name joins company key, user key, each date and time
                                ' part down to milliseconds, and a 32-hex-digit GUID, for example
                                ' "12_34_<time parts>_<guid>.WML", so two messages written in the
                                ' same millisecond still get distinct names.
                                u.WriteToFile(u.EndsWith(msSMTPPath, "\") & _companyKey & "_" & _userKey & "_" & Now.Year & "_" & Now.Month & "_" & Now.Day & "_" & Now.Hour & "_" & Now.Minute & "_" & Now.Second & "_" & Now.Millisecond & "_" & Guid.NewGuid().ToString("N") & ".WML", sWMLFILE)
                            End If

                        Else

                            u.logEmailToDB(eid, _companyKey, _userKey, FromAddress.ToString, moEmail.GetToAddr(0).ToString, moEmail.Subject.ToString, moEmail.Body.ToString, method, "Email ready to send")

                            ' A failed direct send logs the error text from both objects, adds it
                            ' to the error list and returns False at once, so recipients later in
                            ' the loop get nothing while earlier ones have already been sent.
                            If Not oMailer.SendEmail(moEmail) Then
                                LogError(oMailer.LastErrorText & ":" & moEmail.LastErrorText)
                                u.ErrorAdd(oMailer.LastErrorText)
                                u.logEmailToDB(eid, _companyKey, _userKey, FromAddress.ToString, moEmail.GetToAddr(0).ToString, moEmail.Subject.ToString, moEmail.Body.ToString, method, oMailer.LastErrorText & ":" & moEmail.LastErrorText)
                                moEmail.ClearTo()
                                Return False
                            Else

                                u.logEmailToDB(eid, _companyKey, _userKey, FromAddress.ToString, moEmail.GetToAddr(0).ToString, moEmail.Subject.ToString, moEmail.Body.ToString, method, "Email successfully sent")

                            End If


                        End If
                    Catch ex As Exception
                        ' Any exception during one recipient ends the whole loop with False, just
                        ' like a failed send.
                        LogError("An error has occurred during send: " & ex.Message)
                        u.ErrorAdd("An error has occurred during send: " & ex.Message)
                        Return False
                    Finally
                        ' Runs after every recipient, including the Return paths, so the next pass
                        ' starts with an empty To list.
                        moEmail.ClearTo()
                    End Try
                End While
            Else
                ' Single-message mode: all To, Cc and Bcc entries go onto one email, with one log
                ' row per address.
                While recipEnum.MoveNext
                    moEmail.AddTo(CStr(recipEnum.Value), CStr(recipEnum.Key))
                    u.logEmailToDB(eid, _companyKey, _userKey, FromAddress.ToString, recipEnum.Value, moEmail.Subject.ToString, moEmail.Body.ToString, method, "Email ready to send-TO multiple addresses")
                End While
                While ccEnum.MoveNext
                    moEmail.AddCC(CStr(ccEnum.Value), CStr(ccEnum.Key))
                    u.logEmailToDB(eid, _companyKey, _userKey, FromAddress.ToString, ccEnum.Value, moEmail.Subject.ToString, moEmail.Body.ToString, method, "Email ready to send-CC multiple addresses")
                End While
                While bccEnum.MoveNext
                    moEmail.AddBcc(CStr(bccEnum.Value), CStr(bccEnum.Key))
                    u.logEmailToDB(eid, _companyKey, _userKey, FromAddress.ToString, bccEnum.Value, moEmail.Subject.ToString, moEmail.Body.ToString, method, "Email ready to send-BCC multiple addresses")
                End While
                ' One queue file holds the whole multi-recipient message; this branch returns True
                ' whenever no exception occurs.
                If u.OverrideBlank(msSMTPPath).Length > 0 Then

                    u.logEmailToDB(eid, _companyKey, _userKey, FromAddress.ToString, "", moEmail.Subject.ToString, moEmail.Body.ToString, method, "Email successfully sent")
                    Dim sWMLFILE As String

                    sWMLFILE = "server:" & SMTPServer & vbCrLf
                    sWMLFILE &= "port:" & SMTPPort & vbCrLf
                    sWMLFILE &= "auth:" & SMTPAuthMethod & vbCrLf
                    sWMLFILE &= "uid:" & SMTPUserID & vbCrLf
                    sWMLFILE &= "pw:" & SMTPPassword & vbCrLf
                    sWMLFILE &= "protocol:" & SMTPSSL & vbCrLf
                    sWMLFILE &= "sent:" & Now().ToShortDateString & " " & Now().ToLongTimeString & vbCrLf
                    sWMLFILE &= "companyKey:" & _companyKey & vbCrLf
                    sWMLFILE &= "userKey:" & _userKey & vbCrLf
                    sWMLFILE &= "id:" & eid & vbCrLf
                    sWMLFILE &= "method:" & method & vbCrLf
                    sWMLFILE &= "==================================================" & vbCrLf
                    sWMLFILE &= oMailer.RenderToMime(moEmail)

                    If u.FolderExists(msSMTPPath, True) Then
                        u.WriteToFile(u.EndsWith(msSMTPPath, "\") & _companyKey & "_" & _userKey & "_" & Now.Year & "_" & Now.Month & "_" & Now.Day & "_" & Now.Hour & "_" & Now.Minute & "_" & Now.Second & "_" & Now.Millisecond & "_" & Guid.NewGuid().ToString("N") & ".WML", sWMLFILE)
                    End If

                    Return True
                Else
                    ' Direct send of the combined message; on failure the error text from both
                    ' objects is written to the error log file and the database log.
                    If oMailer.SendEmail(moEmail) Then
                        u.logEmailToDB(eid, _companyKey, _userKey, FromAddress.ToString, "", moEmail.Subject.ToString, moEmail.Body.ToString, method, "Email successfully sent")
                        Return True
                    Else
                        LogError(oMailer.LastErrorText & ":" & moEmail.LastErrorText)
                        u.logEmailToDB(eid, _companyKey, _userKey, FromAddress.ToString, "", moEmail.Subject.ToString, moEmail.Body.ToString, method, oMailer.LastErrorText & ":" & moEmail.LastErrorText)
                        Return False
                    End If
                End If


            End If
        Catch ex As Exception
            ' Any exception before or outside the per-recipient loop, such as an invalid port
            ' during setup, ends here with False.
            LogError(ex.Message)
            Return False
        Finally
            oMailer.Dispose()
            oMailer = Nothing
        End Try

        ' Reached only after the per-recipient loop finishes without an early return.
        Return True
    End Function

    ''' <summary>
    ''' Adds one address to Recipients, or hands off to AddMultipleTo when the text contains a
    ''' semicolon; returns False when the address fails the checks below.
    ''' </summary>
    Public Function AddTo(ByVal Email As String, Optional ByVal DisplayName As String = "") As Boolean
        If Email Is Nothing Then
            Return False
        Else
            If IsDBNull(Email) Then
                Return False
            End If
        End If

        Dim sEmail As String = Email

        If sEmail.IndexOf(";") >= 0 Then
            ' The display name is not passed on, so list entries are stored with their address as
            ' the display name.
            Return AddMultipleTo(sEmail)
        End If

        Dim sDisplayName As String = ""
        If DisplayName Is Nothing Or IsDBNull(DisplayName) Then
            sDisplayName = ""
        Else
            sDisplayName = DisplayName
        End If

        If sEmail.Length < 5 Then
            Return False
        Else

            If sEmail.IndexOf(".") = -1 Or sEmail.IndexOf("@") = -1 Then
                Return False
            ElseIf sEmail.LastIndexOf(".") < sEmail.LastIndexOf("@") Then
                Return False
            Else
                ' An address already present is skipped but still returns True.
                If Not Recipients.Contains(sEmail) Then
                    If sDisplayName.Length = 0 Then
                        Recipients.Add(sEmail, sEmail)
                    Else
                        Recipients.Add(sEmail, sDisplayName)
                    End If
                End If
            End If

        End If

        Return True
    End Function

    ''' <summary>
    ''' Commas are treated like semicolons, then each piece goes through u.ValidateEMail exactly as
    ''' split, with no trimming; invalid pieces are skipped and the method returns True in every
    ''' case.
    ''' </summary>
    Public Function AddMultipleTo(ByVal Emails As String) As Boolean
        Emails = Replace(Emails, ",", ";")
        Dim aEmails() As String = Emails.Split(";"c)
        Dim i As Short
        For i = 0 To aEmails.Length - 1
            If u.ValidateEMail(aEmails(i)) Then
                If Not Recipients.Contains(aEmails(i)) Then
                    Recipients.Add(aEmails(i), aEmails(i))
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same rules as AddTo, applied to the Cc table.
    ''' </summary>
    Public Function AddCc(ByVal Email As String, Optional ByVal DisplayName As String = "") As Boolean

        If Email Is Nothing Then
            Return False
        Else
            If IsDBNull(Email) Then
                Return False
            End If
        End If
        Dim sEmail As String = Email

        If sEmail.IndexOf(";") >= 0 Then
            Return AddMultipleCc(sEmail)
        End If

        Dim sDisplayName As String = ""
        If DisplayName Is Nothing Or IsDBNull(DisplayName) Then
            sDisplayName = ""
        Else
            sDisplayName = DisplayName
        End If
        If IsDBNull(DisplayName) Then
            sDisplayName = ""
        End If

        If sEmail.Length < 5 Then
            Return False
        Else

            If sEmail.IndexOf(".") = -1 Or sEmail.IndexOf("@") = -1 Then
                Return False
            ElseIf sEmail.LastIndexOf(".") < sEmail.LastIndexOf("@") Then
                Return False
            Else
                If Not Ccs.Contains(sEmail) Then
                    If sDisplayName.Length = 0 Then
                        Ccs.Add(sEmail, sEmail)
                    Else
                        Ccs.Add(sEmail, sDisplayName)
                    End If
                End If
            End If

        End If
        Return True
    End Function

    ''' <summary>
    ''' Same splitting and validation as AddMultipleTo, filling the Cc table.
    ''' </summary>
    Public Function AddMultipleCc(ByVal Emails As String) As Boolean
        Emails = Replace(Emails, ",", ";")
        Dim aEmails() As String = Emails.Split(";"c)
        Dim i As Short
        For i = 0 To aEmails.Length - 1
            If u.ValidateEMail(aEmails(i)) Then
                If Not Ccs.Contains(aEmails(i)) Then
                    Ccs.Add(aEmails(i), aEmails(i))
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same rules as AddTo, applied to the Bcc table.
    ''' </summary>
    Public Function AddBcc(ByVal Email As String, Optional ByVal DisplayName As String = "") As Boolean

        If Email Is Nothing Then
            Return False
        Else
            If IsDBNull(Email) Then
                Return False
            End If
        End If
        Dim sEmail As String = Email

        If sEmail.IndexOf(";") >= 0 Then
            Return AddMultipleBcc(sEmail)
        End If

        Dim sDisplayName As String = ""
        If DisplayName Is Nothing Or IsDBNull(DisplayName) Then
            sDisplayName = ""
        Else
            sDisplayName = DisplayName
        End If
        If IsDBNull(DisplayName) Then
            sDisplayName = ""
        End If

        If sEmail.Length < 5 Then
            Return False
        Else

            If sEmail.IndexOf(".") = -1 Or sEmail.IndexOf("@") = -1 Then
                Return False
            ElseIf sEmail.LastIndexOf(".") < sEmail.LastIndexOf("@") Then
                Return False
            Else
                If Not Bccs.Contains(sEmail) Then
                    If sDisplayName.Length = 0 Then
                        Bccs.Add(sEmail, sEmail)
                    Else
                        Bccs.Add(sEmail, sDisplayName)
                    End If
                End If
            End If

        End If
        Return True
    End Function

    ''' <summary>
    ''' Same splitting and validation as AddMultipleTo, filling the Bcc table.
    ''' </summary>
    Public Function AddMultipleBcc(ByVal Emails As String) As Boolean
        Emails = Replace(Emails, ",", ";")
        Dim aEmails() As String = Emails.Split(";"c)
        Dim i As Short
        For i = 0 To aEmails.Length - 1
            If u.ValidateEMail(aEmails(i)) Then
                If Not Bccs.Contains(aEmails(i)) Then
                    Bccs.Add(aEmails(i), aEmails(i))
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Sets the HTML body directly; SendMail later appends the footer and rewrites link prefixes in
    ''' it.
    ''' </summary>
    Public Sub SetHTMLBody(ByVal BodyHTML As String)
        moEmail.SetHtmlBody(BodyHTML)
    End Sub

    ''' <summary>
    ''' Appends the company's EmailFooter preference to the body; SendMail calls it before every
    ''' send.
    ''' </summary>
    Public Sub SetEmailFooter()

        Dim sBody As String = moEmail.Body
        Dim bShouldFooter As Boolean = False
        Dim sEmailFooter As String = String.Empty
        Dim sRealEmailFooter As String = String.Empty
        Dim bIsHTML As Boolean = moEmail.HasHtmlBody


        If (sBody.Contains("comment on this Diary item [") = True) Then
            bShouldFooter = True
        ElseIf (sBody.Contains("comment on this Activity item [") = True) Then
            bShouldFooter = True
        ElseIf (sBody.Contains("comment on this To Do item [") = True) Then
            bShouldFooter = True
        Else
            bShouldFooter = True
        End If

        ' The footer is added only when a positive company key and a preference row with a
        ' non-blank EmailFooter are both present.
        If _companyKey > 0 And bShouldFooter Then

            If Not rPref Is Nothing Then

                If u.OverrideBlank(rPref.Item("EmailFooter"), "") <> "" Then

                    sEmailFooter = rPref.Item("EmailFooter")

                    'check for a custom footer set in the new preferences page
                    If bIsHTML Then

                        'might kind of break what they intended for it to look like, but making it one-liners helps with display
                        sEmailFooter = sEmailFooter.Replace(ChrW(13), "<br />")
                        ' For HTML mail every CR becomes "<br />" and every LF is dropped, so a
                        ' footer "Line1" CR LF "Line2" becomes "Line1<br />Line2".
                        sEmailFooter = sEmailFooter.Replace(Chr(10), "")

                        sRealEmailFooter = "<br /><br /><br /><table id=""emailfooter""><tr><td><div P {text-align: justify} ><font style=""font-family:Arial;font-size:8px;"">"
                        sRealEmailFooter = sRealEmailFooter & sEmailFooter
                        sRealEmailFooter = sRealEmailFooter & "</font></div></td></tr></table>"

                        ' HTML bodies get the footer wrapped in a small table, set through
                        ' SetHtmlBody; plain bodies get the raw footer text appended with no
                        ' separator.
                        Me.moEmail.SetHtmlBody(sBody & sRealEmailFooter)

                    Else
                        Me.moEmail.Body = sBody & sEmailFooter
                    End If


                End If
            End If




        End If

    End Sub

    ''' <summary>
    ''' Renders the page at the URL and sets it as the HTML body even when the result is blank; the
    ''' return value tells whether any content came back.
    ''' </summary>
    Public Function GetBodyFromURL(ByVal url As String) As Boolean

        Dim sBody As String = u.RenderPageFromDifferentDomain(url)
        moEmail.SetHtmlBody(sBody)

        If u.OverrideBlank(sBody).Length = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Renders a page and its company stylesheet into the HTML body; fromRoot uses paths as given,
    ''' otherwise each path is prefixed with "../".
    ''' </summary>
    Public Function GetBodyFromPage(ByVal CompanyKey As Long, ByVal sDirectory As String, ByVal sPage As String, Optional ByVal fromRoot As Boolean = False, Optional ByVal styles As Boolean = True) As Boolean
        Dim sStyle As String = ""
        If fromRoot Then
            If styles Then sStyle = u.RenderPage("styles.aspx?CK=" & CompanyKey)
            Dim sBody As String
            If sDirectory.Length > 0 Then
                sBody = u.RenderPage(sDirectory & "/" & sPage)
            Else
                sBody = u.RenderPage(sPage)
            End If
            ' The rendered stylesheet replaces the "[Style]" token in the page; with styles False
            ' the token is replaced by an empty string.
            sBody = u.Replace(sBody, "[Style]", sStyle)
            moEmail.SetHtmlBody(sBody)

            ' Sets the content type of the current HTTP response, so this method needs a live
            ' HttpContext; outside a request Current is Nothing and this line throws.
            Current.Response.ContentType = "text/html"

            If u.OverrideBlank(sBody).Length = 0 Then
                Return False
            Else
                Return True
            End If
        Else
            If styles Then sStyle = u.RenderPage("../styles.aspx?CK=" & CompanyKey)
            Dim sBody As String
            If sDirectory.Length > 0 Then
                sBody = u.RenderPage("../" & sDirectory & "/" & sPage)
            Else
                sBody = u.RenderPage("../" & sPage)
            End If
            sBody = u.Replace(sBody, "[Style]", sStyle)
            moEmail.SetHtmlBody(sBody)

            Current.Response.ContentType = "text/html"
            If u.OverrideBlank(sBody).Length = 0 Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Renders a page from the emails folder: API callers use "../../emails/" in the development
    ''' install and "~/platinum/emails/" otherwise, while other callers use "emails/".
    ''' </summary>
    Public Function GetBodyFromPage(ByVal page As String, Optional ByVal fromApi As Boolean = False) As Boolean

        Dim sBody As String
        If fromApi Then
            '### Local overrides
            If u.GetAppSetting("InstallLocation").ToLower = "development" Then
                sBody = u.RenderPage("../../emails/" & page)
            Else
                sBody = u.RenderPage("~/platinum/emails/" & page)
            End If
        Else
            sBody = u.RenderPage("emails/" & page)
        End If
        moEmail.SetHtmlBody(sBody)

        Current.Response.ContentType = "text/html"

        If u.OverrideBlank(sBody).Length = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Same rendering as GetBodyFromPage, but returns the HTML and leaves the email untouched.
    ''' </summary>
    Public Function GetHtmlBodyFromPage(ByVal CompanyKey As Long, ByVal sDirectory As String, ByVal sPage As String, Optional ByVal fromRoot As Boolean = False, Optional ByVal sRoot As String = "../", Optional ByVal styles As Boolean = True) As String

        Dim sStyle As String = ""

        If fromRoot Then
            If styles Then sStyle = u.RenderPage("styles.aspx?CK=" & CompanyKey)
            Dim sBody As String

            If sDirectory.Length > 0 Then
                sBody = u.RenderPage(sDirectory & "/" & sPage)
            Else
                sBody = u.RenderPage(sPage)
            End If
            sBody = u.Replace(sBody, "[Style]", sStyle)

            Return sBody
        Else
            If styles Then sStyle = u.RenderPage(sRoot & "styles.aspx?CK=" & CompanyKey)
            Dim sBody As String
            ' The directory is used only when sRoot is exactly "../"; with sRoot "../../",
            ' directory "x" and page "p.aspx" the page rendered is "../../p.aspx".
            If sDirectory.Length > 0 And sRoot = "../" Then
                sBody = u.RenderPage(sRoot & sDirectory & "/" & sPage)
            Else
                sBody = u.RenderPage(sRoot & sPage)
            End If
            sBody = u.Replace(sBody, "[Style]", sStyle)

            Return sBody
        End If
    End Function

    ''' <summary>
    ''' Returns u.ErrorGetHTML(True), which collects what SendMail passes to u.ErrorAdd; the
    ''' sLastError field is not involved.
    ''' </summary>
    Public ReadOnly Property LastError() As String
        Get
            Return u.ErrorGetHTML(True)
        End Get
    End Property

    Public Property Body() As String
        Get
            Return moEmail.Body
        End Get
        Set(ByVal Value As String)
            moEmail.Body = Value
        End Set
    End Property

    ''' <summary>
    ''' Registers a find/replace pair on the email object instead of editing the Body string here.
    ''' </summary>
    Public Sub ReplaceText(ByVal StringToFind As String, ByVal ReplacementValue As String)
        moEmail.SetReplacePattern(StringToFind, ReplacementValue)
    End Sub

    ''' <summary>
    ''' Adds a plain-text alternative part next to the HTML body.
    ''' </summary>
    Public Function AltTextBody(ByVal BodyText As String)
        moEmail.AddPlainTextAlternativeBody(BodyText)
    End Function

    'Email properties
    Public Property From() As String
        Get
            Return moEmail.From
        End Get
        Set(ByVal Value As String)
            'Check for null string
            If Len(Value) = 0 Then
                moEmail.From = systemEmail
            Else
                'Check Preferences
                If forceSystemAsFrom = 1 Then
                    moEmail.From = systemEmail
                    If Not excludeReplyTo Then
                        moEmail.ReplyTo = Value  'We'll set the reply-to address to the original 
                    End If
                Else
                    moEmail.From = Value
                End If
            End If
        End Set
    End Property

    Public Property ReplyTo() As String
        Get
            Return moEmail.ReplyTo
        End Get
        Set(ByVal Value As String)
            moEmail.ReplyTo = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets address and name directly, bypassing the system-sender and reply-to rules that the From
    ''' setter applies.
    ''' </summary>
    Public Function SetFrom(ByVal email As String, ByVal name As String)
        moEmail.FromAddress = email
        moEmail.FromName = name
    End Function

    ''' <summary>
    ''' SendMail passes this value as the sender in every log row.
    ''' </summary>
    Public Property FromAddress() As String
        Get
            Return moEmail.FromAddress
        End Get
        Set(ByVal Value As String)
            moEmail.FromAddress = Value
        End Set
    End Property

    Public Property FromName() As String
        Get
            Return moEmail.FromName
        End Get
        Set(ByVal Value As String)
            moEmail.FromName = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return moEmail.Subject
        End Get
        Set(ByVal Value As String)
            moEmail.Subject = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True in every case; the return value does not report whether Chilkat accepted the
    ''' data.
    ''' </summary>
    Public Function AddDataAttachment(ByVal FileName As String, ByVal Data() As Byte) As Boolean
        moEmail.AddDataAttachment(FileName, Data)
        Return True
    End Function

    Public Sub DropAttachments()
        moEmail.DropAttachments()
    End Sub

    ''' <summary>
    ''' Appends a block with a timestamp, the message and the current subject to
    ''' log\Email_Errors.wjlog under the application base folder.
    ''' </summary>
    Private Function LogError(ByVal msg As String)

        Dim errorLog As String

        errorLog = "***************************************************************"
        errorLog &= vbCrLf & "Time: " & Now() & vbCrLf
        errorLog &= "Email Error: " & msg & vbCrLf
        If Not IsNothing(moEmail) Then
            errorLog &= "Subject: " & moEmail.Subject & vbCrLf
        End If
        errorLog &= "***************************************************************"

        ' Failures opening or writing the log file are caught here, so they do not propagate to
        ' SendMail's own error handling.
        Try
            Dim sw As New StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "log\Email_Errors.wjlog", True)
            Try
                sw.WriteLine(errorLog)
                sw.Close()
            Catch ex As Exception
                errorLog &= ex.Message
            Finally
                sw = Nothing
            End Try
        Catch ex As Exception
            errorLog &= ex.Message
        End Try
    End Function

#End Region

End Class
