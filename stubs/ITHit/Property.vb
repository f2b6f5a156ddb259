' Stand-in for ITHit.WebDAV.Client.Property (IT Hit WebDAV client): a named property value of an item.
Namespace ITHit.WebDAV.Client
    Public Class [Property]
        Public ReadOnly Property Name As PropertyName
        Public ReadOnly Property StringValue As String

        Public Sub New(ByVal name As PropertyName, ByVal value As String)
            Me.Name = name
            StringValue = value
        End Sub
    End Class
End Namespace
