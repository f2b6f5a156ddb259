' Stand-in for ITHit.WebDAV.Client.Exceptions.ForbiddenException (IT Hit WebDAV client): the server answered 403.
Namespace ITHit.WebDAV.Client.Exceptions
    Public Class ForbiddenException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
