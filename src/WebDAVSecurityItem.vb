Imports com.TheSilentGroup.Fluorine

''' <summary>
''' The rights of one user on one folder.
''' </summary>
Public Class WebDAVSecurityItem
    Public viewFolder As Boolean
    ''' <summary>
    ''' The security row, handed to the client with search results as secRow.
    ''' </summary>
    Public row As ASObject
End Class
