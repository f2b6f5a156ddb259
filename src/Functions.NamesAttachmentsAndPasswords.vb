' Provides display labels for account and item type codes, name lookups for users, companies and
' GL accounts, and builders for small inline JavaScript blocks. It also deletes and copies
' attachment rows together with their stored files, either on a WebDAV-style server or under a
' local file root. It also checks passwords against a company's preference row and checks dates
' against company block-out events and project workdays. Methods that query share the class-level
' d and begin each call with RemoveParameters before adding their own parameters. The attachment
' list methods instead run their list query on a local DAL and then call the single-attachment
' methods, which use the class-level d.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Reflection
Imports com.TheSilentGroup.Fluorine
Imports System.Diagnostics

Partial Public Class Functions


	''' <summary>
	''' Maps each GLAccountType member to its display label; any value that matches no case falls
	''' out of the Select and gets the fallback below.
	''' </summary>
	Public Function GLAccountTypeName(ByVal iAccountType As GLAccountType) As String

		Select Case iAccountType

			Case GLAccountType.Bank
				Return ("Bank")

			Case GLAccountType.AR
				Return ("Accounts Recievable")

			Case GLAccountType.CurrentAsset
				Return ("Current Asset")

			Case GLAccountType.FixedAsset
				Return ("Fixed Asset")

			Case GLAccountType.OtherAsset
				Return ("Other Asset")

			Case GLAccountType.AP
				Return ("Accounts Payable")

			Case GLAccountType.CurrentLiability
				Return ("Current Liability")

			Case GLAccountType.LongTermLiability
				Return ("Long Term Liability")

			Case GLAccountType.EquityNoClose
				Return ("Equity - Does not Close")

			Case GLAccountType.EquityClose
				Return ("Equity - Closes")

			Case GLAccountType.RetainedEarnings
				Return ("Retained Earnings")

			Case GLAccountType.Income
				Return ("Income")

			Case GLAccountType.IncomeOther
				Return ("Other Income")

			Case GLAccountType.COGS
				Return ("Cost of Goods Sold")

			Case GLAccountType.Expenses
				Return ("Expenses")

			Case GLAccountType.ExpensesOther
				Return ("Other Expenses")


		End Select

		' Reached for an integer cast to GLAccountType that has no case above.
		Return ("No Type")

	End Function
	Public Function CloseScript() As String
		Return "<script language=javascript>window.close();</script>"
	End Function
	''' <summary>
	''' FunctionCall is inserted as-is between the script tags, so it must already be valid
	''' JavaScript.
	''' </summary>
	Public Function Script(ByVal FunctionCall As String) As String
		Return "<script language=javascript>" & FunctionCall & "</script>"
	End Function
	''' <summary>
	''' The script only works in a window opened by another whose document holds a form with this
	''' name; the opener's form is submitted first and this window is closed afterwards.
	''' </summary>
	Public Function CloseScript(ByVal sFormName As String) As String

		Dim ReturnStr As String

		ReturnStr = "<script language=javascript>"
		ReturnStr &= "window.opener.document." & sFormName & ".submit();"
		ReturnStr &= "window.close();</script>"

		Return ReturnStr

	End Function
	''' <summary>
	''' Returns "First Last" from the user row; a key for which u.OverrideBlank yields 0 returns an
	''' empty string without running the query.
	''' </summary>
	Public Function UserName(ByVal UserKey As Long) As String

		If u.OverrideBlank(UserKey, 0, "") = 0 Then Return ""

		d.RemoveParameters()

		d.AddParameter("@UserKey", UserKey)
		Dim dr As DataRow = d.ExecuteDataRow("sptUserGetBasicInfo")

		If d.Populated() Then

			' First and last name are always joined by a single space.
			Return u.OverrideNull(dr("FirstName")) & " " & u.OverrideNull(dr("LastName"))

		End If

		Return ""

	End Function
	''' <summary>
	''' Same pattern as UserName: a key that u.OverrideBlank turns into 0 returns an empty string,
	''' and no row also returns an empty string.
	''' </summary>
	Public Function CompanyName(ByVal CompanyKey As Long) As String

		If u.OverrideBlank(CompanyKey, 0, "") = 0 Then Return ""

		d.RemoveParameters()

		d.AddParameter("@CompanyKey", CompanyKey)
		Dim dr As DataRow = d.ExecuteDataRow("sptCompanyGet")

		If d.Populated() Then

			Return u.OverrideNull(dr("CompanyName"))

		End If

		Return ""

	End Function
	''' <summary>
	''' Codes 0 to 3 have labels; every other code, including negatives, returns "???".
	''' </summary>
	Public Function ItemTypeName(ByVal ItemType As Int16) As String
		Select Case ItemType
			Case 0
				Return "Purchased"
			Case 1
				Return "Print"
			Case 2
				Return "Broadcast"
			Case 3
				Return "Expense Report"
			Case Else
				Return "???"
		End Select
	End Function
	''' <summary>
	''' Style 1 gives the name only, Style 2 gives number and name, and any other value gives the
	''' number only; for example, Style 2 with number 4000 and name Sales returns "4000 - Sales".
	''' </summary>
	Public Function AccountName(ByVal GLAccountKey As Long, Optional ByVal Style As Short = 1) As String

		If u.OverrideBlank(GLAccountKey, 0, "") = 0 Then Return ""

		d.RemoveParameters()

		d.AddParameter("@GLAccountKey", GLAccountKey)
		Dim dr As DataRow = d.ExecuteDataRow("sptGLAccountGet")

		If d.Populated() Then
			If Style = 1 Then
				Return u.OverrideNull(dr("AccountName"))
			ElseIf Style = 2 Then
				Return u.OverrideNull(dr("AccountNumber")) & " - " & u.OverrideNull(dr("AccountName"))
			Else
				' Style 3
				Return u.OverrideNull(dr("AccountNumber"))
			End If
		End If

		Return ""

	End Function
	''' <summary>
	''' The emitted function toggles the sort: a first click on field Name stores "Name", a second
	''' stores "Name DESC", and a third stores "Name" again because "Name DESC" no longer equals
	''' "Name". Each click then submits the page's first form.
	''' </summary>
	Public Function SortScript(ByVal sFuncName As String, ByVal HiddenFieldName As String) As String

		Dim ReturnStr As String

		ReturnStr = "<script language=javascript>"
		ReturnStr &= "function " & sFuncName & "(fld) {"

		ReturnStr &= "if(document.forms[0]." & HiddenFieldName & ".value==fld){"
		ReturnStr &= "document.forms[0]." & HiddenFieldName & ".value=fld+' DESC';"
		ReturnStr &= "} else {"
		ReturnStr &= "document.forms[0]." & HiddenFieldName & ".value=fld;}"

		ReturnStr &= "document.forms[0].submit();}</script>"

		Return ReturnStr

	End Function

	''' <summary>
	''' Returns True for every company key, so the attachment methods below always take their WebDAV
	''' branch.
	''' </summary>
	Public Function usingWebDAV(ByVal companyKey As Long) As Boolean
		Return True
	End Function


	''' <summary>
	''' Deletes every attachment listed for the entity. The list comes from a local DAL that shadows
	''' the class-level d, while DeleteAttachment runs on the class-level d, so the view being
	''' enumerated is not on the object the per-row calls reset. Each row's Boolean result is
	''' ignored.
	''' </summary>
	Public Sub DeleteAttachments(ByVal Entity As String, ByVal EntityKey As Long, ByVal CompanyKey As Long, ByVal userKey As Long)

		Dim d As New DAL
		Dim dv As DataView
		Dim dr As DataRowView

		d.RemoveParameters()

		d.AddParameter("@AssociatedEntity", SqlDbType.VarChar, 50, Entity)
		d.AddParameter("@EntityKey", SqlDbType.Int, EntityKey)
		dv = d.ExecuteDataView("sptAttachmentGetEntityList")

		If d.Populated Then
			For Each dr In dv
				DeleteAttachment(dr("AttachmentKey"), CompanyKey, userKey)
			Next
		End If

		dv.Dispose()
		dv = Nothing

		dr = Nothing

	End Sub
	''' <summary>
	''' Returns True at once for key 0. Otherwise it reads the stored path and file ID, then deletes
	''' the row inside a transaction and removes the stored file before committing. If storage
	''' removal fails, the row delete is rolled back and False is returned.
	''' </summary>
	Public Function DeleteAttachment(ByVal AttachmentKey As Long, ByVal CompanyKey As Long, ByVal userKey As Long) As Boolean

		If AttachmentKey = 0 Then Return True

		Dim sPath As String = ""
		Dim fileID As String = ""
		Dim attachmentInfo As New ASObject

		d.RemoveParameters()

		d.AddParameter("@AttachmentKey", AttachmentKey)
		Dim dr As DataRow = d.ExecuteDataRow("sptAttachmentGet")
		' When no row is found, sPath stays empty, so the WebDAV branch commits the delete without
		' touching storage.
		If Not dr Is Nothing Then
			sPath = u.OverrideNull(dr("Path"))
			attachmentInfo("ID") = u.OverrideNull(dr("FileID"))
		End If

		d.RemoveParameters()
		' The transaction starts after the lookup, so only the delete procedure and the file
		' removal fall inside it.
		d.BeginTransaction()

		d.AddParameter("@AttachmentKey", AttachmentKey)
		d.ExecNonQuery("sptAttachmentDelete")

		If usingWebDAV(CompanyKey) Then

			If sPath = "" Then
				' this would be for old dox set - when they weren't being stored
				d.CommitTransaction()
				Return True
			End If

			' The client is built from the company's server options string and the current
			' request's server utility, so this path needs an active HttpContext.
			Dim webDavClient As New WebDAV(userKey, CompanyKey, HttpContext.Current.Server, Nothing, GetWebDAVServerOptions(CompanyKey).optionsString)
			Dim objTrace As New System.Diagnostics.StackTrace()
			Dim objStackFrames As StackFrame() = objTrace.GetFrames()
			' Collects the method and declaring type of each stack frame so that the debug log
			' records which call chain requested the deletion.
			Dim sStack As String = ""

			' Iterate over frames.
			For Each f As StackFrame In objStackFrames
				Dim m As System.Reflection.MethodBase = f.GetMethod()
				sStack = sStack & "Method: " & m.Name & " in: " & m.ReflectedType.FullName & vbCrLf
			Next f

			u.logDebug(vbCrLf & "Delete Attachment. UserKey: " & userKey.ToString & "; AttachmentKey: " & AttachmentKey.ToString & "; Path: " & sPath & vbCrLf & "Stack Trace: " & vbCrLf & sStack & vbCrLf & vbCrLf)

			Dim boxParentID As String = ""

			' For Box, deleteFolder is given the parent ID, which is read from getFileInfo using
			' the file ID placed in attachmentInfo above.
			If webDavClient.serverOptions.isBox Then
				boxParentID = CStr(webDavClient.getFileInfo(attachmentInfo)("ParentID"))
			End If


			' Removes the folder at the server URL plus "attachments/" plus the stored path; a
			' False result undoes the row delete.
			If Not webDavClient.deleteFolder(webDavClient.pathEndsWith(webDavClient.webDAVServerURL) & "attachments/" & sPath, boxParentID, False) Then

				d.RollbackTransaction()
				Return False

			End If

		Else

			Dim sFileRoot As String
			Dim saFiles() As String
			Dim sFile As String

			' Local files sit under the FileRoot setting, then the company key, then Attachments,
			' and are named by attachment key with any extension. For key 42 the pattern "42.*"
			' matches 42.pdf but not 420.pdf.
			sFileRoot = u.EndsWith(u.GetAppSetting("FileRoot"), "\")

			saFiles = Directory.GetFiles(sFileRoot & CompanyKey & "\Attachments\", AttachmentKey & ".*")

			Try
				For Each sFile In saFiles

					File.Delete(sFile)

				Next
			Catch ex As Exception
				d.RollbackTransaction()
				Return False
			End Try

		End If

		d.CommitTransaction()
		Return True

	End Function


	''' <summary>
	''' Copies each attachment of one entity to another, using the same local-DAL listing as
	''' DeleteAttachments; CopyAttachment's return value is discarded for each row.
	''' </summary>
	Public Sub CopyAttachments(ByVal fromEntity As String, ByVal fromEntityKey As Long, ByVal toEntity As String, ByVal toEntityKey As Long, ByVal companyKey As Long, ByVal userKey As Long)

		Dim d As New DAL
		Dim dv As DataView
		Dim dr As DataRowView

		d.RemoveParameters()

		d.AddParameter("@AssociatedEntity", SqlDbType.VarChar, 50, fromEntity)
		d.AddParameter("@EntityKey", SqlDbType.Int, fromEntityKey)
		dv = d.ExecuteDataView("sptAttachmentGetEntityList")

		If d.Populated Then
			For Each dr In dv
				CopyAttachment(dr("AttachmentKey"), toEntity, toEntityKey, companyKey, userKey)
			Next
		End If

		dv.Dispose()
		dv = Nothing

		dr = Nothing

	End Sub
	''' <summary>
	''' Returns 0 when the source row is missing, -1 when a copy fails or an exception is raised,
	''' and otherwise newKey. Only the local branch assigns newKey, so a successful WebDAV copy also
	''' returns 0.
	''' </summary>
	Public Function CopyAttachment(ByVal AttachmentKey As Long, ByVal toEntity As String, ByVal toEntityKey As Long, ByVal companyKey As Long, ByVal userKey As Long) As Long

		Dim newKey As Long
		Dim fromPath As String = ""
		Dim fromFileID As String = ""
		Dim filename As String = ""
		Dim FileNameLC As String = ""
		Dim fileType As String = ""
		Dim sFileRoot As String = ""
		Dim fromFileName As String = ""
		Dim toFileName As String = ""
		Dim comments As String = ""
		Dim addedBy As Long
		Dim fileSize As Long

		d.RemoveParameters()

		d.AddParameter("@AttachmentKey", AttachmentKey)
		Dim dr As DataRow = d.ExecuteDataRow("sptAttachmentGet")
		If Not dr Is Nothing Then
			addedBy = u.OverrideNull(dr("AddedBy"), 0)
			filename = u.OverrideNull(dr("FileName"), "")
			comments = u.OverrideNull(dr("Comments"), "")
			fromPath = u.OverrideNull(dr("Path"))
			fromFileID = u.OverrideNull(dr("FileID"))
			fileSize = u.OverrideNull(dr("Size"), 0)
		Else
			Return 0
		End If

		If usingWebDAV(companyKey) Then
			Try
				Dim customerServerOptions As WebDAVServerOptions = GetWebDAVServerOptions(companyKey)
				Dim webDavClient As New WebDAV(userKey, companyKey, HttpContext.Current.Server, Nothing, customerServerOptions.optionsString)
				' fromFolder holds the folder computed for the target entity and key. It becomes
				' the copy destination and the @Path stored on the new row.
				Dim fromFolder As String = WebDAV.getAttachmentFolder(toEntity, toEntityKey)

				Dim toFolderID As String = ""


				' Select Case True takes the first flag that is set, so the Amazon flags win over
				' isBox. Each branch creates the destination folder and keeps its ID for copyFile.
				Select Case True
					Case customerServerOptions.isAmazon, customerServerOptions.isDORLEMEXAmazon
						' ---------------------------------------------------------------------------------
						' Copy file to new location in S3
						toFolderID = webDavClient.newFolder(webDavClient.pathEndsWith("attachments", False), fromFolder, "")

					' Box needs the ID of the attachments folder as the parent, so a second client
					' built from the same options looks that folder up by path.
					Case customerServerOptions.isBox

						' ---------------------------------------------------------------------------------
						' Copy file to new location in Box
						' Get the box id of the Project"s Attachments folder
						'  Create box client to get RootFolder
						Dim customerBoxClient As BoxWebDav = New BoxWebDav(userKey, companyKey, HttpContext.Current.Server, customerServerOptions, Nothing)

						Dim boxAttachFolder As WebDAVListItem = customerBoxClient.getFolderByPath(webDavClient.pathEndsWith("attachments"), True)
						Dim boxAttachID As String = boxAttachFolder.id

						toFolderID = webDavClient.newFolder(webDavClient.pathEndsWith(webDavClient.serverOptions.rootPath) & webDavClient.pathEndsWith("attachments"), fromFolder, boxAttachID)

					Case Else
						toFolderID = webDavClient.newFolder(webDavClient.pathEndsWith(webDavClient.webDAVServerURL) & "attachments", fromFolder, "", False)

				End Select

				' Checks the providers in the same order as above. The source is attachments plus
				' the stored fromPath, the destination is attachments plus fromFolder, and
				' existing files are replaced. A failed copy returns -1 before any row is written.
				Select Case True
					Case customerServerOptions.isAmazon, customerServerOptions.isDORLEMEXAmazon
						If Not webDavClient.copyFile(webDavClient.pathEndsWith("attachments") & fromPath, fromFileID, filename, webDavClient.pathEndsWith("attachments") & fromFolder, toFolderID, WebDAV.OverwriteOption.REPLACE, False) Then
							Return -1
						End If
					Case customerServerOptions.isBox
						If Not webDavClient.copyFile(webDavClient.pathEndsWith("attachments") & fromPath, fromFileID, filename, webDavClient.pathEndsWith("attachments") & fromFolder, toFolderID, WebDAV.OverwriteOption.REPLACE, False) Then
							Return -1
						End If
					Case Else
						If Not webDavClient.copyFile(webDavClient.pathEndsWith(webDavClient.webDAVServerURL) & webDavClient.pathEndsWith("attachments") & fromPath, fromFileID, filename, webDavClient.pathEndsWith(webDavClient.webDAVServerURL) & webDavClient.pathEndsWith("attachments") & fromFolder, toFolderID, WebDAV.OverwriteOption.REPLACE, False) Then
							Return -1
						End If
				End Select

				Dim toFileID As String = ""


				' The new Box file ID is found by listing the destination folder and matching the
				' file name exactly. If several items match, the last one wins; if none match,
				' toFileID stays empty before it goes through u.DBValue.
				If customerServerOptions.type = WebDAV.ServerType.BOX_NET Then
					Dim boxClient As New BoxWebDav(userKey, companyKey, HttpContext.Current.Server, customerServerOptions, Nothing)
					For Each dataItem As ASObject In boxClient.getFolderItems(boxClient.formatPath("", toFolderID), True, False)
						If u.OverrideBlank(dataItem("Name")) = filename Then
							toFileID = u.OverrideBlank(dataItem("ID"))
						End If
					Next
				End If


				' ---------------------------------------------------------------------------------
				' Store the attachment information in the DB
				d.RemoveParameters()

				' The new row copies the uploader, name, comments and size from the source, and
				' takes its path and file ID from the destination.
				d.AddParameter("@CompanyKey", companyKey)
				d.AddParameter("@AssociatedEntity", toEntity)
				d.AddParameter("@EntityKey", toEntityKey)
				d.AddParameter("@AddedBy", addedBy)
				d.AddParameter("@FileName", filename)
				d.AddParameter("@Comments", comments)

				d.AddParameter("@Path", fromFolder)
				d.AddParameter("@FileID", u.DBValue(toFileID))
				d.AddParameter("@Size", fileSize)

				d.AddParameter("@SafeFileName", customerServerOptions.useSafeFileName)

				d.ExecNonQuery("sptAttachmentInsertWebDav")
			Catch ex As Exception
				Return -1
			End Try

		Else      ' not webdav

			' The source file is named by the old attachment key plus the extension that
			' u.FileExtension takes from the lowercased file name. With key 42 and extension pdf,
			' it is 42.pdf, and the copy becomes the new key plus ".pdf" in the same folder.
			FileNameLC = LCase(filename)
			fileType = u.FileExtension(FileNameLC)
			sFileRoot = u.EndsWith(u.GetAppSetting("FileRoot"), "\") & companyKey.ToString & "\Attachments\"
			fromFileName = sFileRoot & AttachmentKey & "." & fileType

			' When the source file is absent, no row is inserted and 0 is returned.
			If u.FileExists(fromFileName) Then

				' The insert and the file copy share one transaction, so a failed copy rolls back
				' the new row and leaves no row without a file.
				d.BeginTransaction()

				d.RemoveParameters()

				d.AddParameter("@CompanyKey", companyKey)
				d.AddParameter("@AssociatedEntity", toEntity)
				d.AddParameter("@EntityKey", toEntityKey)
				d.AddParameter("@AddedBy", addedBy)
				d.AddParameter("@FileName", filename)
				d.AddParameter("@Comments", comments)
				d.AddIdentity("@oIdentity")

				d.ExecNonQuery("sptAttachmentInsert")

				newKey = d.GetIdentity("@oIdentity")

				If newKey > 0 Then
					toFileName = sFileRoot & newKey & "." & fileType
					Try
						Dim f As New FileInfo(fromFileName)
						' FileInfo.CopyTo without an overwrite flag throws if the target name
						' already exists, which leads to the rollback below.
						f.CopyTo(toFileName)
						d.CommitTransaction()
					Catch ex As Exception
						d.RollbackTransaction()
						Return -1
					End Try

				End If

			End If

		End If

		Return newKey

	End Function



	''' <summary>
	''' Returns 0 when the password passes and -1 otherwise. Every failed rule appends its own
	''' message to sErrMsg, separated by HTML line breaks, so all problems are reported together.
	''' The rules come from the preference row of the user's LoggedCompanyKey.
	''' </summary>
	Public Function ValidatePasswordFormat(ByVal sPassword As String, ByVal sUserID As String, ByVal lUserKey As Long, ByRef sErrMsg As String) As Integer

		' Ensures the password format
		Dim ReturnVal As Integer = 0
		Dim dr As DataRow
		Dim l As Long
		Dim lCompanyKey As Long
		Dim iPwdMinLength As Integer
		Dim iPwdRequireNumbers As Integer
		Dim iPwdRequireLetters As Integer
		Dim iPwdRequireSpecialChars As Integer
		Dim iPwdRequireCapital As Integer
		Dim iPwdRequireLower As Integer
		Dim iPwdNoUsername As Integer
        Dim bPwdRequireNumbersOk As Boolean
        Dim bPwdRequireLettersOk As Boolean
        Dim bPwdRequireSpecialCharsOk As Boolean
        Dim bPwdRequireCapitalOk As Boolean
        Dim bPwdRequireLowerOk As Boolean
        Dim bPwdNoUsernameOk As Boolean

        sErrMsg = ""

        ' Get the company first
        d.RemoveParameters()
        d.AddParameter("@UserKey", SqlDbType.Int, lUserKey)
        ' A missing user row makes the indexing throw, which is caught and reported as invalid
        ' user information with -1.
        Try
            dr = d.ExecuteDataRow("sptUserGetInfo")
            lCompanyKey = dr("LoggedCompanyKey")
        Catch ex As Exception
            sErrMsg = "Invalid user information"
            Return -1
        End Try

        d.RemoveParameters()
        Try
            ' A missing preference row for the company is handled the same way.
            dr = d.ExecuteDataRow(Data.CommandType.Text, "select * from tPreference (nolock) where CompanyKey = " & lCompanyKey)
            ' Each rule is on only when its flag equals 1; any other value, including a null
            ' turned into 0, counts as off.
            iPwdRequireNumbers = u.OverrideNull(dr("PwdRequireNumbers"), 0)
            iPwdRequireLetters = u.OverrideNull(dr("PwdRequireLetters"), 0)
            iPwdMinLength = u.OverrideNull(dr("PwdMinLength"), 0)
            iPwdRequireSpecialChars = u.OverrideBlank(dr("PwdRequireSpecialChars"), 0, "")
            iPwdRequireCapital = u.OverrideBlank(dr("PwdRequireCapital"), 0, "")
            iPwdRequireLower = u.OverrideBlank(dr("PwdRequireLowerCase"), 0, "")
            iPwdNoUsername = u.OverrideBlank(dr("PwdNotSimilarToUserID"), 0, "")
        Catch ex As Exception
            sErrMsg = "Invalid user information"
            Return -1
        End Try


        ' Checked only when a minimum is set; with a minimum of 8, "abc123" has length 6 and
        ' fails.
        If iPwdMinLength > 0 And sPassword.Length < iPwdMinLength Then
            sErrMsg = sErrMsg & "The password should be at least " & iPwdMinLength & " characters long<br>"
            ReturnVal = -1
        End If

        ' Each character rule stops at the first matching character, and a rule that is off counts
        ' as met.
        If iPwdRequireNumbers = 1 Then
            ' at least one number
            For l = 0 To Len(sPassword) - 1
                ' Char.IsNumber accepts any Unicode numeric character, not only 0 to 9.
                If Char.IsNumber(sPassword, l) Then
                    bPwdRequireNumbersOk = True
                    Exit For
                End If
            Next
        Else
            bPwdRequireNumbersOk = True
        End If

        If iPwdRequireSpecialChars = 1 Then
            ' at least one non alpha character
            For l = 0 To sPassword.Length - 1
                ' Any character that is not a letter or digit counts as special, including a
                ' space.
                If Char.IsLetterOrDigit(sPassword, l) = False Then
                    bPwdRequireSpecialCharsOk = True
                    Exit For
                End If
            Next
        Else
            bPwdRequireSpecialCharsOk = True
        End If

        If iPwdRequireCapital = 1 Then
            ' at least one Capital
            For l = 0 To sPassword.Length - 1
                If Char.IsUpper(sPassword, l) Then
                    bPwdRequireCapitalOk = True
                    Exit For
                End If
            Next
        Else
            bPwdRequireCapitalOk = True
        End If

        If iPwdRequireLower = 1 Then
            ' at least one Lower case
            For l = 0 To sPassword.Length - 1
                If Char.IsLower(sPassword, l) Then
                    bPwdRequireLowerOk = True
                    Exit For
                End If
            Next
        Else
            bPwdRequireLowerOk = True
        End If

        ' Rejects a password containing the full ID or its first or last four characters. For
        ' "jsmith" those are "jsmi" and "mith", so "Xmith99!" fails. IDs of four or fewer
        ' characters use the whole ID for both. Contains is case-sensitive, and an empty ID is
        ' contained in every password, so it always fails.
        If iPwdNoUsername = 1 Then
            Dim first4 As String
            Dim last4 As String
            If sUserID.Length > 4 Then
                first4 = sUserID.Substring(0, 4)
                last4 = sUserID.Substring(sUserID.Length - 4, 4)
            Else
                first4 = sUserID
                last4 = sUserID
            End If
            ' Does NOT contain UserID
            If Not sPassword.Contains(sUserID) And Not sPassword.Contains(first4) And Not sPassword.Contains(last4) Then
                bPwdNoUsernameOk = True
            End If
        Else
            bPwdNoUsernameOk = True
        End If


        If iPwdRequireLetters = 1 Then
            ' at least one letter
            For l = 0 To Len(sPassword) - 1
                If Char.IsLetter(sPassword, l) Then
                    bPwdRequireLettersOk = True
                    Exit For
                End If
            Next
        Else
            bPwdRequireLettersOk = True
        End If

        ' Messages follow the length message in a fixed order: number, letter, special, capital,
        ' lower case, user ID.
        If bPwdRequireNumbersOk = False Then
            sErrMsg = sErrMsg & "Passwords must include at least one number<br />"
            ReturnVal = -1
        End If
        If bPwdRequireLettersOk = False Then
            sErrMsg = sErrMsg & "Passwords must include at least one letter<br />"
            ReturnVal = -1
        End If
        If bPwdRequireSpecialCharsOk = False Then
            sErrMsg = sErrMsg & "Passwords must include at least one special (non-alphanumeric) character (e.g. ""#"", ""@"", ""$"", etc.)<br />"
            ReturnVal = -1
        End If
        If bPwdRequireCapitalOk = False Then
            sErrMsg = sErrMsg & "Password must include at least one capital letter<br />"
            ReturnVal = -1
        End If
        If bPwdRequireLowerOk = False Then
            sErrMsg = sErrMsg & "Passwords must include at least one lower case letter<br />"
            ReturnVal = -1
        End If
        If bPwdNoUsernameOk = False Then
            sErrMsg = sErrMsg & "Passwords may not be similar to the User ID<br />"
            ReturnVal = -1
        End If

        ValidatePasswordFormat = ReturnVal

    End Function
	''' <summary>
	''' Builds the set of days covered by the company's block-out events and returns False when
	''' dteDate falls on one. Days are compared as short date strings, so the time of day is
	''' ignored.
	''' </summary>
	Public Function ValidCompanyDate(ByVal lCompanyKey As Long, ByVal dteDate As Date) As Boolean

		' Ensures the Company Block Out Dates are respected
		Dim aBlockOutDays As New Hashtable
		Dim dBlockOutStart As Date
		Dim dBlockOutEnd As Date
		Dim dCounterDate As Date
		Dim iTZI As Int16
		Dim iDuration As Long
		Dim sDate As String

		aBlockOutDays.Clear()

		' Check the "On Schedule" flag
		d.RemoveParameters()

		d.AddParameter("@Entity", "Company")
		d.AddParameter("@EntityKey", lCompanyKey)
		Dim dv As DataView = d.ExecuteDataView("sptCalendarGetBlockOutOnSchedule")

		For Each drv As DataRowView In dv
			' A null TimeZoneIndex falls back to 35 before both event times go through
			' ToLocalTime.
			iTZI = u.OverrideNull(drv("TimeZoneIndex"), 35)

			' The start date 
			dBlockOutStart = ToLocalTime(drv("EventStart"), iTZI)
			dBlockOutEnd = ToLocalTime(drv("EventEnd"), iTZI)

			' Division gives a Double that is rounded to the nearest whole day when stored in the
			' Long. 180 minutes gives 0.125, which becomes 0 and is raised to 1 below. 1500
			' minutes gives 1.04, which becomes 1. 2160 minutes gives 1.5, which rounds to 2.
			iDuration = DateDiff(DateInterval.Minute, dBlockOutStart, dBlockOutEnd)

			iDuration = iDuration / 1440

			'In cases where the event was an hour or so (a few minutes over 24 hours), the count is off due to daylight savings 
			'In those cases, the duration should still be one day
			If iDuration <= 0 Then
				iDuration = 1
			End If

			' Drop the time to zero
			dBlockOutStart = CDate(dBlockOutStart.ToShortDateString)

			' The blocked range is the start day plus duration minus one days, and the original
			' end time is discarded. A duration of 2 starting on the 3rd blocks the 3rd and the
			' 4th.
			dBlockOutEnd = DateAdd(DateInterval.Day, iDuration - 1, dBlockOutStart)

			dCounterDate = dBlockOutStart
			Do Until dCounterDate > dBlockOutEnd
				sDate = dCounterDate.ToShortDateString
				' Overlapping events add each day only once. The keys use the current culture's
				' short date format, which the lookup below also uses.
				If aBlockOutDays.ContainsKey(sDate) = False Then aBlockOutDays.Add(sDate, sDate)
				dCounterDate = DateAdd(DateInterval.Day, 1, dCounterDate)
			Loop

		Next

		' now look at the selected date
		sDate = dteDate.ToShortDateString
		If aBlockOutDays.ContainsKey(sDate) Then
			Return False
		Else
			Return True
		End If


	End Function
	''' <summary>
	''' Indexes 1 to 7 line up with Weekday using Sunday as the first day, from 1 for Sunday to 7
	''' for Saturday. Index 0 is unused, and a project that is not found returns False.
	''' </summary>
	Public Function ValidProjectDate(ByVal lProjectKey As Long, ByVal dteDate As Date) As Boolean

		' Project Workdays may use any date combination of these 11 Work days.
		' For now will only use the 7 days and expand, if necessary, later
		'
		Dim aWorkdays(7) As Boolean

		d.RemoveParameters()

		d.AddParameter("@ProjectKey", lProjectKey)

		Dim dr As DataRow = d.ExecuteDataRow("sptProjectGet")

		If Not dr Is Nothing Then
			aWorkdays(0) = True
			aWorkdays(1) = u.DBBool(dr("WorkSun"))
			aWorkdays(2) = u.DBBool(dr("WorkMon"))
			aWorkdays(3) = u.DBBool(dr("WorkTue"))
			aWorkdays(4) = u.DBBool(dr("WorkWed"))
			aWorkdays(5) = u.DBBool(dr("WorkThur"))
			aWorkdays(6) = u.DBBool(dr("WorkFri"))
			aWorkdays(7) = u.DBBool(dr("WorkSat"))

			' When all seven flags add up to zero, Monday to Friday become workdays. A Saturday
			' date then reads index 7, which is False.
			If u.OverrideNull(dr("WorkSun"), 0) + u.OverrideNull(dr("WorkMon"), 0) + u.OverrideNull(dr("WorkTue"), 0) + u.OverrideNull(dr("WorkWed"), 0) + u.OverrideNull(dr("WorkThur"), 0) + u.OverrideNull(dr("WorkFri"), 0) + u.OverrideNull(dr("WorkSat"), 0) = 0 Then
				aWorkdays(2) = True
				aWorkdays(3) = True
				aWorkdays(4) = True
				aWorkdays(5) = True
				aWorkdays(6) = True
			End If

			Dim dayOfWeek As Integer = Weekday(dteDate, FirstDayOfWeek.Sunday)
			Return aWorkdays(dayOfWeek)
		End If

		Return False

	End Function


	''' <summary>
	''' A blank folder name returns overrideIfBlank, -1 by default, without calling the procedure;
	''' otherwise the procedure's return value is passed back as is.
	''' </summary>
	Public Function validCMFolder(ByVal companyKey As Long, ByVal folderName As String, ByVal entity As String, Optional ByVal userKey As Long = 0, Optional ByVal overrideIfBlank As Long = -1) As Long

		If Len(folderName) = 0 Then Return overrideIfBlank

		d.RemoveParameters()

		d.AddParameter("@CompanyKey", companyKey)
		d.AddParameter("@FolderName", folderName)
		d.AddParameter("@Entity", entity)
		d.AddParameter("@UserKey", userKey)

		d.ExecNonQuery("sptCMFolderValid")

		Return d.ReturnValue


	End Function
	''' <summary>
	''' The blank check runs before trimming, so a name of only spaces reaches the procedure as an
	''' empty string. The trimmed name is cut to 200 characters, and only a positive return value is
	''' passed back; anything else becomes 0.
	''' </summary>
	Public Function validCompanySource(ByVal companyKey As Long, ByVal sourceName As String, Optional ByVal overrideIfBlank As Long = -1) As Long

		If Len(sourceName) = 0 Then Return overrideIfBlank

		d.RemoveParameters()

		d.AddParameter("@CompanyKey", companyKey)
		d.AddParameter("@SourceName", Left(sourceName.Trim, 200))

		d.ExecNonQuery("sptSourceValid")

		If d.ReturnValue > 0 Then
			Return d.ReturnValue
		End If

		Return 0

	End Function

End Class
