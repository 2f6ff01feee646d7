Imports System.Security.Cryptography
Imports System.Text

Namespace _Comunes

    ''' <summary>
    ''' Cifrado simétrico AES con una clave de texto. Es determinista: el mismo texto con la misma
    ''' clave da siempre el mismo resultado, porque quien llama compara textos cifrados (credenciales
    ''' por URL, cookie de sesión).
    ''' </summary>
    Public Class cUtilCrypto

        ''' <summary>
        ''' Texto UTF-8 cifrado con AES-256-CBC y devuelto en Base64. La clave AES es el SHA-256 de
        ''' Clave y el vector inicial el MD5 de Clave. Si falla devuelve
        ''' cadena vacía y deja el error en Mensaje.
        ''' </summary>
        Public Shared Function FastEncrypt(ByVal Texto As String, ByVal Clave As String, Optional ByRef Mensaje As String = "") As String
            Try
                Using Alg As Aes = CrearAes(Clave)
                    Using Cifrador As ICryptoTransform = Alg.CreateEncryptor()
                        Dim Entrada() As Byte = Encoding.UTF8.GetBytes(If(Texto, String.Empty))
                        Return Convert.ToBase64String(Cifrador.TransformFinalBlock(Entrada, 0, Entrada.Length))
                    End Using
                End Using
            Catch ex As Exception
                Mensaje = ex.Message
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Inverso de FastEncrypt con la misma clave.
        ''' </summary>
        Public Shared Function FastDecrypt(ByVal TextoCifrado As String, ByVal Clave As String) As String
            Using Alg As Aes = CrearAes(Clave)
                Using Descifrador As ICryptoTransform = Alg.CreateDecryptor()
                    Dim Entrada() As Byte = Convert.FromBase64String(If(TextoCifrado, String.Empty))
                    Return Encoding.UTF8.GetString(Descifrador.TransformFinalBlock(Entrada, 0, Entrada.Length))
                End Using
            End Using
        End Function

        Private Shared Function CrearAes(ByVal Clave As String) As Aes
            Dim BytesClave() As Byte = Encoding.UTF8.GetBytes(If(Clave, String.Empty))
            Dim Alg As Aes = Aes.Create()
            Alg.Mode = CipherMode.CBC
            Alg.Padding = PaddingMode.PKCS7
            Using Sha As SHA256 = SHA256.Create()
                Alg.Key = Sha.ComputeHash(BytesClave)
            End Using
            Using H As MD5 = MD5.Create()
                Alg.IV = H.ComputeHash(BytesClave)
            End Using
            Return Alg
        End Function

    End Class

End Namespace
