' Wraps POP3 mail access behind the abstract Pop3 contract, with Pop3Core implementing it on a
' Chilkat MailMan. Callers set server, user, password, SSL and port through the base properties or
' a constructor. ReadMail, GetMailIDs and GetMessageCount copy those settings onto the shared
' MailMan before working, while FetchByID, DeleteByID and the session calls rely on settings that
' an earlier call applied. CanConnect and CanLogin test the settings on a separate, short-lived
' MailMan, so the shared one is left unchanged.
Imports Chilkat

Public MustInherit Class Pop3

    Public MustOverride Sub ReadMail()
    Public MustOverride Function GetMailIDs() As StringArray
    Public MustOverride Function FetchByID(ID$) As Chilkat.Email
    Public MustOverride Function DeleteByID(ID$) As Boolean
    Public MustOverride Function GetMessageCount() As Long
    Public MustOverride Sub Dispose()
    Public MustOverride Function CanConnect() As Boolean
    Public MustOverride Function CanLogin() As Boolean
    Public MustOverride Function LastError() As String

    ''' <summary>
    ''' These base methods have empty bodies and so return False; only an override can open or close
    ''' a real session.
    ''' </summary>
    Public Overridable Function BeginSession() As Boolean
    End Function
    Public Overridable Function EndSession() As Boolean
    End Function
    Protected u As New Utilities
    ''' <summary>
    ''' A port of 0 means no port is pushed to the mail component, which keeps its own default.
    ''' Pop3Core writes ErrorString only in its two connection checks.
    ''' </summary>
    Public msPopServer As String = "",
            msPopUserID As String = "",
            msPopPassword As String = "",
            mbPopUseSSL As Boolean = False,
            mlPopPort As Long = 0,
            ErrorString As String = ""

    ''' <summary>
    ''' Holds the messages or headers from the most recent ReadMail or GetMailIDs call.
    ''' </summary>
    Public bundle As Chilkat.EmailBundle

    ''' <summary>
    ''' Backed by kDebug, where True stores 1 and False stores 0. Because kDebug is public, any
    ''' nonzero value reads as True, but ReadMail switches to copying only when it is exactly 1:
    ''' kDebug 2 shows Debug True and still transfers.
    ''' </summary>
    Public Property Debug As Boolean
        Get
            If kDebug = 0 Then
                Return False
            End If
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                kDebug = 1
            Else
                kDebug = 0
            End If
        End Set
    End Property
    Public kDebug As Integer = 0
    Public Property Server As String
        Get
            Return msPopServer
        End Get
        Set(value As String)
            msPopServer = value
        End Set
    End Property
    Public Property UserID As String
        Get
            Return msPopUserID
        End Get
        Set(value As String)
            msPopUserID = value
        End Set
    End Property
    Public Property Password As String
        Get
            Return msPopPassword
        End Get
        Set(value As String)
            msPopPassword = value
        End Set
    End Property
    Public Property UseSSL As Boolean
        Get
            Return mbPopUseSSL
        End Get
        Set(value As Boolean)
            mbPopUseSSL = value
        End Set
    End Property
    Public Property Port As Long
        Get
            Return mlPopPort
        End Get
        Set(value As Long)
            mlPopPort = value
        End Set
    End Property

