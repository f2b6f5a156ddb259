' Stand-in for ITHit.WebDAV.Client.Exceptions.PreconditionFailedException (IT Hit WebDAV client): the server answered 412.
Namespace ITHit.WebDAV.Client.Exceptions
    Public Class PreconditionFailedException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
