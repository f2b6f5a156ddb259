''' <summary>
''' Per-folder view rights of one user on a company's or project's storage.
''' </summary>
Public Class WebDAVSecurity
    Public projectKey As Long
    Private userKey, companyKey As Long

    Public Sub init(ByVal userKey As Long, ByVal companyKey As Long)
        Me.userKey = userKey
        Me.companyKey = companyKey
    End Sub

    Public Function getSecurityList() As WebDAVSecurityList
        Throw New NotImplementedException("File storage issue")
    End Function

    Public Function getSecurityForPath(ByVal basePath As String, ByVal projectPath As String) As WebDAVSecurityItem
        Throw New NotImplementedException("File storage issue")
    End Function
End Class
