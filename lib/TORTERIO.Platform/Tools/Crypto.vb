' Derives keys from a password and salt with PBKDF2 over HMAC-SHA256 and uses them, or a Base64
' key, for AES in CBC mode with PKCS7 padding. EncryptByPassword and DecryptByPassword both derive
' a 32-byte key from the same password and salt, so only that same pair decrypts a text. Each
' encryption draws a fresh random IV and stores it as the first 16 bytes before the ciphertext,
' and DecryptBytes splits the decoded bytes at that offset again.
Imports System.Security.Cryptography
Imports System.Text

Namespace TORTERIO.Crypto

    ''' <summary>Schlüsselableitung aus Passwort und Salz (PBKDF2 mit HMAC-SHA256, auch für kurze Salze).</summary>
    Public Class PasswordDeriveBytes
        ''' <summary>
        ''' Each output block costs this many HMAC computations; changing the value changes every
        ''' derived key, so existing ciphertexts would no longer decrypt.
        ''' </summary>
        Public Const Iterations As Integer = 10000

        Public Shared Function DeriveBytes(length As Integer, password As String, salt As String) As Byte()
            Dim saltBytes As Byte() = Encoding.UTF8.GetBytes(If(salt, ""))
            ' The result is filled block by block up to length bytes; length 0 gives an empty
            ' array and skips all HMAC work.
            Dim result(length - 1) As Byte
            Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(If(password, "")))
                Dim block As Integer = 1
                Dim offset As Integer = 0
                While offset < length
                    ' U1 = HMAC(Salz || Blocknummer), Ui = HMAC(Ui-1), T = U1 xor ... xor Un
                    Dim u As Byte() = hmac.ComputeHash(saltBytes.Concat(BitConverter.GetBytes(block).Reverse()).ToArray())
                    Dim t As Byte() = CType(u.Clone(), Byte())
                    ' Runs Iterations − 1 further rounds, so with 10000 each block XORs together
                    ' 10000 HMAC outputs.
                    For i As Integer = 2 To Iterations
                        u = hmac.ComputeHash(u)
                        For j As Integer = 0 To t.Length - 1
                            t(j) = t(j) Xor u(j)
                        Next
                    Next
                    ' Each block yields 32 bytes; for length 40, block 1 copies 32 bytes and block
                    ' 2 only its first 8, while length 32 needs a single block.
                    Dim n As Integer = Math.Min(t.Length, length - offset)
                    Array.Copy(t, 0, result, offset, n)
                    offset += n
                    block += 1
                End While
            End Using
            Return result
        End Function
    End Class

    ''' <summary>AES-256 (CBC, PKCS7); der Geheimtext ist Base64 aus Initialisierungsvektor und verschlüsselten Daten.</summary>
    Public Class AESCrypto

        Public Shared Function EncryptByPassword(data As String, password As String, salt As String) As String
            Return EncryptBytes(data, PasswordDeriveBytes.DeriveBytes(32, password, salt))
        End Function

        Public Shared Function DecryptByPassword(cipher As String, password As String, salt As String) As String
            Return DecryptBytes(cipher, PasswordDeriveBytes.DeriveBytes(32, password, salt))
        End Function

        ''' <summary>Entschlüsselt mit einem Base64-kodierten Schlüssel.</summary>
        Public Shared Function Decrypt(cipher As String, keyBase64 As String) As String
            ' The decoded key must be 16, 24 or 32 bytes long, as AES accepts only these; other
            ' lengths make the key assignment throw.
            Return DecryptBytes(cipher, Convert.FromBase64String(keyBase64))
        End Function

        ''' <summary>
        ''' A null text encrypts like an empty one: 16 bytes IV plus one padding block give 32
        ''' bytes, i.e. 44 Base64 characters; 20 bytes of text pad to 32, giving 48 bytes in total.
        ''' </summary>
        Private Shared Function EncryptBytes(data As String, key As Byte()) As String
            Using aes As Aes = Aes.Create()
                aes.Key = key
                aes.GenerateIV()
                Using enc = aes.CreateEncryptor()
                    Dim plain As Byte() = Encoding.UTF8.GetBytes(If(data, ""))
                    Return Convert.ToBase64String(aes.IV.Concat(enc.TransformFinalBlock(plain, 0, plain.Length)).ToArray())
                End Using
            End Using
        End Function

        Private Shared Function DecryptBytes(cipher As String, key As Byte()) As String
            ' Null or empty input returns "" without using the key; anything else must be valid
            ' Base64 with the 16-byte IV in front, and a wrong key usually fails at padding
            ' removal with a CryptographicException.
            If String.IsNullOrEmpty(cipher) Then Return ""
            Dim all As Byte() = Convert.FromBase64String(cipher)
            Using aes As Aes = Aes.Create()
                aes.Key = key
                aes.IV = all.Take(16).ToArray()
                Using dec = aes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(dec.TransformFinalBlock(all, 16, all.Length - 16))
                End Using
            End Using
        End Function
    End Class

End Namespace
