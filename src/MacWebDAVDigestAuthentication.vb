''' <summary>
''' Checks an HTTP Digest Authorization header against a stored user password and, on success,
''' exposes the matching user and company keys. The caller builds an instance with the header,
''' client address and HTTP method, then calls authenticated and reads userKey and companyKey only
''' after it returns True. authenticated picks the scheme and passes digest headers to
''' authenticateDigest. That method parses the parameters, compares the nonce with one regenerated
''' from the client address and today's date, recomputes the MD5 response and rejects replayed nonce
''' counts through a shared per-day table.
''' </summary>
Public Class MacWebDAVDigestAuthentication
  Private d As New DAL, crypt As New Encryptor, cryptKey As String = "<nonce-private-key>"
  Private digestAuthorizationHeader As String
  Private requestRemoteAddr, requestHTTPMethod As String
  Private u As New Utilities
  Private _companyKey, _userKey As Long
  ''' <summary>
  ''' Shared by all instances and guarded by SyncLock; it is cleared when the date changes, matching
  ''' the one-day life of nonceValue.
  ''' </summary>
  Private Shared lastNonceCounts As New Dictionary(Of String, Long), lastNonceDay As Date ' nonce:cnonce -> highest nc accepted today
  Public Sub New(digestAuthorizationHeader As String, requestRemoteAddr As String, requestHTTPMethod As String)
    Me.digestAuthorizationHeader = digestAuthorizationHeader
    Me.requestRemoteAddr = requestRemoteAddr
    Me.requestHTTPMethod = requestHTTPMethod
  End Sub
  ReadOnly Property companyKey() As Long
    Get
      Return _companyKey
    End Get
  End Property
  ReadOnly Property userKey() As Long
    Get
      Return _userKey
    End Get
  End Property
  Public Function authenticated() As Boolean
    If IsNothing(Me.digestAuthorizationHeader) Then Return False
    ' ix marks the end of the scheme token, so "Digest username=..." gives ix 6 and the scheme
    ' "digest".
    Dim ix As Long = Me.digestAuthorizationHeader.IndexOf(" ")
    If ix >= 0 Then
      Select Case u.OverrideBlank(Me.digestAuthorizationHeader).Substring(0, ix).ToLower
        Case "digest"
          Return authenticateDigest()
        Case Else
          Return False
      End Select
    Else
      Return False  ' no authorization type specified, so we can't really authenticate it 
    End If
  End Function
  Private Function authenticateDigest() As Boolean ' see http://www.ietf.org/rfc/rfc2617.txt for the specification (in particular, section 3.2.2)
    Dim digestAuthorizationHeader As String = Me.digestAuthorizationHeader
    Dim ix As Long = digestAuthorizationHeader.IndexOf(" ")
    ' Everything after the scheme is split on commas, so a comma inside a quoted value also splits
    ' that value.
    Dim ps As String() = u.OverrideBlank(digestAuthorizationHeader).Substring(ix).Split(",")
    Dim uri, realm, nonce, cNonce, nc, qop, response, method, userID, algorithm As String
    For ix = 0 To ps.Length - 1
      ' A limit of two parts keeps any "=" inside the value, so uri="/a?b=c" gives the name " uri"
      ' (trimmed below) and the quoted value "/a?b=c".
      Dim p As String() = ps(ix).Split({"="c}, 2)
      If p.Length = 2 Then
        Dim value As String = p(1)
        ' Surrounding quotes are removed, and a value with only an opening quote loses just that
        ' quote.
        If value.StartsWith("""") Then
          If value.EndsWith("""") Then
            value = Mid(value, 2, value.Length - 2)
          Else
            value = Mid(value, 2, value.Length - 1)
          End If
        End If
        Select Case p(0).ToLower.Trim
          Case "realm"
            realm = value
          Case "username"
            userID = value
          Case "uri"
            uri = value
          Case "nonce"
            nonce = value
          Case "cnonce"
            cNonce = value
          Case "nc"
            nc = value
          Case "qop"
            qop = value
          Case "response"
            response = value
          Case "algorithm" ' example Algorithm=MD5
            algorithm = value
        End Select
      ElseIf p.Length > 2 Then
        If p(0).ToLower.Trim = "uri" Then
          uri = createURI(p)
        End If
      End If
    Next
    ' The nonce passes only if it equals the one this server would issue today for this client
    ' address, so it fails after midnight or from another address.
    If nonce Is Nothing OrElse Not String.Equals(nonce, nonceValue(), StringComparison.OrdinalIgnoreCase) Then Return False
    ' per the SPEC: HA1=MD5(A1)=MD5(username:realm:password); Sure hope it never comes to that 
    d.RemoveParameters()
    d.AddParameter("@UserID", userID)
    Dim drDB As DataRow = d.ExecuteDataRow("sptUserGetByID")
    If drDB Is Nothing Then Return False
    ' HA1 needs the clear password, so the stored value is decrypted here.
    Dim password As String = u.Decrypt(u.OverrideNull(drDB("Password")), True, False)
    method = Me.requestHTTPMethod
    Dim r As String
    Try
      Dim ha1 As String = crypt.MD5Hash(userID & ":" & realm & ":" & password, "", True).ToLower
      Dim ha2 As String = crypt.MD5Hash(method & ":" & uri, "", True).ToLower
      ' Without cnonce the short form MD5(HA1:nonce:HA2) is used, and with cnonce the nc, cnonce
      ' and qop values are added; the comparison ignores case.
      If cNonce Is Nothing Then
        r = crypt.MD5Hash(ha1 & ":" & nonce & ":" & ha2, "", True)
      Else
        r = crypt.MD5Hash(ha1 & ":" & nonce & ":" & nc & ":" & cNonce & ":" & qop & ":" & ha2, "", True)
      End If
      If r.ToLower <> response.ToLower Then Return False
      If cNonce IsNot Nothing Then
        SyncLock lastNonceCounts
          If lastNonceDay <> Today Then lastNonceCounts.Clear() : lastNonceDay = Today
          ' nc is hexadecimal, so "0000000a" is 10; a count no higher than the last one accepted
          ' for the same nonce:cnonce pair is refused.
          Dim count As Long = Convert.ToInt64(nc, 16), lastCount As Long
          If lastNonceCounts.TryGetValue(nonce & ":" & cNonce, lastCount) AndAlso count <= lastCount Then Return False
          lastNonceCounts(nonce & ":" & cNonce) = count
        End SyncLock
      End If
      ' The keys are set only on success, so they stay zero after a failed check.
      _userKey = drDB("UserKey")
      _companyKey = u.OverrideNull(drDB("OwnerCompanyKey"), drDB("CompanyKey"))
      Return True
    Catch ex As Exception
      r = ex.Message
    End Try
  End Function
  Function nonceValue() As String 'see http://www.ietf.org/rfc/rfc2617.txt for the specification
    'nonce-value    = H(client-IP ":" time-stamp ":" private-key)
    Return crypt.MD5Hash(requestRemoteAddr & ":" & Today.ToString("yyyyMMdd") & ":" & cryptKey, "", True)
  End Function
  ''' <summary>
  ''' Joins the parts after the first "=" with quotes removed and re-adds "=" after any part
  ''' containing ? or &amp;. For example, "uri", "\"/a?b" and "c\"" give "/a?b=c".
  ''' </summary>
  Private Function createURI(vals() As String) As String
    Dim retval As String = ""
    For ix As Integer = 1 To vals.Length - 1
      retval &= vals(ix).Replace((""""), "")
      If vals(ix).Contains("?") Or vals(ix).Contains("&") Then retval &= "="
    Next
    Return retval
  End Function
End Class
