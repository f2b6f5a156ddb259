' Stand-in for nsoftware.IPWorksSSL.Ldaps (IPWorks SSL), with its start modes, attribute list and event
' arguments: the IPWorks Ldap stand-in over TLS, from connect (LDAPS) or by StartTLS.
Imports Novell.Directory.Ldap

Namespace nsoftware.IPWorksSSL
    Public Enum LdapsSSLStartModes
        sslAutomatic
        sslImplicit
        sslExplicit
        sslNone
    End Enum

    ''' <summary>
    ''' An Ldaps here also is an nsoftware.IPWorks.Ldap; the real IPWorks SSL class is not, since it
    ''' comes from its own assembly.
    ''' </summary>
    Public Class Ldaps
        Inherits Global.nsoftware.IPWorks.Ldap
        ''' <summary>
        ''' Automatic is TLS from connect on port 636 and StartTLS on any other.
        ''' </summary>
        Public Property SSLStartMode As LdapsSSLStartModes = LdapsSSLStartModes.sslAutomatic

        Public Shadows Event OnSearchResult(ByVal sender As Object, ByVal e As LdapsSearchResultEventArgs)
        Public Shadows Event OnError(ByVal sender As Object, ByVal e As LdapsErrorEventArgs)

        Protected Overrides Sub Connect()
            ' Automatic starts TLS at connect only on port 636 and uses StartTLS on every other
            ' port, whereas IPWorks SSL uses StartTLS only on the plain port 389 and TLS at
            ' connect on all others.
            Dim implicit As Boolean = SSLStartMode = LdapsSSLStartModes.sslImplicit OrElse (SSLStartMode = LdapsSSLStartModes.sslAutomatic AndAlso ServerPort = 636)
            Conn = New LdapConnection With {.SecureSocketLayer = implicit}
            GC.SuppressFinalize(Conn)
            Conn.Connect(ServerName, ServerPort)
            If Not implicit AndAlso SSLStartMode <> LdapsSSLStartModes.sslNone Then Conn.startTLS()
        End Sub

        Protected Overrides Sub Reported(ByVal entryDN As String)
            RaiseEvent OnSearchResult(Me, New LdapsSearchResultEventArgs With {.DN = entryDN})
        End Sub

        Protected Overrides Sub Refused(ByVal code As Integer, ByVal description As String)
            RaiseEvent OnError(Me, New LdapsErrorEventArgs With {.ErrorCode = code, .Description = description})
        End Sub

        Public Shadows ReadOnly Property Attributes As LDAPAttributeList
            Get
                Return New LDAPAttributeList(Found)
            End Get
        End Property
    End Class

    Public Class LDAPAttributeList
        Inherits Dictionary(Of String, String)
        Public Sub New(ByVal attributes As IDictionary(Of String, String))
            MyBase.New(attributes, StringComparer.OrdinalIgnoreCase)
        End Sub
    End Class

    Public Class LdapsSearchResultEventArgs
        Inherits EventArgs
        Public Property DN As String
    End Class

    Public Class LdapsErrorEventArgs
        Inherits EventArgs
        Public Property ErrorCode As Integer
        Public Property Description As String
    End Class
End Namespace
