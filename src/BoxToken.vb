Imports com.TheSilentGroup.Fluorine

''' <summary>
''' The Box OAuth tokens stored with a WebDAV server row (tBoxToken).
''' </summary>
Public Class BoxToken
    Public accessToken As String = ""
    Public refreshToken As String = ""
    Private serverKey As Long
    Private u As New Utilities

    ''' <summary>
    ''' Loads the stored tokens of the server.
    ''' </summary>
    Public Sub New(ByVal serverKey As Long)
        Me.serverKey = serverKey
        Dim d As New DAL
        d.AddParameter("@WebDavServerKey", serverKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptBoxTokenGet")
        If dr IsNot Nothing Then
            accessToken = u.OverrideNull(dr("AccessToken"))
            refreshToken = u.OverrideNull(dr("RefreshToken"))
        End If
    End Sub

    ''' <summary>
    ''' Stores access_token and refresh_token of an OAuth reply for the server.
    ''' </summary>
    Public Sub New(ByVal serverKey As Long, ByVal oauthResponse As ASObject)
        Me.serverKey = serverKey
        save(oauthResponse)
    End Sub

    ''' <summary>
    ''' Refreshes the tokens through BoxWebDav.refreshAccessCode and stores them.
    ''' </summary>
    Public Sub getNewToken()
        save(BoxWebDav.refreshAccessCode(refreshToken))
    End Sub

    ''' <summary>
    ''' A reply without tokens (a refused grant) leaves the stored ones as they are.
    ''' </summary>
    Private Sub save(ByVal oauthResponse As ASObject)
        accessToken = u.OverrideBlank(oauthResponse("access_token"))
        refreshToken = u.OverrideBlank(oauthResponse("refresh_token"))
        If accessToken.Length = 0 Or refreshToken.Length = 0 Then Exit Sub
        Dim d As New DAL
        d.AddParameter("@WebDavServerKey", serverKey)
        d.AddParameter("@AccessToken", accessToken)
        d.AddParameter("@RefreshToken", refreshToken)
        d.ExecNonQuery("sptBoxTokenUpdate")
    End Sub
End Class
