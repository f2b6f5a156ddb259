' Provides list-building and conversion helpers for a partial Functions class: office and
' department drop-down markup built from stored procedure results, text for negative posting error
' codes, a per-user GL company restriction lookup, time-zone conversions, a calendar time-zone
' migration, and culture and font lists for selection controls. Every time-zone method shares the
' tzs table and fills it on first use through LoadTimeZones, so callers need no setup call.
' ToLocalTime combines getTimeZoneDelta with a call to itself to move a time from an organizer's
' zone into a viewer's zone. Each database-backed method calls d.RemoveParameters(False), then
' adds its parameters, then executes.
Imports System
Imports System.Data
Imports System.Math
Imports System.Web.Mail
Imports System.Web.HttpContext
Imports System.Convert
Imports Microsoft.VisualBasic.Strings
Imports WebsitesScreenshot


Partial Public Class Functions
    ''' <summary>
    ''' Cache of Win32TimeZone objects keyed by their Index. It stays Nothing until a time-zone
    ''' method first needs it, and each LoadTimeZones call replaces it with a new table.
    ''' </summary>
    Dim tzs As Hashtable

#Region " Office "


    ''' <summary>
    ''' The company key, user key and restriction flag all come from the session. The GL company key
    ''' and search mode are used only on the restricted path, because the unrestricted call passes
    ''' just the company key, active flag, prompt and office key.
    ''' </summary>
    Function GetOfficeDD(ByRef s As DBSession, Optional ByVal Active As Integer = 1, Optional ByVal PromptText As String = "", Optional ByVal OfficeKey As Long = 0, Optional ByVal glCompanyKey As Long = 0, Optional ByVal searchMode As String = "reports") As String

        Dim lCompanyKey As Long = s.CompanyKey
        Dim lUserKey As Long = s.UserKey
        Dim bRestrictToGLCompany As Boolean = s.RestrictToGLCompany

        ' make sure to return the list of related data if restricted
        If Not bRestrictToGLCompany Then
            ' Delegates to the overload that takes a company key, so glCompanyKey and searchMode
            ' are dropped here.
            Return GetOfficeDD(lCompanyKey, Active, PromptText, OfficeKey)
        Else

            d.RemoveParameters(False)
            ' All six values go to sptOfficeRestrictGetList, so the procedure can filter by the
            ' user's GL company access as well as by company and active state.
            d.AddParameter("@CompanyKey", lCompanyKey, 0, 0)
            d.AddParameter("@Active", Active, 0, 0)
            d.AddParameter("@OfficeKey", OfficeKey, 0, 0)
            d.AddParameter("@GLCompanyKey", glCompanyKey, 0, 0)
            d.AddParameter("@UserKey", lUserKey, 0, 0)
            d.AddParameter("@SearchMode", searchMode, 0, 0)
            ' The rows are turned into an option list with OfficeName as the text and OfficeKey as
            ' the value, and OfficeKey is then marked as selected. OfficeKey is also passed to the
            ' procedure above as a parameter.
            Return u.DDSetSelected(u.DDBuildDropDown(d.ExecuteDataView("sptOfficeRestrictGetList"), "OfficeName", "OfficeKey", PromptText), OfficeKey)
        End If

    End Function


#End Region

#Region " Department "

    ''' <summary>
    ''' Has no session-based restriction: the list depends only on the company, the active flag and
    ''' the department key. The department key is sent to sptDepartmentGetList and is also marked as
    ''' the selected entry.
    ''' </summary>
    Function GetDepartmentDD(ByVal CompanyKey As Long, Optional ByVal Active As Integer = 1, Optional ByVal PromptText As String = "", Optional ByVal DepartmentKey As Long = 0) As String
        d.RemoveParameters(False)
        d.AddParameter("@CompanyKey", CompanyKey, 0, 0)
        d.AddParameter("@Active", Active, 0, 0)
        d.AddParameter("@DepartmentKey", DepartmentKey, 0, 0)
        Return u.DDSetSelected(u.DDBuildDropDown(d.ExecuteDataView("sptDepartmentGetList"), "DepartmentName", "DepartmentKey", PromptText), DepartmentKey)
    End Function


