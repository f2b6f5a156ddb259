' Stand-in for Box (api.box.com 2.0, its OAuth 2 sign-in and upload.box.com): one account's folders and files,
' the calls BoxWebDAV makes (folders, files and their content, copy, move, rename, delete, search, shared links,
' uploads), behind bearer tokens that its OAuth endpoints give out (an hour each) and refresh. Item IDs are
' numbers that do not repeat across restarts; the root folder is 0.
Imports System.Web

Public Class Box
    Private Class Item
        Public id As Long
        Public name As String
        Public folder As Boolean
        Public parent As Long = -1
        Public data As Byte() = {}
        Public modified As Date = Date.UtcNow
        Public link As String = ""
        Public access As String = "open"
    End Class

    Private Shared ReadOnly items As New Dictionary(Of Long, Item) From {{0, New Item With {.id = 0, .name = "All Files", .folder = True}}}
    Private Shared nextId As Long = CLng((Date.UtcNow - New Date(1970, 1, 1)).TotalSeconds) * 1000
    Private Shared ReadOnly codes As New HashSet(Of String)
    Private Shared ReadOnly refreshTokens As New HashSet(Of String)
    Private Shared ReadOnly accessTokens As New Dictionary(Of String, Date)

    Public Shared Function Handle(ByVal req As HttpListenerRequest, ByVal path As String, ByVal body As Byte()) As Reply
        Dim parts As String() = path.Trim("/"c).Split("/"c)
        If parts(0) = "oauth2" Then Return OAuth(req, parts(1), body)
        If parts(0) = "shared" Then
            ' The link's access level is stored but never checked here, so every shared file
            ' downloads without a token, whereas Box limits company and collaborators links to
            ' signed-in users of the company or the item's collaborators.
            Dim sharedItem As Item = items.Values.FirstOrDefault(Function(i) i.link = parts.Last() And Not i.folder)
            Return If(sharedItem Is Nothing, fault(404, "not_found"), Reply.Bytes(sharedItem.data))
        End If
        Dim token As String = If(req.Headers("Authorization"), "").Replace("Bearer ", "")
        If Not accessTokens.ContainsKey(token) OrElse accessTokens(token) < Date.UtcNow Then Return fault(401, "unauthorized")
        If parts(0) = "upload" Then Return Upload(req, body)
        Dim args As JObject = If(body.Length > 0, JObject.Parse(Encoding.UTF8.GetString(body)), New JObject)
        Dim base As String = Reply.Base(req)
        If parts(1) = "search" Then Return Search(req.QueryString("query"), base)
        Dim id As Long
        If parts.Length < 3 OrElse Not Long.TryParse(parts(2), id) Then
            If parts(1) = "folders" And req.HttpMethod = "POST" Then Return create(args("name").ToString(), CLng(args("parent")("id").ToString()), base)
            Return fault(404, "not_found")
        End If
        Dim isFolder As Boolean = parts(1) = "folders"
        If Not items.ContainsKey(id) OrElse items(id).folder <> isFolder Then Return fault(404, "not_found")
        Dim it As Item = items(id)
        Dim action As String = If(parts.Length > 3, parts(3), "")
        Select Case req.HttpMethod & " " & action
            Case "GET "
                Return Reply.Json(200, full(it, base, CInt(Val(req.QueryString("offset"))), CInt(Val(If(req.QueryString("limit"), "100")))))
            Case "GET content"
                Return Reply.Bytes(it.data)
            Case "DELETE "
                ' Items are deleted outright, and a folder always with everything under it,
                ' whereas Box moves deleted items to the trash and refuses a folder that is not
                ' empty unless recursive=true is given.
                remove(it)
                Return Reply.Empty(204)
            Case "POST copy"
                Dim target As Long = CLng(args("parent")("id").ToString())
                If Not items.ContainsKey(target) Then Return fault(404, "not_found")
                Dim name As String = If(args("name")?.ToString(), it.name)
                If child(target, name) IsNot Nothing Then Return fault(409, "item_name_in_use")
                Return Reply.Json(201, full(copy(it, target, name), base))
            Case "PUT "
                If args("shared_link") IsNot Nothing Then
                    If it.link = "" Then it.link = Reply.NewToken()
                    it.access = If(args("shared_link")("access")?.ToString(), "open")
                End If
                Dim target As Long = If(args("parent") Is Nothing, it.parent, CLng(args("parent")("id").ToString()))
                Dim name As String = If(args("name")?.ToString(), it.name)
                If Not items.ContainsKey(target) Then Return fault(404, "not_found")
                Dim other As Item = child(target, name)
                If other IsNot Nothing AndAlso other IsNot it Then Return fault(409, "item_name_in_use")
                it.parent = target
                it.name = name
                Return Reply.Json(200, full(it, base))
        End Select
        Return fault(405, "method_not_allowed")
    End Function

    ''' <summary>
    ''' The authorisation page's answer (the account's owner allows at once): back to redirect_uri with a
    ''' code; and the token endpoint, which trades a code or a refresh token (once each) for new tokens.
    ''' </summary>
    Private Shared Function OAuth(ByVal req As HttpListenerRequest, ByVal endpoint As String, ByVal body As Byte()) As Reply
        If endpoint = "authorize" Then
            Dim code As String = Reply.NewToken()
            codes.Add(code)
            Dim r As Reply = Reply.Empty(302)
            r.headers("Location") = req.QueryString("redirect_uri") & If(req.QueryString("redirect_uri").Contains("?"), "&", "?") & "code=" & code & "&state=" & HttpUtility.UrlEncode(req.QueryString("state"))
            Return r
        End If
        Dim form As System.Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(Encoding.UTF8.GetString(body))
        ' Neither client_id, client_secret nor redirect_uri is checked here, though Box's token
        ' endpoint requires the client's ID and secret.
        Dim used As HashSet(Of String) = If(form("grant_type") = "authorization_code", codes, If(form("grant_type") = "refresh_token", refreshTokens, Nothing))
        Dim grant As String = If(form("grant_type") = "authorization_code", form("code"), form("refresh_token"))
        If used Is Nothing OrElse Not used.Remove(If(grant, "")) Then Return Reply.Json(400, New JObject From {{"error", "invalid_grant"}})
        Dim access As String = Reply.NewToken(), refresh As String = Reply.NewToken()
        accessTokens(access) = Date.UtcNow.AddHours(1)
        refreshTokens.Add(refresh)
        Return Reply.Json(200, New JObject From {{"access_token", access}, {"expires_in", 3600}, {"refresh_token", refresh}, {"token_type", "bearer"}})
    End Function

    ''' <summary>
    ''' A multipart form with parent_id and the file, whose name is its part's file name.
    ''' </summary>
    Private Shared Function Upload(ByVal req As HttpListenerRequest, ByVal body As Byte()) As Reply
        Dim latin As Encoding = Encoding.GetEncoding(28591)
        Dim boundary As String = "--" & req.ContentType.Substring(req.ContentType.IndexOf("boundary=") + 9).Trim(""""c)
        Dim parentId As Long = -1, fileName As String = "", data As String = Nothing
        For Each part As String In latin.GetString(body).Split({boundary}, StringSplitOptions.None)
            Dim split As Integer = part.IndexOf(vbCrLf & vbCrLf)
            If split < 0 Then Continue For
            Dim head As String = part.Substring(0, split), content As String = part.Substring(split + 4)
            If content.EndsWith(vbCrLf) Then content = content.Substring(0, content.Length - 2)
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(head, "name=""([^""]*)""(; filename=""([^""]*)"")?")
            If m.Groups(3).Success Then
                fileName = m.Groups(3).Value
                data = content
            ElseIf m.Groups(1).Value = "parent_id" Then
                parentId = CLng(content)
            End If
        Next
        If data Is Nothing OrElse Not items.ContainsKey(parentId) OrElse Not items(parentId).folder Then Return fault(400, "bad_request")
        If child(parentId, fileName) IsNot Nothing Then Return fault(409, "item_name_in_use")
        Dim it As Item = add(New Item With {.name = fileName, .parent = parentId, .data = latin.GetBytes(data)})
        Return Reply.Json(201, New JObject From {{"total_count", 1}, {"entries", New JArray(full(it, Reply.Base(req)))}})
    End Function

    ''' <summary>
    ''' Files whose name holds the query, with their path_collection.
    ''' </summary>
    Private Shared Function Search(ByVal query As String, ByVal base As String) As Reply
        ' Box search also returns folders, matches file contents and descriptions, and pages by
        ' offset and limit; here only file names are matched, and every hit comes back in one page
        ' labelled offset 0 and limit 100.
        Dim found As JArray = New JArray(items.Values.Where(Function(i) Not i.folder AndAlso i.name.IndexOf(If(query, ""), StringComparison.OrdinalIgnoreCase) >= 0).OrderBy(Function(i) i.id).Select(Function(i) full(i, base)))
        Return Reply.Json(200, New JObject From {{"total_count", found.Count}, {"entries", found}, {"offset", 0}, {"limit", 100}})
    End Function

    Private Shared Function create(ByVal name As String, ByVal parentId As Long, ByVal base As String) As Reply
        If Not items.ContainsKey(parentId) OrElse Not items(parentId).folder Then Return fault(404, "not_found")
        If child(parentId, name) IsNot Nothing Then Return fault(409, "item_name_in_use")
        Return Reply.Json(201, full(add(New Item With {.name = name, .parent = parentId, .folder = True}), base))
    End Function

    Private Shared Function add(ByVal it As Item) As Item
        nextId += 1
        it.id = nextId
        items(it.id) = it
        Return it
    End Function

    Private Shared Function child(ByVal parentId As Long, ByVal name As String) As Item
        Return items.Values.FirstOrDefault(Function(i) i.parent = parentId And String.Equals(i.name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function children(ByVal parentId As Long) As List(Of Item)
        Return items.Values.Where(Function(i) i.parent = parentId).OrderBy(Function(i) i.folder = False).ThenBy(Function(i) i.name).ToList()
    End Function

    Private Shared Function copy(ByVal it As Item, ByVal parentId As Long, ByVal name As String) As Item
        Dim c As Item = add(New Item With {.name = name, .parent = parentId, .folder = it.folder, .data = it.data})
        For Each ch As Item In children(it.id)
            copy(ch, c.id, ch.name)
        Next
        Return c
    End Function

    Private Shared Sub remove(ByVal it As Item)
        For Each ch As Item In children(it.id)
            remove(ch)
        Next
        items.Remove(it.id)
    End Sub

    Private Shared Function size(ByVal it As Item) As Long
        If Not it.folder Then Return it.data.Length
        Return children(it.id).Sum(Function(c) size(c))
    End Function

    Private Shared Function mini(ByVal it As Item) As JObject
        Return New JObject From {{"type", If(it.folder, "folder", "file")}, {"id", it.id.ToString()}, {"name", it.name}}
    End Function

    ''' <summary>
    ''' The item with size, dates, shared link, parent and path; a folder's entries from offset on.
    ''' </summary>
    Private Shared Function full(ByVal it As Item, ByVal base As String, Optional ByVal offset As Integer = 0, Optional ByVal limit As Integer = 100) As JObject
        Dim o As JObject = entry(it, base)
        o("parent") = If(it.parent >= 0, mini(items(it.parent)), Nothing)
        Dim path As New JArray
        Dim p As Long = it.parent
        Do While p >= 0
            path.AddFirst(mini(items(p)))
            p = items(p).parent
        Loop
        o("path_collection") = New JObject From {{"total_count", path.Count}, {"entries", path}}
        If it.folder Then
            Dim all As List(Of Item) = children(it.id)
            o("item_collection") = New JObject From {{"total_count", all.Count}, {"entries", New JArray(all.Skip(offset).Take(limit).Select(Function(c) entry(c, base)))}, {"offset", offset}, {"limit", limit}}
        End If
        Return o
    End Function

    Private Shared Function entry(ByVal it As Item, ByVal base As String) As JObject
        Dim o As JObject = mini(it)
        o("size") = size(it)
        o("modified_at") = it.modified
        o("shared_link") = If(it.link = "", Nothing, New JObject From {{"url", base & "box/s/" & it.link}, {"download_url", base & "box/shared/static/" & it.link}, {"access", it.access}})
        Return o
    End Function

    Private Shared Function fault(ByVal status As Integer, ByVal code As String) As Reply
        Return Reply.Json(status, New JObject From {{"type", "error"}, {"status", status}, {"code", code}})
    End Function
End Class
