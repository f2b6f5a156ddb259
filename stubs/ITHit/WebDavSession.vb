' Stand-in for ITHit.WebDAV.Client.WebDavSession (IT Hit WebDAV client): opens folders and files on a WebDAV server.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports ITHit.WebDAV.Client.Exceptions

Namespace ITHit.WebDAV.Client
    Public Class WebDavSession
        ''' <summary>
        ''' Headers sent with every later request of the session.
        ''' </summary>
        Public ReadOnly Property CustomHeaders As New Dictionary(Of String, String)
        ''' <summary>
        ''' Request timeout in milliseconds.
        ''' </summary>
        Public Property TimeOut As Integer

        ''' <summary>
        ''' The vendor's licence text is not checked.
        ''' </summary>
        Public Sub New(ByVal license As String)
        End Sub

        Public Function OpenFolder(ByVal url As String) As IFolder
            Dim item As IFolder = TryCast(Open(url), IFolder)
            If item Is Nothing Then Throw New NotFoundException(url & " is not a folder")
            Return item
        End Function

        ''' <summary>
        ''' A file's address; a slash after it is dropped.
        ''' </summary>
        Public Function OpenResource(ByVal url As String) As IResource
            Dim item As IResource = TryCast(Open(url.TrimEnd("/"c)), IResource)
            If item Is Nothing Then Throw New NotFoundException(url & " is not a file")
            Return item
        End Function

        Private Function Open(ByVal url As String) As HierarchyItem
            Return PropFind(url, "0", 0)(0)
        End Function

        ''' <summary>
        ''' The items of a PROPFIND multistatus answer, each with the address the server gives (kept
        ''' on this session's host and user), and the properties the server answered with 200.
        ''' </summary>
        Friend Function PropFind(ByVal url As String, ByVal depth As String, ByVal timeOut As Integer) As List(Of HierarchyItem)
            Dim body As String = "<?xml version=""1.0"" encoding=""utf-8""?><D:propfind xmlns:D=""DAV:""><D:allprop/></D:propfind>"
            Dim doc As XmlDocument = Multistatus(Send("PROPFIND", url, body, New Dictionary(Of String, String) From {{"Depth", depth}}, timeOut))
            Dim items As New List(Of HierarchyItem)
            Dim base As New Uri(url)
            For Each response As XmlElement In doc.GetElementsByTagName("response", "DAV:")
                Dim href As String = New Uri(base, response.GetElementsByTagName("href", "DAV:")(0).InnerText.Trim()).AbsolutePath
                Dim props As New List(Of XmlElement)
                For Each propstat As XmlElement In response.GetElementsByTagName("propstat", "DAV:")
                    If Not StatusOK(propstat) Then Continue For
                    For Each prop As XmlNode In propstat.GetElementsByTagName("prop", "DAV:")(0).ChildNodes
                        If TypeOf prop Is XmlElement Then props.Add(prop)
                    Next
                Next
                Dim isFolder As Boolean = props.Any(Function(p) p.LocalName = "resourcetype" AndAlso p.GetElementsByTagName("collection", "DAV:").Count > 0)
                Dim itemUrl As String = New Uri(base, href).AbsoluteUri
                If isFolder Then
                    items.Add(New Folder(Me, itemUrl, props))
                Else
                    items.Add(New Resource(Me, itemUrl, props))
                End If
            Next
            If items.Count = 0 Then Throw New NotFoundException(url)
            Return items
        End Function

        ''' <summary>
        ''' Sends one request and gives the answer's text. 404, 403 and 412 become the client's
        ''' exceptions; any other failure an exception holding the server's answer. A user and
        ''' password in the address answer the server's Basic or Digest challenge.
        ''' </summary>
        Friend Function Send(ByVal method As String, ByVal url As String, ByVal body As String, ByVal headers As Dictionary(Of String, String), ByVal timeOut As Integer) As String
            Dim address As New Uri(url)
            Dim req As HttpWebRequest = CType(WebRequest.Create(address), HttpWebRequest)
            req.Method = method
            If address.UserInfo.Length > 0 Then
                Dim i As Integer = address.UserInfo.IndexOf(":"c)
                req.Credentials = New NetworkCredential(Uri.UnescapeDataString(address.UserInfo.Substring(0, Math.Max(i, 0))), Uri.UnescapeDataString(address.UserInfo.Substring(i + 1)))
            End If
            If timeOut <= 0 Then timeOut = Me.TimeOut
            If timeOut > 0 Then
                req.Timeout = timeOut
                req.ReadWriteTimeout = timeOut
            End If
            For Each h As KeyValuePair(Of String, String) In CustomHeaders
                req.Headers(h.Key) = h.Value
            Next
            If headers IsNot Nothing Then
                For Each h As KeyValuePair(Of String, String) In headers
                    req.Headers(h.Key) = h.Value
                Next
            End If
            If body IsNot Nothing Then
                Dim data As Byte() = Encoding.UTF8.GetBytes(body)
                req.ContentType = "text/xml; charset=utf-8"
                req.ContentLength = data.Length
                Using s As Stream = req.GetRequestStream()
                    s.Write(data, 0, data.Length)
                End Using
            End If
            Try
                Using resp As WebResponse = req.GetResponse(), reader As New StreamReader(resp.GetResponseStream())
                    Return reader.ReadToEnd()
                End Using
            Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
                Dim resp As HttpWebResponse = ex.Response
                Dim text As String
                Using reader As New StreamReader(resp.GetResponseStream())
                    text = method & " " & url & ": " & CInt(resp.StatusCode) & " " & resp.StatusDescription & " " & reader.ReadToEnd()
                End Using
                resp.Close()
                Select Case resp.StatusCode
                    Case HttpStatusCode.NotFound
                        Throw New NotFoundException(text)
                    Case HttpStatusCode.Forbidden
                        Throw New ForbiddenException(text)
                    Case HttpStatusCode.PreconditionFailed
                        Throw New PreconditionFailedException(text)
                    Case Else
                        Throw New Exception(text)
                End Select
            End Try
        End Function

        Friend Shared Function Multistatus(ByVal text As String) As XmlDocument
            Dim doc As New XmlDocument
            doc.LoadXml(text)
            Return doc
        End Function

        Friend Shared Function StatusOK(ByVal element As XmlElement) As Boolean
            Dim status As XmlNodeList = element.GetElementsByTagName("status", "DAV:")
            Return status.Count = 0 OrElse status(0).InnerText.Split(" "c)(1).StartsWith("2")
        End Function

        ''' <summary>
        ''' The address without its user part, as the Destination header of a move or copy.
        ''' </summary>
        Friend Shared Function Plain(ByVal url As String) As String
            Dim b As New UriBuilder(url)
            b.UserName = ""
            b.Password = ""
            Return b.Uri.AbsoluteUri
        End Function
    End Class
End Namespace