#End Region

    ''' <summary>
    ''' Maps a posting result code to user-facing text. Codes above zero mean success and give an
    ''' empty string. Cross-entity codes (-102, -103, -200 to -205, -300 to -305, -350, -351 and
    ''' -10300 to -10305) are checked first, whatever the entity. Any other code is looked up in the
    ''' table for sEntity, where the same number can mean different things; for example, -16 is an
    ''' overapplied invoice for INVOICE but an invalid discount account for VOUCHER.
    ''' </summary>
    Function GetPostingErrorMessage(sEntity As String, iErrNumber As Integer, sGLCLosedDate As String) As String

        ' Zero is not caught here. It falls through both selects to the entity's generic "There
        ' was a problem" message.
        If iErrNumber > 0 Then Return ""

        ' Only the -100 messages use the closing date, so an empty date is replaced with a generic
        ' phrase that is appended after "earlier than ".
        If Len(sGLCLosedDate) = 0 Then sGLCLosedDate = " the GL closing date"

        Select Case iErrNumber
            Case -10305 : Return "The GL Company for the JE Due From GL Account is invalid (used in Inter Company Transactions)"
            Case -10304 : Return "The GL Company for the JE Due To GL Account is invalid (used in Inter Company Transactions)"
            Case -10303 : Return "The GL Company for the AR Due From GL Account is invalid (used in Inter Company Transactions)"
            Case -10302 : Return "The GL Company for the AR Due To GL Account is invalid (used in Inter Company Transactions)"
            Case -10301 : Return "The GL Company for the AP Due From GL Account is invalid (used in Inter Company Transactions)"
            Case -10300 : Return "The GL Company for the AP Due To GL Account is invalid (used in Inter Company Transactions)"
            Case -351 : Return "The realized gain/loss account is invalid (used in Multi Currency Transactions)"
            Case -350 : Return "The rounding account is invalid (used in Multi Currency Transactions)"
            Case -305 : Return "The JE Due From GL Account is invalid (used in Inter Company Transactions)"
            Case -304 : Return "The JE Due To GL Account is invalid (used in Inter Company Transactions)"
            Case -303 : Return "The AR Due From GL Account is invalid (used in Inter Company Transactions)"
            Case -302 : Return "The AR Due To GL Account is invalid (used in Inter Company Transactions)"
            Case -301 : Return "The AP Due From GL Account is invalid (used in Inter Company Transactions)"
            Case -300 : Return "The AP Due To GL Account is invalid (used in Inter Company Transactions)"
            Case -205 : Return "The record cannot be posted because of a Closing Date of a Target GL Company on a line"
            Case -204 : Return "One of the GL accounts used is a rollup account"
            Case -203 : Return "A GL transaction is missing a Class"
            Case -202 : Return "A GL transaction is missing a Department"
            Case -201 : Return "A GL transaction is missing an Office"
            Case -200 : Return "A GL transaction is missing a Company"
            Case -103 : Return "A problem occurred with an inter company transaction. Double check the GL companies entered on your transactions"
            Case -102 : Return "The General Ledger is not balanced"

            ' Reached only for codes that are not in the shared list above. The entity name is
            ' compared in upper case, so "invoice" and "Invoice" both match. An entity name that
            ' is not listed matches no case, and the function then ends without an explicit
            ' Return, which gives Nothing.
            Case Else
                Select Case UCase(sEntity)

                    Case "INVOICE"
                        Select Case iErrNumber
                            Case -16 : Return "The invoice is overapplied"
                            Case -15 : Return "The invoice number is missing"
                            Case -14 : Return "The currencies on the invoice and the AR account do not match"
                            Case -13 : Return "There is no prebilled accrual account"
                            Case -12 : Return "There is no accrued cost account"
                            Case -11 : Return "You selected to track over/under standard sales and did not specify an over under account for labor and expense"
                            Case -10 : Return "You selected to accrue cost to item expense accounts, but an expense account is missing"
                            Case -9 : Return "You selected to post to sales using detail and not all detail items are set up to point to GL accounts"
                            Case -8 : Return "Checks were selected for prepayment that do not have an Unapplied Cash Account specified"
                            Case -7 : Return "There is no account for sales taxes other than Sales Tax 1 and 2"
                            Case -6 : Return "There is no GL account for sales tax 2"
                            Case -5 : Return "There is no GL account for sales tax 1"
                            Case -4 : Return "There was an advance billing amount specified, but there is no advance billing account"
                            Case -3 : Return "A line is missing a GL account"
                            Case -2 : Return "The header is missing a GL account"
                            Case -1 : Return "You can not post an invoice which is not approved"
                            Case -101 : Return "This invoice has already been posted"
                            Case -100 : Return "You can not post an invoice earlier than " & sGLCLosedDate

                            Case -10002 : Return "The GL Company for the GL account on the header is invalid"
                            Case -10003 : Return "The GL Company for the GL account on a line is invalid"
                            Case -10004 : Return "The GL Company for the advance billing account is invalid"
                            Case -10005 : Return "The GL Company for the sales tax 1 account is invalid"
                            Case -10006 : Return "The GL Company for the sales tax 2 account is invalid"
                            Case -10007 : Return "The GL Company for a sales tax account is invalid"
                            Case -10008 : Return "The GL Company for an Unapplied Cash Account is invalid"
                            Case -10009 : Return "The GL Company for an item sales account is invalid (post to sales using detail)"
                            Case -10010 : Return "The GL Company for an item expense account is invalid"
                            Case -10011 : Return "The GL Company for an over under account for labor and expense is invalid"
                            Case -10012 : Return "The GL Company for an accrued cost account in invalid"
                            Case -10013 : Return "The GL Company for a prebilled accrual account is invalid"

                            Case Else : Return "There was a problem posting the invoice"
                        End Select

                    Case "VOUCHER"
                        ' Voucher codes are numbered differently from invoice codes. Voucher has
                        ' no -1 entry, and its -17 maps to the overapplied message that invoices
                        ' report as -16.
                        Select Case iErrNumber
                            Case -17 : Return "The invoice is overapplied"
                            Case -16 : Return "The discount account is invalid"
                            Case -15 : Return "The currencies on the invoice and the AP account do not match"
                            Case -14 : Return "There are some prepayments and some vendor invoices are not posted"
                            Case -13 : Return "A posting date is missing"
                            Case -12 : Return "The sales tax rate (2) is missing a GL account"
                            Case -11 : Return "The sales tax rate is missing a GL account"
                            Case -10 : Return "An unapplied account is missing on a prepayment for a Prepayment Accrual reversal"
                            Case -9 : Return "An item is missing a sales account on a Prebilled Order Accrual"
                            Case -8 : Return "An item is missing an expense account on a Prebilled Order Accrual"
                            Case -7 : Return "The Media Accrual Account (Asset) is missing in System Setup/Control Accounts"
                            Case -6 : Return "The Production Expense Account (Asset) is missing in System Setup/Control Accounts"
                            Case -5 : Return "The Accrued Cost Account (Expense) is missing in System Setup/Control Accounts"
                            Case -4 : Return "The Prebilled Accrual Account is missing in System Setup/Control Accounts"
                            Case -3 : Return "A line is missing a GL account"
                            Case -2 : Return "The header is missing a GL account"
                            Case -101 : Return "This invoice has already been posted"
                            Case -100 : Return "You can not post an invoice earlier than " & sGLCLosedDate

                            Case -10002 : Return "The GL Company for the GL account on the header is invalid"
                            Case -10003 : Return "The GL Company for the GL account on a line is invalid"
                            Case -10004 : Return "The GL Company for the Prebilled Accrual Account is invalid"
                            Case -10005 : Return "The GL Company for the Accrued Cost Account (Expense) is invalid"
                            Case -10006 : Return "The GL Company for the Production Expense Account (Asset) is invalid"
                            Case -10007 : Return "The GL Company for the Media Accrual Account (Asset) is invalid"
                            Case -10008 : Return "The GL Company for an expense account of an item is invalid (Prebilled Order Accrual)"
                            Case -10009 : Return "The GL Company for a sales account of an item is invalid (Prebilled Order Accrual)"
                            Case -10010 : Return "The GL Company for an unapplied account of a prepayment is invalid (Prepayment Accrual reversal)"
                            Case -10011 : Return "The GL Company for the account of the sales tax rate is invalid"
                            Case -10012 : Return "The GL Company for the account of the sales tax rate (2) is invalid"

                            Case Else : Return "There was a problem posting the invoice"
                        End Select

                    Case "RECEIPT"
                        ' Receipt, payment and journal GL company codes start at -10001, while
                        ' invoice and voucher codes start at -10002.
                        Select Case iErrNumber
                            Case -1 : Return "A GL Account is required on the header in order to post the transaction"
                            Case -2 : Return "A GL Account is required on a detail line in order to post the transaction"
                            Case -3 : Return "The Prepay account is invalid"
                            Case -100 : Return "You can not post a receipt earlier than " & sGLCLosedDate
                            Case -101 : Return "This receipt has already been posted"
                            Case -104 : Return "This receipt is applied to unposted invoices where Opening Transaction is set"

                            Case -10001 : Return "The GL company for the GL Account on the header is invalid"
                            Case -10002 : Return "The GL company for the GL Account on a detail line is invalid"
                            Case -10003 : Return "The GL Company for the Prepay account is invalid"
                            Case Else : Return "There was a problem posting the receipt"
                        End Select

                    Case "PAYMENT"
                        Select Case iErrNumber
                            Case -1 : Return "A GL Account is required for the header"
                            Case -2 : Return "A GL Account is missing on a detail line"
                            Case -3 : Return "You have specified discounts on the payment, but there is no discount account specified"
                            Case -4 : Return "You have not applied the entire payment and there is no unapplied payment account"
                            Case -5 : Return "The check number is required before posting"
                            Case -100 : Return "You can not post a payment earlier than " & sGLCLosedDate
                            Case -101 : Return "This payment has already been posted"
                            Case -104 : Return "This payment is applied to unposted invoices where Opening Transaction is set"

                            Case -10001 : Return "The GL Company for the GL Account on the header is invalid"
                            Case -10002 : Return "The GL Company for the GL Account on a detail line is invalid"
                            Case -10003 : Return "The GL Company for the discount account is invalid"
                            Case -10004 : Return "The GL Company for the unapplied payment account is invalid"
                            Case Else : Return "There was a problem posting the payment"
                        End Select

                    Case "GENJRNL"
                        Select Case iErrNumber
                            Case -1 : Return "GL Accounts are required"
                            Case -100 : Return "You can not post a journal entry earlier than " & sGLCLosedDate
                            Case -101 : Return "This journal entry has already been posted"

                            Case -10001 : Return "The GL company for a GL Account is invalid"
                            Case Else : Return "There was a problem posting the journal entry"
                        End Select

                End Select
        End Select

    End Function

    ''' <summary>
    ''' Reads the RestrictToGLCompany preference of the company that owns the user. The company is
    ''' the user's OwnerCompanyKey when it is set, and otherwise the user's CompanyKey. ISNULL turns
    ''' a missing preference value into 0.
    ''' </summary>
    Function restrictToGLCompany(userKey As Long) As Boolean

        Dim ssql As String = "Select ISNULL(RestrictToGLCompany, 0) as restrictToGLCompany "

        ssql &= " from tUser u (nolock) "

        ssql &= " inner join tPreference p (nolock) on p.CompanyKey = ISNULL(u.OwnerCompanyKey, u.CompanyKey)"

        ' userKey is a Long, so the concatenated text is always a plain integer literal.
        ssql &= " Where u.UserKey = " & userKey

        d.RemoveParameters(False)

        Dim iret As Integer = d.ExecScalar(Data.CommandType.Text, ssql)

        ' Only a scalar of exactly 1 counts as restricted. Zero or any other value returns False.
        If iret = 1 Then Return True
        Return False

    End Function

