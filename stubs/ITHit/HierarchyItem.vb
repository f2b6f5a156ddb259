' Stand-in for the IT Hit WebDAV client's item classes behind IHierarchyItem: one file or folder at an address.
Imports System.Globalization
Imports System.Security
Imports System.Xml

Namespace ITHit.WebDAV.Client
    Friend MustInherit Class HierarchyItem
        Implements IHierarchyItem

        Protected ReadOnly session As WebDavSession
        Friend ReadOnly Url As String
        Private ReadOnly _displayName As String
        Private ReadOnly _lastModified As Date
        Private ReadOnly properties As New List(Of [Property])

        Protected Sub New(ByVal session As WebDavSession, ByVal url As String, ByVal props As List(Of XmlElement))
            Me.session = session
            Me.Url = url
            _displayName = Uri.UnescapeDataString(New Uri(url).AbsolutePath.TrimEnd("/"c).Split("/"c).Last())
            Dim modified As String = Prop(props, "getlastmodified")
            If modified.Length > 0 Then _lastModified = Date.Parse(modified, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal)
            For Each p As XmlElement In props
                properties.Add(New [Property](New PropertyName(p.LocalName, p.NamespaceURI), p.InnerText))
            Next
        End Sub

        Protected Shared Function Prop(ByVal props As List(Of XmlElement), ByVal name As String) As String
            Dim p As XmlElement = props.FirstOrDefault(Function(e) e.LocalName = name AndAlso e.NamespaceURI = "DAV:")
            Return If(p Is Nothing, "", p.InnerText.Trim())
        End Function

        Public ReadOnly Property DisplayName As String Implements IHierarchyItem.DisplayName
            Get
                Return _displayName
            End Get
        End Property

        Public ReadOnly Property LastModified As Date Implements IHierarchyItem.LastModified
            Get
                Return _lastModified
            End Get
        End Property

        Public MustOverride ReadOnly Property ItemType As ItemType Implements IHierarchyItem.ItemType

        Public Property TimeOut As Integer Implements IHierarchyItem.TimeOut

        Public Sub MoveTo(ByVal folder As IFolder, ByVal name As String, ByVal overwrite As Boolean) Implements IHierarchyItem.MoveTo
            session.Send("MOVE", Url, Nothing, Target(folder, name, overwrite, "infinity"), TimeOut)
        End Sub

        Public Sub CopyTo(ByVal folder As IFolder, ByVal name As String, ByVal deep As Boolean, ByVal overwrite As Boolean) Implements IHierarchyItem.CopyTo
            session.Send("COPY", Url, Nothing, Target(folder, name, overwrite, If(deep, "infinity", "0")), TimeOut)
        End Sub

        Private Function Target(ByVal folder As IFolder, ByVal name As String, ByVal overwrite As Boolean, ByVal depth As String) As Dictionary(Of String, String)
            Dim destination As String = CType(folder, HierarchyItem).Url.TrimEnd("/"c) & "/" & Escape(name) & If(ItemType = ItemType.Folder, "/", "")
            Return New Dictionary(Of String, String) From {{"Destination", WebDavSession.Plain(destination)}, {"Overwrite", If(overwrite, "T", "F")}, {"Depth", depth}}
        End Function

        ''' <summary>
        ''' A name for an address: each part escaped, no slash at the end.
        ''' </summary>
        Friend Shared Function Escape(ByVal name As String) As String
            Return String.Join("/", name.TrimEnd("/"c).Split("/"c).Select(Function(part) Uri.EscapeDataString(part)))
        End Function

        Public Function GetParent() As IFolder Implements IHierarchyItem.GetParent
            Return session.OpenFolder(New Uri(New Uri(Url.TrimEnd("/"c)), ".").AbsoluteUri)
        End Function

        Public Sub Delete() Implements IHierarchyItem.Delete
            session.Send("DELETE", Url, Nothing, Nothing, TimeOut)
        End Sub

        ''' <summary>
        ''' PROPPATCH; a property the server refuses makes an exception that holds the server's
        ''' description of the refusal.
        ''' </summary>
        Public Sub UpdateProperties(ByVal props As [Property](), ByVal remove As PropertyName()) Implements IHierarchyItem.UpdateProperties
            Dim body As New Text.StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?><D:propertyupdate xmlns:D=""DAV:"">")
            For Each p As [Property] In If(props, {})
                If p IsNot Nothing Then body.AppendFormat("<D:set><D:prop><x:{0} xmlns:x=""{1}"">{2}</x:{0}></D:prop></D:set>", p.Name.Name, SecurityElement.Escape(p.Name.Namespace), SecurityElement.Escape(p.StringValue))
            Next
            For Each n As PropertyName In If(remove, {})
                If n IsNot Nothing Then body.AppendFormat("<D:remove><D:prop><x:{0} xmlns:x=""{1}""/></D:prop></D:remove>", n.Name, SecurityElement.Escape(n.Namespace))
            Next
            body.Append("</D:propertyupdate>")
            Dim doc As XmlDocument = WebDavSession.Multistatus(session.Send("PROPPATCH", Url, body.ToString(), Nothing, TimeOut))
            Dim failed As Boolean = False
            For Each propstat As XmlElement In doc.GetElementsByTagName("propstat", "DAV:")
                If Not WebDavSession.StatusOK(propstat) Then failed = True
            Next
            If failed Then
                Dim message As String = "PROPPATCH " & Url & " failed."
                For Each description As XmlNode In doc.GetElementsByTagName("responsedescription", "DAV:")
                    message &= " " & description.InnerText
                Next
                Throw New Exception(message)
            End If
        End Sub

        Public Function GetAllProperties() As [Property]() Implements IHierarchyItem.GetAllProperties
            Return CType(session.PropFind(Url, "0", TimeOut)(0), HierarchyItem).properties.ToArray()
        End Function
    End Class
End Namespace
