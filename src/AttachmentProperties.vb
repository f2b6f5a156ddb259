''' <summary>
''' The parts of an attachment folder name as WebDAV.getAttachmentFolder builds it:
''' Entity_Key_yyyy_M_d_H_m_s_ms. The date parts are counted from the end, so the entity may hold
''' underscores. A name with fewer parts throws.
''' </summary>
Public Class AttachmentProperties
    Public entity As String
    Public entityKey As Long
    Public dateAdded As Date

    Public Sub New(ByVal folderName As String)
        Dim p() As String = folderName.Split("_"c)
        Dim n As Integer = p.Length
        entity = String.Join("_", p, 0, n - 8)
        entityKey = p(n - 8)
        dateAdded = Date.ParseExact(String.Join("_", p, n - 7, 6), "yyyy_M_d_H_m_s", Nothing).AddMilliseconds(p(n - 1))
    End Sub
End Class
