' Stand-in for ITHit.WebDAV.Client.IHierarchyItem (IT Hit WebDAV client): a file or folder on the server.
Namespace ITHit.WebDAV.Client
    Public Interface IHierarchyItem
        ReadOnly Property DisplayName As String
        ReadOnly Property LastModified As Date
        ReadOnly Property ItemType As ItemType
        Property TimeOut As Integer
        Sub MoveTo(ByVal folder As IFolder, ByVal name As String, ByVal overwrite As Boolean)
        Sub CopyTo(ByVal folder As IFolder, ByVal name As String, ByVal deep As Boolean, ByVal overwrite As Boolean)
        Function GetParent() As IFolder
        Sub Delete()
        Sub UpdateProperties(ByVal props As [Property](), ByVal remove As PropertyName())
        Function GetAllProperties() As [Property]()
    End Interface
End Namespace
