Imports com.TheSilentGroup.Fluorine

''' <summary>
''' The Box OAuth tokens stored with a WebDAV server row.
''' </summary>
Public Class BoxToken
    Public accessToken As String = ""
    Public refreshToken As String = ""

    ''' <summary>
    ''' Loads the stored tokens of the server.
    ''' </summary>
    Public Sub New(ByVal serverKey As Long)
        Throw New NotImplementedException("Cloud storage issue")
    End Sub

    ''' <summary>
    ''' Stores access_token and refresh_token of an OAuth reply for the server.
    ''' </summary>
    Public Sub New(ByVal serverKey As Long, ByVal oauthResponse As ASObject)
        Throw New NotImplementedException("Cloud storage issue")
    End Sub

    ''' <summary>
    ''' Refreshes the tokens through BoxWebDav.refreshAccessCode and stores them.
    ''' </summary>
    Public Sub getNewToken()
        Throw New NotImplementedException("Cloud storage issue")
    End Sub
End Class
