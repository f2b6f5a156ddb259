' Stand-in for ITHit.WebDAV.Client.IFolder (IT Hit WebDAV client): a folder (collection) on the server.
Namespace ITHit.WebDAV.Client
    Public Interface IFolder
        Inherits IHierarchyItem
        Function GetChildren(ByVal recursive As Boolean) As IHierarchyItem()
        Function CreateFolder(ByVal name As String) As IFolder
    End Interface
End Namespace
