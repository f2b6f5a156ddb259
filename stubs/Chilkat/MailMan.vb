' Stand-in for Chilkat.MailMan (Chilkat's mail client): sends and renders an Email over SMTP, and reads a POP3
' mailbox, through MailKit's SmtpClient and Pop3Client. Failures give False (or Nothing) with LastErrorText.
Imports MailKit.Net.Pop3
Imports MailKit.Net.Smtp
Imports MailKit.Security

Namespace Chilkat
    Public Class MailMan
        Public Property SmtpHost As String = ""
        Public Property SmtpPort As Integer = 25
        Public Property SmtpUsername As String = ""
        Public Property SmtpPassword As String = ""
        Public Property SmtpAuthMethod As String = ""
        Public Property SmtpSsl As Boolean = False
        Public Property StartTLS As Boolean = False
        Public Property MailHost As String = ""
        Public Property MailPort As Integer = 110
        Public Property PopUsername As String = ""
        Public Property PopPassword As String = ""
        Public Property PopSsl As Boolean = False
        ' Seconds.
        Public Property ConnectTimeout As Integer = 30
        Public Property LastErrorText As String = ""

        ' The POP3 session kept between Pop3BeginSession and Pop3EndSession.
        Private moPop As Pop3Client

        ' No vendor licence logic in a stand-in.
        Public Function UnlockComponent(ByVal code As String) As Boolean
            Return True
        End Function

#Region "SMTP"

        ' Connected, and logged in with login (AUTH with the set mechanism when one is set).
        Private Function OpenSmtp(ByVal login As Boolean) As SmtpClient
            Dim c As New SmtpClient
            ' MailKit's Timeout is in milliseconds and bounds each read and write as well as the
            ' connect, whereas Chilkat's ConnectTimeout covers only establishing the connection.
            c.Timeout = ConnectTimeout * 1000
            c.Connect(SmtpHost, SmtpPort, If(SmtpSsl, SecureSocketOptions.SslOnConnect, If(StartTLS, SecureSocketOptions.StartTls, SecureSocketOptions.None)))
            If login Then
                Dim credentials As New Net.NetworkCredential(SmtpUsername, SmtpPassword)
                If SmtpAuthMethod <> "" Then
                    c.Authenticate(SaslMechanism.Create(SmtpAuthMethod.ToUpper(), credentials))
                Else
                    c.Authenticate(credentials)
                End If
            End If
            Return c
        End Function

        Private Function Smtp(ByVal login As Boolean, ByVal work As Action(Of SmtpClient)) As Boolean
            Try
                Using c As SmtpClient = OpenSmtp(login)
                    work(c)
                    c.Disconnect(True)
                End Using
                LastErrorText = ""
                Return True
            Catch ex As Exception
                LastErrorText = ex.Message
                Return False
            End Try
        End Function

        Public Function VerifySmtpConnection() As Boolean
            Return Smtp(False, Sub(c)
                               End Sub)
        End Function

        Public Function VerifySmtpLogin() As Boolean
            Return Smtp(True, Sub(c)
                              End Sub)
        End Function

        ' To, CC and BCC each get the message; BCC is not written into it.
        Public Function SendEmail(ByVal email As Email) As Boolean
            Return Smtp(SmtpUsername <> "", Sub(c) c.Send(email.ToMime()))
        End Function

        Public Function RenderToMime(ByVal email As Email) As String
            Return email.ToMime().ToString()
        End Function

#End Region

#Region "POP3"

        ' Runs work on the open session, or on one of its own that ends (committing deletions) afterwards.
        Private Function Pop(Of T)(ByVal work As Func(Of Pop3Client, T), Optional ByVal login As Boolean = True) As T
            Try
                If moPop IsNot Nothing Then Return work(moPop)
                Using c As Pop3Client = OpenPop(login)
                    Dim result As T = work(c)
                    c.Disconnect(True)
                    LastErrorText = ""
                    Return result
                End Using
            Catch ex As Exception
                LastErrorText = ex.Message
                Return Nothing
            End Try
        End Function

        Private Function OpenPop(ByVal login As Boolean) As Pop3Client
            Dim c As New Pop3Client
            c.Timeout = ConnectTimeout * 1000
            c.Connect(MailHost, MailPort, If(PopSsl, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
            If login Then c.Authenticate(PopUsername, PopPassword)
            Return c
        End Function

        Private Function Bundle(ByVal c As Pop3Client, ByVal headersOnly As Boolean, ByVal delete As Boolean) As EmailBundle
            Dim b As New EmailBundle
            Dim uidls As IList(Of String) = c.GetMessageUids()
            For i As Integer = 0 To c.Count - 1
                Using s As System.IO.Stream = c.GetStream(i, headersOnly)
                    b.Emails.Add(Email.FromMime(MimeKit.MimeMessage.Load(s), uidls(i)))
                End Using
                If delete Then c.DeleteMessage(i)
            Next
            Return b
        End Function

        ' Every message, left on the server.
        Public Function CopyMail() As EmailBundle
            Return Pop(Function(c) Bundle(c, False, False))
        End Function

        ' Every message, deleted from the server.
        Public Function TransferMail() As EmailBundle
            Return Pop(Function(c) Bundle(c, False, True))
        End Function

        ' The headers of every message with its UIDL (no body lines).
        Public Function GetAllHeaders(ByVal numBodyLines As Integer) As EmailBundle
            ' numBodyLines is ignored here, whereas Chilkat's GetAllHeaders returns that many
            ' lines of each body along with its headers.
            Return Pop(Function(c) Bundle(c, True, False))
        End Function

        Public Function FetchEmail(ByVal uidl As String) As Email
            Return Pop(Function(c) Email.FromMime(c.GetMessage(c.GetMessageUids().IndexOf(uidl)), uidl))
        End Function

        Public Function DeleteByUidl(ByVal uidl As String) As Boolean
            Return Pop(Function(c)
                           c.DeleteMessage(c.GetMessageUids().IndexOf(uidl))
                           Return True
                       End Function)
        End Function

        Public Function CheckMail() As Integer
            ' A failure returns Nothing, which is 0 as an Integer, so the result alone cannot tell
            ' a failure from an empty mailbox, whereas Chilkat's CheckMail returns -1 on failure.
            Return Pop(Function(c) c.Count)
        End Function

        Public Function VerifyPopConnection() As Boolean
            Return Pop(Function(c) True, False)
        End Function

        Public Function VerifyPopLogin() As Boolean
            Return Pop(Function(c) True)
        End Function

        Public Function Pop3BeginSession() As Boolean
            Try
                If moPop Is Nothing Then moPop = OpenPop(True)
                Return True
            Catch ex As Exception
                LastErrorText = ex.Message
                Return False
            End Try
        End Function

        ' Ends the session; deletions made in it take effect.
        Public Function Pop3EndSession() As Boolean
            If moPop Is Nothing Then Return True
            Try
                moPop.Disconnect(True)
                Return True
            Catch ex As Exception
                LastErrorText = ex.Message
                Return False
            Finally
                moPop.Dispose()
                moPop = Nothing
            End Try
        End Function

#End Region

        Public Sub Dispose()
            Pop3EndSession()
        End Sub
    End Class
End Namespace
