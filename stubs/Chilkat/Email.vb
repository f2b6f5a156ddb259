' Stand-in for Chilkat.Email (Chilkat's e-mail message): the message that MailMan sends or renders, and that
' MailMan (POP3) and Imap hand back; it is built into, and read from, a MimeKit MimeMessage.
Imports MimeKit

Namespace Chilkat
    Public Class Email
        Private msBody As String = ""
        Private mbHtml As Boolean = False
        Friend ReadOnly ToList As New InternetAddressList
        Friend ReadOnly CcList As New InternetAddressList
        Friend ReadOnly BccList As New InternetAddressList
        Friend ReadOnly Headers As New Specialized.NameValueCollection
        Friend ReadOnly ReplacePatterns As New Dictionary(Of String, String)
        Friend ReadOnly Attachments As New List(Of KeyValuePair(Of String, Byte()))
        Friend PlainTextAlternative As String
        ' The POP3 UIDL or IMAP UID of a fetched message.
        Friend Uidl As String = ""

        Public Property Subject As String = ""
        Public Property FromAddress As String = ""
        Public Property FromName As String = ""
        Public Property ReplyTo As String = ""
        Public Property LastErrorText As String = ""

        ' The HTML body when one is set, else the plain body.
        Public Property Body As String
            Get
                Return msBody
            End Get
            Set(ByVal value As String)
                msBody = If(value, "")
            End Set
        End Property

        Public ReadOnly Property HasHtmlBody As Boolean
            Get
                Return mbHtml
            End Get
        End Property

        ' "address" or "Name <address>".
        Public Property From As String
            Get
                If FromName = "" Then Return FromAddress
                Return """" & FromName & """ <" & FromAddress & ">"
            End Get
            Set(ByVal value As String)
                Dim i As Integer = value.LastIndexOf("<")
                FromName = If(i < 0, "", value.Substring(0, i).Trim().Trim(""""c))
                FromAddress = value.Substring(i + 1).Trim().TrimEnd(">"c)
            End Set
        End Property

        Public Sub SetHtmlBody(ByVal html As String)
            Body = html
            mbHtml = True
        End Sub

        Public Sub AddPlainTextAlternativeBody(ByVal text As String)
            PlainTextAlternative = text
        End Sub

        Public Sub AddTo(ByVal name As String, ByVal address As String)
            ToList.Add(New MailboxAddress(name, address))
        End Sub

        Public Sub AddCC(ByVal name As String, ByVal address As String)
            CcList.Add(New MailboxAddress(name, address))
        End Sub

        Public Sub AddBcc(ByVal name As String, ByVal address As String)
            BccList.Add(New MailboxAddress(name, address))
        End Sub

        Public Sub ClearTo()
            ToList.Clear()
        End Sub

        Public Function GetToAddr(ByVal index As Integer) As String
            Return ToList.Mailboxes(index).Address
        End Function

        Public Sub AddHeaderField(ByVal name As String, ByVal value As String)
            Headers(name) = value
        End Sub

        ' Applied to the subject and bodies when the message is sent or rendered.
        Public Sub SetReplacePattern(ByVal find As String, ByVal replacement As String)
            ReplacePatterns(find) = replacement
        End Sub

        Public Sub AddDataAttachment(ByVal fileName As String, ByVal data As Byte())
            Attachments.Add(New KeyValuePair(Of String, Byte())(fileName, data))
        End Sub

        Public Sub DropAttachments()
            Attachments.Clear()
        End Sub

        ' The MIME message: HTML body with an optional text alternative, attachments typed by extension, and the
        ' added headers (a content-transfer-encoding header sets the encoding of the body parts).
        Friend Function ToMime() As MimeMessage
            Dim m As New MimeMessage
            m.From.Add(New MailboxAddress(FromName, FromAddress))
            If ReplyTo <> "" Then m.ReplyTo.Add(MailboxAddress.Parse(ReplyTo))
            m.To.AddRange(ToList)
            m.Cc.AddRange(CcList)
            m.Bcc.AddRange(BccList)
            m.Subject = ApplyPatterns(Subject)
            Dim b As New BodyBuilder
            If mbHtml Then
                b.HtmlBody = ApplyPatterns(Body)
                If PlainTextAlternative IsNot Nothing Then b.TextBody = ApplyPatterns(PlainTextAlternative)
            Else
                b.TextBody = ApplyPatterns(Body)
            End If
            For Each f As KeyValuePair(Of String, Byte()) In Attachments
                b.Attachments.Add(f.Key, f.Value)
            Next
            m.Body = b.ToMessageBody()
            Dim encoding As ContentEncoding
            For Each name As String In Headers
                If name.ToLower() <> "content-transfer-encoding" Then
                    ' Each added header is appended after the ones MimeKit has already written, so
                    ' a name such as Subject or To gives a second header of that name, whereas
                    ' Chilkat's AddHeaderField replaces an existing field of the same name.
                    m.Headers.Add(name, Headers(name))
                ElseIf [Enum].TryParse(Headers(name).Replace("-", ""), True, encoding) Then
                    For Each part As TextPart In m.BodyParts.OfType(Of TextPart)()
                        part.ContentTransferEncoding = encoding
                    Next
                End If
            Next
            Return m
        End Function

        Private Function ApplyPatterns(ByVal text As String) As String
            For Each p As KeyValuePair(Of String, String) In ReplacePatterns
                text = text.Replace(p.Key, p.Value)
            Next
            Return text
        End Function

        ' A fetched message.
        Friend Shared Function FromMime(ByVal m As MimeMessage, ByVal uidl As String) As Email
            Dim e As New Email
            e.Uidl = uidl
            e.Subject = If(m.Subject, "")
            Dim sender As MailboxAddress = m.From.Mailboxes.FirstOrDefault()
            If sender IsNot Nothing Then
                e.FromAddress = sender.Address
                e.FromName = If(sender.Name, "")
            End If
            If m.ReplyTo.Count > 0 Then e.ReplyTo = m.ReplyTo.Mailboxes.First().Address
            e.ToList.AddRange(m.To)
            e.CcList.AddRange(m.Cc)
            If m.HtmlBody IsNot Nothing Then
                e.SetHtmlBody(m.HtmlBody)
                e.PlainTextAlternative = m.TextBody
            Else
                e.Body = m.TextBody
            End If
            For Each a As MimePart In m.Attachments.OfType(Of MimePart)()
                Using s As New System.IO.MemoryStream
                    a.Content.DecodeTo(s)
                    e.AddDataAttachment(a.FileName, s.ToArray())
                End Using
            Next
            Return e
        End Function
    End Class
End Namespace
