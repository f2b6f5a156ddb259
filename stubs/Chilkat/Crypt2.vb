' Stand-in for Chilkat.Crypt2 (Chilkat's crypto component), HMAC side: signs the S3 upload policy.
Namespace Chilkat
    Public Class Crypt2
        Public Property EncodingMode As String
        Public Property HashAlgorithm As String
        Private hmacKey As String

        ''' <summary>
        ''' The vendor's unlock code is not checked.
        ''' </summary>
        Public Sub UnlockComponent(ByVal unlockCode As String)
        End Sub

        Public Sub SetHmacKeyString(ByVal key As String)
            hmacKey = key
        End Sub

        ''' <summary>
        ''' The HMAC of text, keyed with the HMAC key, in EncodingMode.
        ''' </summary>
        Public Function HmacStringENC(ByVal text As String) As String
            Throw New NotImplementedException("Cloud storage issue")
        End Function
    End Class
End Namespace
