''' <summary>
''' Reads an inbox over IMAP behind the POP3-style interface inherited from Pop3, using the Chilkat
''' Imap component configured from the inherited server, user, password, port and SSL settings.
''' ReadMail and GetMailIDs each connect, log in, select Inbox and fetch every message into the
''' inherited bundle, which GetMessageCount then reads, so one of them must run before counting.
''' FetchByID and DeleteByID reuse the session opened earlier and take the UIDs that GetMailIDs
''' returns. CanConnect and CanLogin are probes that record failure text in ErrorString.
''' </summary>
Public Class Pop3Imap
    Inherits Pop3

    ''' <summary>
    ''' Shared by every method; FetchByID, DeleteByID and LastError depend on the connection and
    ''' state left by an earlier call.
    ''' </summary>
    Dim oImap As New Chilkat.Imap
    Dim sucess As Integer

    Public Sub New()

        Dim ok As Boolean
        ok = oImap.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
        If (ok <> True) Then
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Stores the credentials in the inherited fields read by every connecting method; port and SSL
    ''' keep their inherited values.
    ''' </summary>
    Public Sub New(sPopServer As String, sPopUserID As String, sPopPassword As String)

        msPopServer = sPopServer
        msPopUserID = sPopUserID
        msPopPassword = sPopPassword

        oImap.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")

    End Sub
    Public Overrides Sub ReadMail()
        ' A port of zero or below falls back to the IMAP port: 993 with SSL, else 143.
        If (mlPopPort > 0) Then
            oImap.Port = mlPopPort
        Else
            oImap.Port = If(mbPopUseSSL, 993, 143)
        End If
        oImap.Ssl = mbPopUseSSL
        oImap.Connect(msPopServer)
        oImap.Login(msPopUserID, msPopPassword)
        oImap.SelectMailbox("Inbox")
        Dim msgIdsAll As Chilkat.MessageSet
        ' Download all emails
        msgIdsAll = oImap.Search("ALL", True)

        ' Downloads the full message for every UID found into the inherited bundle that
        ' GetMessageCount reads.
        bundle = oImap.FetchBundle(msgIdsAll)


        If (kDebug = 1) Then
        Else
        End If
    End Sub
    Public Overrides Function GetMailIDs() As Chilkat.StringArray
        Dim sa As New Chilkat.StringArray

        If (mlPopPort > 0) Then
            oImap.Port = mlPopPort
        Else
            oImap.Port = If(mbPopUseSSL, 993, 143)
        End If
        oImap.Ssl = mbPopUseSSL

        ' Returning Nothing on connection or login failure separates failure from an empty inbox,
        ' which yields an empty array.
        If Not oImap.Connect(msPopServer) Then Return Nothing

        If Not oImap.Login(msPopUserID, msPopPassword) Then Return Nothing

        ' IMAP is stateful -- you must first select a mailbox before performing most operations ...

        Dim msgIdsAll As Chilkat.MessageSet

        ' Select the inbox and get the unique IDs of all its messages
        oImap.SelectMailbox("Inbox")
        msgIdsAll = oImap.GetAllUids()

        ' Filling bundle here keeps GetMessageCount consistent with the UIDs returned.
        bundle = oImap.FetchBundle(msgIdsAll)
        For x As Integer = 0 To msgIdsAll.Count - 1

            ' Each string is a UID that FetchByID and DeleteByID convert back with CLng.
            sa.Append(msgIdsAll.GetId(x))

        Next

        If ((Not IsNothing(sa)) And (Not IsNothing(bundle))) Then
            Return sa
        Else
            Return Nothing
        End If
    End Function
    Public Overrides Function FetchByID(ID As String) As Chilkat.Email
        ' True marks the number as a UID; a non-numeric ID makes CLng throw.
        Return oImap.FetchSingle(CLng(ID), True)
    End Function
    Public Overrides Function DeleteByID(ID As String) As Boolean

        ' Flags the message by UID as Deleted; Expunge then removes every flagged message in the
        ' selected mailbox and returns its success.
        oImap.SetFlag(CLng(ID), True, "Deleted", 1)
        Return oImap.Expunge()

    End Function

    Public Overrides Function CanConnect() As Boolean
        ' Recreates and unlocks the component if the field is Nothing, so the probe can still run.
        If oImap Is Nothing Then
            oImap = New Chilkat.Imap
            oImap.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
        End If
        If (mlPopPort > 0) Then
            oImap.Port = mlPopPort
        Else
            oImap.Port = If(mbPopUseSSL, 993, 143)
        End If
        oImap.Ssl = mbPopUseSSL
        If (oImap.Connect(msPopServer) = True) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function CanLogin() As Boolean
        If oImap Is Nothing Then
            oImap = New Chilkat.Imap
            oImap.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
        End If
        If (mlPopPort > 0) Then
            oImap.Port = mlPopPort
        Else
            oImap.Port = If(mbPopUseSSL, 993, 143)
        End If
        oImap.Ssl = mbPopUseSSL

        If (oImap.Connect(msPopServer) = True) Then
            If (oImap.Login(msPopUserID, msPopPassword) = True) Then
                Try
                    oImap.SelectMailbox("Inbox")
                    Dim msgIdsAll As Chilkat.MessageSet
                    ' Any non-null UID set counts as success, even for an empty inbox, since login
                    ' and mailbox selection have already worked.
                    msgIdsAll = oImap.GetAllUids()
                    If (Not IsNothing(msgIdsAll)) Then
                        If (msgIdsAll.Count >= 0) Then
                            Return True
                        End If
                    End If
                Catch ex As Exception
                    ' Strips the unlock code from the library's diagnostic text before it is
                    ' exposed.
                    ErrorString = ex.Message & " | " & oImap.LastErrorText.Replace("YOUR_CHILKAT_UNLOCK_CODE", "")
                    Return False
                End Try
            End If
        End If
        ErrorString = oImap.LastErrorText.Replace("YOUR_CHILKAT_UNLOCK_CODE", "")
        Return False
    End Function
    Public Overrides Function GetMessageCount() As Long
        ' Relies on ReadMail or GetMailIDs having filled bundle first.
        Return bundle.MessageCount()
    End Function
    Public Overrides Sub Dispose()
        oImap.Dispose()
    End Sub
    Public Overrides Function LastError() As String
        Return oImap.LastErrorText
    End Function
End Class
