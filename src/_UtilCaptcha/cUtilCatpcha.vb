Imports System.Security.Cryptography
Imports System.Text

Namespace _UtilCaptcha

    ''' <summary>
    ''' Server side of the captcha drawn in the page by the jQuery realperson plugin (cCaptcha): the
    ''' plugin keeps, in a hidden field, the hash of the text it drew; the server hashes what the
    ''' person typed the same way and compares.
    ''' </summary>
    Public Class cUtilCatpcha

        ''' <summary>
        ''' The hash the realperson plugin gives a text (djb2: h = h * 33 + char, from 5381, with
        ''' JavaScript's 32-bit shift), over the text in capitals, as the plugin writes it.
        ''' </summary>
        Public Shared Function SetHashValue(ByVal Texto As String) As String
            Return pHashRealPerson(Texto).ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' True when Texto (what the person typed) is the text whose hash the plugin left in Hash.
        ''' Both sides are compared as SHA-256 digests salted with Salt, in constant time.
        ''' </summary>
        Public Shared Function ValidateCaptcha(ByVal Texto As String, ByVal Salt As String, ByVal Hash As String) As Boolean
            If String.IsNullOrEmpty(Texto) OrElse String.IsNullOrEmpty(Hash) Then Return False
            Dim Esperado As Byte() = pDigest(Salt, SetHashValue(Texto))
            Dim Recibido As Byte() = pDigest(Salt, Hash.Trim())
            Dim Diferencias As Integer = 0
            For i As Integer = 0 To Esperado.Length - 1
                Diferencias = Diferencias Or (Esperado(i) Xor Recibido(i))
            Next
            Return Diferencias = 0
        End Function

        Private Shared Function pHashRealPerson(ByVal Texto As String) As Long
            Dim h As Long = 5381
            For Each c As Char In If(Texto, String.Empty).Trim().ToUpperInvariant()
                ' JavaScript: ((hash << 5) + hash) + code; the shift works on the 32-bit value.
                Dim Desplazado As Long = pAInt32(pAInt32(h) << 5)
                h = Desplazado + h + AscW(c)
            Next
            Return h
        End Function

        Private Shared Function pAInt32(ByVal Valor As Long) As Long
            Dim m As Long = Valor And &HFFFFFFFFL
            If m >= &H80000000L Then m -= &H100000000L
            Return m
        End Function

        Private Shared Function pDigest(ByVal Salt As String, ByVal Valor As String) As Byte()
            Using Sha As SHA256 = SHA256.Create()
                Return Sha.ComputeHash(Encoding.UTF8.GetBytes(If(Salt, String.Empty) & ":" & Valor))
            End Using
        End Function

    End Class

End Namespace
