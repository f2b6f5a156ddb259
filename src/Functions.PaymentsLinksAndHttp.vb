' Builds outbound links and service calls for the wider Functions class, and defines three helper
' types. It produces a spreadsheet ImportData formula for financial reports, loads project
' timeline tasks through a temporary key table, and stores short launch links that getUrl resolves
' later, checking expiry. The vPayment region packs a pipe-delimited request, logs it, sends it
' through HTTPService.Send, logs the reply and turns the JSON into a vPaymentResponse. KeyMap is a
' separate lookup from old keys to new keys, recorded per table.
Imports System.Web
Imports System.Text
Imports System.Web.Mail
Imports System.IO
Imports System.Drawing
Imports System.Security.Principal
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Imports System.Net
Imports System.Guid
Imports com.TheSilentGroup.Fluorine
Imports GALTEVIO.Framework.Converters

Partial Public Class Functions


	''' <summary>
	''' Returns a formula string of the form =ImportData("url&amp;Action=..."); it returns "" when
	''' Action is blank or UserKey is not positive. The Auth value encrypts "UserKey|CompanyKey",
	''' with the company taken from the loaded user record.
	''' </summary>
	Public Function getGoogleFinancialsQueryString(ByVal UserKey As Long, ByVal Action As String, ByVal Parms As ASObject) As String
		If u.OverrideBlank(Action).Length = 0 Or UserKey <= 0 Then Return ""

		Dim ses As New DBSession
		ses.Load("user", UserKey, False)
		Dim url As String
		url = u.GetAppSetting("PublicSiteAddress") & "/Services/googleFinancials.aspx?Auth=" & u.Encrypt(UserKey.ToString & "|" & ses.CompanyKey.ToString, True, False, False)

		Dim Qstr As String = "Action=" & u.OverrideBlank(Action)
		Dim asOfDate As String = u.OverrideBlank(Parms("AsOfDate"))
		' Key lists arrive pipe-separated and go out comma-separated, so "3|7" becomes "3,7".
		Dim glCoKeys As String = u.OverrideBlank(Parms("GLCompanyKeys")).Replace("|", ",")
		Dim OfficeKeys As String = u.OverrideBlank(Parms("OfficeKeys")).Replace("|", ",")
		Dim ClassKeys As String = u.OverrideBlank(Parms("ClassKeys")).Replace("|", ",")
		Dim DepartmentKeys As String = u.OverrideBlank(Parms("DepartmentKeys")).Replace("|", ",")
		Dim oneColPer As String = u.OverrideBlank(Parms("OneColumnPer"))

		Dim startDate As String = u.OverrideBlank(Parms("StartDate"))
		Dim endDate As String = u.OverrideBlank(Parms("EndDate"))
		Dim startDateList As String = u.OverrideBlank(Parms("StartDateList"))
		Dim endDateList As String = u.OverrideBlank(Parms("EndDateList"))
		Dim budgetCash As String = u.OverrideBlank(Parms("UseCashBasisAccountType"), u.OverrideBlank(Parms("CashBasis")))
		Dim budgetCashLegacy As String = u.OverrideBlank(Parms("CashBasisLegacy"))
		Dim hideZeroAccts As String = u.OverrideBlank(Parms("HideZeroAccounts"), u.OverrideBlank(Parms("HideZero")))
		Dim hideSubAccts As String = u.OverrideBlank(Parms("HideSubAccounts"))

		Dim DRStr As String = u.OverrideBlank(Parms("Range"))
		Dim budgetYear As String = u.OverrideBlank(Parms("BudgetYear"))
		Dim budgetMonth As String = u.OverrideBlank(Parms("BudgetMonth"))
		Dim GLBudgetKey As String = u.OverrideBlank(Parms("GLBudgetKey"))

		' Range is a numeric code. Codes 1 to 4 become display-mode names, code 5 ends the method
		' with a message instead of a formula, and any other value is passed through as it came
		' in.
		Select Case u.OverrideBlank(DRStr, 0, "")
			Case 1
				DRStr = "SingleRange"
				' Single-range mode uses its own date fields, replacing any StartDate and EndDate
				' passed in.
				startDate = u.OverrideBlank(Parms("SingleStartDate"))
				endDate = u.OverrideBlank(Parms("SingleEndDate"))
			Case 2
				DRStr = "Comparative"
			Case 3
				DRStr = "Monthly"
			Case 4
				DRStr = "Budget"
				' With a month, the range covers that month of the budget year (the current year
				' if none is given), so month 2 of a leap year gives 2/1/Y to 2/29/Y. Without a
				' month, the range covers the whole year, 1/1 to 12/31.
				If CInt(u.OverrideBlank(budgetMonth, -1, "")) > 0 Then
					startDate = budgetMonth & "/1/" & u.OverrideBlank(budgetYear, Now.Date.Year.ToString)
					endDate = budgetMonth & "/" & System.DateTime.DaysInMonth(u.OverrideBlank(budgetYear, Now.Year.ToString), budgetMonth).ToString & "/" & u.OverrideBlank(budgetYear, Now.Date.Year.ToString)
				Else
					startDate = "1/1/" & u.OverrideBlank(budgetYear, Now.Date.Year.ToString)
					endDate = "12/31/" & u.OverrideBlank(budgetYear, Now.Date.Year.ToString)
				End If
			Case 5
				Return "Custom Layouts not supported"
		End Select

		' Numeric column-grouping codes 1 to 4 map to names, and anything else drops the
		' parameter.
		Select Case u.OverrideBlank(oneColPer, 0, "")
			Case 1
				oneColPer = "Company"
			Case 2
				oneColPer = "Office"
			Case 3
				oneColPer = "Class"
			Case 4
				oneColPer = "Department"
			Case Else
				oneColPer = ""
		End Select

		' Each parameter is appended only when non-empty, and AsOfDate is the only value
		' reformatted through getSQLDate.
		If asOfDate.Length > 0 Then Qstr &= "&AsOfDate=" & u.getSQLDate(asOfDate)
		If glCoKeys.Length > 0 Then Qstr &= "&GLCompanyKeys=" & glCoKeys
		If OfficeKeys.Length > 0 Then Qstr &= "&OfficeKeys=" & OfficeKeys
		If ClassKeys.Length > 0 Then Qstr &= "&ClassKeys=" & ClassKeys
		If DepartmentKeys.Length > 0 Then Qstr &= "&DepartmentKeys=" & DepartmentKeys
		If DRStr.Length > 0 Then Qstr &= "&DisplayMode=" & DRStr
		If oneColPer.Length > 0 Then Qstr &= "&OneColumnPer=" & oneColPer
		If startDate.Length > 0 Then Qstr &= "&StartDate=" & startDate
		If endDate.Length > 0 Then Qstr &= "&EndDate=" & endDate
		If startDateList.Length > 0 Then Qstr &= "&StartDateList=" & startDateList
		If endDateList.Length > 0 Then Qstr &= "&EndDateList=" & endDateList
		If budgetMonth.Length > 0 Then Qstr &= "&BudgetMonth=" & budgetMonth
		If budgetYear.Length > 0 Then Qstr &= "&BudgetYear=" & budgetYear
		If GLBudgetKey.Length > 0 Then Qstr &= "&GLBudgetKey=" & GLBudgetKey
		If budgetCash.Length > 0 Then Qstr &= "&UseCashBasis=" & budgetCash
		If budgetCashLegacy.Length > 0 Then Qstr &= "&CashBasisLegacy=" & budgetCashLegacy
		If hideZeroAccts.Length > 0 Then Qstr &= "&HideZeroAccounts=" & hideZeroAccts
		If hideSubAccts.Length > 0 Then Qstr &= "&HideSubAccounts=" & hideSubAccts

		' Qstr always starts with "Action=", so this always adds the separator that follows the
		' Auth value in the URL.
		If Qstr.Length > 0 Then Qstr = "&" & Qstr
		Return "=ImportData(""" & url & Qstr & """)"
	End Function

	''' <summary>
	''' Returns one row per task whose project is in the comma-separated list, joined to its
	''' timeline segment and sorted by project, planned start and project order.
	''' </summary>
	Public Function getProjectTimelines(ByVal projectKeys As String) As DataTable
		Dim keys As String = "-1," & u.OverrideBlank(projectKeys)
		' The temporary table lives only on the connection that created it, so the connection has
		' to stay open across the create, the inserts and the select, and the Finally block
		' restores auto-close.
		d.AutoCloseConnection = False
		Try
			Dim str As String
			str = "CREATE TABLE #TmpProjKeys (ProjectKey int not null)"
			d.ExecNonQuery(CommandType.Text, str, False)
			' projectKeys is a comma-separated list, and every non-empty entry must convert to
			' Long. The -1 entry is always inserted along with the given keys.
			Dim projKeys As Array = keys.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
			For Each projKey As Object In projKeys
				' Each key becomes its own INSERT, so a list of n keys costs n+1 round trips
				' counting the -1 entry.
				str = "insert into #TmpProjKeys (ProjectKey) values (" & CType(projKey, Long) & ")"
				d.ExecNonQuery(CommandType.Text, str, False)
			Next

			' A task appears only if it has a matching timeline segment, because of the inner
			' join. Its own segment display name takes precedence over the segment's name.
			str = "Select 2 as TaskType, t.ProjectKey, t.TaskKey, t.TaskID, t.TaskName, t.PlanStart, t.PlanComplete, t.PlanDuration, t.PercComp, " & _
				"ISNULL(t.TimelineSegmentDisplayName, ts.DisplayName) as DisplayName, " & _
				"ts.SegmentColor AS TaskColor, t.ProjectOrder " & _
				"from tTask t (nolock) " & _
				"inner join tTimelineSegment ts (nolock) ON t.TimelineSegmentKey = ts.TimelineSegmentKey " & _
				"inner join #TmpProjKeys tmp (nolock) ON t.ProjectKey = tmp.ProjectKey " & _
				"Order By t.ProjectKey, t.PlanStart, t.ProjectOrder"

			Return d.ExecuteDataTable(CommandType.Text, str)
		Finally
			d.AutoCloseConnection = True
		End Try
	End Function

#Region " vPayment "
	Enum vPaymentMethod
		PreAuth
		VCard_GetAuthToken
		VCard_CreateCard
	End Enum

	''' <summary>
	''' Posts the user ID and password as a GetAuthToken call and returns only the authToken from
	''' the response. This is Nothing when the response carries an error.
	''' </summary>
	Public Function vPaymentGetAuthToken(ByVal userID As String, ByVal pw As String, ByVal userKey As Long, Optional ByVal localHost As Boolean = False) As String
		Dim parms As New System.Collections.Hashtable()
		parms.Add("UserID", userID)
		parms.Add("Password", pw)
		Return vPaymentPost(vPaymentMethod.VCard_GetAuthToken, "", parms, userKey, localHost).authToken
	End Function

	''' <summary>
	''' This overload passes authToken in the cardPoolID position and an empty senderID, and the
	''' CreateCard request uses that position as its AuthToken field.
	''' </summary>
	Public Function vPaymentPost(ByVal method As vPaymentMethod, ByVal authToken As String, ByVal parms As System.Collections.Hashtable, ByVal userKey As Long, Optional ByVal localHost As Boolean = False) As vPaymentResponse
		Return vPaymentPost(method, authToken, "", parms, userKey, localHost)
	End Function

	Public Function vPaymentPost(ByVal method As vPaymentMethod, ByVal cardPoolID As String, ByVal senderID As String, ByVal parms As System.Collections.Hashtable, ByVal userKey As Long, Optional ByVal localHost As Boolean = False) As vPaymentResponse
		Try
			Dim postStr As String = ""
			Dim m As String = ""
			Dim service As String = ""
			Select Case method
				Case vPaymentMethod.PreAuth
					m = "PreAuth"
				Case vPaymentMethod.VCard_GetAuthToken
					m = "GetAuthToken"
					service = "vc"
					' For GetAuthToken, the user ID takes the place of cardPoolID, so it is the
					' value encrypted into the trailing "a=" stamp.
					If parms.Contains("UserID") Then cardPoolID = parms("UserID")
				Case vPaymentMethod.VCard_CreateCard
					m = "CreateCard"
					service = "vc"
			End Select

			' Requests to the "vc" service carry service and method names, while PreAuth carries
			' CardPoolID and SenderID instead. Neither form escapes "|" or "=" inside values.
			If service = "vc" Then
				postStr &= "service=" & service & "|m=" & m
				If method = vPaymentMethod.VCard_CreateCard Then postStr &= "|AuthToken=" & cardPoolID
				If localHost Then postStr &= "|isTest=true"
			Else
				postStr &= "m=" & m & "|CardPoolID=" & cardPoolID & "|SenderID=" & senderID
			End If

			Dim parm As DictionaryEntry
			' Caller parameters follow the fixed fields, in Hashtable enumeration order, which is
			' not insertion order.
			For Each parm In parms
				postStr &= "|" & parm.Key & "=" & parm.Value
			Next
			Dim a As DateTime = Now.ToUniversalTime
			' The stamp is the UTC time as yyyyMMddHHmm, for example 202401051403 once months,
			' days, hours and minutes are zero-padded, followed by "x" and the encrypted
			' cardPoolID.
			postStr &= "|a=" & a.Year.ToString & u.padZero(a.Month) & u.padZero(a.Day) & u.padZero(a.Hour) & u.padZero(a.Minute) & "x" & u.Encrypt(cardPoolID, True, True)
			Dim enc As String = u.Encrypt(postStr, True, True)
			Dim encodedQS As String = HttpContext.Current.Server.UrlEncode(enc)
			Dim url As String
			If localHost Then
				url = "http://localhost/vPayment/default.aspx"
			Else
				url = u.OverrideBlank(u.GetAppSetting("vPaymentAddress"), "https://vpayment.evrebex.com/default.aspx")
			End If
			url &= "?QS=" & encodedQS
			' The request is logged before it is sent, and the output parameter must come back as
			' a GUID so the response can be written against the same log row.
			d.RemoveParameters(False)
			d.AddParameter("@UserKey", userKey)
			d.AddParameter("@Method", m)
			d.AddParameter("@QS", enc)
			d.AddParameter("@VPaymentLogKey", SqlDbType.UniqueIdentifier, ParameterDirection.Output)
			d.ExecNonQuery("sptVPaymentLogInsert")
			Dim logKey As Guid
			logKey = New Guid(u.OverrideBlank(d.GetParameterValue("@VPaymentLogKey")))
			Dim httpResponse As String = HTTPService.Send(url)
			d.RemoveParameters(False)
			d.AddParameter("@VPaymentLogKey", SqlDbType.UniqueIdentifier, logKey)
			d.AddParameter("@Response", httpResponse)
			d.ExecNonQuery("sptVPaymentLogUpdateResponse")
			Dim serializer As WJsonSerializer = New WJsonSerializer
			Dim result As ASObject = serializer.DeserializeObject(httpResponse)
			Return New vPaymentResponse(result)
		Catch ex As Exception
			Return New vPaymentResponse("Error processing vPayment")
		End Try
	End Function

	''' <summary>
	''' Produces "a=" plus the encrypted "userKey|companyKey|expiry". When no expiry is given, it
	''' uses the UTC time five days ahead, formatted by the current culture's Date.ToString.
	''' </summary>
	Public Function getEncryptedAuthToken(ByVal userKey As Long, ByVal companyKey As Long, Optional ByVal expiresTime As String = "") As String
		Dim exTime As String
		If expiresTime.Length > 0 Then
			exTime = expiresTime
		Else
			Dim exDate As Date = DateTime.Now
			exDate = exDate.ToUniversalTime()
			exDate = exDate.AddDays(5)
			exTime = exDate.ToString()
		End If
		'			a=message encrypt(userkey|companykey|expiretimestring)
		Return "a=" & u.Encrypt(u.OverrideBlank(userKey, 0, "") & "|" & u.OverrideBlank(companyKey, 0, "") & "|" & exTime, True)
	End Function
#End Region


	''' <summary>
	''' Below 10 columns, the limit is the setting divided by the column count, so a setting of
	''' 100000 with 4 columns gives 25000. From 10 columns up, the setting is returned undivided,
	''' and the two cases use different fallbacks.
	''' </summary>
	Public Function getReportApiLimit(ByVal colsCount As Long) As Long
		If colsCount < 10 Then
			Return System.Math.Round(u.OverrideBlank(u.GetAppSetting("ReportLimit"), 100000, "") / colsCount)
		Else
			Return u.OverrideBlank(u.GetAppSetting("ReportLimit"), 10000, "")
		End If
	End Function


	''' <summary>
	''' Stores the destination and returns a launch link carrying the encrypted URL key, or "" when
	''' the procedure's return value is not positive. Leaving dateExpires as Nothing sends no expiry
	''' parameter.
	''' </summary>
	Public Function insertUrl(ByVal companyKey As Long, ByVal userKey As Long, ByVal destinationUrl As String, Optional ByVal dateExpires As DateTime = Nothing) As String
		d.RemoveParameters(False)
		d.AddParameter("@CompanyKey", SqlDbType.Int, 16, companyKey)
		d.AddParameter("@UserKey", SqlDbType.Int, 16, userKey)
		d.AddParameter("@DestinationUrl", SqlDbType.VarChar, 8000, destinationUrl)
		If dateExpires <> Nothing Then d.AddParameter("@DateExpires", SqlDbType.DateTime, 16, u.DBDateValue(dateExpires))
		d.ExecuteDataTable("sptUrlInsert")
		If d.ReturnValue > 0 Then
			Dim urlKey As Integer = CInt(d.ReturnValue)

			' Development installs omit the "platinum/" path segment.
			If u.GetAppSetting("InstallLocation").ToUpper = "DEVELOPMENT" Then
				Return u.EndsWith(u.GetAppSetting("PublicSiteAddress"), "/") & "launch.aspx?link=" & u.Encrypt(urlKey, True)
			Else
				Return u.EndsWith(u.GetAppSetting("PublicSiteAddress"), "/") & "platinum/launch.aspx?link=" & u.Encrypt(urlKey, True)
			End If
		Else
			Return ""
		End If
	End Function

	''' <summary>
	''' Returns the stored destination unless the link is unknown or its expiry has passed. Both of
	''' those cases get the link-expired page.
	''' </summary>
	Public Function getUrl(ByVal linkKey As String) As String
		d.RemoveParameters(False)
		d.AddParameter("@UrlKey", linkKey)
		Dim row As DataRow = d.ExecuteDataRow("sptUrlGet")

		If Not row Is Nothing Then
			If Not IsDBNull(row("DateExpires")) Then
				Dim dateExpires As Date = CType(row("DateExpires"), DateTime)
				' The stored expiry is compared against UTC now, which matches the UTC values
				' built by getCompanyEmailExpirationDaysDefault.
				If dateExpires > Now.ToUniversalTime Then
					Return row("DestinationURL")
				Else
					If u.GetAppSetting("InstallLocation").ToUpper = "DEVELOPMENT" Then
						Return "http://localhost/WJAPP/errorpages/LinkExpired.html"
					Else
						Return u.EndsWith(u.GetAppSetting("PublicSiteAddress"), "/") & "platinum/errors/LinkExpired.html"
					End If
				End If
			Else
				Return row("DestinationURL")
			End If
		Else
			If u.GetAppSetting("InstallLocation").ToUpper = "DEVELOPMENT" Then
				Return "http://localhost/WJAPP/errorpages/LinkExpired.html"
			Else
				Return u.EndsWith(u.GetAppSetting("PublicSiteAddress"), "/") & "platinum/errors/LinkExpired.html"
			End If
		End If
	End Function
	''' <summary>
	''' Returns UTC now plus the company's EmailLinkExpirationDays, so 7 days gives a UTC moment one
	''' week ahead. With no preference row or a value of 0, it returns Nothing, which insertUrl
	''' treats as having no expiry.
	''' </summary>
	Public Function getCompanyEmailExpirationDaysDefault(ByVal companyKey As Long) As Date
		Dim sql As String
		sql = "Select ISNULL(p.EmailLinkExpirationDays, 0) As EmailLinkExpirationDays From tPreference p (NOLOCK) "
		sql &= "Where p.CompanyKey = " & companyKey
		d.RemoveParameters(False)

		Dim result As DataRow = d.ExecuteDataRow(CommandType.Text, sql)
		If result IsNot Nothing AndAlso result("EmailLinkExpirationDays") > 0 Then
			Dim dateExpires As Date = DateTime.Now
			dateExpires = dateExpires.ToUniversalTime
			Return dateExpires.AddDays(CDbl(result("EmailLinkExpirationDays")))
		Else
			Return Nothing
		End If
	End Function

