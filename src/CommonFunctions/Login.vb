Imports com.TheSilentGroup.Fluorine
Imports System.Web
Imports System.Globalization
Imports System.Collections.Generic

Namespace CommonFunctions
    ''' <summary>
    ''' Each public function that takes an ASObject request calls initRequest first, then reads
    ''' parms, works through d and fills data or response before returning response. Session setup
    ''' runs through login, LoadSettings and LoadSecurity in that order, and LoadSecurity relies on
    ''' fields that LoadSettings sets on the same instance.
    ''' </summary>
    Public Class Login
        Inherits RemoteObjectHandler

        ' Object that loads an existing session object. This object is required to exist before
        ' a session can be established.


        Public s As New DBSession
        Protected msLogoImage As String
        Protected mlRequestCompanyKey As Long
        Protected msRequestColor As String
        Protected msUserID As String
        Protected msPassword As String
        Protected msNewPassword, msConfirmPassword As String
        Public mlUserKey As Long
        Protected msErrorReturnPage As String
        Protected msErrStr As String = ""
        Private mbAdmin As Boolean
        Private mbClientLogin As Boolean
        Private mlSecurityGroupKey As Long
        Private mlIconHeight As Short
        Private mlIconPaddingRight As Short
        Private mlIconWidth As Short

        Protected mbLostSession As Boolean
        Protected mlErr As Short = 0
        Protected miIsLogin As Integer = 1
        ''' <summary>
        ''' LoadSettings fills this from the company preference row and LoadSecurity reads it, so
        ''' customization rights are built only when LoadSettings has set it on this instance.
        ''' </summary>
        Private msCustomizations As String
        ''' <summary>
        ''' Passed to validateLogin during login; it stays empty when the parameterless constructor
        ''' is used.
        ''' </summary>
        Private version As String = ""

        Public Sub New(version As String)
            Me.version = version
        End Sub

        Public Sub New()

        End Sub


        ''' <summary>
        ''' Returns early with response when initRequest reports failure. Otherwise it adds the
        ''' user's session list, the logged session's culture, lab flags, the IdleLogout preference
        ''' and an encrypted portal query string. An exception is only logged, so the response still
        ''' returns with whatever was added before the failure.
        ''' </summary>
        Public Function loadSession(ByVal request As ASObject) As ASObject
            ' Load all logged values so that the session can be updated.
            Try
                If Not initRequest(request, True, False) Then Return response
                d.RemoveParameters(False)
                d.AddParameter("@UserKey", userKey, 0, 0)
                Dim dtSessions As DataTable = d.ExecuteDataTable("sptSessionGetAll")
                data.Add("sessions", dtSessions)

                Dim loggedSession As New DBSession
                ' Loaded separately from the s field, so these values come from the stored "user"
                ' session for userKey and not from this instance.
                loggedSession.Load("user", userKey, False)

                data.Add("culture", loadCulture(loggedSession.Culture))

                loadLabs() ' Load Lab information so that CM and TimeZoneGetIndex can be properly formatted

                ' IdleLogout is read for the request's companyKey, not loggedSession.CompanyKey,
                ' and a blank preference becomes 0.
                data("IdleLogout") = OverrideBlank(f.GetPreference(companyKey, "IdleLogout"), 0, "")

                ' Builds name=value pairs joined by &, for example
                ' SiteID=X&CompanyKey=12&UserKey=34&UserID=u1&...&Admin=1. Values are appended
                ' unescaped, and the whole string is encrypted before it is added to data.
                Dim qsString As String = "SiteID=" & GetAppSetting("InstallLocation")

                qsString = qsString & "&CompanyKey=" & loggedSession.CompanyKey
                qsString = qsString & "&UserKey=" & loggedSession.UserKey
                qsString = qsString & "&UserID=" & loggedSession.Session("LoggedUserID")
                qsString = qsString & "&FirstName=" & loggedSession.Session("LoggedFirstName")
                qsString = qsString & "&LastName=" & loggedSession.Session("LoggedLastName")
                qsString = qsString & "&Email=" & loggedSession.Session("LoggedEmail")
                qsString = qsString & "&Admin=" & loggedSession.Session("LoggedAdministrator")

                data.Add("portalQS", EncryptQS(qsString))

            Catch ex As Exception
                logError(ex.Message)
            End Try
            ' Runs whether or not the Try block failed, so timing is recorded on both paths.
            setEndTime()
            Return response
        End Function

        ''' <summary>
        ''' Returns only the "labs" object built by loadLabs, without the other values that
        ''' loadSession adds.
        ''' </summary>
        Public Function reloadLabs(ByVal request as ASObject) as ASObject

            If Not initRequest(request,True,False) Then Return response

            loadLabs()

            Return setResponse()

        End Function

        ''' <summary>
        ''' Builds a map from LabID to the HasLab flag for the company, using 0 when the column is
        ''' null, e.g. rows (LabA,1),(LabB,null) give {LabA:1, LabB:0}. When the query returns no
        ''' rows, an empty "labs" object is still added to data.
        ''' </summary>
        Private Sub loadLabs()
            d.RemoveParameters(False)
            d.AddParameter("@CompanyKey", companyKey, 0, 0)
            ' dt is not declared in this method, so the result is stored in a field that other
            ' code can see, not in a local.
            dt = d.ExecuteDataTable("sptLabGetCompanyList")
            Dim aLabs As New ASObject
            Dim dr As DataRow
            If d.Populated() Then
                For Each dr In dt.Rows()
                    aLabs.Add(dr("LabID"), OverrideNull(dr("HasLab"), 0))
                Next
            End If
            data.Add("labs", aLabs)
        End Sub


        ''' <summary>
        ''' cultureIndex defaults to 1033 when blank and is converted with CInt. A non-numeric value
        ''' throws here, as does a number that CultureInfo does not accept, and nothing in this
        ''' method catches either.
        ''' </summary>
        Public Function getCulture(ByVal request As ASObject) As ASObject
            If Not initRequest(request,True,False) Then Return response

            data.Add("culture", loadCulture(CInt(OverrideBlank(parms("cultureIndex"), 1033, ""))))

            Return setResponse()

        End Function

        ''' <summary>
        ''' Flattens the date and number format settings of a numeric culture into plain keys of one
        ''' ASObject, so they serialize without any CultureInfo types.
        ''' </summary>
        Public Function loadCulture(ByVal cultureIndex As Integer) As ASObject

            Dim culture As New ASObject
            Dim info As New CultureInfo(cultureIndex)

            ' Name arrays are joined with "|". The .NET month arrays hold 13 entries, with the
            ' last one empty for 12-month calendars, so the month strings end in "|" and split
            ' into 13 parts.
            culture.Add("ShortDayNames", Join(info.DateTimeFormat.AbbreviatedDayNames, "|"))
            culture.Add("LongDayNames", Join(info.DateTimeFormat.DayNames, "|"))
            culture.Add("ShortMonthNames", Join(info.DateTimeFormat.AbbreviatedMonthNames, "|"))
            culture.Add("LongMonthNames", Join(info.DateTimeFormat.MonthNames, "|"))
            culture.Add("AMDesignator", info.DateTimeFormat.AMDesignator)
            culture.Add("PMDesignator", info.DateTimeFormat.PMDesignator)
            culture.Add("DateSeparator", info.DateTimeFormat.DateSeparator)
            culture.Add("TimeSeparator", info.DateTimeFormat.TimeSeparator)
            culture.Add("ShortDatePattern", info.DateTimeFormat.ShortDatePattern)
            culture.Add("LongDatePattern", info.DateTimeFormat.LongDatePattern)
            culture.Add("ShortTimePattern", info.DateTimeFormat.ShortTimePattern)
            culture.Add("LongTimePattern", info.DateTimeFormat.LongTimePattern)

            ' Pattern values are passed as the integer codes that .NET uses, not as format
            ' strings.
            culture.Add("CurrencyDecimalDigits", info.NumberFormat.CurrencyDecimalDigits)
            culture.Add("CurrencyDecimalSeparator", info.NumberFormat.CurrencyDecimalSeparator)
            culture.Add("CurrencyGroupSeparator", info.NumberFormat.CurrencyGroupSeparator)
            culture.Add("CurrencyNegativePattern", info.NumberFormat.CurrencyNegativePattern)
            culture.Add("CurrencyPositivePattern", info.NumberFormat.CurrencyPositivePattern)
            culture.Add("CurrencySymbol", info.NumberFormat.CurrencySymbol)
            culture.Add("NegativeSign", info.NumberFormat.NegativeSign)
            culture.Add("NumberDecimalDigits", info.NumberFormat.NumberDecimalDigits)
            culture.Add("NumberDecimalSeparator", info.NumberFormat.NumberDecimalSeparator)
            culture.Add("NumberGroupSeparator", info.NumberFormat.NumberGroupSeparator)
            culture.Add("NumberNegativePattern", info.NumberFormat.NumberNegativePattern)

            Return culture

        End Function

        ''' <summary>
        ''' The initRequest result is ignored, so login continues whatever it returns. Credentials
        ''' go to Functions.validateLogin, and on ErrorCode 0 the session is built by LoadSettings.
        ''' On any other code, validateLogin's ErrorString, ErrorCode and PasswordRequirements are
        ''' copied to the response. ErrorCode 99 means the registration check failed and credentials
        ''' were not checked.
        ''' </summary>
        Public Function login(ByVal request As ASObject) As ASObject
            ' Checks to see if the user has access to the system. If they do, LoadSettings will load the required settings 
            ' into the session.
            initRequest(request, False, False)
            Dim sApplication As String = ""
            ' The response starts with ErrorString "" and ErrorCode 0, which is what the caller
            ' sees when the login succeeds.
            mlErr = 0
            data("ErrorString") = ""
            data("ErrorCode") = 0
            msUserID = OverrideBlank(parms("UserID"))
            msPassword = OverrideBlank(parms("Password"))
            If OverrideBlank(parms("Application")).Length > 0 Then
                sApplication = " " & parms("Application")

            End If

            If Not ValidateRegistration() Then
                data("ErrorString") = "Registration Error: " & msRegistrationError
                data("ErrorCode") = 99
            Else
                Dim oFunctions As New Functions
                Dim aValidReturn As ASObject = oFunctions.validateLogin(msUserID, msPassword, version, "")
                If aValidReturn("ErrorCode") = 0 Then
                    ' Must be assigned before LoadSettings, because LoadSettings encrypts this
                    ' field, not its UserKey argument, into the Authentication and UserKey values.
                    mlUserKey = aValidReturn("UserKey")
                    LoadSettings(mlUserKey, True)
                Else
                    data("PasswordRequirements") = aValidReturn("PasswordRequirements")
                    data("ErrorString") = aValidReturn("ErrorString")
                    data("ErrorCode") = aValidReturn("ErrorCode")
                End If
            End If

            Return setResponse()


        End Function


        ''' <summary>
        ''' Checks, in order: user ID present (code 1), current password present (2), new password
        ''' present (10), new password equals the confirmation (11), user exists (14), current
        ''' password matches the stored one (3), and new password passes ValidatePasswordFormat
        ''' (12). Each failure returns at once with ErrorString and ErrorCode set, and only the path
        ''' that reaches the end calls setEndTime.
        ''' </summary>
        Public Function SavePassword(ByVal request As ASObject) As ASObject

            initRequest(request, False, False)
            msUserID = OverrideBlank(parms("UserID"))
            msPassword = OverrideBlank(parms("Password"))
            msNewPassword = OverrideBlank(parms("NewPassword"))
            msConfirmPassword = OverrideBlank(parms("ConfirmPassword"))


            data("ErrorString") = ""
            data("ErrorCode") = 0

            mlErr = 0

            ' Len returns 0 for both an empty string and Nothing, so an absent parameter also
            ' fails here.
            If Len(msUserID) = 0 Then
                data("ErrorString") = "A User ID is Required"
                data("ErrorCode") = 1
                Return response
            End If

            If Len(msPassword) = 0 Then
                ' Unlike the other checks, this one also records the error through appendError and
                ' sets mlErr.
                appendError("A password is required", "Login", 2, "")
                mlErr = 2
                data("ErrorString") = "A password is required"
                data("ErrorCode") = 2
                Return response
            End If

            If Len(msNewPassword) = 0 Then
                data("ErrorString") = "A new password is required"
                data("ErrorCode") = 10
                Return response
            End If

            If msNewPassword <> msConfirmPassword Then
                data("ErrorString") = "Your new password entries did not match."
                data("ErrorCode") = 11
                Return response
            End If



            Dim s As String

            Dim oFunctions As New Functions

            d.RemoveParameters(False)
            d.AddParameter("@UserID", msUserID, 0, 0)
            Dim drUser As DataRow = d.ExecuteDataRow("sptUserGetByID")
            If drUser Is Nothing Then
                data("ErrorString") = "The User ID was not found"
                data("ErrorCode") = 14
                Return response
            Else
                mlUserKey = drUser("UserKey")
            End If

            ' The stored value is decrypted and compared exactly with the supplied password. An
            ' empty stored password always fails, so a user whose password was never set cannot
            ' change it through this method.
            Dim sCurrentPassword As String = OverrideNull(drUser("Password"))
            If sCurrentPassword.Length = 0 OrElse Decrypt(sCurrentPassword, True, False) <> msPassword Then
                data("ErrorString") = "Invalid login information  - 001"
                data("ErrorCode") = 3
                Return response
            End If

            Dim SCode As String
            ' Not applies to the whole comparison, so any negative result from
            ' ValidatePasswordFormat rejects the new password, while 0 and above are accepted.
            If Not oFunctions.ValidatePasswordFormat(msNewPassword, msUserID, mlUserKey, SCode) >= 0 Then
                data("ErrorString") = "Invalid new password format"
                data("ErrorCode") = 12
                Return response
            End If


            ' Only the encrypted form is sent to the database, in a VarChar parameter of size 500.
            s = Encrypt(msNewPassword, True, False, False)

            d.RemoveParameters(False)
            d.AddParameter("@UserKey", SqlDbType.Int, mlUserKey)
            d.AddParameter("@NewPassword", SqlDbType.VarChar, 500, s, 0, 0)
            d.ExecNonQuery("sptUserUpdatePassword")

            ' -1 maps to ErrorCode 3, and -2 (a password used before) maps to ErrorCode 13. Any
            ' other negative value falls through, so the response shows ErrorCode 0.
            If d.ReturnValue() < 0 Then
                Select Case d.ReturnValue()
                    Case -1
                        data("ErrorString") = "Invalid login information  - 002"
                        data("ErrorCode") = 3
                        Return response
                    Case -2
                        data("ErrorString") = "This password has already been used"
                        data("ErrorCode") = 13
                        Return response
                End Select
            End If

            setEndTime()

            Return response

        End Function

        ''' <summary>
        ''' Reads the user row, copies it into the s field as Logged* and related values, and adds
        ''' the company preferences and string overrides. It then builds rights through LoadSecurity
        ''' and saves s last. If the user query returns nothing, it exits before s is touched and no
        ''' Authentication is returned. With setReturnValues False, Authentication, UserKey and
        ''' RequestToken are left out of data, but ClientLogin is still set.
        ''' </summary>
        Public Sub LoadSettings(ByVal UserKey As Long, Optional ByVal setReturnValues As Boolean = True)
            ' Loads various variables in the current session so that they can be accessed everywhere without 
            ' reloading. 

            Dim drUser As DataRow
            Dim lSecurityGroupKey As Long
            Dim bAdmin As Boolean

            d.RemoveParameters(False)
            d.AddParameter("@UserKey", UserKey, 0, 0)
            drUser = d.ExecuteDataRow("sptUserGetInfo")

            If Not d.Populated Then
                Exit Sub
            End If

            s.Load("user", UserKey, False)

            If setReturnValues Then
                ' Authentication is mlUserKey and the company key joined by "|", e.g. "34|12",
                ' encrypted as one string.
                data("Authentication") = Encrypt(mlUserKey & "|" & drUser("LoggedCompanyKey"), True, False, False)
                data("UserKey") = Encrypt(mlUserKey, True, False, False)
                ' A blank DebugProduction setting counts as False, so RequestToken is sent unless
                ' that setting is true.
                If Not OverrideBlank(GetAppSetting("DebugProduction"), False, "") Then
                    data("RequestToken") = OverrideBlank(drUser("RequestToken"))
                End If
            End If

            s.SetValue("LoggedUserKey", drUser("UserKey"), False)
            s.SetValue("LoggedUserID", OverrideNull(drUser("UserID")), False)
            s.SetValue("LoggedCompanyKey", drUser("LoggedCompanyKey"), False)
            s.SetValue("LoggedCompanyName", OverrideNull(drUser("CompanyName")), False)
            ' A null time zone falls back to the SystemTimeZoneIndex application setting, here for
            ' the company and below for the user.
            s.SetValue("LoggedCompanyTimeZone", OverrideNull(drUser("CompanyTimeZoneIndex"), GetAppSetting("SystemTimeZoneIndex")), False)
            s.SetValue("GLCompanyKey", OverrideNull(drUser("GLCompanyKey"), 0), False)

            s.SetValue("LoggedFirstName", OverrideNull(drUser("FirstName")), False)
            s.SetValue("LoggedLastName", OverrideNull(drUser("LastName")), False)
            s.SetValue("LoggedEmail", OverrideNull(drUser("Email")), False)
            s.SetValue("LoggedSecurityGroupKey", OverrideNull(drUser("SecurityGroupKey"), 0), False)
            s.SetValue("LoggedSecurityLevel", OverrideNull(drUser("SecurityLevel"), 1), False)
            ' The group key and administrator flag are kept in locals and passed to LoadSecurity
            ' at the end.
            lSecurityGroupKey = OverrideNull(drUser("SecurityGroupKey"), 0)
            s.SetValue("LoggedAdministrator", OverrideNull(drUser("Administrator"), 0), False)
            bAdmin = DBBool(drUser("Administrator"))
            s.SetValue("LoggedTimeZoneIndex", OverrideNull(drUser("TimeZoneIndex"), GetAppSetting("SystemTimeZoneIndex")), False)
            s.SetValue("LoggedProductVersion", OverrideNull(drUser("ProductVersion"), "CM"), False)
            s.SetValue("LoggedOwnerCompanyKey", OverrideNull(drUser("OwnerCompanyKey")), False)
            s.SetValue("LoggedWebSite", OverrideNull(drUser("WebSite")), False)
            s.SetValue("LoggedTimeApprover", OverrideNull(drUser("TimeApprover"), 0), False)
            s.SetValue("LoggedBackupApprover", OverrideNull(drUser("BackupApprover"), 0), False)
            s.SetValue("LoggedExpenseApprover", OverrideNull(drUser("ExpenseApprover"), 0), False)
            s.SetValue("LoggedPOLimit", OverrideNull(drUser("POLimit"), 0.0, 2), False)
            s.SetValue("LoggedIOLimit", OverrideNull(drUser("IOLimit"), 0.0, 2), False)
            s.SetValue("LoggedBCLimit", OverrideNull(drUser("BCLimit"), 0.0, 2), False)
            s.SetValue("LoggedDefaultReminderTime", OverrideNull(drUser("DefaultReminderTime"), 0), False)
            s.SetValue("DefaultCMFolderKey", OverrideNull(drUser("DefaultCMFolderKey"), 0), False)
            s.SetValue("DefaultCalendarColor", OverrideNull(drUser("DefaultCalendarColor")), False)
            s.SetValue("DefaultReminderTime", OverrideNull(drUser("DefaultReminderTime"), 0), False)
            s.SetValue("CalendarReminder", OverrideNull(drUser("CalendarReminder"), 0), False)
            s.SetValue("QuickMeeting", OverrideNull(drUser("QuickMeeting"), 0), False)
            s.SetValue("RequireUserTimeDetails", OverrideNull(drUser("RequireUserTimeDetails"), 0), False)
            Dim bClientLogin As Boolean
            ' Only a stored 1 turns client login on; null or any other value gives False. That
            ' flag later makes LoadSecurity load the "client" right set instead of "admin", while
            ' data("ClientLogin") receives the raw value, with 0 for null.
            If OverrideNull(drUser("ClientVendorLogin"), 0) = 1 Then
                s.SetValue("ClientVendorLogin", True, False)
                bClientLogin = True
            Else
                s.SetValue("ClientVendorLogin", False, False)
                bClientLogin = False
            End If
            data("ClientLogin") = OverrideNull(drUser("ClientVendorLogin"), 0)
            s.SetValue("ClientVendorKey", OverrideNull(drUser("CompanyKey"), 0), False)
            s.SetValue("LoggedRateLevel", OverrideNull(drUser("RateLevel"), 1), False)
            s.SetValue("ReportLogo", OverrideNull(drUser("ReportLogo")), False)
            ' TopLogo uses CustomLogo and falls back to SmallLogo when CustomLogo is null.
            s.SetValue("TopLogo", OverrideNull(drUser("CustomLogo"), OverrideNull(drUser("SmallLogo"))), False)


            ' The culture comes from the company's stored "style" session, then from the
            ' SystemCulture application setting, then from 1033. Each fallback is used only when
            ' the value before it is blank.
            Dim sly As New DBSession
            sly.Load("style", s.CompanyKey, False)
            s.SetValue("Culture", OverrideBlank(sly.Session("Culture"), OverrideBlank(GetAppSetting("SystemCulture"), 1033, ""), ""), False)

            ' drUser is reused for the preference row, so no user columns can be read from it
            ' after this point.
            d.RemoveParameters(False)
            d.AddParameter("@CompanyKey", drUser("LoggedCompanyKey"), 0, 0)
            drUser = d.ExecuteDataRow("sptPreferenceGet")
            If d.Populated Then
                s.SetValue("GL_PostToGL", OverrideNull(drUser("PostToGL"), 0), False)
                s.SetValue("GL_RequireGLAccounts", OverrideNull(drUser("RequireGLAccounts"), 0), False)
                s.SetValue("GL_TrackWIP", OverrideNull(drUser("TrackWIP"), 0), False)
                s.SetValue("GL_UseGLCompany", OverrideNull(drUser("UseGLCompany"), 0), False)
                s.SetValue("GL_RequireGLCompany", OverrideNull(drUser("RequireGLCompany"), 0), False)
                s.SetValue("GL_UseOffice", OverrideNull(drUser("UseOffice"), 0), False)
                s.SetValue("GL_RequireOffice", OverrideNull(drUser("RequireOffice"), 0), False)
                s.SetValue("GL_UseDepartment", OverrideNull(drUser("UseDepartment"), 0), False)
                s.SetValue("GL_RequireDepartment", OverrideNull(drUser("RequireDepartment"), 0), False)
                s.SetValue("GL_UseItems", OverrideNull(drUser("UseItems"), 0), False)
                s.SetValue("GL_RequireItems", OverrideNull(drUser("RequireItems"), 0), False)
                s.SetValue("GL_UseTasks", OverrideNull(drUser("UseTasks"), 0), False)
                s.SetValue("GL_RequireTasks", OverrideNull(drUser("RequireTasks"), 0), False)
                s.SetValue("GL_UseClasses", OverrideNull(drUser("UseClass"), 0), False)
                s.SetValue("GL_RequireClasses", OverrideNull(drUser("RequireClasses"), 0), False)
                s.SetValue("GL_GLClosedDate", OverrideNull(drUser("GLClosedDate")), False)
                s.SetValue("GL_FirstMonth", OverrideNull(drUser("FirstMonth"), 1), False)
                s.SetValue("GL_DefaultClassID", OverrideNull(drUser("DefaultClassID"), ""), False)
                s.SetValue("GL_FixedFeeBillingClassDetail", OverrideNull(drUser("FixedFeeBillingClassDetail"), 1), False)
                s.SetValue("GL_DefaultExpenseAccountFromItem", OverrideNull(drUser("DefaultExpenseAccountFromItem"), 0), False)
                s.SetValue("LoggedRequireRequest", OverrideNull(drUser("RequireRequest"), 0), False)
                s.SetValue("LoggedGetItemRate", OverrideNull(drUser("GetItemRate"), 0), False)
                s.SetValue("SendAssignmentEmail", OverrideNull(drUser("SendAssignmentEmail"), 0), False)
                s.SetValue("RequireMasterTask", OverrideNull(drUser("RequireMasterTask"), 0), False)
                s.SetValue("RequireTimeDetails", OverrideNull(drUser("RequireTimeDetails"), 0), False)
                s.SetValue("UseMilitaryTime", OverrideNull(drUser("UseMilitaryTime"), 0), False)
                s.SetValue("LoggedCustomizations", OverrideNull(drUser("Customizations")), False)
                s.SetValue("SystemEmail", OverrideNull(drUser("SystemEmail")), False)
                s.SetValue("ForceSystemAsFrom", OverrideNull(drUser("ForceSystemAsFrom"), 0), False)
                s.SetValue("UseCompanyFolders", OverrideNull(drUser("UseCompanyFolders"), 0), False)
                s.SetValue("UseContactFolders", OverrideNull(drUser("UseContactFolders"), 0), False)
                s.SetValue("UseLeadFolders", OverrideNull(drUser("UseLeadFolders"), 0), False)
                s.SetValue("UseActivityFolders", OverrideNull(drUser("UseActivityFolders"), 0), False)
                s.SetValue("UseOppFolders", OverrideNull(drUser("UseOppFolders"), 0), False)
                s.SetValue("RestrictToGLCompany", OverrideNull(drUser("RestrictToGLCompany"), 0), False)
                s.SetValue("ShowICTSetup", OverrideNull(drUser("ShowICTSetup"), 0), False)
                s.SetValue("MultiCompanyClosingDate", OverrideNull(drUser("MultiCompanyClosingDate"), 0), False)
                s.SetValue("MultiCurrency", OverrideNull(drUser("MultiCurrency"), 0), False)
                s.SetValue("AllowTransferDate", OverrideNull(drUser("AllowTransferDate"), 1), False)
                s.SetValue("UseBillingTitles", OverrideNull(drUser("UseBillingTitles"), 0), False)
            End If

            ' Customizations come from the preference row, not the user row. When no preference
            ' row came back, drUser is Nothing, the list is "", and LoadSecurity skips
            ' customization rights.
            msCustomizations = If(drUser Is Nothing, "", OverrideNull(drUser("Customizations")))
            ' Unlike the other queries, no RemoveParameters call precedes this one, so whatever
            ' parameters d still holds from the preference query go with it.
            Dim dt As DataTable = d.ExecuteDataTable("sptStringCompanyGetList")
            Dim sly2 As New DBSession
            ' Each string row yields three keys in the "strings" session, e.g. StringID "Job"
            ' gives LangS_Job, LangP_Job and LangDD_Job. The session is saved even when the query
            ' returns no rows.
            sly2.Load("strings", UserKey, False)
            If d.Populated Then
                For Each dr As DataRow In dt.Rows
                    sly2.SetValue("LangS_" & OverrideNull(dr("StringID")), OverrideNull(dr("StringSingular")), True)
                    sly2.SetValue("LangP_" & OverrideNull(dr("StringID")), OverrideNull(dr("StringPlural")), True)
                    sly2.SetValue("LangDD_" & OverrideNull(dr("StringID")), OverrideNull(dr("StringDropDown")), True)
                Next
            End If
            sly2.Save()
            dt.Dispose()

            ' LoadSecurity reads s.ProductVersion and s.UserKey from this session and saves its
            ' own "rights" session, while s itself is saved two steps later.
            LoadSecurity(s, lSecurityGroupKey, bAdmin, bClientLogin)

            ' Drops the application-wide entry stored under "menu" plus the user key, e.g.
            ' "menu34", so an entry built before these rights were loaded is not reused.
            HttpContext.Current.Application.Remove("menu" & UserKey)

            s.Save()

        End Sub

        ''' <summary>
        ''' Builds the "rights" session in two passes: first the group's base set ("client" or
        ''' "admin"), then one query per customization named in msCustomizations. Later passes
        ''' overwrite earlier values for the same RightID, so customization results win over the
        ''' base set, and among customizations the last one listed wins.
        ''' </summary>
        Private Sub LoadSecurity(ByRef s As DBSession, ByVal lSecurityGroupKey As Long, ByVal bAdmin As Boolean, ByVal bClientLogin As Boolean)
            Dim dv As DataView
            Dim secLogin As DBSession
            Dim drv As DataRowView
            Dim sCustomization As String
            Dim sType As String
            If bClientLogin Then
                sType = "client"
            Else
                sType = "admin"
            End If
            Dim sProduct As String = s.ProductVersion

            'Load all rights available
            secLogin = New DBSession
            ' The entity fields are set directly instead of calling Load, so the values saved come
            ' from the queries below.
            secLogin.msEntity = "rights"
            secLogin.mlEntityKey = s.UserKey
            d.RemoveParameters(False)
            d.AddParameter("@EntityType", "Security Group", 0, 0)
            d.AddParameter("@EntityKey", lSecurityGroupKey, 0, 0)
            d.AddParameter("@RightGroup", DBNull.Value, 0, 0)
            d.AddParameter("@SetGroup", sType, 0, 0)
            d.AddParameter("@UserKey", s.UserKey, 0, 0)
            dv = d.ExecuteDataView("spSecurityGetRights")
            If d.Populated Then

                For Each drv In dv
                    ' For product version "CPM", a right whose CPM column is 0 or null is denied
                    ' even for administrators. Otherwise a right is granted when Allowed is 1 or
                    ' the user is an administrator; e.g. non-CPM, Allowed 0 and bAdmin True gives
                    ' True.
                    If sProduct = "CPM" And OverrideNull(drv("CPM"), 0) = 0 Then
                        secLogin.SetValue(drv("RightID"), False, False)
                    Else
                        If drv("Allowed") = 1 Or bAdmin Then ' Need to use OR not AND as was being set to true if you were in the System group even if you were not an administrator.
                            secLogin.SetValue(drv("RightID"), True, False)
                        Else
                            secLogin.SetValue(drv("RightID"), False, False)
                        End If
                    End If
                Next
            End If

            ' msCustomizations is a "|"-separated list, e.g. "A|B" runs the query twice, with
            ' @SetGroup "A" and then "B".
            If msCustomizations.Length > 0 Then

                For Each sCustomization In Split(msCustomizations, "|")
                    d.RemoveParameters(False)
                    d.AddParameter("@EntityType", "Security Group", 0, 0)
                    d.AddParameter("@EntityKey", lSecurityGroupKey, 0, 0)
                    d.AddParameter("@RightGroup", DBNull.Value, 0, 0)
                    d.AddParameter("@SetGroup", sCustomization, 0, 0)
                    d.AddParameter("@UserKey", s.UserKey, 0, 0)
                    dv = d.ExecuteDataView("spSecurityGetRights")
                    If d.Populated Then
                        ' The Customizations_ flag is set only when the set returned rows. Each
                        ' right in the set takes its own Allowed value with no administrator
                        ' override, so a customization can deny a right that the admin rule
                        ' granted above.
                        secLogin.SetValue("Customizations_" & sCustomization, True, False)
                        For Each drv In dv
                            secLogin.SetValue(drv("RightID"), DBBool(drv("Allowed")), False)
                        Next
                    End If
                Next
            End If

            secLogin.Save()
        End Sub


        ''' <summary>
        ''' Needs only a CompanyKey parameter and returns LargeLogo as LogoName, or "" when no
        ''' preference row exists. It writes to response directly instead of data.
        ''' </summary>
        Public Function getCompanyLoginSettings(ByVal request As ASObject) As ASObject

            initRequest(request, False, False)
            Dim dr As DataRow


            d.RemoveParameters(False)
            d.AddParameter("@CompanyKey", parms("CompanyKey"), 0, 0)
            dr = d.ExecuteDataRow("sptPreferenceGetPhotos")

            response("LogoName") = If(dr Is Nothing, "", OverrideNull(dr("LargeLogo")))

            setEndTime()

            Return response

        End Function


        ''' <summary>
        ''' Looks up the user by ID; when the row has an email address, it mails that address the
        ''' decrypted stored password, or a notice that none is set, plus a login link. An unknown
        ''' user ID gives an ErrorString, while a user without an email address gets no mail and no
        ''' error.
        ''' </summary>
        Public Function sendPassword(ByVal request As ASObject) As ASObject
            Dim drUser, drComp As DataRow
            Dim s As String
            Dim msMailer As SMTP
            Dim currentContext As HttpContext = HttpContext.Current

            initRequest(request, False, False)

            msUserID = parms("UserID")

            If Len(msUserID) = 0 Then
                data("ErrorString") = "You must enter a User ID"
                Return response
            End If


            Dim bShowRegister As Boolean = False

            Dim siteURL As String = ""
            Dim oFunctions As New Functions

            siteURL = currentContext.Request.Url.Host

            If InStr(siteURL, ".evrebex.com") > 0 Then
                bShowRegister = True
            End If


            d.AddParameter("@UserID", msUserID, 0, 0)
            drUser = d.ExecuteDataRow("sptUserGetByID")
            If d.Populated Then
                ' The company used is the owner company when OwnerCompanyKey is set, otherwise the
                ' user's own CompanyKey. Its key chooses the mail settings and goes into the link
                ' as CK.
                drComp = oFunctions.GetCompanyRow(OverrideNull(drUser("OwnerCompanyKey"), drUser("CompanyKey")))
                mlRequestCompanyKey = OverrideNull(drComp("CompanyKey"), 0)

                Dim sLocation As String
                sLocation = "http://" & currentContext.Request.Url.Host & currentContext.Request.ApplicationPath
                sLocation = EndsWith(sLocation, "/")
                If OverrideNull(drUser("Email")).Length > 0 Then
                    msMailer = New SMTP(OverrideNull(drComp("CompanyKey"), 0))
                    With msMailer
                        .AddTo(drUser("Email"), "")
                        .Subject = "Missing Password"
                        ' The sender is the user's own address, so the message goes from and to
                        ' the same mailbox.
                        .From = drUser("Email")
                        Dim sPassword As String = OverrideNull(drUser("Password"))
                        If sPassword.Length > 0 Then
                            ' s starts as Nothing, and &= treats Nothing as an empty string, so
                            ' the first append simply begins the body.
                            s &= "Your password is " & Decrypt(sPassword, True, False) & vbCrLf
                        Else
                            s &= "Your password has not been set, please contact your administrator." & vbCrLf
                        End If
                        s &= "Please go to " & sLocation & "default.aspx?CK=" & mlRequestCompanyKey & " to log in to the system."
                        .Body = s
                        msMailer.SendMail()
                    End With
                End If
            Else
                data("ErrorString") = "The User ID was not found on file"

            End If

            setEndTime()
            Return response

        End Function


        Public Function getSystemMessages(ByVal request As ASObject) As ASObject

            If Not initRequest(request, True, False) Then Return response

            d.RemoveParameters(False)
            d.AddParameter("@UserKey", userKey, 0, 0)
            d.AddParameter("@PlainOnly", 0, 0, 0)

            addTable(d.ExecuteDataTable("sptSystemMessageGetOpen"), "table", "")
            setEndTime()

            Return response

        End Function

        ''' <summary>
        ''' Writes session changes from the client back for any entity except "rights". That entity
        ''' is matched case-insensitively and refused, so rights are never written through this
        ''' method.
        ''' </summary>
        Public Function saveSessionValues(ByVal request As ASObject) As ASObject

            If Not initRequest(request, True, False) Then Return response
            Dim sEntity As String = OverrideBlank(parms("Entity"))
            ' EntityKey defaults to 0 when blank. It is converted with CLng only on the per-item
            ' path, so a non-numeric key throws there but is passed through unchanged when saveAll
            ' is set.
            Dim sEntityKey As String = OverrideBlank(parms("EntityKey"), 0, "")
            Dim saveAll As Boolean = OverrideBlank(parms("saveAll"), False, "")
            If String.Compare(sEntity, "rights", True) = 0 Then Return setResponse()


            ' With saveAll, the Data string is sent whole to sptSessionUpdate. Otherwise the
            ' stored session is loaded, only the keys in UpdatedItems are overwritten, and the
            ' session is saved.
            If saveAll Then
                d.RemoveParameters(False)
                d.AddParameter("@Entity", sEntity, 0, 0)
                d.AddParameter("@EntityKey", sEntityKey, 0, 0)
                d.AddParameter("@Data", OverrideBlank(parms("Data")), 0, 0)
                d.ExecNonQuery("sptSessionUpdate")
            Else
                Dim sessionItems As ASObject = CType(parms("UpdatedItems"), ASObject)
                ' A missing or empty UpdatedItems object saves nothing and still returns a normal
                ' response.
                If sessionItems IsNot Nothing Then
                    If sessionItems.count > 0 Then
                        Dim sItems As New DBSession
                        With sItems
                            .Load(sEntity, CLng(sEntityKey), False)
                            For Each entry As DictionaryEntry In sessionItems
                                .SetValue(entry.Key, entry.Value, False)
                            Next
                            .Save()
                        End With
                    End If
                End If
            End If

            Return setResponse()
        End Function


    End Class
End Namespace