#Region "Time Zone"
    ''' <summary>
    ''' Converts dteTime into the zone given by TimeZoneIndex. When a different organizer zone is
    ''' given (an index of 0 or more), the time is first converted in the organizer's zone and then
    ''' shifted by the offset difference between the two zones. An index that is not in the cache
    ''' returns dteTime unchanged.
    ''' </summary>
    Public Function ToLocalTime(ByVal dteTime As DateTime, ByVal TimeZoneIndex As Integer, Optional ByVal organizerTimeZoneIndex As Integer = -1, Optional daylightCheckDate As DateTime = #1/1/1900#) As DateTime
        If tzs Is Nothing Then LoadTimeZones()

        If organizerTimeZoneIndex >= 0 And organizerTimeZoneIndex <> TimeZoneIndex Then
            ' The 1/1/1900 default means no check date was supplied. In that case the
            ' daylight-saving state for both zones is judged at dteTime itself.
            If daylightCheckDate = #1/1/1900# Then daylightCheckDate = dteTime
            Dim utcDelta As TimeSpan = getTimeZoneDelta(daylightCheckDate, organizerTimeZoneIndex, TimeZoneIndex)
            If utcDelta.Ticks <> 0 Then
                ' The recursive call omits the organizer index, so it takes the direct path and
                ' cannot recurse again. For example, if the organizer offset is -5h and the viewer
                ' offset is +1h on the check date, the delta is +6h and is added to the
                ' organizer-local result. When the delta is zero, this branch is skipped and the
                ' direct conversion below is used.
                Return ToLocalTime(dteTime, organizerTimeZoneIndex).Add(utcDelta)
            End If
        End If

        Dim tz As Win32TimeZone
        If tzs.ContainsKey(TimeZoneIndex) Then
            tz = CType(tzs(TimeZoneIndex), Win32TimeZone)
        Else
            Return dteTime
        End If

        Dim ret As DateTime = tz.ToLocalTime(dteTime)

        tz = Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Returns the offset of zone 2 minus the offset of zone 1 at dte. Each zone uses its
    ''' DaylightOffset when its IsDaylightSavingTime(dte) is true, and its StandardOffset otherwise.
    ''' For example, if zone 1 gives -4h (daylight) and zone 2 gives +0h (standard), the result is
    ''' +4h.
    ''' </summary>
    Public Function getTimeZoneDelta(ByVal dte As DateTime, ByVal timeZoneIndex1 As Integer, ByVal timeZoneIndex2 As Integer) As TimeSpan
        If tzs Is Nothing Then LoadTimeZones()

        Dim tz1 As Win32TimeZone
        If tzs.ContainsKey(timeZoneIndex1) Then
            tz1 = CType(tzs(timeZoneIndex1), Win32TimeZone)
        Else
            ' An unknown index on either side gives a zero delta, so ToLocalTime then falls back
            ' to the direct conversion.
            Return New TimeSpan(0)
        End If

        Dim tz2 As Win32TimeZone
        If tzs.ContainsKey(timeZoneIndex2) Then
            tz2 = CType(tzs(timeZoneIndex2), Win32TimeZone)
        Else
            Return New TimeSpan(0)
        End If

        Dim tz1Offset, tz2Offset As TimeSpan
        ' The same dte is tested against both zones. Each zone decides its own daylight state, so
        ' the result changes on dates where one zone has switched and the other has not.
        If tz1.IsDaylightSavingTime(dte) Then
            tz1Offset = tz1.DaylightOffset
        Else
            tz1Offset = tz1.StandardOffset
        End If
        If tz2.IsDaylightSavingTime(dte) Then
            tz2Offset = tz2.DaylightOffset
        Else
            tz2Offset = tz2.StandardOffset
        End If

        Return tz2Offset - tz1Offset
    End Function

    ''' <summary>
    ''' An unknown index returns the input time unchanged.
    ''' </summary>
    Public Function ToUTCTime(ByVal dteTime As DateTime, ByVal TimeZoneIndex As Integer) As DateTime
        If tzs Is Nothing Then LoadTimeZones()

        Dim tz As Win32TimeZone
        If tzs.ContainsKey(TimeZoneIndex) Then
            tz = CType(tzs(TimeZoneIndex), Win32TimeZone)
        Else
            Return dteTime
        End If

        ' The daylight flag is computed from dteTime, so the conversion uses whichever offset the
        ' zone reports as in effect at that time.
        Dim ret As DateTime = tz.ToUniversalTime(dteTime, tz.IsDaylightSavingTime(dteTime))

        tz = Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Returns "???" for an unknown index. The name is computed for the current moment, so it
    ''' reflects today's daylight state and not any particular event date.
    ''' </summary>
    Public Function TimeZoneName(ByVal TimeZoneIndex As Integer) As String
        If tzs Is Nothing Then LoadTimeZones()

        Dim tz As Win32TimeZone
        If tzs.ContainsKey(TimeZoneIndex) Then
            tz = CType(tzs(TimeZoneIndex), Win32TimeZone)
        Else
            Return "???"
        End If

        Return tz.GetNameLocalTime(Now())
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown index, so callers have to test the result before using it.
    ''' </summary>
    Public Function TimeZone(ByVal TimeZoneIndex As Integer) As Win32TimeZone
        If tzs Is Nothing Then LoadTimeZones()

        If tzs.ContainsKey(TimeZoneIndex) Then Return CType(tzs(TimeZoneIndex), Win32TimeZone) Else Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the cache from TimeZones.GetTimeZones(). When several zones share an Index, the
    ''' first one listed is kept and the rest are skipped, which keeps Hashtable.Add from throwing
    ''' on a duplicate key.
    ''' </summary>
    Public Sub LoadTimeZones()
        tzs = New Hashtable
        Dim tz As Win32TimeZone
        For Each tz In TimeZones.GetTimeZones()
            If Not tzs.ContainsKey(tz.Index) Then tzs.Add(tz.Index, tz)
        Next
    End Sub


#End Region

    ''' <summary>
    ''' Moves a user's calendar events from one zone to another, one calendar year at a time, from
    ''' the current year through the latest year returned by sptCalendarGetUserLatest. If that year
    ''' is earlier than the current year, the loop runs no times.
    ''' </summary>
    Public Sub ChangeTimeZoneCalendarEvents(UserKey As Long, OldTimeZoneIndex As Integer, NewTimeZoneIndex As Integer)
        d.RemoveParameters(False)
        d.AddParameter("@UserKey", UserKey, 0, 0)
        Dim dr As DataRow = d.ExecuteDataRow("sptCalendarGetUserLatest")
        ' When LatestYear is null, Now.Year is supplied as the alternative, which limits the work
        ' to the current year.
        Dim iLatestYear As Integer = CInt(u.OverrideNull(dr("LatestYear"), Now.Year))
        ' Called unconditionally, so the cache is rebuilt here even if it is already loaded.
        LoadTimeZones()
        Dim tz1 As Win32TimeZone = TimeZone(OldTimeZoneIndex)
        Dim tz2 As Win32TimeZone = TimeZone(NewTimeZoneIndex)
        ' If either zone index is unknown, the method returns before any update, and no events are
        ' changed.
        If IsNothing(tz1) Or IsNothing(tz2) Then Return

        ' For example, if the latest year is two years past the current year, three updates run.
        ' The first starts today, so past events in the current year are not sent, and the other
        ' two start on 1 January.
        For iYear As Integer = Now().Year To iLatestYear
            Dim dtStart As DateTime

            If iYear = Now().Year Then
                dtStart = Today
            Else
                dtStart = "1/1/" & iYear.ToString
            End If

            'Calculate the offset changes
            Dim dtl1 As System.Globalization.DaylightTime
            Dim dtl2 As System.Globalization.DaylightTime
            Dim d1DSTStart As Date
            Dim d1DSTEnd As Date
            Dim d2DSTStart As Date
            Dim d2DSTEnd As Date

            ' Each zone's daylight start and end are taken for this specific year, because
            ' transition dates vary from year to year.
            dtl1 = tz1.GetDaylightChanges(iYear)
            If Not IsNothing(dtl1) Then
                With dtl1
                    d1DSTStart = .Start
                    d1DSTEnd = .End
                End With
            Else
                ' When GetDaylightChanges gives Nothing, both the start and the end are set to
                ' 1/1/1900, so the zone is sent with the same date for both.
                d1DSTStart = "1/1/1900"
                d1DSTEnd = "1/1/1900"
            End If

            dtl2 = tz2.GetDaylightChanges(iYear)
            If Not IsNothing(dtl2) Then
                With dtl2
                    d2DSTStart = .Start
                    d2DSTEnd = .End
                End With
            Else
                d2DSTStart = "1/1/1900"
                d2DSTEnd = "1/1/1900"
            End If

            'Update the event by GMT
            d.RemoveParameters(False)
            d.AddParameter("@UserKey", u.DBValue(UserKey), 0, 0)
            d.AddParameter("@StartDate", u.DBValue(dtStart), 0, 0)
            ' Offsets are sent as whole minutes through TotalMinutes; for example, a
            ' StandardOffset of -5h becomes -300. Both the standard and the daylight value of each
            ' zone are sent, so the procedure receives both zones' offsets and daylight periods
            ' for the year.
            d.AddParameter("@OldStdOffset", u.DBValue(tz1.StandardOffset.TotalMinutes), 0, 0)
            d.AddParameter("@OldDaylightOffset", u.DBValue(tz1.DaylightOffset.TotalMinutes), 0, 0)
            d.AddParameter("@NewStdOffset", u.DBValue(tz2.StandardOffset.TotalMinutes), 0, 0)
            d.AddParameter("@NewDaylightOffset", u.DBValue(tz2.DaylightOffset.TotalMinutes), 0, 0)
            d.AddParameter("@OldDaylightStart", u.DBValue(d1DSTStart), 0, 0)
            d.AddParameter("@OldDaylightEnd", u.DBValue(d1DSTEnd), 0, 0)
            d.AddParameter("@NewDaylightStart", u.DBValue(d2DSTStart), 0, 0)
            d.AddParameter("@NewDaylightEnd", u.DBValue(d2DSTEnd), 0, 0)
            ' One procedure call is made per year, each with its own start date and daylight
            ' boundaries.
            d.ExecNonQuery("sptCalendarChangeTimeZone")
        Next

    End Sub

    ''' <summary>
    ''' Builds rows for a culture picker. The data column holds the LCID, label holds the English
    ''' name, and the two pattern columns hold the culture's short date and short time formats. The
    ''' columns are created without a type, so each value is stored in a string column.
    ''' </summary>
    Public Function getCultureList() As DataTable
        Dim dt As New DataTable

        With dt
            .Columns.Add(New DataColumn("data"))
            .Columns.Add(New DataColumn("label"))
            .Columns.Add(New DataColumn("ShortDatePattern"))
            .Columns.Add(New DataColumn("TimePattern"))
        End With

        ' Mono reports no Win32 cultures; the specific cultures are the ones it has installed.
        For Each ci As System.Globalization.CultureInfo In System.Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.InstalledWin32Cultures Or Globalization.CultureTypes.SpecificCultures)
            Dim dr As DataRow = dt.NewRow
            dr("data") = ci.LCID
            dr("label") = ci.EnglishName
            dr("ShortDatePattern") = ci.DateTimeFormat.ShortDatePattern
            dr("TimePattern") = ci.DateTimeFormat.ShortTimePattern
            dt.Rows.Add(dr)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Lists the installed font family names. Each name is used as both the value and the label.
    ''' </summary>
    Public Function getFontList() As DataTable
        Dim fonts As New Drawing.Text.InstalledFontCollection
        Dim dt As New DataTable
        With dt
            .Columns.Add(New DataColumn("data"))
            .Columns.Add(New DataColumn("label"))
        End With

        For Each ff As Drawing.FontFamily In fonts.Families
            Dim dr As DataRow = dt.NewRow
            dr("data") = ff.Name
            dr("label") = ff.Name
            dt.Rows.Add(dr)
        Next
        ' The collection is disposed only after the loop, because the families are read from it.
        ' The table itself keeps only the name strings.
        fonts.Dispose()
        Return dt
    End Function

End Class
