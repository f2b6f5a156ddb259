' Turns user-typed codes and names (vendor, media market, estimate, station, GL account, project,
' task, activity type, department, office, class, request prefix) into numeric keys by calling
' named stored procedures, and maps GL account type text and reminder phrases to values without
' any database call. Most lookups first return the caller's OverrideIfBlank for empty input, then
' call d.RemoveParameters before their own AddParameter calls so no earlier lookup's parameters
' are reused. A match yields a key, either a positive ReturnValue or a key column from the
' returned row, and 0 means no match. Option Strict Off lets the -1 and Object returns below
' convert implicitly.
Option Strict Off
Imports Aspose.Pdf

Partial Public Class Functions

	''' <summary>
	''' Only VendorID is checked for blank; the user, GL company and search-mode parameters are
	''' passed through whatever they are.
	''' </summary>
	Public Function ValidVendorRestrict(ByVal CompanyKey As Long, ByVal VendorID As String, ByVal ActiveOnly As Short, Optional ByVal OverrideIfBlank As Long = -1, Optional ByVal GLCompanyKey As Long = 0, Optional ByVal UserKey As Long = 0, Optional ByVal SearchMode As String = "transactions") As Long
		' Len treats Nothing as length 0, so a null ID also returns OverrideIfBlank and the Trim
		' call below is never reached with Nothing.
		If Len(VendorID) = 0 Then Return OverrideIfBlank
		d.RemoveParameters()
		d.AddParameter("@CompanyKey", CompanyKey)
		' The ID is trimmed, then cut to 50 characters, so " V100 " is sent as "V100". A
		' whitespace-only ID passes the blank check and is sent as an empty string.
		d.AddParameter("@VendorID", Left(VendorID.Trim, 50))
		d.AddParameter("@SearchMode", SearchMode)
		d.AddParameter("@GLCompanyKey", GLCompanyKey)
		d.AddParameter("@UserKey", UserKey)
		d.AddParameter("@ActiveOnly", ActiveOnly)
		d.ExecNonQuery("sptCompanyRestrictValidVendor")
		' Any ReturnValue of zero or below is collapsed to 0, so callers cannot tell different
		' negative results apart.
		If d.ReturnValue > 0 Then Return d.ReturnValue Else Return 0
	End Function
	Public Function ValidMediaMarket(ByVal CompanyKey As Long, ByVal MarketID As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
		If Len(MarketID) = 0 Then Return OverrideIfBlank
		d.RemoveParameters()
		d.AddParameter("@CompanyKey", CompanyKey)
		d.AddParameter("@MarketID", Left(MarketID.Trim, 50))
		d.ExecNonQuery("sptMediaMarketValidID")
		If d.ReturnValue > 0 Then Return d.ReturnValue Else Return 0
	End Function
	Public Function ValidMediaEstimate(ByVal CompanyKey As Long, ByVal EstimateID As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
		If Len(EstimateID) = 0 Then Return OverrideIfBlank
		d.RemoveParameters()
		d.AddParameter("@CompanyKey", CompanyKey)
		d.AddParameter("@EstimateID", Left(EstimateID.Trim, 50))
		d.ExecNonQuery("sptMediaEstimateValidID")
		If d.ReturnValue > 0 Then Return d.ReturnValue Else Return 0
	End Function
	Public Function ValidCompanyMedia(ByVal CompanyKey As Long, ByVal MediaKind As Short, ByVal VendorID As String, ByVal StationID As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
		' Blankness is judged by StationID alone, so an empty VendorID still runs the lookup.
		If Len(StationID) = 0 Then Return OverrideIfBlank
		d.RemoveParameters()
		d.AddParameter("@CompanyKey", CompanyKey)
		d.AddParameter("@MediaKind", MediaKind)
		d.AddParameter("@VendorID", u.DBValue(Left(VendorID.Trim, 50)))
		d.AddParameter("@StationID", u.DBValue(Left(StationID.Trim, 50)))
		d.ExecNonQuery("sptCompanyMediaValidID")
		If d.ReturnValue > 0 Then Return d.ReturnValue Else Return 0
	End Function
	Public Function ValidGLAccount(ByVal CompanyKey As Long, ByVal AccountNumber As String, ByVal AccountType As GLAccountType, ByVal Rollup As Boolean, Optional ByVal OverrideIfBlank As Long = -1, Optional ByVal UserKey As Long = 0,
																 Optional ByVal GLCompanyKey As Long = 0) As Long
		If Len(AccountNumber) = 0 Then Return OverrideIfBlank
		d.RemoveParameters()
		d.AddParameter("@CompanyKey", CompanyKey)
		d.AddParameter("@AccountNumber", Left(AccountNumber.Trim, 100))
		d.AddParameter("@AccountType", AccountType)
		' The Boolean is sent as 1 or 0, not as True or False.
		If Rollup Then d.AddParameter("@Rollup", 1) Else d.AddParameter("@Rollup", 0)
		d.AddParameter("@UserKey", u.DBValue(UserKey))
		d.AddParameter("@GLCompanyKey", u.DBValue(GLCompanyKey))
		d.ExecNonQuery("sptGLAccountValidAccount")
		If d.ReturnValue > 0 Then Return d.ReturnValue
		Return 0
	End Function

	''' <summary>
	''' The match is case-insensitive because the text is lowered first, but it is not trimmed, so
	''' "Bank " falls through to All.
	''' </summary>
	Function ValidGLAccountType(AccountType As String) As GLAccountType
		Select Case AccountType.ToLower
			Case Is = ""
				' Empty text gives -1, which is not one of the named values. It converts to
				' GLAccountType only because Option Strict is Off.
				Return -1
			Case Is = "bank"
				Return GLAccountType.Bank
			Case "accountsreceivable", "accounts receivable", "ar"
				Return GLAccountType.AR
			Case "currentasset", "current asset"
				Return GLAccountType.CurrentAsset
			Case "fixedasset", "fixed asset"
				Return GLAccountType.FixedAsset
			Case "otherasset", "other asset"
				Return GLAccountType.OtherAsset
			Case "accountspayable", "accounts payable", "ap"
				Return GLAccountType.AP
			Case "currentliability", "current liability"
				Return GLAccountType.CurrentLiability
			Case "longtermliability", "long term liability"
				Return GLAccountType.LongTermLiability
			Case "creditcard", "credit card"
				Return GLAccountType.CreditCard
			Case "equitydoesnotclose", "equity - does not close", "equitynoclose", "equity does not close", "equity no close"
				Return GLAccountType.EquityNoClose
			Case "equitycloses", "equity - closes", "equityclose", "equity close", "equity closes"
				Return GLAccountType.EquityClose
			Case "retainedearnings", "retained earnings"
				Return GLAccountType.RetainedEarnings
			Case "income"
				Return GLAccountType.Income
			Case "otherincome", "other income", "incomeother", "income other"
				Return GLAccountType.IncomeOther
			Case "costofgoodssold", "cost of goods sold", "cogs"
				Return GLAccountType.COGS
			Case "expense", "expenses"
				Return GLAccountType.Expenses
			Case "otherexpense", "other expense", "expensesother"
				Return GLAccountType.ExpensesOther
			' Any unrecognised text, including misspellings, becomes All rather than an error, so
			' a bad type widens the filter instead of failing.
			Case Else
				Return GLAccountType.All
		End Select
	End Function

	''' <summary>
	''' Returns minutes before an event. Matching is exact and case-sensitive, so "1 day before"
	''' gives -1.
	''' </summary>
	Function validReminder(value As String) As Integer
		Select Case value
			Case "" : Return 0
			Case "5 Minutes Before" : Return 5
			Case "10 Minutes Before" : Return 10
			Case "15 Minutes Before" : Return 15
			Case "30 Minutes Before" : Return 30
			Case "1 Hour Before" : Return 60
			Case "2 Hour Before" : Return 120
			Case "3 Hour Before" : Return 180
			Case "4 Hour Before" : Return 240
			Case "5 Hour Before" : Return 300
			Case "6 Hour Before" : Return 360
			Case "7 Hour Before" : Return 420
			Case "8 Hour Before" : Return 480
			Case "9 Hour Before" : Return 540
			Case "10 Hour Before" : Return 600
			Case "11 Hour Before" : Return 660
			' Half a day is 12 × 60 = 720 minutes, which sits between 11 hours (660) and 18 hours
			' (1080).
			Case "0.5 Days Before" : Return 720
			Case "18 Hours Before" : Return 1080
			Case "1 Day Before" : Return 1440
			Case "2 Days Before" : Return 2880
			Case "3 Days Before" : Return 4320
			Case "4 Days Before" : Return 5760
			Case "5 Days Before" : Return 7200
			Case "6 Days Before" : Return 8640
			Case "1 Week Before" : Return 10080
			Case "2 Weeks Before" : Return 20160
			' -1 marks unknown text, distinct from 0 for an empty choice.
			Case Else
				Return -1
		End Select
	End Function

	Public Function ValidProjectNumber(ByVal CompanyKey As Long, ByVal ProjectNumber As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
		If Len(ProjectNumber) = 0 Then Return OverrideIfBlank
		d.RemoveParameters()
		d.AddParameter("@CompanyKey", CompanyKey)
		d.AddParameter("@ProjectNumber", Left(ProjectNumber.Trim, 50))
		' Unlike the ReturnValue lookups above, this one reads the key from a returned row. A
		' missing row means no match.
		Dim dr As DataRow = d.ExecuteDataRow("sptProjectGetbyProjectNumber")
		If dr Is Nothing Then Return 0
		' The ProjectKey column goes through u.OverrideNull, and the result is converted to Long
		' implicitly.
		Return u.OverrideNull(dr.Item("ProjectKey"))
	End Function

	Public Function ValidTaskID(ByVal ProjectKey As Long, ByVal TaskID As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
		' A ProjectKey of 0 counts as blank, because tasks are looked up within a project. Or
		' evaluates both sides, which is harmless here.
		If Len(TaskID) = 0 Or ProjectKey = 0 Then Return OverrideIfBlank
		d.RemoveParameters()
		d.AddParameter("@ProjectKey", ProjectKey)
		d.AddParameter("@TaskID", Left(TaskID.Trim, 50))
		Dim dr As DataRow = d.ExecuteDataRow("sptTaskGetbyTaskID")
		If dr Is Nothing Then Return 0
		Return u.OverrideNull(dr.Item("TaskKey"))
	End Function

	Public Function ValidActivityTypeName(ByVal CompanyKey As Long, ByVal ActivityName As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
		If Len(ActivityName) = 0 Then Return OverrideIfBlank
		d.RemoveParameters()
		d.AddParameter("@CompanyKey", CompanyKey)
		d.AddParameter("@TypeName", Left(ActivityName.Trim, 200))
		Dim dr As DataRow = d.ExecuteDataRow("sptActivityTypeGetByName")
		If dr Is Nothing Then Return 0
		Return u.OverrideNull(dr.Item("ActivityTypeKey"))
	End Function

	Public Function ValidDepartment(ByVal CompanyKey As Long, ByVal DepartmentName As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
		' String.Length throws on Nothing where Len would return 0, so callers must pass a
		' non-null name.
		If DepartmentName.Length = 0 Then Return OverrideIfBlank
		d.RemoveParameters()
		d.AddParameter("@CompanyKey", CompanyKey)
		' Unlike the lookups above, the name is passed without trimming or truncation.
		d.AddParameter("@DepartmentName", DepartmentName)
		Dim dr As DataRow = d.ExecuteDataRow("sptDepartmentGetByName")
		If dr Is Nothing Then Return 0
		Return u.OverrideBlank(dr.Item("DepartmentKey"))
	End Function

	''' <summary>
	''' The one parameter carries either an office name or an ID, and sptOfficeValid receives it
	''' unchanged.
	''' </summary>
	Public Function ValidOffice(ByVal CompanyKey As Long, ByVal OfficeNameOrID As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
		If OfficeNameOrID.Length = 0 Then Return OverrideIfBlank
		d.RemoveParameters()
		d.AddParameter("@CompanyKey", CompanyKey)
		d.AddParameter("@OfficeNameOrID", OfficeNameOrID)
		Dim dr As DataRow = d.ExecuteDataRow("sptOfficeValid")
		If dr Is Nothing Then Return 0
		Return u.OverrideBlank(dr.Item("OfficeKey"))
	End Function

	Public Function ValidOfficeID(ByVal CompanyKey As Long, ByVal OfficeID As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
		If OfficeID.Length = 0 Then Return OverrideIfBlank
		d.RemoveParameters()
		d.AddParameter("@CompanyKey", CompanyKey)
		d.AddParameter("@OfficeID", OfficeID)
		Dim dr As DataRow = d.ExecuteDataRow("sptOfficeGetByID")
		If dr Is Nothing Then Return 0
		Return u.OverrideBlank(dr.Item("OfficeKey"))
	End Function

	''' <summary>
	''' Adds user, GL company and search-mode parameters to the office ID lookup, with the same
	''' parameter pattern as ValidVendorRestrict. The ID is not trimmed.
	''' </summary>
	Public Function ValidOfficeRestrict(ByVal CompanyKey As Long, ByVal OfficeID As String, Optional ByVal OverrideIfBlank As Long = -1, Optional ByVal GLCompanyKey As Long = 0, Optional ByVal UserKey As Long = 0,
																			Optional ByVal SearchMode As String = "transactions") As Long
		If OfficeID.Length = 0 Then Return OverrideIfBlank
		d.RemoveParameters()
		d.AddParameter("@CompanyKey", CompanyKey)
		d.AddParameter("@OfficeID", OfficeID)
		d.AddParameter("@SearchMode", SearchMode)
		d.AddParameter("@GLCompanyKey", GLCompanyKey)
		d.AddParameter("@UserKey", UserKey)
		Dim dr As DataRow = d.ExecuteDataRow("sptOfficeRestrictValid")
		If dr Is Nothing Then Return 0
		Return u.OverrideBlank(dr.Item("OfficeKey"))
	End Function

	''' <summary>
	''' This follows the ReturnValue pattern, so only a positive value counts as a found class key.
	''' </summary>
	Public Function ValidClassID(ByVal CompanyKey As Long, ByVal ClassNameOrID As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
		If Len(ClassNameOrID) = 0 Then Return OverrideIfBlank
		d.RemoveParameters()
		d.AddParameter("@CompanyKey", CompanyKey)
		d.AddParameter("@ClassNameOrID", Left(ClassNameOrID.Trim, 50))
		d.ExecNonQuery("sptClassValidID")
		If d.ReturnValue > 0 Then Return d.ReturnValue Else Return 0
	End Function

	''' <summary>
	''' There is no return type, so under Option Strict Off it returns Object. There is also no
	''' blank check, so an empty prefix still calls the procedure.
	''' </summary>
	Public Function ValidRequestPrefix(ByVal CompanyKey As Long, ByVal RequestPrefix As String)
		d.RemoveParameters()
		d.AddParameter("@CompanyKey", CompanyKey)
		d.AddParameter("@RequestPrefix", RequestPrefix)
		Dim dr As DataRow = d.ExecuteDataRow("sptRequestDefGetByPrefix")
		If dr Is Nothing Then Return 0
		' A missing row gives 0. Otherwise the RequestDefKey column is passed through
		' u.OverrideBlank.
		Return u.OverrideBlank(dr.Item("RequestDefKey"))
	End Function

End Class
