' Stand-in for ITHit.WebDAV.Client.Exceptions.ForbiddenException (IT Hit WebDAV client): the server answered 403.
Namespace ITHit.WebDAV.Client.Exceptions
    Public Class ForbiddenException
        Inherits Exception
    End Class
End Namespace
