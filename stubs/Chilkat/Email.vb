' Stand-in for Chilkat.Email (Chilkat's e-mail message): a plain message holder that MailMan sends.
Imports System.Net.Mail

Namespace Chilkat
    Public Class Email
        Private msBody As String = ""
        Private mbHtml As Boolean = False
        Friend ReadOnly ToList As New List(Of MailAddress)
        Friend ReadOnly CcList As New List(Of MailAddress)
        Friend ReadOnly BccList As New List(Of MailAddress)
        Friend ReadOnly Headers As New Specialized.NameValueCollection
        Friend ReadOnly ReplacePatterns As New Dictionary(Of String, String)
        Friend ReadOnly Attachments As New List(Of KeyValuePair(Of String, Byte()))
        Friend PlainTextAlternative As String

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
            ToList.Add(New MailAddress(address, name))
        End Sub

        Public Sub AddCC(ByVal name As String, ByVal address As String)
            CcList.Add(New MailAddress(address, name))
        End Sub

        Public Sub AddBcc(ByVal name As String, ByVal address As String)
            BccList.Add(New MailAddress(address, name))
        End Sub

        Public Sub ClearTo()
            ToList.Clear()
        End Sub

        Public Function GetToAddr(ByVal index As Integer) As String
            Return ToList(index).Address
        End Function

        Public Sub AddHeaderField(ByVal name As String, ByVal value As String)
            Headers(name) = value
        End Sub

        ' Applied to the subject and bodies when the message is sent.
        Public Sub SetReplacePattern(ByVal find As String, ByVal replacement As String)
            ReplacePatterns(find) = replacement
        End Sub

        Public Sub AddDataAttachment(ByVal fileName As String, ByVal data As Byte())
            Attachments.Add(New KeyValuePair(Of String, Byte())(fileName, data))
        End Sub

        Public Sub DropAttachments()
            Attachments.Clear()
        End Sub
    End Class
End Namespace
