''' <summary>
''' The helpers that the remote object handlers call without qualifier. Each hands on to
''' Utilities, or to Functions for the time zone name and the company row.
''' </summary>
Public Module UtilityFunctions

    ''' <summary>
    ''' One Utilities instance, created once and kept for the module's lifetime, serves every call
    ''' in this module; calls from different requests all go through it.
    ''' </summary>
    Private ReadOnly sharedUtilities As New Utilities

    Public Function OverrideBlank(ByVal value As Object) As String
        Return sharedUtilities.OverrideBlank(value)
    End Function

    ''' <summary>
    ''' With a generic override, the result comes back as the override's own type T.
    ''' </summary>
    Public Function OverrideBlank(Of T)(ByVal value As Object, ByVal override As T, Optional ByVal blank As String = "") As T
        Return sharedUtilities.OverrideBlank(value, override, blank)
    End Function

    ''' <summary>
    ''' VB prefers a non-generic overload to an equally specific generic one, so an Integer override
    ''' lands here, and the result widens to Int64 rather than Integer.
    ''' </summary>
    Public Function OverrideBlank(ByVal value As Object, ByVal override As Integer, Optional ByVal blank As String = "") As Int64
        Return sharedUtilities.OverrideBlank(value, override, blank)
    End Function

    Public Function OverrideNull(ByVal value As Object) As String
        Return sharedUtilities.OverrideNull(value)
    End Function

    Public Function OverrideNull(ByVal value As Object, ByVal override As String) As String
        Return sharedUtilities.OverrideNull(value, override)
    End Function

    ''' <summary>
    ''' Unless the caller passes roundTo, it is 2 when handed on to Utilities.
    ''' </summary>
    Public Function OverrideNull(ByVal value As Object, ByVal override As Double, Optional ByVal roundTo As Int16 = 2) As Double
        Return sharedUtilities.OverrideNull(value, override, roundTo)
    End Function

    Public Function OverrideNull(ByVal value As Object, ByVal override As Int64) As Int64
        Return sharedUtilities.OverrideNull(value, override)
    End Function

    Public Function OverrideNull(ByVal value As Object, ByVal override As Date) As Date
        Return sharedUtilities.OverrideNull(value, override)
    End Function

    ''' <summary>
    ''' A String override takes the String overload above. The Object overload is reached when the
    ''' override's static type matches none of the typed overloads.
    ''' </summary>
    Public Function OverrideNull(ByVal value As Object, ByVal override As Object) As Object
        Return sharedUtilities.OverrideNull(value, override)
    End Function

    Public Function DBValue(ByVal value As Object) As Object
        Return sharedUtilities.DBValue(value)
    End Function

    Public Function DBValue(ByVal value As Object, ByVal nullValue As Object) As Object
        Return sharedUtilities.DBValue(value, nullValue)
    End Function

    Public Function DBDateValue(ByVal value As Object, ByVal dateOnly As Boolean) As Object
        Return sharedUtilities.DBDateValue(value, dateOnly)
    End Function

    Public Function DBBool(ByVal value As Object) As Boolean
        Return sharedUtilities.DBBool(value)
    End Function

    Public Function DBBoolValue(ByVal value As Boolean) As Integer
        Return sharedUtilities.DBBoolValue(value)
    End Function

    Public Function DBSafe(ByVal text As Object) As String
        Return sharedUtilities.DBSafe(text)
    End Function

    Public Function cGUID(ByVal text As String) As Guid
        Return sharedUtilities.cGUID(text)
    End Function

    Public Function GetAppSetting(ByVal key As String) As String
        Return sharedUtilities.GetAppSetting(key)
    End Function

    Public Function EndsWith(ByVal text As Object, ByVal suffix As String) As String
        Return sharedUtilities.EndsWith(text, suffix)
    End Function

    Public Function ValidateEMail(ByVal address As Object) As Boolean
        Return sharedUtilities.ValidateEMail(address)
    End Function

    ''' <summary>
    ''' The three flags are passed through unchanged. Callers leaving them out get False for each.
    ''' </summary>
    Public Function Encrypt(ByVal value As Object, Optional ByVal urlSafe As Boolean = False, Optional ByVal altKey As Boolean = False, Optional ByVal salted As Boolean = False) As String
        Return sharedUtilities.Encrypt(value, urlSafe, altKey, salted)
    End Function

    ''' <summary>
    ''' Unlike Encrypt, this overload takes no salted flag; only urlSafe and altKey are handed on.
    ''' </summary>
    Public Function Decrypt(ByVal value As Object, Optional ByVal urlSafe As Boolean = False, Optional ByVal altKey As Boolean = False) As String
        Return sharedUtilities.Decrypt(value, urlSafe, altKey)
    End Function

    Public Function EncryptQS(ByVal text As String) As String
        Return sharedUtilities.EncryptQS(text)
    End Function

    Public Sub logError(ByVal message As String)
        sharedUtilities.logError(message)
    End Sub

    ''' <summary>Plain text as HTML: characters escaped, line breaks as &lt;br&gt;.</summary>
    Public Function ToHTML(ByVal text As String) As String
        ' The text is encoded before the tags are inserted, so the <br> tags are not escaped. CRLF
        ' is folded to LF first, so each pair yields one break rather than two. A lone CR then
        ' becomes LF, and every LF becomes <br>. For example, "a" CRLF "b" CR "c" gives
        ' "a<br>b<br>c".
        Return HttpUtility.HtmlEncode(OverrideBlank(text)).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, "<br>")
    End Function

    ''' <summary>
    ''' The defaults -1 and 1/1/1900 are passed on as they are.
    ''' </summary>
    Public Function ToLocalTime(ByVal time As Date, ByVal timeZoneIndex As Integer, Optional ByVal organizerTimeZoneIndex As Integer = -1, Optional ByVal daylightCheckDate As Date = #1/1/1900#) As Date
        Return sharedUtilities.ToLocalTime(time, timeZoneIndex, organizerTimeZoneIndex, daylightCheckDate)
    End Function

    Public Function TimeZoneName(ByVal timeZoneIndex As Integer) As String
        ' A new Functions instance is made on each call here, unlike the Utilities instance shared
        ' above.
        Return New Functions().TimeZoneName(timeZoneIndex)
    End Function

    Public Function getCompanyRow(ByVal companyKey As Long) As DataRow
        ' Like TimeZoneName, this builds a fresh Functions instance for each lookup.
        Return New Functions().GetCompanyRow(companyKey)
    End Function

End Module
