' Stand-in for the IT Hit WebDAV client's file class behind IResource: a file on the server.
Imports System.Xml

Namespace ITHit.WebDAV.Client
    Friend Class Resource
        Inherits HierarchyItem
        Implements IResource

        Private ReadOnly length As Long

        Friend Sub New(ByVal session As WebDavSession, ByVal url As String, ByVal props As List(Of XmlElement))
            MyBase.New(session, url, props)
            Long.TryParse(Prop(props, "getcontentlength"), length)
        End Sub

        Public Overrides ReadOnly Property ItemType As ItemType
            Get
                Return ItemType.Resource
            End Get
        End Property

        Public ReadOnly Property ContentLength As Long Implements IResource.ContentLength
            Get
                Return length
            End Get
        End Property
    End Class
End Namespace
