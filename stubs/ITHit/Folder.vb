' Stand-in for the IT Hit WebDAV client's folder class behind IFolder: a collection on the server.
Imports System.Xml

Namespace ITHit.WebDAV.Client
    Friend Class Folder
        Inherits HierarchyItem
        Implements IFolder

        Friend Sub New(ByVal session As WebDavSession, ByVal url As String, ByVal props As List(Of XmlElement))
            MyBase.New(session, url, props)
        End Sub

        Public Overrides ReadOnly Property ItemType As ItemType
            Get
                Return ItemType.Folder
            End Get
        End Property

        ''' <summary>
        ''' The items inside the folder, the folder itself left out.
        ''' </summary>
        Public Function GetChildren(ByVal recursive As Boolean) As IHierarchyItem() Implements IFolder.GetChildren
            Dim self As String = New Uri(Url).AbsolutePath.TrimEnd("/"c)
            Return session.PropFind(Url, If(recursive, "infinity", "1"), TimeOut).
                Where(Function(i) New Uri(i.Url).AbsolutePath.TrimEnd("/"c) <> self).ToArray()
        End Function

        Public Function CreateFolder(ByVal name As String) As IFolder Implements IFolder.CreateFolder
            Dim address As String = Url.TrimEnd("/"c) & "/" & Escape(name) & "/"
            session.Send("MKCOL", address, Nothing, Nothing, TimeOut)
            Return session.OpenFolder(address)
        End Function
    End Class
End Namespace