End Class

''' <summary>
''' Holds a parsed vPayment reply; sensitive fields arrive encrypted and are stored decrypted.
''' </summary>
Public Class vPaymentResponse
	Public accountNumber As String
	Public expMonth As Integer
	Public expYear As Integer
	Public CCV As String
	Public preAuthExpDate As Date
	Public authToken As String
	Public id As String
	Public errorMessage As String = ""

	''' <summary>
	''' An error is signalled only by a non-empty errorMessage, so the error constructor and a
	''' response flagged hasError both set it.
	''' </summary>
	Public ReadOnly Property hasError() As Boolean
		Get
			Return errorMessage.Length > 0
		End Get
	End Property

	Public Sub New(ByVal resp As ASObject)
		Dim u As New Utilities
		' An error response fills only errorMessage and leaves every card field at its default.
		If u.OverrideBlank(resp("hasError"), False, "") Then
			errorMessage = u.OverrideBlank(resp("errorMessage"))
		Else
			If u.OverrideBlank(resp("accountNumber")).Length > 0 Then accountNumber = u.Decrypt(resp("accountNumber"), True, True)
			If u.OverrideBlank(resp("CCV")).Length > 0 Then CCV = u.Decrypt(resp("CCV"), True, True)
			If u.OverrideBlank(resp("id")).Length > 0 Then id = u.Decrypt(resp("id"), True, True)
			Try
				' The expiry must be at least 8 characters in yyyyMMdd form. A parse failure is
				' swallowed, leaving preAuthExpDate at its default.
				If u.OverrideBlank(resp("preAuthExpDate")).Length > 0 Then
					Dim ped As String = resp("preAuthExpDate")
					If ped.Length >= 8 Then
						preAuthExpDate = New Date(CInt(ped.Substring(0, 4)), CInt(ped.Substring(4, 2)), CInt(ped.Substring(6, 2)))
					End If
				End If
			Catch exc As Exception
			End Try
			expYear = u.OverrideBlank(resp("expYear"), 0, "")
			expMonth = u.OverrideBlank(resp("expMonth"), 0, "")
			If u.OverrideBlank(resp("authToken")).Length > 0 Then authToken = u.Decrypt(resp("authToken"), True, True)
		End If
	End Sub

	Public Sub New(ByVal errorMessage As String)
		Me.errorMessage = errorMessage
	End Sub
End Class

Public Class HTTPService
	Public Enum HTTPMethod As Short
		HTTP_GET = 0
		HTTP_POST = 1
		HTTP_DELETE = 2
		HTTP_PUT = 3
		HTTP_PROPFIND = 4
	End Enum

	''' <summary>
	''' Sends one request and returns the body as a string, or the Location header when redirects
	''' are disabled. The HTTP verb comes from the enum name with its "HTTP_" prefix removed, so
	''' HTTP_PROPFIND sends "PROPFIND".
	''' </summary>
	Public Shared Function Send(ByVal URL As String, Optional ByVal PostData As String = "", Optional ByVal Method As HTTPMethod = HTTPMethod.HTTP_GET, Optional ByVal ContentType As String = "", Optional ByVal headerString As String = "", Optional ByVal splitHeader As Boolean = False, Optional ByVal userId As String = "", Optional ByVal pwd As String = "", Optional ByVal encodedContentLength As Boolean = False, Optional ByVal allowAutoRedirect As Boolean = True, Optional ByVal useTLS12 As Boolean = False)
		Dim request As HttpWebRequest = WebRequest.Create(URL)

		If useTLS12 Then
			' This sets the protocol list for the whole process, not just this request, so later
			' calls that do not ask for TLS 1.2 keep this setting.
			Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls Or Net.SecurityProtocolType.Tls12
		End If

		Dim response As HttpWebResponse
		Dim strm As StreamWriter
		Dim reader As StreamReader
		Dim Result As String

		' Credentials are attached only when both the user ID and the password are non-empty.
		If userId.Length > 0 And pwd.Length > 0 Then
			Dim credential As New NetworkCredential(userId, pwd)
			request.Credentials = credential
		End If

		request.Method = Method.ToString.Substring(5)

		If headerString.Length > 0 Then
			If splitHeader Then
				' With splitHeader set, the string holds several "Name: value" headers separated
				' by "^".
				Dim arr As String() = headerString.Split("^"c)
				For i As Integer = 0 To arr.Length - 1
					request.Headers.Add(arr(i))
				Next
			Else
				request.Headers.Add(headerString)
			End If
		End If

		' A POST with a body but no content type defaults to form encoding.
		If Method = HTTPMethod.HTTP_POST AndAlso PostData <> "" AndAlso ContentType = "" Then
			ContentType = "application/x-www-form-urlencoded"
		End If

		If Not ContentType = "" Then
			request.ContentType = ContentType
			If encodedContentLength Then
				request.ContentLength = Encoding.UTF8.GetBytes(PostData).Length
			Else
				' The body is written as UTF-8, so its length counts bytes here too.
				request.ContentLength = Encoding.UTF8.GetBytes(PostData).Length
			End If
		End If

		' PUT writes raw UTF-8 bytes and raises ContentLength when it is shorter than the body.
		' POST and PROPFIND write through a StreamWriter, and GET and DELETE send no body.
		If Method = HTTPMethod.HTTP_PUT Then
			Dim d As Byte() = Encoding.UTF8.GetBytes(PostData)
			If request.ContentLength < d.Length Then
				request.ContentLength = d.Length
			End If

			Dim si As Stream = request.GetRequestStream()
			'Build a stream around the request stream.
			si.Write(d, 0, d.Length)
			'Write the document in the output stream.
			si.Close() 'Close the output stream.
		End If

		If Method = HTTPMethod.HTTP_POST Or Method = HTTPMethod.HTTP_PROPFIND Then
			Try
				strm = New StreamWriter(request.GetRequestStream())
				strm.Write(PostData)
			Catch ex As Exception
				Throw ex
			Finally
				If strm IsNot Nothing Then strm.Close()
			End Try
		End If

		Try
			request.AllowAutoRedirect = allowAutoRedirect
			response = request.GetResponse()
			reader = New StreamReader(response.GetResponseStream())
			' With redirects disabled, a 3xx reply is returned as its Location header and the body
			' is not read.
			If Not allowAutoRedirect Then
				Result = response.Headers("Location")
			Else
				Result = reader.ReadToEnd
			End If

		Catch ex As WebException
			' A failure with no HTTP response, such as a DNS failure or a timeout, is rethrown
			' unchanged. Otherwise the error body and status code are folded into a new Exception
			' message.
			If ex.Response Is Nothing Then Throw
			reader = New StreamReader(ex.Response.GetResponseStream)
			Result = reader.ReadToEnd
			Dim code As String = ""
			Dim errResp As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
			If errResp IsNot Nothing Then
				code = CStr(errResp.StatusCode)
			End If
			Throw New Exception(Result & "   EXCEPTION: " & ex.Message & "; CODE: " & code)
		Finally
			If reader IsNot Nothing Then reader.Close()
		End Try

		Return Result
	End Function

