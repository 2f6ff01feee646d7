Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace _UtilCr

    ''' <summary>
    ''' Symmetric decryption of text: AES in CBC mode, with the key derived from a pass phrase and a
    ''' salt (PBKDF2, RFC 2898) and a fixed initialisation vector.
    ''' </summary>
    Public Class cUtilCr

        ''' <summary>
        ''' Size of the AES key in bits.
        ''' </summary>
        Public Enum KeysizeValue
            Bits128 = 128
            Bits192 = 192
            Bits256 = 256
        End Enum

        ''' <summary>
        ''' Decrypts Base64 text encrypted with AES-CBC (PKCS7 padding) and answers it as UTF-8.
        ''' The key is PBKDF2(passPhrase, saltValue, passwordIterations) cut to keySize bits; the
        ''' vector is the ASCII bytes of initVector (16 characters). Text that is not Base64, or that
        ''' does not decrypt with this key, gives "".
        ''' </summary>
        Public Shared Function Decrypt(ByVal cipherText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As KeysizeValue) As String
            Try
                Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText.Trim())
                Dim saltBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)
                Dim ivBytes As Byte() = Encoding.ASCII.GetBytes(initVector)

                Using derivada As New Rfc2898DeriveBytes(passPhrase, saltBytes, passwordIterations)
                    Dim keyBytes As Byte() = derivada.GetBytes(CInt(keySize) \ 8)
                    Using aes As New RijndaelManaged()
                        aes.Mode = CipherMode.CBC
                        aes.Padding = PaddingMode.PKCS7
                        aes.BlockSize = 128
                        aes.KeySize = CInt(keySize)
                        Using decryptor As ICryptoTransform = aes.CreateDecryptor(keyBytes, ivBytes)
                            Using ms As New MemoryStream(cipherBytes)
                                Using cs As New CryptoStream(ms, decryptor, CryptoStreamMode.Read)
                                    Using sr As New StreamReader(cs, Encoding.UTF8)
                                        Return sr.ReadToEnd()
                                    End Using
                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            Catch ex As FormatException
                Return String.Empty
            Catch ex As CryptographicException
                Return String.Empty
            End Try
        End Function

    End Class

End Namespace
