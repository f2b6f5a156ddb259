' Stand-in for SprightlySoftAWS.REST (SprightlySoft AWS component): signed REST requests to Amazon S3
' (path-style addresses, signature version 2 in the Authorization header), over HttpWebRequest.
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Namespace SprightlySoftAWS
    Public Class REST
        ''' <summary>
        ''' Query parameters that S3 signs as part of the resource (signature version 2).
        ''' </summary>
        Private Shared ReadOnly subResources As String() = {"acl", "delete", "lifecycle", "location", "logging", "notification", "partNumber", "policy", "requestPayment", "response-cache-control", "response-content-disposition", "response-content-encoding", "response-content-language", "response-content-type", "response-expires", "torrent", "uploadId", "uploads", "versionId", "versioning", "versions", "website"}

        ''' <summary>
        ''' HTTP status of the last request.
        ''' </summary>
        Public ReadOnly Property ResponseStatusCode As Integer

        ''' <summary>
        ''' scheme://endpoint/bucket/key?query, each key segment encoded. An endpoint that names its own
        ''' scheme (http://host:port) is used as given.
        ''' </summary>
        Public Function BuildS3RequestURL(ByVal useSSL As Boolean, ByVal requestEndPoint As String, ByVal bucketName As String, ByVal keyName As String, ByVal queryString As String) As String
            Dim host As String = requestEndPoint.TrimEnd("/"c)
            If Not host.Contains("://") Then host = If(useSSL, "https://", "http://") & host
            Dim key As String = String.Join("/", keyName.Split("/"c).Select(Function(s) Uri.EscapeDataString(s)))
            Return host & "/" & bucketName & "/" & key & If(queryString.Length > 0, "?" & queryString, "")
        End Function

        ''' <summary>
        ''' "AWS accessKey:signature" for the request. Content-MD5, Content-Type and Date come from the
        ''' headers; Date is left out of the signature when x-amz-date is given.
        ''' </summary>
        Public Function GetS3AuthorizationValue(ByVal requestURL As String, ByVal requestMethod As String, ByVal extraRequestHeaders As Dictionary(Of String, String), ByVal awsAccessKeyId As String, ByVal awsSecretAccessKey As String) As String
            Dim headers As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
            If extraRequestHeaders IsNot Nothing Then
                For Each h As KeyValuePair(Of String, String) In extraRequestHeaders
                    headers(h.Key.ToLowerInvariant()) = h.Value.Trim()
                Next
            End If
            Dim amz As New StringBuilder
            For Each h As KeyValuePair(Of String, String) In headers
                If h.Key.StartsWith("x-amz-") Then amz.Append(h.Key & ":" & h.Value & vbLf)
            Next
            Dim dateValue As String = If(headers.ContainsKey("x-amz-date"), "", header(headers, "date"))
            Dim toSign As String = requestMethod & vbLf & header(headers, "content-md5") & vbLf & header(headers, "content-type") & vbLf & dateValue & vbLf & amz.ToString() & CanonicalResource(requestURL)
            Return "AWS " & awsAccessKeyId & ":" & Sign(toSign, awsSecretAccessKey)
        End Function

        ''' <summary>
        ''' Sends the request with exactly the given headers; True on a 2xx answer, False otherwise.
        ''' </summary>
        Public Function MakeRequest(ByVal requestURL As String, ByVal requestMethod As String, ByVal extraRequestHeaders As Dictionary(Of String, String), ByVal sendData As String) As Boolean
            Dim data As Byte() = Encoding.UTF8.GetBytes(If(sendData, ""))
            Using resp As HttpWebResponse = Send(requestURL, requestMethod, extraRequestHeaders, data)
                _ResponseStatusCode = If(resp Is Nothing, 0, CInt(resp.StatusCode))
            End Using
            Return _ResponseStatusCode >= 200 AndAlso _ResponseStatusCode < 300
        End Function

        ''' <summary>
        ''' The answer, an error answer included; Nothing when the server could not be reached.
        ''' </summary>
        Friend Shared Function Send(ByVal requestURL As String, ByVal requestMethod As String, ByVal headers As Dictionary(Of String, String), ByVal data As Byte()) As HttpWebResponse
            Dim req As HttpWebRequest = WebRequest.Create(requestURL)
            req.Method = requestMethod
            If headers IsNot Nothing Then
                For Each h As KeyValuePair(Of String, String) In headers
                    Select Case h.Key.ToLowerInvariant()
                        Case "content-type" : req.ContentType = h.Value
                        Case "date" : req.Date = Date.Parse(h.Value)
                        Case "content-length"
                        Case Else : req.Headers.Add(h.Key, h.Value)
                    End Select
                Next
            End If
            Try
                If data.Length > 0 OrElse requestMethod = "PUT" OrElse requestMethod = "POST" Then
                    req.ContentLength = data.Length
                    Using s As IO.Stream = req.GetRequestStream()
                        s.Write(data, 0, data.Length)
                    End Using
                End If
                Return req.GetResponse()
            Catch ex As WebException
                Return ex.Response
            End Try
        End Function

        Friend Shared Function Sign(ByVal text As String, ByVal secret As String) As String
            Using h As New HMACSHA1(Encoding.UTF8.GetBytes(secret))
                Return Convert.ToBase64String(h.ComputeHash(Encoding.UTF8.GetBytes(text)))
            End Using
        End Function

        ''' <summary>
        ''' /bucket/key as sent, with the signed sub-resources of the query, sorted and decoded.
        ''' </summary>
        Friend Shared Function CanonicalResource(ByVal requestURL As String) As String
            Dim u As New Uri(requestURL)
            Dim signed As New List(Of String)
            For Each part As String In u.Query.TrimStart("?"c).Split("&"c)
                Dim name As String = part.Split("="c)(0)
                If subResources.Contains(name) Then signed.Add(Uri.UnescapeDataString(part))
            Next
            signed.Sort(StringComparer.Ordinal)
            Return u.AbsolutePath & If(signed.Count > 0, "?" & String.Join("&", signed), "")
        End Function

        Private Shared Function header(ByVal headers As SortedDictionary(Of String, String), ByVal name As String) As String
            Return If(headers.ContainsKey(name), headers(name), "")
        End Function
    End Class
End Namespace
