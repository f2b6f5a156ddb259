Imports com.TheSilentGroup.Fluorine
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Value, configuration, file, web, encryption and logging helpers used by every part of the
''' framework. Each instance keeps its own error list.
''' </summary>
Public Class Utilities

    ' Keys of the product's own tickets (Encrypt/Decrypt); the second one is chosen by altKey.
    Private Const TICKET_KEY As String = "GALTEVIO.Framework.Utilities.Ticket"
    Private Const TICKET_KEY_ALT As String = "GALTEVIO.Framework.Utilities.Secure"

    ' The time-zone work is done by Functions; one instance with its zones loaded serves all.
    Private Shared ReadOnly zoneFunctions As New Lazy(Of Functions)(
        Function()
            Dim f As New Functions
            f.LoadTimeZones()
            Return f
        End Function)

    Private errors As New List(Of String)

#Region "Values"

    Private Function IsNull(ByVal value As Object) As Boolean
        Return IsNothing(value) OrElse IsDBNull(value)
    End Function

    Private Function IsBlank(ByVal value As Object, ByVal blank As String) As Boolean
        Return IsNull(value) OrElse value.ToString() = blank
    End Function

    ''' <summary>The value as text; "" for Nothing or DBNull.</summary>
    Public Function OverrideBlank(ByVal value As Object) As String
        If IsNull(value) Then Return ""
        If TypeOf value Is Guid Then Return value.ToString()
        Return CStr(value)
    End Function

    ''' <summary>
    ''' The override when the value is Nothing, DBNull or equal to blank, else the value converted
    ''' to the override's type (String, Boolean, Long, Date, an enum ...).
    ''' </summary>
    Public Function OverrideBlank(Of T)(ByVal value As Object, ByVal override As T, Optional ByVal blank As String = "") As T
        If IsBlank(value, blank) Then Return override
        Return CType(Conversions.ChangeType(value, GetType(T)), T)
    End Function

    ''' <summary>
    ''' As above for a whole-number override, with a Long result (keys can pass Integer's range).
    ''' A Nothing override also lands here, as 0.
    ''' </summary>
    Public Function OverrideBlank(ByVal value As Object, ByVal override As Integer, Optional ByVal blank As String = "") As Int64
        Return OverrideBlank(value, CLng(override), blank)
    End Function

    ''' <summary>The value as text; "" for Nothing or DBNull.</summary>
    Public Function OverrideNull(ByVal value As Object) As String
        Return OverrideBlank(value)
    End Function

    ''' <summary>The override when the value is Nothing or DBNull, else the value as text.</summary>
    Public Function OverrideNull(ByVal value As Object, ByVal override As String) As String
        If IsNull(value) Then Return override
        Return CStr(value)
    End Function

    ''' <summary>
    ''' The override when the value is Nothing, DBNull or "" (which has no number), else the value
    ''' rounded to roundTo digits.
    ''' </summary>
    Public Function OverrideNull(ByVal value As Object, ByVal override As Double, Optional ByVal roundTo As Int16 = 2) As Double
        If IsBlank(value, "") Then Return override
        Return Math.Round(CDbl(value), roundTo)
    End Function

    ''' <summary>The override when the value is Nothing, DBNull or "" (which has no number).</summary>
    Public Function OverrideNull(ByVal value As Object, ByVal override As Int64) As Int64
        Return OverrideBlank(value, override)
    End Function

    ''' <summary>The override when the value is Nothing, DBNull or "" (which has no date).</summary>
    Public Function OverrideNull(ByVal value As Object, ByVal override As Date) As Date
        Return OverrideBlank(value, override)
    End Function

    Public Function OverrideNull(ByVal value As Object, ByVal override As Object) As Object
        If IsNull(value) Then Return override
        Return value
    End Function

    ''' <summary>DBNull.Value for Nothing, DBNull or "", else the value.</summary>
    Public Function DBValue(ByVal value As Object) As Object
        If IsBlank(value, "") Then Return DBNull.Value
        Return value
    End Function

    ''' <summary>As DBValue(value), and DBNull.Value also when the value equals nullValue.</summary>
    Public Function DBValue(ByVal value As Object, ByVal nullValue As Object) As Object
        If Not IsBlank(value, "") AndAlso value = nullValue Then Return DBNull.Value
        Return DBValue(value)
    End Function

    ''' <summary>A date for a parameter (only its day with dateOnly); DBNull.Value when empty.</summary>
    Public Function DBDateValue(ByVal value As Object, Optional ByVal dateOnly As Boolean = False) As Object
        If IsBlank(value, "") Then Return DBNull.Value
        Dim dte As Date = CDate(value)
        If dte = Date.MinValue Then Return DBNull.Value
        If dateOnly Then Return dte.Date
        Return dte
    End Function

    ''' <summary>A database bit, number or text as Boolean; False for Nothing, DBNull or "".</summary>
    Public Function DBBool(ByVal value As Object) As Boolean
        Return OverrideBlank(value, False)
    End Function

    ''' <summary>1 for True, 0 for False.</summary>
    Public Function DBBoolValue(ByVal value As Boolean) As Integer
        Return If(value, 1, 0)
    End Function

    Public Function BoolToDB(ByVal value As Boolean) As Integer
        Return DBBoolValue(value)
    End Function

    ''' <summary>Doubles single quotes for inline SQL.</summary>
    Public Function DBSafe(ByVal text As Object) As String
        Return OverrideBlank(text).Replace("'", "''")
    End Function

    ''' <summary>A date as yyyy-MM-dd for inline SQL or a query string.</summary>
    Public Function getSQLDate(ByVal value As Object) As String
        Return CDate(value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

    Public Function cGUID(ByVal text As String) As Guid
        Return New Guid(text)
    End Function

    ''' <summary>The number with at least two digits.</summary>
    Public Function padZero(ByVal n As Integer) As String
        Return n.ToString("00")
    End Function

    ''' <summary>The text with suffix appended unless it already ends with it.</summary>
    Public Function EndsWith(ByVal text As Object, ByVal suffix As String) As String
        Dim s As String = OverrideBlank(text)
        If s.EndsWith(suffix, StringComparison.Ordinal) Then Return s
        Return s & suffix
    End Function

    Public Function Replace(ByVal text As Object, ByVal find As String, ByVal replacement As String) As String
        Return OverrideBlank(text).Replace(find, replacement)
    End Function

    ''' <summary>The text as UTF-8 bytes.</summary>
    Public Function ByteString(ByVal text As String) As Byte()
        Return Encoding.UTF8.GetBytes(OverrideBlank(text))
    End Function

    ''' <summary>True when the text is not empty and has only digits or characters of allowedChars.</summary>
    Public Function ValidateNumber(ByVal text As Object, Optional ByVal allowedChars As String = "") As Boolean
        Dim s As String = OverrideBlank(text)
        Return s.Length > 0 AndAlso s.All(Function(c) Char.IsDigit(c) OrElse allowedChars.Contains(c))
    End Function

    Public Function ValidateEMail(ByVal address As Object) As Boolean
        Return Regex.IsMatch(OverrideBlank(address).Trim(), "^[^@\s]+@[^@\s]+\.[^@\s]+$")
    End Function

    ''' <summary>The culture of a culture index (LCID), e.g. 1033 for en-US.</summary>
    Public Function ci(ByVal cultureIndex As Integer) As CultureInfo
        Return New CultureInfo(cultureIndex)
    End Function

    ''' <summary>The date in the culture's short date form; "" when empty.</summary>
    Public Function ToLocalDate(ByVal value As Object, ByVal culture As Integer) As String
        If IsBlank(value, "") Then Return ""
        Return CDate(value).ToString("d", ci(culture))
    End Function

#End Region

#Region "Time zones"

    Public Function ToLocalTime(ByVal utc As Date, ByVal timeZoneIndex As Integer, Optional ByVal organizerTimeZoneIndex As Integer = -1, Optional ByVal daylightCheckDate As Date = #1/1/1900#) As Date
        Return zoneFunctions.Value.ToLocalTime(utc, timeZoneIndex, organizerTimeZoneIndex, daylightCheckDate)
    End Function

    Public Function ToUTCTime(ByVal local As Date, ByVal timeZoneIndex As Integer) As Date
        Return zoneFunctions.Value.ToUTCTime(local, timeZoneIndex)
    End Function

    ''' <summary>The zone's offset from UTC at that UTC time, daylight time included.</summary>
    Public Function getTimeZoneOffset(ByVal value As Date, ByVal timeZoneIndex As Integer) As TimeSpan
        Return ToLocalTime(value, timeZoneIndex) - value
    End Function

#End Region

#Region "Configuration, files, web"

    ''' <summary>The appSettings value; "" for a missing key.</summary>
    Public Function GetAppSetting(ByVal key As String) As String
        Return OverrideBlank(ConfigurationManager.AppSettings(key))
    End Function

    Public Function MapPath(ByVal path As String) As String
        Return HttpContext.Current.Server.MapPath(path)
    End Function

    Public Function FileExists(ByVal path As String) As Boolean
        Return File.Exists(path)
    End Function

    ''' <summary>Whether the folder exists; with create a missing folder is made.</summary>
    Public Function FolderExists(ByVal path As String, ByVal create As Boolean) As Boolean
        If Directory.Exists(path) Then Return True
        If Not create Then Return False
        Directory.CreateDirectory(path)
        Return True
    End Function

    ''' <summary>The extension without its dot ("pdf" for "a.pdf").</summary>
    Public Function FileExtension(ByVal fileName As String) As String
        Return System.IO.Path.GetExtension(fileName).TrimStart("."c)
    End Function

    Public Sub WriteToFile(ByVal path As String, ByVal text As String)
        File.WriteAllText(path, text)
    End Sub

    Public Function XMLGetAttrValue(ByVal node As XmlNode, ByVal name As String) As String
        Dim attr As XmlAttribute = node.Attributes(name)
        If attr Is Nothing Then Return ""
        Return attr.Value
    End Function

    Public Sub XMLSetAttrValue(ByVal doc As XmlDocument, ByVal node As XmlNode, ByVal name As String, ByVal value As String)
        Dim attr As XmlAttribute = node.Attributes(name)
        If attr Is Nothing Then attr = node.Attributes.Append(doc.CreateAttribute(name))
        attr.Value = value
    End Sub

    ''' <summary>url?query, the query encrypted by EncryptQS unless encrypt is False.</summary>
    Public Function BuildLink(ByVal url As String, ByVal query As String, Optional ByVal encrypt As Boolean = True) As String
        Return url & If(url.Contains("?"), "&", "?") & If(encrypt, EncryptQS(query), query)
    End Function

    ''' <summary>Runs a page of this application (relative, "../" or "~/") and returns its output.</summary>
    Public Function RenderPage(ByVal url As String) As String
        Using sw As New StringWriter
            HttpContext.Current.Server.Execute(url, sw)
            Return sw.ToString()
        End Using
    End Function

    ''' <summary>The text that a GET of the absolute url returns; "" when the request fails.</summary>
    Public Function RenderPageFromDifferentDomain(ByVal url As String) As String
        Try
            Using wc As New Net.WebClient
                Return wc.DownloadString(url)
            End Using
        Catch ex As Net.WebException
            Return ""
        End Try
    End Function

    ''' <summary>Whether the current request comes from, or is for, the Platinum (mobile) pages.</summary>
    Public Function isRequestFromPlatinum() As Boolean
        If HttpContext.Current Is Nothing Then Return False
        Dim r As HttpRequest = HttpContext.Current.Request
        Return r.Url.AbsolutePath.ToLower().Contains("/platinum/") OrElse
            (r.UrlReferrer IsNot Nothing AndAlso r.UrlReferrer.AbsolutePath.ToLower().Contains("/platinum/"))
    End Function

    ''' <summary>
    ''' The rows as HTML option elements, after a first option for the prompt when the prompt is a
    ''' non-empty text (False or "" gives none).
    ''' </summary>
    Public Function DDBuildDropDown(ByVal dv As DataView, ByVal textField As String, ByVal valueField As String, Optional ByVal prompt As Object = "", Optional ByVal promptValue As Object = "") As String
        Dim sb As New StringBuilder
        If TypeOf prompt Is String AndAlso CStr(prompt).Length > 0 Then sb.Append(DDOption(promptValue, prompt))
        For Each row As DataRowView In dv
            sb.Append(DDOption(row(valueField), row(textField)))
        Next
        Return sb.ToString()
    End Function

    Private Function DDOptionStart(ByVal value As Object) As String
        Return "<option value=""" & HttpUtility.HtmlAttributeEncode(OverrideBlank(value)) & """"
    End Function

    Private Function DDOption(ByVal value As Object, ByVal text As Object) As String
        Return DDOptionStart(value) & ">" & HttpUtility.HtmlEncode(OverrideBlank(text)) & "</option>"
    End Function

    ''' <summary>Marks the option with that value as selected.</summary>
    Public Function DDSetSelected(ByVal html As String, ByVal value As Object) As String
        Return html.Replace(DDOptionStart(value) & ">", DDOptionStart(value) & " selected>")
    End Function

#End Region

#Region "Encryption"

    ''' <summary>
    ''' Encrypts the value as text. urlSafe gives text that can go into a query string as it is;
    ''' altKey uses the second key; salted makes each result different (otherwise equal values
    ''' give equal results). Decrypt with the same urlSafe and altKey.
    ''' </summary>
    Public Function Encrypt(ByVal value As Object, Optional ByVal urlSafe As Boolean = False, Optional ByVal altKey As Boolean = False, Optional ByVal salted As Boolean = False) As String
        Return New Encryptor().Encrypt(OverrideBlank(value), If(altKey, TICKET_KEY_ALT, TICKET_KEY), urlSafe, salted)
    End Function

    ''' <summary>The text that Encrypt gave; "" when the value is not such a text.</summary>
    Public Function Decrypt(ByVal value As Object, Optional ByVal urlSafe As Boolean = False, Optional ByVal altKey As Boolean = False) As String
        Return New Encryptor().Decrypt(OverrideBlank(value), If(altKey, TICKET_KEY_ALT, TICKET_KEY), urlSafe)
    End Function

    ''' <summary>Encrypts a whole query string for a link.</summary>
    Public Function EncryptQS(ByVal text As String) As String
        Return Encrypt(text, True)
    End Function

    ''' <summary>SHA-256 of the text as lower-case hex.</summary>
    Public Function ComputeHash(ByVal text As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(OverrideBlank(text)))).Replace("-", "").ToLower()
        End Using
    End Function

#End Region

#Region "Flash client data"

    Public Function getASObjectFromDataRow(ByVal row As DataRow) As ASObject
        Return RemoteObjectRequest.getASObjectFromDataRow(row)
    End Function

    Public Function getArrayFromDataTable(ByVal dt As DataTable) As Array
        Return RemoteObjectRequest.getArrayFromDataTable(dt)
    End Function

    ''' <summary>Copies every key of source into target.</summary>
    Public Sub mergeASObjects(ByVal source As ASObject, ByVal target As ASObject)
        For Each key As Object In source.Keys
            target(key) = source(key)
        Next
    End Sub

    Private Function FieldList(ByVal fields As String) As List(Of String)
        Return fields.Split(","c).Select(Function(f) f.Trim().ToLower()).ToList()
    End Function

    ''' <summary>Keeps only the comma-listed columns.</summary>
    Public Sub filterTableColumns(ByRef table As DataTable, ByVal fields As String)
        Dim keep As List(Of String) = FieldList(fields)
        For i As Integer = table.Columns.Count - 1 To 0 Step -1
            If Not keep.Contains(table.Columns(i).ColumnName.ToLower()) Then table.Columns.RemoveAt(i)
        Next
    End Sub

    ''' <summary>Drops the comma-listed columns.</summary>
    Public Sub removeTableColumns(ByRef table As DataTable, ByVal fields As String)
        For Each field As String In FieldList(fields)
            If table.Columns.Contains(field) Then table.Columns.Remove(field)
        Next
    End Sub

#End Region

#Region "Error list"

    Public Sub ErrorAdd(ByVal message As String)
        errors.Add(message)
    End Sub

    Public ReadOnly Property ErrorCount As Integer
        Get
            Return errors.Count
        End Get
    End Property

    ''' <summary>The messages as HTML lines, or with normalString as plain text lines.</summary>
    Public Function ErrorGetHTML(Optional ByVal normalString As Boolean = False) As String
        If normalString Then Return String.Join(vbCrLf, errors)
        Return String.Join("<br />", errors.Select(Function(m) HttpUtility.HtmlEncode(m)))
    End Function

    ''' <summary>Adds the message when the value is blank.</summary>
    Public Sub Required(ByVal value As String, ByVal message As String)
        If OverrideBlank(value).Trim().Length = 0 Then ErrorAdd(message)
    End Sub

#End Region

#Region "Logging and mail"

    ''' <summary>
    ''' Appends a line to the file in the application's log folder. Levels: 1 error, 2 progress,
    ''' 3 detail. A log that cannot be written never breaks the caller.
    ''' </summary>
    Public Sub logToFile(ByVal message As String, ByVal level As Integer, ByVal fileName As String)
        Try
            Dim folder As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log")
            FolderExists(folder, True)
            File.AppendAllText(System.IO.Path.Combine(folder, fileName), Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & level & vbTab & message & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub logError(ByVal message As String)
        logToFile(message, 1, "error.wjlog")
    End Sub

    Public Sub logDebug(ByVal message As String)
        logToFile(message, 3, "debug.wjlog")
    End Sub

    ''' <summary>Mails an error report to the address of the ErrorEmail setting.</summary>
    Public Sub EmailError(ByVal subject As String, ByVal body As String)
        Dim mail As New SMTP
        mail.AddTo(GetAppSetting("ErrorEmail"))
        mail.From = ""
        mail.Subject = subject
        mail.Body = body
        mail.SendMail()
    End Sub

    ''' <summary>One id for the log rows of one send.</summary>
    Public Function logEmailGetUniqueID() As String
        Return Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>Writes one step of a send (its status) as a row of the e-mail log.</summary>
    Public Sub logEmailToDB(ByVal id As String, ByVal companyKey As Long, ByVal userKey As Long, ByVal from As String, ByVal [to] As String, ByVal subject As String, ByVal body As String, ByVal method As String, ByVal status As String)
        Dim d As New DAL
        d.AddParameter("@EmailID", id)
        d.AddParameter("@CompanyKey", companyKey)
        d.AddParameter("@UserKey", userKey)
        d.AddParameter("@FromAddress", from)
        d.AddParameter("@ToAddress", [to])
        d.AddParameter("@Subject", subject)
        d.AddParameter("@Body", body)
        d.AddParameter("@Method", method)
        d.AddParameter("@Status", status)
        d.ExecNonQuery("sptEmailLogInsert")
    End Sub

#End Region

End Class
