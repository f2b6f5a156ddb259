' Stand-in for nsoftware.IPWorksSSL.Webuploads (IPWorks SSL): a multipart/form-data file upload over HTTPS.
Namespace nsoftware.IPWorksSSL
    Public Class Webuploads
        ''' <summary>
        ''' The vendor's licence is not checked.
        ''' </summary>
        Public Property RuntimeLicense As String
        ''' <summary>
        ''' A whole header line, "Authorization: ...".
        ''' </summary>
        Public Property Authorization As String
        Public Property URL As String
        Private ReadOnly formVars As New Specialized.NameValueCollection
        Private ReadOnly fileVars As New Specialized.NameValueCollection

        Public Sub AddFormVar(ByVal name As String, ByVal value As String)
            formVars.Add(name, value)
        End Sub

        Public Sub AddFileVar(ByVal name As String, ByVal fileName As String)
            fileVars.Add(name, fileName)
        End Sub

        ''' <summary>
        ''' Posts the form; a failure throws.
        ''' </summary>
        Public Sub Upload()
            Throw New NotImplementedException("Cloud storage issue")
        End Sub
    End Class
End Namespace
