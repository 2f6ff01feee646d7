Imports System.IO

Namespace _Comunes

    ''' <summary>
    ''' Ficheros temporales de la aplicación.
    ''' </summary>
    Public Class cUtilTmpFiles

        ''' <summary>
        ''' Borra de la carpeta los ficheros que llevan sin modificarse más de MinutosDeVida minutos
        ''' (CONFIG_FILE_TIME_TMP_FILES). Patron filtra los nombres ("*.pdf"); vacío, todos. Sin un
        ''' número de minutos mayor que 0 no se borra nada. Un fichero que no se puede borrar (en
        ''' uso) se deja para la siguiente vez.
        ''' </summary>
        Public Shared Sub BorrarFicherosAntiguos(ByVal Carpeta As String, ByVal MinutosDeVida As Object, Optional ByVal Patron As String = "")
            If cUtilCadena.IsNull(Carpeta) OrElse Not Directory.Exists(Carpeta) Then Exit Sub
            If cUtilCadena.IsNull(MinutosDeVida) OrElse Not IsNumeric(MinutosDeVida) Then Exit Sub
            Dim Minutos As Double = CDbl(MinutosDeVida)
            If Minutos <= 0 Then Exit Sub
            If cUtilCadena.IsNull(Patron) Then Patron = "*"
            Dim Limite As Date = Date.Now.AddMinutes(-Minutos)
            For Each Fichero As String In Directory.GetFiles(Carpeta, Patron)
                Try
                    If File.GetLastWriteTime(Fichero) < Limite Then File.Delete(Fichero)
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            Next
        End Sub

        ''' <summary>
        ''' MD5 del contenido del fichero en hexadecimal (32 caracteres en minúscula).
        ''' </summary>
        Public Shared Function checkMD5(ByVal RutaFichero As String) As String
            Using Md As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                Using fs As FileStream = File.OpenRead(RutaFichero)
                    Return BitConverter.ToString(Md.ComputeHash(fs)).Replace("-", String.Empty).ToLower
                End Using
            End Using
        End Function

    End Class

End Namespace
