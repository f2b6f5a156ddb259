' Stand-in for ITHit.WebDAV.Client.PropertyName (IT Hit WebDAV client): a property's local name and namespace.
Namespace ITHit.WebDAV.Client
    Public Class PropertyName
        Public ReadOnly Property Name As String
        Public ReadOnly Property [Namespace] As String

        Public Sub New(ByVal name As String, ByVal [namespace] As String)
            Me.Name = name
            Me.Namespace = [namespace]
        End Sub
    End Class
End Namespace