End Class

''' <summary>
''' Records how old keys map to new keys, tagged by table name, and looks them up with a linear
''' scan.
''' </summary>
Public Class KeyMap
	Private Class TableItem
		Public TableName As String
		Public OldKey As Long
		Public NewKey As Long
		Public Sub New(ByVal tableName As String, ByVal oldKey As Long, ByVal newKey As Long)
			Me.TableName = tableName
			Me.OldKey = oldKey
			Me.NewKey = newKey
		End Sub
	End Class

	Private tables As ArrayList

	Public Sub New()
		tables = New ArrayList
	End Sub

	''' <summary>
	''' Accepts an array previously returned by getList, whose elements must be TableItem instances
	''' for findKey to work.
	''' </summary>
	Public Sub New(ByVal arr As Array)
		tables = New ArrayList(arr)
	End Sub

	Public Sub addKey(ByVal tableName As String, ByVal oldKey As Long, ByVal newKey As Long)
		tables.Add(New TableItem(tableName, oldKey, newKey))
	End Sub

	Public Function getList() As System.Array
		Return tables.ToArray
	End Function

	''' <summary>
	''' Ignores table names, returns the first match in insertion order, and returns 0 when nothing
	''' matches.
	''' </summary>
	Public Function findKey(ByVal oldKey As Long) As Long
		Dim arr As Array = getList()
		Dim item As TableItem
		For i As Long = 0 To arr.Length - 1
			item = arr(i)
			If item.OldKey = oldKey Then Return item.NewKey
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Both the key and the table name must match, with the name compared case-sensitively. A miss
	''' returns 0, the same as the other overload.
	''' </summary>
	Public Function findKey(ByVal oldKey As Long, ByVal tableName As String) As Long
		Dim arr As Array = getList()
		Dim item As TableItem
		For i As Long = 0 To arr.Length - 1
			item = arr(i)
			If item.OldKey = oldKey And item.TableName = tableName Then Return item.NewKey
		Next
		Return Nothing
	End Function
End Class
