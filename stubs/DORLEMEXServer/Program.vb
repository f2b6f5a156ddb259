' Stand-in for the DORLEMEX WebDAV server (the maker's own, which can't be had). It serves WebDAV over a folder,
' one tree a company (the company comes from the DORLEMEXAuthentication header or a link's ?a= token), and answers
' the dorlemex: PROPPATCH commands that DORLEMEXWebDAV sends, refusing the property with the answer in its
' description, where the client reads it: Ping, TotalSize, Attachments, ClearDeliverable, Deliverable, Search.
' Review images are not rendered (that engine is not rebuilt): a deliverable's round holds the file itself.
' Run: mono DORLEMEXServer.exe <prefix URL, e.g. http://127.0.0.1:8091/> <folder>
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Text
Imports System.Xml
Imports GALTEVIO.Framework

Module Program
    Private root, prefix, prefixPath As String
    Private ReadOnly u As New Utilities

    Sub Main(ByVal args As String())
        prefix = args(0)
        root = Path.GetFullPath(args(1))
        prefixPath = New Uri(prefix).AbsolutePath
        Dim listener As New HttpListener
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("DORLEMEX WebDAV stand-in on " & prefix & ", files in " & root)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Handle(ctx))
        Loop
    End Sub

    Private Sub Handle(ByVal ctx As HttpListenerContext)
        Dim req As HttpListenerRequest = ctx.Request, resp As HttpListenerResponse = ctx.Response
        Try
            Dim company As String = CompanyOf(req)
            If company.Length = 0 Then
                Answer(resp, 401, "A DORLEMEXAuthentication header or ?a= token is required.")
                Return
            End If
            Dim home As String = Path.Combine(root, company)
            Directory.CreateDirectory(home)
            Dim local As String = LocalPath(home, req.Url)
            Select Case req.HttpMethod
                Case "OPTIONS"
                    resp.AddHeader("DAV", "1")
                    Answer(resp, 200, "")
                Case "GET", "HEAD"
                    If Not File.Exists(local) Then
                        Answer(resp, 404, "")
                    Else
                        resp.ContentType = "application/octet-stream"
                        resp.ContentLength64 = New FileInfo(local).Length
                        If req.HttpMethod = "GET" Then
                            Using fs As FileStream = File.OpenRead(local)
                                fs.CopyTo(resp.OutputStream)
                            End Using
                        End If
                        resp.Close()
                    End If
                Case "PUT"
                    If Not Directory.Exists(Path.GetDirectoryName(local)) Then
                        Answer(resp, 409, "")
                    Else
                        Dim existed As Boolean = File.Exists(local)
                        Using fs As FileStream = File.Create(local)
                            req.InputStream.CopyTo(fs)
                        End Using
                        Answer(resp, If(existed, 204, 201), "")
                    End If
                Case "MKCOL"
                    If Exists(local) Then
                        Answer(resp, 405, "")
                    ElseIf Not Directory.Exists(Path.GetDirectoryName(local)) Then
                        Answer(resp, 409, "")
                    Else
                        Directory.CreateDirectory(local)
                        Answer(resp, 201, "")
                    End If
                Case "DELETE"
                    If Not Exists(local) Then
                        Answer(resp, 404, "")
                    Else
                        Remove(local)
                        Answer(resp, 204, "")
                    End If
                Case "MOVE", "COPY"
                    ' Only the path of the Destination header is used, and its host is never
                    ' compared with the request's. RFC 4918 lets a server refuse a destination on
                    ' another server with 502.
                    Dim dest As String = LocalPath(home, New Uri(req.Headers("Destination")))
                    Dim existed As Boolean = Exists(dest)
                    If Not Exists(local) Then
                        Answer(resp, 404, "")
                    ElseIf Not Directory.Exists(Path.GetDirectoryName(dest)) Then
                        Answer(resp, 409, "")
                    ElseIf existed AndAlso req.Headers("Overwrite") = "F" Then
                        Answer(resp, 412, "")
                    Else
                        If existed Then Remove(dest)
                        If req.HttpMethod = "COPY" Then
                            Copy(local, dest, req.Headers("Depth") <> "0")
                        ElseIf Directory.Exists(local) Then
                            Directory.Move(local, dest)
                        Else
                            File.Move(local, dest)
                        End If
                        Answer(resp, If(existed, 204, 201), "")
                    End If
                Case "PROPFIND"
                    If Not Exists(local) Then
                        Answer(resp, 404, "")
                    Else
                        Dim sb As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?><D:multistatus xmlns:D=""DAV:"" xmlns:x=""dorlemex"">")
                        Entry(sb, home, local)
                        ' Any Depth other than 0, infinity included, lists only the direct
                        ' children. RFC 4918 asks for the whole tree, or a refusal, under
                        ' infinity.
                        If req.Headers("Depth") <> "0" AndAlso Directory.Exists(local) Then
                            For Each child As String In Directory.GetFileSystemEntries(local)
                                Entry(sb, home, child)
                            Next
                        End If
                        Answer(resp, 207, sb.Append("</D:multistatus>").ToString(), "text/xml")
                    End If
                Case "PROPPATCH"
                    If Not Exists(local) Then
                        Answer(resp, 404, "")
                    Else
                        PropPatch(req, resp, home, local)
                    End If
                Case Else
                    Answer(resp, 405, "")
            End Select
        Catch ex As UnauthorizedAccessException
            Answer(resp, 403, ex.Message)
        Catch ex As Exception
            Answer(resp, 500, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The company key from the session header (userKey|companyKey|ticks) or from a link token
    ''' (userKey|companyKey|..., or 0|companyKey); "" when neither holds one.
    ''' </summary>
    Private Function CompanyOf(ByVal req As HttpListenerRequest) As String
        Dim ticket As String = u.Decrypt(If(req.Headers("DORLEMEXAuthentication"), req.QueryString("a")), True)
        Dim fields As String() = ticket.Split("|"c)
        If fields.Length < 2 OrElse Not IsNumeric(fields(1)) Then Return ""
        Return CLng(fields(1)).ToString()
    End Function

    ''' <summary>
    ''' The file or folder of an address inside the company's tree; a path leading out of it is refused.
    ''' </summary>
    Private Function LocalPath(ByVal home As String, ByVal url As Uri) As String
        Dim rel As String = Uri.UnescapeDataString(url.AbsolutePath)
        If rel.StartsWith(prefixPath) Then rel = rel.Substring(prefixPath.Length)
        Dim full As String = Path.GetFullPath(Path.Combine(home, rel.Trim("/"c))).TrimEnd(Path.DirectorySeparatorChar)
        If Not full.StartsWith(home) Then Throw New UnauthorizedAccessException("Outside the company's folder: " & rel)
        Return full
    End Function

    Private Function Exists(ByVal p As String) As Boolean
        Return File.Exists(p) OrElse Directory.Exists(p)
    End Function

    Private Sub Remove(ByVal p As String)
        If Directory.Exists(p) Then Directory.Delete(p, True) Else File.Delete(p)
    End Sub

    Private Sub Copy(ByVal src As String, ByVal dest As String, ByVal deep As Boolean)
        If File.Exists(src) Then
            File.Copy(src, dest)
            Return
        End If
        Directory.CreateDirectory(dest)
        If Not deep Then Return
        For Each child As String In Directory.GetFileSystemEntries(src)
            Copy(child, Path.Combine(dest, Path.GetFileName(child)), True)
        Next
    End Sub

    Private Function Href(ByVal home As String, ByVal p As String) As String
        Dim segments As IEnumerable(Of String) = p.Substring(home.Length).Split(Path.DirectorySeparatorChar).Where(Function(s) s.Length > 0).Select(Function(s) Uri.EscapeDataString(s))
        Return prefixPath.TrimEnd("/"c) & "/" & String.Join("/", segments) & If(Directory.Exists(p) AndAlso segments.Any(), "/", "")
    End Function

    ''' <summary>
    ''' One response of a PROPFIND answer; the company's root also carries the server's version and
    ''' folder options.
    ''' </summary>
    Private Sub Entry(ByVal sb As StringBuilder, ByVal home As String, ByVal p As String)
        sb.Append("<D:response><D:href>").Append(SecurityElement.Escape(Href(home, p))).Append("</D:href><D:propstat><D:prop>")
        If Directory.Exists(p) Then
            sb.Append("<D:resourcetype><D:collection/></D:resourcetype>")
            sb.Append("<D:getlastmodified>").Append(Directory.GetLastWriteTimeUtc(p).ToString("r")).Append("</D:getlastmodified>")
        Else
            sb.Append("<D:resourcetype/><D:getcontentlength>").Append(New FileInfo(p).Length).Append("</D:getcontentlength>")
            sb.Append("<D:getlastmodified>").Append(File.GetLastWriteTimeUtc(p).ToString("r")).Append("</D:getlastmodified>")
        End If
        If p = home Then
            Dim options As New WebDAVServerOptions(prefix, u.GetAppSetting("ClientFolderOption"), u.GetAppSetting("ClientFolderSeparator"), u.GetAppSetting("ProjectFolderOption"), u.GetAppSetting("ProjectFolderSeparator"), WebDAV.ServerType.DORLEMEX, "", "", "", "", "", 0)
            sb.Append("<x:ServerVersion>").Append(WebDAV.REQUIRED_SERVER_VERSION).Append("</x:ServerVersion>")
            sb.Append("<x:ServerOptions>").Append(SecurityElement.Escape(options.optionsString)).Append("</x:ServerOptions>")
        End If
        sb.Append("</D:prop><D:status>HTTP/1.1 200 OK</D:status></D:propstat></D:response>")
    End Sub

    ''' <summary>
    ''' Each dorlemex: property set is a command: its answer goes in the response description and
    ''' the property is refused (409), as the client reads the answer from the refusal. Other
    ''' properties are not kept (403).
    ''' </summary>
    Private Sub PropPatch(ByVal req As HttpListenerRequest, ByVal resp As HttpListenerResponse, ByVal home As String, ByVal local As String)
        Dim doc As New XmlDocument
        doc.Load(req.InputStream)
        Dim sb As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?><D:multistatus xmlns:D=""DAV:""><D:response><D:href>")
        sb.Append(SecurityElement.Escape(Href(home, local))).Append("</D:href>")
        Dim answers As New StringBuilder
        For Each p As XmlElement In doc.GetElementsByTagName("prop", "DAV:").Cast(Of XmlElement).SelectMany(Function(e) e.ChildNodes.OfType(Of XmlElement))
            Dim status As String = "403 Forbidden"
            ' Each property that is not a dorlemex set gets 403 on its own. Under RFC 4918, once
            ' any one property fails, the others would be marked 424 Failed Dependency.
            If p.NamespaceURI = "dorlemex" AndAlso p.ParentNode.ParentNode.LocalName = "set" Then
                answers.Append(Command(p.LocalName, p.InnerText, home, local))
                status = "409 Conflict"
            End If
            sb.AppendFormat("<D:propstat><D:prop><x:{0} xmlns:x=""{1}""/></D:prop><D:status>HTTP/1.1 {2}</D:status></D:propstat>", p.LocalName, SecurityElement.Escape(p.NamespaceURI), status)
        Next
        sb.Append("<D:responsedescription>").Append(SecurityElement.Escape(answers.ToString())).Append("</D:responsedescription></D:response></D:multistatus>")
        Answer(resp, 207, sb.ToString(), "text/xml")
    End Sub

    Private Function Command(ByVal name As String, ByVal value As String, ByVal home As String, ByVal local As String) As String
        Dim args As String() = u.Decrypt(value, True).Split("|"c)
        Select Case name
            Case "Ping"
                Return "PingResponse=]]"
            Case "TotalSize"
                Return "TotalSize=" & Size(home) & "#" & Size(Path.Combine(home, WebDAV.ATTACHMENT_FOLDER)) & ":"
            Case "Attachments"
                ' Folders are <entity>_<key>_<time>; a blank entity lists them all.
                Dim start As String = If(args(0).Length > 0, args(0) & "_" & If(args.Length > 1 AndAlso args(1).Length > 0, args(1) & "_", ""), "")
                Dim folder As String = Path.Combine(home, WebDAV.ATTACHMENT_FOLDER)
                Dim list As New List(Of String)
                If Directory.Exists(folder) Then
                    For Each d As String In Directory.GetDirectories(folder).Where(Function(x) Path.GetFileName(x).StartsWith(start, StringComparison.OrdinalIgnoreCase))
                        list.AddRange(Directory.GetFiles(d).Select(Function(f) Path.GetFileName(d) & "|" & Path.GetFileName(f)))
                    Next
                End If
                Return "AttachmentList=" & String.Join("*", list) & ":"
            Case "ClearDeliverable"
                Dim folder As String = Path.Combine(home, WebDAV.REVIEW_FOLDER, args(0))
                If args.Length > 1 AndAlso Val(args(1)) > 0 Then folder = Path.Combine(folder, args(1))
                If Directory.Exists(folder) Then Directory.Delete(folder, True)
                Return "ClearDeliverable=" & args(0) & "|" & If(args.Length > 1, args(1), "") & "]]"
            Case "Deliverable"
                ' deliverable|round|X (the file addressed) or the web address|generate images
                Try
                    Dim round As String = Path.Combine(home, WebDAV.REVIEW_FOLDER, args(0), args(1))
                    Directory.CreateDirectory(round)
                    Dim fileName As String
                    If args(2) = "X" Then
                        fileName = Path.GetFileName(local)
                        File.Copy(local, Path.Combine(round, fileName), True)
                    Else
                        Dim address As New Uri(args(2))
                        fileName = If(Path.GetFileName(address.AbsolutePath), "")
                        If fileName.Length = 0 Then fileName = address.Host & ".html"
                        File.WriteAllBytes(Path.Combine(round, fileName), New WebClient().DownloadData(address))
                    End If
                    Return "DeliverableFileString=" & fileName & "]]FileCount=1}}"
                Catch ex As Exception
                    Return "ReviewErrors||" & ex.Message
                End Try
            Case "Search"
                ' text~all projects: names holding the text, as full path|name|ticks|size joined by *.
                Dim text As String = String.Join("|", args)
                Dim all As Boolean = text.EndsWith("~True", StringComparison.OrdinalIgnoreCase)
                text = text.Substring(0, text.LastIndexOf("~"c))
                Dim folders As String() = If(all, {Path.Combine(home, WebDAV.ACTIVE_FOLDER), Path.Combine(home, WebDAV.ARCHIVE_FOLDER)}, {local})
                Dim hits As New List(Of String)
                For Each folder As String In folders.Where(Function(x) Directory.Exists(x))
                    For Each f As String In Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
                        Dim info As New FileInfo(f)
                        If info.Name.IndexOf(text, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                        hits.Add(f.Substring(home.Length + 1).Replace(Path.DirectorySeparatorChar, "\"c) & "|" & info.Name & "|" & info.LastWriteTime.Ticks & "|" & info.Length)
                    Next
                Next
                Return "SearchList=" & String.Join("*", hits) & ":"
        End Select
        Return name & "=unknown command]]"
    End Function

    Private Function Size(ByVal folder As String) As Long
        If Not Directory.Exists(folder) Then Return 0
        Return Directory.GetFiles(folder, "*", SearchOption.AllDirectories).Sum(Function(f) New FileInfo(f).Length)
    End Function

    Private Sub Answer(ByVal resp As HttpListenerResponse, ByVal status As Integer, ByVal text As String, Optional ByVal contentType As String = "text/plain")
        Dim data As Byte() = Encoding.UTF8.GetBytes(text)
        resp.StatusCode = status
        resp.ContentType = contentType & "; charset=utf-8"
        resp.ContentLength64 = data.Length
        resp.OutputStream.Write(data, 0, data.Length)
        resp.Close()
    End Sub
End Module