End Class
Public Class Pop3Core
    Inherits Pop3


    ''' <summary>
    ''' Both constructors unlock the shared MailMan. This one leaves the server and credentials to
    ''' be set through the properties.
    ''' </summary>
    Public Sub New()
        moMailMan = New Chilkat.MailMan
        moMailMan.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
    End Sub
    Public Sub New(sPopServer$, sPopUserID$, sPopPassword$)
        msPopServer = sPopServer
        msPopUserID = sPopUserID
        msPopPassword = sPopPassword
        moMailMan = New Chilkat.MailMan
        moMailMan.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
    End Sub
    Private moMailMan As Chilkat.MailMan
    ''' <summary>
    ''' In debug mode, mail is copied and stays on the server. Otherwise TransferMail downloads it
    ''' and removes it from the server. Either way the result replaces bundle.
    ''' </summary>
    Public Overrides Sub ReadMail()
        moMailMan.MailHost = msPopServer
        moMailMan.PopPassword = msPopPassword
        moMailMan.PopUsername = msPopUserID
        If mlPopPort > 0 Then moMailMan.MailPort = mlPopPort
        moMailMan.PopSsl = mbPopUseSSL
        If kDebug = 1 Then
            bundle = moMailMan.CopyMail()
        Else
            bundle = moMailMan.TransferMail()
        End If
    End Sub
    Public Overrides Function GetMailIDs() As StringArray
        moMailMan.MailHost = msPopServer
        moMailMan.PopPassword = msPopPassword
        moMailMan.PopUsername = msPopUserID
        If mlPopPort > 0 Then moMailMan.MailPort = mlPopPort
        moMailMan.PopSsl = mbPopUseSSL
        ' Only headers are fetched, and the UIDLs taken from them are the IDs that FetchByID and
        ' DeleteByID expect. A Nothing bundle yields Nothing, not an empty array.
        bundle = moMailMan.GetAllHeaders(10)
        If Not IsNothing(bundle) Then
            Return bundle.GetUidls
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' No host or credentials are applied here, so a call that sets them, such as GetMailIDs, has
    ''' to run first on this instance.
    ''' </summary>
    Public Overrides Function FetchByID(ID$) As Chilkat.Email
        Return moMailMan.FetchEmail(ID)
    End Function

    Public Overrides Function DeleteByID(ID As String) As Boolean
        Return moMailMan.DeleteByUidl(ID)
    End Function
    ''' <summary>
    ''' Opens a POP3 session on the shared MailMan that EndSession closes, so fetches and deletes in
    ''' between run within one connection.
    ''' </summary>
    Public Overrides Function BeginSession() As Boolean
        Return moMailMan.Pop3BeginSession()
    End Function
    Public Overrides Function EndSession() As Boolean
        Return moMailMan.Pop3EndSession
    End Function
    Public Overrides Function CanConnect() As Boolean
        ' Uses a separate MailMan that Finally disposes, so testing the connection leaves the
        ' shared component alone. A False result stores the reason in ErrorString; an exception is
        ' logged to POPConnectError.wjlog under the application's physical path, which needs a
        ' current HTTP request.
        Dim oMailMan As New Chilkat.MailMan
        oMailMan.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
        oMailMan.MailHost = msPopServer
        If mlPopPort > 0 Then oMailMan.MailPort = mlPopPort
        oMailMan.PopSsl = mbPopUseSSL
        Try
            If oMailMan.VerifyPopConnection Then
                Return True
            Else
                ErrorString = oMailMan.LastErrorText
                Return False
            End If
        Catch err As Exception
            u.WriteToFile(u.EndsWith(Web.HttpContext.Current.Request.PhysicalApplicationPath, "\") & "POPConnectError.wjlog", err.Message & vbCrLf & oMailMan.LastErrorText)
            Return False
        Finally
            oMailMan.Dispose()
        End Try
    End Function
    Public Overrides Function CanLogin() As Boolean
        ' Works like CanConnect but also sends the credentials, and logs exceptions to
        ' POPConnectLogin.wjlog.
        Dim oMailMan As New Chilkat.MailMan
        oMailMan.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
        oMailMan.MailHost = msPopServer
        oMailMan.PopPassword = msPopPassword
        oMailMan.PopUsername = msPopUserID
        If mlPopPort > 0 Then oMailMan.MailPort = mlPopPort
        oMailMan.PopSsl = mbPopUseSSL
        Try
            If oMailMan.VerifyPopLogin Then
                Return True
            Else
                ErrorString = oMailMan.LastErrorText
                Return False
            End If
        Catch err As Exception
            u.WriteToFile(u.EndsWith(Web.HttpContext.Current.Request.PhysicalApplicationPath, "\") & "POPConnectLogin.wjlog", err.Message & vbCrLf & oMailMan.LastErrorText)
            Return False
        Finally
            oMailMan.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Applies the same connection settings as ReadMail plus a connect timeout, then returns the
    ''' message count reported by CheckMail.
    ''' </summary>
    Public Overrides Function GetMessageCount() As Long
        moMailMan.MailHost = msPopServer
        moMailMan.PopPassword = msPopPassword
        moMailMan.PopUsername = msPopUserID
        If mlPopPort > 0 Then moMailMan.MailPort = mlPopPort
        moMailMan.PopSsl = mbPopUseSSL
        ' Value is in seconds.
        moMailMan.ConnectTimeout = 20
        Return moMailMan.CheckMail
    End Function

    ''' <summary>
    ''' Releases only the shared MailMan; the checkers' own MailMan objects are disposed in their
    ''' Finally blocks.
    ''' </summary>
    Public Overrides Sub Dispose()
        moMailMan.Dispose()
    End Sub

    ''' <summary>
    ''' Reads the shared MailMan's last error text, which is separate from ErrorString.
    ''' </summary>
    Public Overrides Function LastError() As String
        Return moMailMan.LastErrorText
    End Function
End Class
