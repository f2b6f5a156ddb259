''' <summary>
''' Per-folder view rights of one user on a company's or project's storage (tWebDavSecurity, read
''' through sptWebDavSecurityGetList): a row hides or shows a folder and what lies below it.
''' </summary>
Public Class WebDAVSecurity
    Public projectKey As Long
    Private userKey, companyKey As Long

    Public Sub init(ByVal userKey As Long, ByVal companyKey As Long)
        Me.userKey = userKey
        Me.companyKey = companyKey
    End Sub

    Public Function getSecurityList() As WebDAVSecurityList
        Dim d As New DAL
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        d.AddParameter("@UserKey", userKey)
        d.AddParameter("@ProjectKey", projectKey)
        Return New WebDAVSecurityList(d.ExecuteDataTable("sptWebDavSecurityGetList"))
    End Function

    ''' <summary>
    ''' The rights on the folder basePath/projectPath: the row on the deepest folder of that path
    ''' that has one decides; with none the folder is seen and row is Nothing.
    ''' </summary>
    Public Function getSecurityForPath(ByVal basePath As String, ByVal projectPath As String) As WebDAVSecurityItem
        Dim list As WebDAVSecurityList = getSecurityList()
        Dim item As New WebDAVSecurityItem
        item.viewFolder = True
        Dim path As String = ""
        For Each part As String In (basePath & "/" & projectPath).Split("/"c)
            If part.Length = 0 Then Continue For
            path = If(path.Length = 0, part, path & "/" & part)
            Dim row = list.getRow(path)
            If row IsNot Nothing Then
                item.row = row
                item.viewFolder = CBool(row("ViewFolder"))
            End If
        Next
        Return item
    End Function
End Class
