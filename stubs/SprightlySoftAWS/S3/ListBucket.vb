' Stand-in for SprightlySoftAWS.S3.ListBucket (SprightlySoft AWS component): lists the objects of an S3 bucket
' under a prefix, split into folders by the delimiter, following truncated answers.
Imports System.Xml

Namespace SprightlySoftAWS.S3
    Public Class ListBucket
        Public Class BucketItemObject
            ''' <summary>
            ''' The name under the prefix, without the delimiter of a folder; "" for the prefix's own
            ''' folder object.
            ''' </summary>
            Public DisplayName As String = ""
            Public IsFolder As Boolean
            Public LastModified As Date
            Public Size As Long
        End Class

        ''' <summary>
        ''' BucketItemObject entries of the last listing.
        ''' </summary>
        Public ReadOnly Property BucketItemsArrayList As New ArrayList

        ''' <summary>
        ''' Replaces BucketItemsArrayList with the listing; False when S3 refused it.
        ''' </summary>
        Public Function ListBucket(ByVal useSSL As Boolean, ByVal requestEndPoint As String, ByVal bucketName As String, ByVal delimiter As String, ByVal prefix As String, ByVal awsAccessKeyId As String, ByVal awsSecretAccessKey As String) As Boolean
            BucketItemsArrayList.Clear()
            Dim rest As New REST
            Dim marker As String = ""
            Do
                Dim url As String = rest.BuildS3RequestURL(useSSL, requestEndPoint, bucketName, "", "prefix=" & Uri.EscapeDataString(prefix) & "&delimiter=" & Uri.EscapeDataString(delimiter) & If(marker.Length > 0, "&marker=" & Uri.EscapeDataString(marker), ""))
                Dim headers As New Dictionary(Of String, String)
                headers.Add("x-amz-date", DateTime.UtcNow.ToString("r"))
                headers.Add("Authorization", rest.GetS3AuthorizationValue(url, "GET", headers, awsAccessKeyId, awsSecretAccessKey))
                Dim doc As New XmlDocument
                Using resp As Net.HttpWebResponse = REST.Send(url, "GET", headers, New Byte() {})
                    If resp Is Nothing OrElse CInt(resp.StatusCode) <> 200 Then Return False
                    doc.Load(resp.GetResponseStream())
                End Using
                Dim ns As New XmlNamespaceManager(doc.NameTable)
                ns.AddNamespace("s", doc.DocumentElement.NamespaceURI)
                For Each n As XmlNode In doc.SelectNodes("/s:ListBucketResult/s:Contents", ns)
                    marker = n.SelectSingleNode("s:Key", ns).InnerText
                    BucketItemsArrayList.Add(New BucketItemObject With {.DisplayName = marker.Substring(prefix.Length), .LastModified = Date.Parse(n.SelectSingleNode("s:LastModified", ns).InnerText), .Size = CLng(n.SelectSingleNode("s:Size", ns).InnerText)})
                Next
                For Each n As XmlNode In doc.SelectNodes("/s:ListBucketResult/s:CommonPrefixes/s:Prefix", ns)
                    Dim name As String = n.InnerText.Substring(prefix.Length)
                    If delimiter.Length > 0 AndAlso name.EndsWith(delimiter) Then name = name.Substring(0, name.Length - delimiter.Length)
                    BucketItemsArrayList.Add(New BucketItemObject With {.DisplayName = name, .IsFolder = True})
                Next
                Dim nextMarker As XmlNode = doc.SelectSingleNode("/s:ListBucketResult/s:NextMarker", ns)
                If nextMarker IsNot Nothing Then marker = nextMarker.InnerText
                If doc.SelectSingleNode("/s:ListBucketResult/s:IsTruncated", ns)?.InnerText <> "true" Then Return True
            Loop
        End Function
    End Class
End Namespace
