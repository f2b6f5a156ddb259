' Stand-in for Chilkat.MailMan (Chilkat's mail client), SMTP side: sends an Email through System.Net.Mail.SmtpClient.
Imports System.Net.Mail

Namespace Chilkat
    Public Class MailMan
        Private moClient As SmtpClient
        Public Property SmtpHost As String = ""
        Public Property SmtpPort As Integer = 25
        Public Property SmtpUsername As String = ""
        Public Property SmtpPassword As String = ""
        Public Property SmtpAuthMethod As String = ""
        Public Property SmtpSsl As Boolean = False
        Public Property StartTLS As Boolean = False
        Public Property LastErrorText As String = ""

        ' No vendor licence logic in a stand-in.
        Public Function UnlockComponent(ByVal code As String) As Boolean
            Return True
        End Function

        Public Function VerifySmtpConnection() As Boolean
            Throw New NotImplementedException("Mail issue")
        End Function

        Public Function VerifySmtpLogin() As Boolean
            Throw New NotImplementedException("Mail issue")
        End Function

        Public Function RenderToMime(ByVal email As Email) As String
            Throw New NotImplementedException("Mail issue")
        End Function

        ' False with LastErrorText when the send fails.
        Public Function SendEmail(ByVal email As Email) As Boolean
            ' SmtpClient has no TLS-from-connect and no choice of AUTH mechanism.
            If SmtpSsl OrElse SmtpAuthMethod <> "" Then Throw New NotImplementedException("Mail issue")
            Try
                If moClient Is Nothing Then
                    moClient = New SmtpClient(SmtpHost, SmtpPort)
                    moClient.EnableSsl = StartTLS
                    If SmtpUsername <> "" Then moClient.Credentials = New Net.NetworkCredential(SmtpUsername, SmtpPassword)
                End If
                Using msg As MailMessage = ToMailMessage(email)
                    moClient.Send(msg)
                End Using
                LastErrorText = ""
                Return True
            Catch ex As Exception
                LastErrorText = ex.Message
                Return False
            End Try
        End Function

        Private Shared Function ToMailMessage(ByVal email As Email) As MailMessage
            Dim msg As New MailMessage
            msg.From = New MailAddress(email.FromAddress, email.FromName)
            If email.ReplyTo <> "" Then msg.ReplyToList.Add(email.ReplyTo)
            For Each a As MailAddress In email.ToList
                msg.To.Add(a)
            Next
            For Each a As MailAddress In email.CcList
                msg.CC.Add(a)
            Next
            For Each a As MailAddress In email.BccList
                msg.Bcc.Add(a)
            Next
            msg.Headers.Add(email.Headers)
            ' content-transfer-encoding belongs to the body parts, not the outer part; SmtpClient chooses it (Mail issue).
            msg.Headers.Remove("content-transfer-encoding")
            msg.Subject = ApplyPatterns(email, email.Subject)
            If email.HasHtmlBody AndAlso email.PlainTextAlternative IsNot Nothing Then
                msg.Body = ApplyPatterns(email, email.PlainTextAlternative)
                msg.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(ApplyPatterns(email, email.Body), Nothing, "text/html"))
            Else
                msg.Body = ApplyPatterns(email, email.Body)
                msg.IsBodyHtml = email.HasHtmlBody
            End If
            For Each f As KeyValuePair(Of String, Byte()) In email.Attachments
                msg.Attachments.Add(New Attachment(New IO.MemoryStream(f.Value), f.Key, Web.MimeMapping.GetMimeMapping(f.Key)))
            Next
            Return msg
        End Function

        Private Shared Function ApplyPatterns(ByVal email As Email, ByVal text As String) As String
            For Each p As KeyValuePair(Of String, String) In email.ReplacePatterns
                text = text.Replace(p.Key, p.Value)
            Next
            Return text
        End Function

        Public Sub Dispose()
            If moClient IsNot Nothing Then moClient.Dispose()
            moClient = Nothing
        End Sub
    End Class
End Namespace
