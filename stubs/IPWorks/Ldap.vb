' Stand-in for nsoftware.IPWorks.Ldap (IPWorks), with its attribute list and event arguments: simple binds
' and searches against a directory server, handing on to Novell.Directory.Ldap (shipped with Mono).
Imports Novell.Directory.Ldap

Namespace nsoftware.IPWorks
    Public Class Ldap
        ''' <summary>
        ''' The vendor's licence is not checked.
        ''' </summary>
        Public Property RuntimeLicense As String
        Public Property LDAPVersion As Integer = 3
        Public Property ServerName As String = ""
        Public Property ServerPort As Integer = 389
        ''' <summary>
        ''' 0 base, 1 one level, 2 subtree.
        ''' </summary>
        Public Property SearchScope As Integer = 2
        ''' <summary>
        ''' The DN to bind as before Bind, the search base before Search.
        ''' </summary>
        Public Property DN As String = ""
        Public Property Password As String = ""
        ''' <summary>
        ''' Seconds.
        ''' </summary>
        Public Property Timeout As Integer = 10
        Public Property ResultCode As Integer
        Protected Conn As LdapConnection
        Protected ReadOnly Found As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Event OnSearchResult(ByVal sender As Object, ByVal e As LdapSearchResultEventArgs)
        Public Event OnError(ByVal sender As Object, ByVal e As LdapErrorEventArgs)

        ''' <summary>
        ''' Novell's finalizer would close a dropped connection as its Disconnect does (see Unbind), so a
        ''' connection never unbound stays open.
        ''' </summary>
        Protected Overridable Sub Connect()
            Conn = New LdapConnection
            GC.SuppressFinalize(Conn)
            Conn.Connect(ServerName, ServerPort)
        End Sub

        ''' <summary>
        ''' A simple bind as DN, connecting first when not connected. A refused bind sets ResultCode and
        ''' raises OnError; a server that can't be reached throws.
        ''' </summary>
        Public Sub Bind()
            If Conn Is Nothing OrElse Not Conn.Connected Then
                Connect()
                Conn.Constraints = New LdapSearchConstraints With {.TimeLimit = Timeout * 1000}
            End If
            Run(Sub() Conn.Bind(LDAPVersion, DN, Password))
        End Sub

        ''' <summary>
        ''' Searches under DN with SearchScope. Each entry found raises OnSearchResult and becomes the
        ''' entry whose attributes Attr and Attributes give.
        ''' </summary>
        Public Sub Search(ByVal filter As String)
            Run(Sub()
                    Dim results As LdapSearchResults = Conn.Search(DN, SearchScope, filter, Nothing, False)
                    While results.hasMore
                        Dim entry As LdapEntry = results.next
                        Found.Clear()
                        For Each attribute As LdapAttribute In entry.getAttributeSet
                            Found(attribute.Name) = attribute.StringValue
                        Next
                        Reported(entry.DN)
                    End While
                End Sub)
        End Sub

        Private Sub Run(ByVal operation As Action)
            Try
                operation()
                ResultCode = 0
            Catch ex As LdapException When ex.ResultCode <> LdapException.CONNECT_ERROR
                ResultCode = ex.ResultCode
                Refused(ex.ResultCode, ex.Message)
            End Try
        End Sub

        Protected Overridable Sub Reported(ByVal entryDN As String)
            RaiseEvent OnSearchResult(Me, New LdapSearchResultEventArgs With {.DN = entryDN})
        End Sub

        Protected Overridable Sub Refused(ByVal code As Integer, ByVal description As String)
            RaiseEvent OnError(Me, New LdapErrorEventArgs With {.ErrorCode = code, .Description = description})
        End Sub

        ''' <summary>
        ''' The first value of the named attribute of the entry found last, or "".
        ''' </summary>
        Public Function Attr(ByVal name As String) As String
            Return If(Found.ContainsKey(name), Found(name), "")
        End Function

        Public ReadOnly Property Attributes As LDAPAttributeList
            Get
                Return New LDAPAttributeList(Found)
            End Get
        End Property

        ''' <summary>
        ''' Sends the unbind request, upon which the server closes the connection and the connection's
        ''' reader thread shuts it down itself. Novell's Disconnect closes the socket under that running
        ''' thread and then Thread.Aborts it: a race that now and then ends the Mono 6.8 process (a runtime
        ''' assertion, or an exception on the reader thread) or throws NullReferenceException.
        ''' </summary>
        Public Sub Unbind()
            If Conn IsNot Nothing AndAlso Conn.Connected Then Conn.SendRequest(New LdapUnbindRequest(Nothing), Nothing)
            Conn = Nothing
        End Sub
    End Class

    Public Class LDAPAttributeList
        Inherits Dictionary(Of String, String)
        Public Sub New(ByVal attributes As IDictionary(Of String, String))
            MyBase.New(attributes, StringComparer.OrdinalIgnoreCase)
        End Sub
    End Class

    Public Class LdapSearchResultEventArgs
        Inherits EventArgs
        Public Property DN As String
    End Class

    Public Class LdapErrorEventArgs
        Inherits EventArgs
        Public Property ErrorCode As Integer
        Public Property Description As String
    End Class
End Namespace
