''' <summary>
''' The folder rights of one user, as WebDAVSecurity.getSecurityList reads them.
''' </summary>
Public Class WebDAVSecurityList
    ''' <summary>
    ''' Keys "&lt;path&gt;/&lt;folderName&gt;" of the folders under path that the user may not see.
    ''' </summary>
    Public Function getFolderExcludedHashTable(ByVal path As String) As Hashtable
        Throw New NotImplementedException("File storage issue")
    End Function
End Class
