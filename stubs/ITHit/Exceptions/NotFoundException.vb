' Stand-in for ITHit.WebDAV.Client.Exceptions.NotFoundException (IT Hit WebDAV client): the server answered 404.
Namespace ITHit.WebDAV.Client.Exceptions
    Public Class NotFoundException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
