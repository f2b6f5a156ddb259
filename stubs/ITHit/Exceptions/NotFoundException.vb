' Stand-in for ITHit.WebDAV.Client.Exceptions.NotFoundException (IT Hit WebDAV client): the server answered 404.
Namespace ITHit.WebDAV.Client.Exceptions
    Public Class NotFoundException
        Inherits Exception
    End Class
End Namespace
