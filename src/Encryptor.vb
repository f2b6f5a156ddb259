Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Symmetric encryption keyed by a key string (AES-256, the key is the SHA-256 of the key string)
''' and MD5 hashing. The cipher text is Base64 of IV + encrypted bytes; with urlSafe it uses the
''' URL-safe alphabet without padding, so it can go into a query string as it is.
''' </summary>
Public Class Encryptor

    Public Function Encrypt(ByVal plain As String, ByVal key As String, ByVal urlSafe As Boolean) As String
        Return Encrypt(plain, key, urlSafe, True)
    End Function

    ''' <summary>
    ''' With salted the IV is random, so each call gives a different text. Without it the IV is
    ''' taken from a keyed hash of the plain text, so equal values give equal texts (stored
    ''' passwords are compared in that form).
    ''' </summary>
    Friend Function Encrypt(ByVal plain As String, ByVal key As String, ByVal urlSafe As Boolean, ByVal salted As Boolean) As String
        Dim data As Byte() = Encoding.UTF8.GetBytes(If(plain, ""))
        Using alg As Aes = Aes.Create()
            alg.Key = CryptKey(key)
            If salted Then
                alg.GenerateIV()
            Else
                Using h As New HMACSHA256(alg.Key)
                    alg.IV = h.ComputeHash(data).Take(16).ToArray()
                End Using
            End If
            Dim cipher As Byte() = alg.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)
            Dim text As String = Convert.ToBase64String(alg.IV.Concat(cipher).ToArray())
            If urlSafe Then text = text.TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
            Return text
        End Using
    End Function

    ''' <summary>Returns "" for an empty text or one that is not a cipher of this key.</summary>
    Public Function Decrypt(ByVal cipher As String, ByVal key As String, ByVal urlSafe As Boolean) As String
        If String.IsNullOrEmpty(cipher) Then Return ""
        Try
            If urlSafe Then
                cipher = cipher.Replace("-"c, "+"c).Replace("_"c, "/"c)
                cipher = cipher.PadRight(cipher.Length + (4 - cipher.Length Mod 4) Mod 4, "="c)
            End If
            Dim data As Byte() = Convert.FromBase64String(cipher)
            If data.Length < 32 OrElse data.Length Mod 16 <> 0 Then Return ""
            Using alg As Aes = Aes.Create()
                alg.Key = CryptKey(key)
                alg.IV = data.Take(16).ToArray()
                Return Encoding.UTF8.GetString(alg.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16))
            End Using
        Catch ex As FormatException
            Return ""
        Catch ex As CryptographicException
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' MD5 of the text (HMAC-MD5 when a key is given), as lower-case hex or, without hex, Base64.
    ''' </summary>
    Public Function MD5Hash(ByVal text As String, ByVal key As String, ByVal hex As Boolean) As String
        Dim h As HashAlgorithm = If(String.IsNullOrEmpty(key), MD5.Create(), New HMACMD5(Encoding.UTF8.GetBytes(key)))
        Using h
            Dim hash As Byte() = h.ComputeHash(Encoding.UTF8.GetBytes(If(text, "")))
            If hex Then Return BitConverter.ToString(hash).Replace("-", "").ToLower()
            Return Convert.ToBase64String(hash)
        End Using
    End Function

    Private Function CryptKey(ByVal key As String) As Byte()
        Using hasher As SHA256 = SHA256.Create()
            Return hasher.ComputeHash(Encoding.UTF8.GetBytes(If(key, "")))
        End Using
    End Function

End Class
