' Stand-in for Chilkat.EmailBundle (a set of fetched e-mails): the messages MailMan (POP3) or Imap fetched.
Namespace Chilkat
    Public Class EmailBundle
        Friend ReadOnly Emails As New List(Of Email)

        Public ReadOnly Property MessageCount As Integer
            Get
                Return Emails.Count
            End Get
        End Property

        ' The POP3 UIDLs (or IMAP UIDs) of the messages.
        Public Function GetUidls() As StringArray
            Dim a As New StringArray
            For Each e As Email In Emails
                a.Append(e.Uidl)
            Next
            Return a
        End Function
    End Class
End Namespace
