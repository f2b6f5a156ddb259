' Stand-in for ITHit.WebDAV.Client.IResource (IT Hit WebDAV client): a file on the server.
Namespace ITHit.WebDAV.Client
    Public Interface IResource
        Inherits IHierarchyItem
        ReadOnly Property ContentLength As Long
    End Interface
End Namespace
