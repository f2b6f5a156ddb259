Imports com.TheSilentGroup.Fluorine

''' <summary>
''' The folder rights of one user, as WebDAVSecurity.getSecurityList reads them: one row a folder
''' path (the user's own row before everyone's), paths compared without regard to case.
''' </summary>
Public Class WebDAVSecurityList
    Private rows As New Hashtable(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal table As DataTable)
        For Each row As ASObject In RemoteObjectRequest.getArrayFromDataTable(table)
            Dim path As String = CStr(row("Path")).Trim("/"c)
            If Not rows.ContainsKey(path) Then rows.Add(path, row)
        Next
    End Sub

    ''' <summary>
    ''' The row on the folder, Nothing when it has none.
    ''' </summary>
    Friend Function getRow(ByVal path As String) As ASObject
        Return rows(path.Trim("/"c))
    End Function

    ''' <summary>
    ''' Keys "&lt;path&gt;/&lt;folderName&gt;" of the folders under path that the user may not see.
    ''' </summary>
    Public Function getFolderExcludedHashTable(ByVal path As String) As Hashtable
        Dim parent As String = path.Trim("/"c)
        Dim excluded As New Hashtable(StringComparer.OrdinalIgnoreCase)
        For Each entry As DictionaryEntry In rows
            Dim folder As String = entry.Key
            Dim i As Integer = folder.LastIndexOf("/"c)
            If String.Equals(If(i < 0, "", folder.Substring(0, i)), parent, StringComparison.OrdinalIgnoreCase) AndAlso Not CBool(entry.Value("ViewFolder")) Then
                excluded(folder) = entry.Value
            End If
        Next
        Return excluded
    End Function
End Class
