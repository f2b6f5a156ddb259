' Stand-in for Chilkat.Imap (Chilkat's IMAP client) over MailKit's ImapClient. Failures give False (or Nothing)
' with LastErrorText.
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Search
Imports MailKit.Security

Namespace Chilkat
    Public Class Imap
        Private ReadOnly moClient As New ImapClient
        Private moFolder As IMailFolder
        Public Property Port As Integer = 143
        Public Property Ssl As Boolean = False
        Public Property LastErrorText As String = ""

        ' No vendor licence logic in a stand-in.
        Public Function UnlockComponent(ByVal code As String) As Boolean
            Return True
        End Function

        Private Function Run(Of T)(ByVal work As Func(Of T)) As T
            Try
                Dim result As T = work()
                LastErrorText = ""
                Return result
            Catch ex As Exception
                LastErrorText = ex.Message
                Return Nothing
            End Try
        End Function

        Public Function Connect(ByVal host As String) As Boolean
            Return Run(Function()
                           If moClient.IsConnected Then moClient.Disconnect(True)
                           moClient.Connect(host, Port, If(Ssl, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
                           Return True
                       End Function)
        End Function

        Public Function Login(ByVal user As String, ByVal password As String) As Boolean
            Return Run(Function()
                           moClient.Authenticate(user, password)
                           Return True
                       End Function)
        End Function

        Public Function SelectMailbox(ByVal name As String) As Boolean
            Return Run(Function()
                           moFolder = If(name.ToUpper() = "INBOX", moClient.Inbox, moClient.GetFolder(name))
                           moFolder.Open(FolderAccess.ReadWrite)
                           Return True
                       End Function)
        End Function

        ' The UIDs of the messages of the selected mailbox matching the criteria (only "ALL" is used).
        Public Function Search(ByVal criteria As String, ByVal bUid As Boolean) As MessageSet
            Return Run(Function()
                           If moFolder Is Nothing Then Throw New InvalidOperationException("No mailbox is selected.")
                           ' Any criteria other than ALL, or a search by sequence numbers, fails
                           ' here with Nothing and LastErrorText set, whereas Chilkat sends the
                           ' criteria to the server as an IMAP SEARCH.
                           If criteria.ToUpper() <> "ALL" OrElse Not bUid Then Throw New NotSupportedException("Search " & criteria & " by sequence number")
                           Dim s As New MessageSet
                           s.Ids.AddRange(moFolder.Search(SearchQuery.All).Select(Function(u) CInt(u.Id)))
                           Return s
                       End Function)
        End Function

        Public Function GetAllUids() As MessageSet
            Return Search("ALL", True)
        End Function

        ' Messages are named by UID (bUid True, as every caller does).
        Private Function Uid(ByVal id As Integer, ByVal bUid As Boolean) As UniqueId
            If Not bUid Then Throw New NotSupportedException("Sequence numbers")
            Return New UniqueId(CUInt(id))
        End Function

        Public Function FetchSingle(ByVal id As Integer, ByVal bUid As Boolean) As Email
            Return Run(Function() Email.FromMime(moFolder.GetMessage(Uid(id, bUid)), id.ToString()))
        End Function

        Public Function FetchBundle(ByVal messageSet As MessageSet) As EmailBundle
            Return Run(Function()
                           Dim b As New EmailBundle
                           For Each id As Integer In messageSet.Ids
                               b.Emails.Add(Email.FromMime(moFolder.GetMessage(Uid(id, True)), id.ToString()))
                           Next
                           Return b
                       End Function)
        End Function

        ' Sets (value 1) or clears a system flag such as "Deleted".
        Public Function SetFlag(ByVal id As Integer, ByVal bUid As Boolean, ByVal flagName As String, ByVal value As Integer) As Boolean
            Return Run(Function()
                           ' A flag name that is not a MessageFlags member makes Enum.Parse throw,
                           ' so this gives False, whereas Chilkat's SetFlag also sets and clears
                           ' user-defined keywords.
                           Dim flag As MessageFlags = [Enum].Parse(GetType(MessageFlags), flagName.TrimStart("\"c), True)
                           If value = 1 Then moFolder.AddFlags(Uid(id, bUid), flag, True) Else moFolder.RemoveFlags(Uid(id, bUid), flag, True)
                           Return True
                       End Function)
        End Function

        ' Removes the messages flagged Deleted from the selected mailbox.
        Public Function Expunge() As Boolean
            Return Run(Function()
                           moFolder.Expunge()
                           Return True
                       End Function)
        End Function

        Public Sub Dispose()
            If moClient.IsConnected Then moClient.Disconnect(True)
            moClient.Dispose()
        End Sub
    End Class
End Namespace
