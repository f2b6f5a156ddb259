' Stand-in for Dropbox's API v2 (api.dropboxapi.com and content.dropboxapi.com), the calls DropBoxWebDAV makes:
' list, create, copy, move, delete and search files and folders, shared links, temporary upload links and
' thumbnails. Each bearer token is one account with its own files (the OAuth sign-in that gives tokens is not
' rebuilt). Paths are compared without regard to case, as Dropbox does.
Imports System.Drawing

Public Class Dropbox
    Private Class Entry
        Public path As String
        Public folder As Boolean
        Public data As Byte() = {}
        Public modified As Date = Date.UtcNow
        Public id As String = "id:" & Reply.NewToken()
    End Class

    Private Class Pending
        Public account As Dictionary(Of String, Entry)
        Public path As String
        Public mode As String
        Public autorename As Boolean
    End Class

    Private Shared ReadOnly accounts As New Dictionary(Of String, Dictionary(Of String, Entry))
    Private Shared ReadOnly uploads As New Dictionary(Of String, Pending)
    Private Shared ReadOnly links As New Dictionary(Of String, KeyValuePair(Of Dictionary(Of String, Entry), String))

    Public Shared Function Handle(ByVal req As HttpListenerRequest, ByVal path As String, ByVal body As Byte()) As Reply
        Dim parts As String() = path.Trim("/"c).Split("/"c)
        If parts(0) = "s" AndAlso links.ContainsKey(parts(1)) Then
            Dim link As KeyValuePair(Of Dictionary(Of String, Entry), String) = links(parts(1))
            If Not link.Key.ContainsKey(link.Value) Then Return fault("shared_link_not_found/", 404)
            ' The raw bytes come back whatever the dl query says. Dropbox serves a preview page
            ' for dl=0 and the file itself only for dl=1.
            Return Reply.Bytes(link.Key(link.Value).data)
        End If
        If parts(0) = "upload" AndAlso uploads.ContainsKey(parts(1)) Then
            Dim p As Pending = uploads(parts(1))
            uploads.Remove(parts(1))
            Return store(p.account, p.path, body, p.mode = "overwrite", p.autorename)
        End If
        ' Any non-empty bearer token is accepted, and a new one gets an empty account of its own.
        ' Dropbox instead answers an unknown or expired token with 401 invalid_access_token.
        Dim token As String = If(req.Headers("Authorization"), "").Replace("Bearer ", "").Trim()
        If token.Length = 0 Then Return fault("invalid_access_token/", 401)
        If Not accounts.ContainsKey(token) Then accounts(token) = New Dictionary(Of String, Entry)
        Dim acc As Dictionary(Of String, Entry) = accounts(token)
        If parts(0) = "content" Then Return thumbnail(acc, JObject.Parse(req.Headers("Dropbox-API-Arg")))
        Dim args As JObject = If(body.Length > 0, JObject.Parse(Encoding.UTF8.GetString(body)), New JObject)
        Select Case String.Join("/", parts.Skip(1))
            Case "files/list_folder"
                Dim folder As String = norm(args("path"))
                If folder <> "" AndAlso (Not acc.ContainsKey(folder.ToLower) OrElse Not acc(folder.ToLower).folder) Then Return fault("path/not_found/")
                Dim under As String = folder.ToLower & "/"
                Dim recursive As Boolean = If(args("recursive")?.ToObject(Of Boolean)(), False)
                Dim found As IEnumerable(Of Entry) = acc.Values.Where(Function(e) e.path.ToLower.StartsWith(under) AndAlso (recursive OrElse e.path.LastIndexOf("/"c) = folder.Length))
                ' Everything comes back in one page with an empty cursor and has_more false.
                ' Dropbox pages long listings and gives a cursor for files/list_folder/continue.
                Return Reply.Json(200, New JObject From {{"entries", New JArray(found.OrderBy(Function(e) e.path.ToLower).Select(Function(e) meta(e)))}, {"cursor", ""}, {"has_more", False}})
            Case "files/create_folder_v2"
                Dim p As String = norm(args("path"))
                If acc.ContainsKey(p.ToLower) Then Return fault("path/conflict/folder/")
                Return Reply.Json(200, New JObject From {{"metadata", meta(makeFolders(acc, p))}})
            Case "files/delete_v2"
                Dim p As String = norm(args("path"))
                If Not acc.ContainsKey(p.ToLower) Then Return fault("path_lookup/not_found/")
                Dim gone As Entry = acc(p.ToLower)
                For Each key As String In acc.Keys.Where(Function(k) k = p.ToLower OrElse k.StartsWith(p.ToLower & "/")).ToList()
                    acc.Remove(key)
                Next
                Return Reply.Json(200, New JObject From {{"metadata", meta(gone)}})
            Case "files/copy_v2", "files/move_v2"
                Dim src As String = norm(args("from_path")), dest As String = norm(args("to_path"))
                If Not acc.ContainsKey(src.ToLower) Then Return fault("from_lookup/not_found/")
                If acc.ContainsKey(dest.ToLower) Then
                    If Not If(args("autorename")?.ToObject(Of Boolean)(), False) Then Return fault("to/conflict/file/")
                    dest = freeName(acc, dest)
                End If
                makeFolders(acc, parentOf(dest))
                ' Nothing here stops a folder being copied or moved into itself, which Dropbox
                ' refuses with a relocation error.
                For Each e As Entry In acc.Values.Where(Function(x) x.path.ToLower = src.ToLower OrElse x.path.ToLower.StartsWith(src.ToLower & "/")).ToList()
                    Dim moved As New Entry With {.path = dest & e.path.Substring(src.Length), .folder = e.folder, .data = e.data}
                    If parts(2) = "move_v2" Then
                        acc.Remove(e.path.ToLower)
                        moved.id = e.id
                    End If
                    acc(moved.path.ToLower) = moved
                Next
                Return Reply.Json(200, New JObject From {{"metadata", meta(acc(dest.ToLower))}})
            Case "files/search_v2"
                Dim under As String = norm(args("options")?("path")).ToLower & "/"
                Dim query As String = args("query").ToString()
                ' Only names are matched, as a plain substring without regard to case. Dropbox
                ' search can also match file contents, ranks its matches and caps them at
                ' max_results.
                Dim found As IEnumerable(Of Entry) = acc.Values.Where(Function(e) e.path.ToLower.StartsWith(under) AndAlso leafName(e.path).IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0)
                Return Reply.Json(200, New JObject From {{"matches", New JArray(found.OrderBy(Function(e) e.path.ToLower).Select(Function(e) New JObject From {{"match_type", New JObject From {{".tag", "filename"}}}, {"metadata", New JObject From {{".tag", "metadata"}, {"metadata", meta(e)}}}}))}, {"has_more", False}})
            Case "files/get_temporary_upload_link"
                Dim commit As JToken = args("commit_info")
                Dim mode As JToken = commit("mode")
                Dim link As String = Reply.NewToken()
                ' Only the mode overwrite replaces an existing file. Update, which Dropbox applies
                ' when the given rev matches, is treated as add here.
                uploads(link) = New Pending With {.account = acc, .path = norm(commit("path")), .mode = If(mode Is Nothing, "add", If(mode.Type = JTokenType.Object, mode(".tag").ToString(), mode.ToString())), .autorename = If(commit("autorename")?.ToObject(Of Boolean)(), False)}
                Return Reply.Json(200, New JObject From {{"link", Reply.Base(req) & "dropbox/upload/" & link}})
            Case "sharing/list_shared_links"
                Dim p As String = norm(args("path")).ToLower
                Dim found = links.Where(Function(l) l.Value.Key Is acc AndAlso l.Value.Value = p AndAlso acc.ContainsKey(p))
                Return Reply.Json(200, New JObject From {{"links", New JArray(found.Select(Function(l) linkMeta(req, l.Key, acc(p))))}, {"has_more", False}})
            Case "sharing/create_shared_link_with_settings"
                Dim p As String = norm(args("path")).ToLower
                If Not acc.ContainsKey(p) Then Return fault("path/not_found/")
                If links.Any(Function(l) l.Value.Key Is acc AndAlso l.Value.Value = p) Then Return fault("shared_link_already_exists/")
                Dim link As String = Reply.NewToken()
                links(link) = New KeyValuePair(Of Dictionary(Of String, Entry), String)(acc, p)
                Return Reply.Json(200, linkMeta(req, link, acc(p)))
        End Select
        Return fault("unknown_endpoint/", 400)
    End Function

    ''' <summary>
    ''' The image at the path, scaled into the size's box (e.g. w64h64), as JPEG.
    ''' </summary>
    Private Shared Function thumbnail(ByVal acc As Dictionary(Of String, Entry), ByVal args As JObject) As Reply
        Dim p As String = norm(args("resource")("path")).ToLower
        If Not acc.ContainsKey(p) OrElse acc(p).folder Then Return fault("path/not_found/")
        ' The format argument is ignored and every thumbnail is JPEG, while Dropbox also gives PNG
        ' when asked.
        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(If(args("size")?.ToString(), "w64h64"), "w(\d+)h(\d+)")
        Try
            Using img As Image = Image.FromStream(New MemoryStream(acc(p).data))
                Dim scale As Double = Math.Min(CInt(m.Groups(1).Value) / img.Width, CInt(m.Groups(2).Value) / img.Height)
                Using small As New Bitmap(img, Math.Max(1, CInt(img.Width * scale)), Math.Max(1, CInt(img.Height * scale)))
                    Dim out As New MemoryStream
                    small.Save(out, Imaging.ImageFormat.Jpeg)
                    Return Reply.Bytes(out.ToArray(), "image/jpeg")
                End Using
            End Using
        Catch ex As ArgumentException
            Return fault("path/unsupported_image/")
        End Try
    End Function

    Private Shared Function store(ByVal acc As Dictionary(Of String, Entry), ByVal path As String, ByVal data As Byte(), ByVal overwrite As Boolean, ByVal autorename As Boolean) As Reply
        If acc.ContainsKey(path.ToLower) And Not overwrite Then
            If Not autorename Then Return fault("path/conflict/file/")
            path = freeName(acc, path)
        End If
        makeFolders(acc, parentOf(path))
        Dim e As New Entry With {.path = path, .data = data}
        acc(path.ToLower) = e
        Return Reply.Json(200, meta(e))
    End Function

    ''' <summary>
    ''' The folder and those above it, made where missing.
    ''' </summary>
    Private Shared Function makeFolders(ByVal acc As Dictionary(Of String, Entry), ByVal path As String) As Entry
        If path = "" Then Return Nothing
        makeFolders(acc, parentOf(path))
        If Not acc.ContainsKey(path.ToLower) Then acc(path.ToLower) = New Entry With {.path = path, .folder = True}
        Return acc(path.ToLower)
    End Function

    ''' <summary>
    ''' "/a/b.pdf" becomes "/a/b (1).pdf", or the first number not taken.
    ''' </summary>
    Private Shared Function freeName(ByVal acc As Dictionary(Of String, Entry), ByVal path As String) As String
        Dim name As String = leafName(path)
        Dim dot As Integer = name.LastIndexOf("."c)
        If dot <= 0 Then dot = name.Length
        For n As Integer = 1 To 1000
            Dim candidate As String = parentOf(path) & "/" & name.Substring(0, dot) & " (" & n & ")" & name.Substring(dot)
            If Not acc.ContainsKey(candidate.ToLower) Then Return candidate
        Next
        Return path
    End Function

    ''' <summary>
    ''' A path of the form id:... is kept as a literal name here, whereas Dropbox resolves it to the
    ''' item with that id.
    ''' </summary>
    Private Shared Function norm(ByVal path As JToken) As String
        Dim p As String = If(path?.ToString(), "").Trim("/"c)
        Return If(p = "", "", "/" & p)
    End Function

    Private Shared Function parentOf(ByVal path As String) As String
        Return path.Substring(0, Math.Max(0, path.LastIndexOf("/"c)))
    End Function

    Private Shared Function leafName(ByVal path As String) As String
        Return path.Substring(path.LastIndexOf("/"c) + 1)
    End Function

    Private Shared Function meta(ByVal e As Entry) As JObject
        ' This metadata has no rev, client_modified or content_hash, which Dropbox returns for
        ' every file.
        Dim o As New JObject From {{".tag", If(e.folder, "folder", "file")}, {"name", leafName(e.path)}, {"path_lower", e.path.ToLower}, {"path_display", e.path}, {"id", e.id}}
        If Not e.folder Then
            o("size") = e.data.Length
            o("server_modified") = e.modified.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'")
        End If
        Return o
    End Function

    Private Shared Function linkMeta(ByVal req As HttpListenerRequest, ByVal link As String, ByVal e As Entry) As JObject
        Return New JObject From {{".tag", If(e.folder, "folder", "file")}, {"url", Reply.Base(req) & "dropbox/s/" & link & "/" & Uri.EscapeDataString(leafName(e.path)) & "?dl=0"}, {"name", leafName(e.path)}, {"path_lower", e.path.ToLower}, {"id", e.id}}
    End Function

    Private Shared Function fault(ByVal summary As String, Optional ByVal status As Integer = 409) As Reply
        Return Reply.Json(status, New JObject From {{"error_summary", summary}, {"error", New JObject From {{".tag", summary.Split("/"c)(0)}}}})
    End Function
End Class
