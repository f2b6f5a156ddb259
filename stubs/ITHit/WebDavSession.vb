' Stand-in for ITHit.WebDAV.Client.WebDavSession (IT Hit WebDAV client): opens folders and files on a WebDAV server.
Namespace ITHit.WebDAV.Client
    Public Class WebDavSession
        ''' <summary>
        ''' Headers sent with every later request of the session.
        ''' </summary>
        Public ReadOnly Property CustomHeaders As New Dictionary(Of String, String)
        ''' <summary>
        ''' Request timeout in milliseconds.
        ''' </summary>
        Public Property TimeOut As Integer

        ''' <summary>
        ''' The vendor's licence text is not checked.
        ''' </summary>
        Public Sub New(ByVal license As String)
        End Sub

        Public Function OpenFolder(ByVal url As String) As IFolder
            Throw New NotImplementedException("File storage issue")
        End Function

        Public Function OpenResource(ByVal url As String) As IResource
            Throw New NotImplementedException("File storage issue")
        End Function
    End Class
End Namespace
