' Stand-in for ITHit.WebDAV.Client.ItemType (IT Hit WebDAV client): the kind of a server item.
Namespace ITHit.WebDAV.Client
    Public Enum ItemType
        Resource = 0
        Folder = 1
        Version = 2
    End Enum
End Namespace
