''' <summary>
''' Orders zones as Windows lists them: west to east by standard offset, then by display name.
''' </summary>
Public Class Win32TimeZoneComparer
    Implements IComparer(Of Win32TimeZone)

    Public Function Compare(ByVal x As Win32TimeZone, ByVal y As Win32TimeZone) As Integer Implements IComparer(Of Win32TimeZone).Compare
        Dim c As Integer = TimeSpan.Compare(x.StandardOffset, y.StandardOffset)
        If c = 0 Then c = String.Compare(x.DisplayName, y.DisplayName)
        Return c
    End Function

End Class
