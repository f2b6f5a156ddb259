' Stand-in for ITHit.WebDAV.Client.Exceptions.PreconditionFailedException (IT Hit WebDAV client): the server answered 412.
Namespace ITHit.WebDAV.Client.Exceptions
    Public Class PreconditionFailedException
        Inherits Exception
    End Class
End Namespace
