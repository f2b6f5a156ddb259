' Stand-in for Chilkat.Crypt2 (Chilkat's crypto component), HMAC side: signs the S3 upload policy.
Imports System.Security.Cryptography
Imports System.Text

Namespace Chilkat
    Public Class Crypt2
        Public Property EncodingMode As String = "base64"
        Public Property HashAlgorithm As String = "sha1"
        Private hmacKey As String = ""

        ''' <summary>
        ''' The vendor's unlock code is not checked.
        ''' </summary>
        Public Sub UnlockComponent(ByVal unlockCode As String)
        End Sub

        Public Sub SetHmacKeyString(ByVal key As String)
            hmacKey = key
        End Sub

        ''' <summary>
        ''' The HMAC of text's UTF-8 bytes, keyed with the HMAC key, in EncodingMode (Base64 or hex).
        ''' </summary>
        Public Function HmacStringENC(ByVal text As String) As String
            Using h As HMAC = HMAC.Create("HMAC" & HashAlgorithm.ToUpperInvariant())
                h.Key = Encoding.UTF8.GetBytes(hmacKey)
                Dim mac As Byte() = h.ComputeHash(Encoding.UTF8.GetBytes(text))
                If EncodingMode.Equals("hex", StringComparison.OrdinalIgnoreCase) Then Return BitConverter.ToString(mac).Replace("-", "")
                Return Convert.ToBase64String(mac)
            End Using
        End Function
    End Class
End Namespace
