Imports System.Text
Imports System.Web

Namespace _Comunes

    ''' <summary>
    ''' Utilidades de cadenas: nulos, conversiones, escapes para SQL, JavaScript, HTML y URL, y
    ''' normalizaciones para comparar o nombrar ficheros.
    ''' </summary>
    Public Class cUtilCadena

        Private Const CARACTERES_RANDOM As String = "abcdefghijklmnopqrstuvwxyz0123456789"

        ''' <summary>
        ''' Nothing, DBNull y las cadenas vacías o de solo espacios son nulas.
        ''' </summary>
        Public Shared Function IsNull(ByVal Valor As Object) As Boolean
            If Valor Is Nothing OrElse Valor Is DBNull.Value Then Return True
            Return Valor.ToString.Trim = String.Empty
        End Function

        Public Shared Function IsNotNull(ByVal Valor As Object) As Boolean
            Return Not IsNull(Valor)
        End Function

        ''' <summary>
        ''' Respuesta de error para el cliente: el texto precedido de "ERROR:".
        ''' </summary>
        Public Shared Function AddError(ByVal Mensaje As String) As String
            Return "ERROR:" & Mensaje
        End Function

        ''' <summary>
        ''' Valor de base de datos para mostrar: Nothing y DBNull dan cadena vacía.
        ''' </summary>
        Public Shared Function aPantalla(ByVal Valor As Object) As String
            If Valor Is Nothing OrElse Valor Is DBNull.Value Then Return String.Empty
            Return Valor.ToString
        End Function

        ''' <summary>
        ''' Valor para una línea de log con campos separados por "|": se quitan los separadores y
        ''' los saltos de línea.
        ''' </summary>
        Public Shared Function CadenaParaValorDeLog(ByVal Valor As String) As String
            If Valor Is Nothing Then Return String.Empty
            Return Valor.Replace("|", "/").Replace(vbCr, " ").Replace(vbLf, " ")
        End Function

        ''' <summary>
        ''' Texto de un mensaje de confirmación que va dentro de una cadena JavaScript de un atributo
        ''' HTML: las comillas pasan a comillas tipográficas, la barra invertida a barra y los
        ''' saltos de línea a espacios.
        ''' </summary>
        Public Shared Function CambiarCaracteresEspecialesHtmlAlert(ByVal Texto As String) As String
            If Texto Is Nothing Then Return String.Empty
            Return Texto.Replace("\", "/").Replace("'", "´").Replace("""", ChrW(&H201D)).Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
        End Function

        ''' <summary>
        ''' Primera letra en mayúscula y el resto en minúsculas.
        ''' </summary>
        Public Shared Function Capitalizar(ByVal Texto As String) As String
            If String.IsNullOrEmpty(Texto) Then Return String.Empty
            Return Texto.Substring(0, 1).ToUpper & Texto.Substring(1).ToLower
        End Function

        Public Shared Function CuentaOcurrencias(ByVal Texto As String, ByVal Buscado As String) As Integer
            If String.IsNullOrEmpty(Texto) OrElse String.IsNullOrEmpty(Buscado) Then Return 0
            Dim n As Integer = 0
            Dim pos As Integer = Texto.IndexOf(Buscado, StringComparison.Ordinal)
            While pos >= 0
                n += 1
                pos = Texto.IndexOf(Buscado, pos + Buscado.Length, StringComparison.Ordinal)
            End While
            Return n
        End Function

        ''' <summary>
        ''' "clave1:valor1;clave2:valor2" con SeparadorEntradas ";" y SeparadorClaveValor ":" da
        ''' una lista ordenada clave → valor. Las entradas vacías se saltan; una clave repetida se
        ''' queda con el último valor.
        ''' </summary>
        Public Shared Function DobleSplit(ByVal Texto As Object, ByVal SeparadorEntradas As String, ByVal SeparadorClaveValor As String) As Collections.SortedList
            Dim Lista As New Collections.SortedList
            If IsNull(Texto) Then Return Lista
            For Each Entrada As String In Split(Texto.ToString, SeparadorEntradas)
                If Entrada.Trim = String.Empty Then Continue For
                Dim pos As Integer = Entrada.IndexOf(SeparadorClaveValor, StringComparison.Ordinal)
                If pos < 0 Then
                    Lista(Entrada.Trim) = String.Empty
                Else
                    Lista(Entrada.Substring(0, pos).Trim) = Entrada.Substring(pos + SeparadorClaveValor.Length).Trim
                End If
            Next
            Return Lista
        End Function

        ''' <summary>
        ''' Corta el texto a LongitudMaxima caracteres y añade "..." cuando era más largo.
        ''' </summary>
        Public Shared Function EfectoTruncar(ByVal Texto As String, ByVal LongitudMaxima As Integer) As String
            If Texto Is Nothing Then Return String.Empty
            If LongitudMaxima <= 0 OrElse Texto.Length <= LongitudMaxima Then Return Texto
            Return Texto.Substring(0, LongitudMaxima) & "..."
        End Function

        ''' <summary>
        ''' Llamado sin calificar desde cControlFormulario_Responsive (que importa esta clase): no hay
        ''' marca que limite el cambio de contenido de la tripleta, así que siempre es False.
        ''' </summary>
        Public Shared ReadOnly Property EsFlagAControlCambioContenidoTripleta As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Llamado sin calificar desde cControlFormulario_Responsive (que importa esta clase) sin
        ''' argumentos: no recibe ningún control sobre el que marcar, así que no hace nada.
        ''' </summary>
        Public Shared Sub MostrarIndicadorREquerido()
        End Sub

        ''' <summary>
        ''' Nombre válido de formulario: letras, dígitos y "_", sin empezar por dígito.
        ''' </summary>
        Public Shared Function IsValidName(ByVal Nombre As String) As Boolean
            If String.IsNullOrEmpty(Nombre) Then Return False
            Return RegularExpressions.Regex.IsMatch(Nombre, "^[A-Za-z_][A-Za-z0-9_]*$")
        End Function

        ''' <summary>
        ''' Recortada, en minúsculas y sin tildes ni diéresis, para comparar textos.
        ''' </summary>
        Public Shared Function NormalizarCadenaParaComparaciones(ByVal Texto As String) As String
            If Texto Is Nothing Then Return String.Empty
            Return QuitarAcentos(Texto.Trim.ToLower)
        End Function

        ''' <summary>
        ''' Los caracteres que no valen en un nombre de fichero pasan a "_".
        ''' </summary>
        Public Shared Function NormalizarCadenaParaNombreDeFichero(ByVal Nombre As String) As String
            If Nombre Is Nothing Then Return String.Empty
            Dim sb As New StringBuilder(Nombre.Trim)
            For Each c As Char In IO.Path.GetInvalidFileNameChars
                sb.Replace(c, "_"c)
            Next
            ' Caracteres que Windows tampoco admite y Mono sí.
            For Each c As Char In ":*?""<>|\/"
                sb.Replace(c, "_"c)
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Como NormalizarCadenaParaNombreDeFichero; con EliminarAcentos además quita tildes y
        ''' diéresis (á → a, ñ → n) y cambia a "_" lo que no sea ASCII.
        ''' </summary>
        Public Shared Function NormalizarCadenaParaNombreDeFichero_ElminandoacentosYSimilares(ByVal Nombre As String, ByVal EliminarAcentos As Boolean) As String
            Dim Resultado As String = NormalizarCadenaParaNombreDeFichero(Nombre)
            If Not EliminarAcentos Then Return Resultado
            Dim sb As New StringBuilder
            For Each c As Char In QuitarAcentos(Resultado)
                sb.Append(IIf(AscW(c) < 32 OrElse AscW(c) > 126, "_"c, c))
            Next
            Return sb.ToString
        End Function

        Private Shared Function QuitarAcentos(ByVal Texto As String) As String
            Dim sb As New StringBuilder
            For Each c As Char In Texto.Normalize(NormalizationForm.FormD)
                If System.Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> System.Globalization.UnicodeCategory.NonSpacingMark Then sb.Append(c)
            Next
            Return sb.ToString.Normalize(NormalizationForm.FormC)
        End Function

        ''' <summary>
        ''' Letras minúsculas y dígitos al azar.
        ''' </summary>
        Public Shared Function RamdomString(ByVal Longitud As Integer) As String
            If Longitud <= 0 Then Return String.Empty
            Dim Bytes(Longitud - 1) As Byte
            Using Rng As New System.Security.Cryptography.RNGCryptoServiceProvider
                Rng.GetBytes(Bytes)
            End Using
            Dim sb As New StringBuilder(Longitud)
            For Each b As Byte In Bytes
                sb.Append(CARACTERES_RANDOM(b Mod CARACTERES_RANDOM.Length))
            Next
            Return sb.ToString
        End Function

        Public Shared Function Reemplazar(ByVal Texto As String, ByVal Buscado As String, ByVal Reemplazo As String, ByVal IgnorarMayusculas As Boolean) As String
            If String.IsNullOrEmpty(Texto) OrElse String.IsNullOrEmpty(Buscado) Then Return Texto
            Return Strings.Replace(Texto, Buscado, If(Reemplazo, String.Empty), 1, -1, IIf(IgnorarMayusculas, CompareMethod.Text, CompareMethod.Binary))
        End Function

        ''' <summary>
        ''' Parte el texto por un separador de uno o más caracteres. Nothing da un único elemento
        ''' vacío.
        ''' </summary>
        Public Shared Function Split(ByVal Texto As String, ByVal Separador As String) As String()
            If Texto Is Nothing Then Return New String() {String.Empty}
            Return Texto.Split(New String() {Separador}, StringSplitOptions.None)
        End Function

        ''' <summary>
        ''' Valor para ir entre comillas simples en una sentencia SQL: se corta a LongitudMaxima
        ''' (si es mayor que 0) y, con DuplicarComillas, cada comilla simple se duplica.
        ''' </summary>
        Public Shared Function SQL(ByVal Valor As String, ByVal DuplicarComillas As Boolean, ByVal LongitudMaxima As Integer) As String
            If Valor Is Nothing Then Return String.Empty
            If LongitudMaxima > 0 AndAlso Valor.Length > LongitudMaxima Then Valor = Valor.Substring(0, LongitudMaxima)
            If DuplicarComillas Then Valor = Valor.Replace("'", "''")
            Return Valor
        End Function

        ''' <summary>
        ''' "1", "-1", "true", "s", "si", "sí", "y", "yes", "on" son True; "0", "false", "n", "no",
        ''' "off" son False; otro número es True si no es 0; el resto da PorDefecto.
        ''' </summary>
        Public Shared Function Str2Bool(ByVal Valor As String, Optional ByVal PorDefecto As Boolean = False) As Boolean
            If IsNull(Valor) Then Return PorDefecto
            Select Case Valor.Trim.ToLower
                Case "1", "-1", "true", "s", "si", "sí", "y", "yes", "on"
                    Return True
                Case "0", "false", "n", "no", "off"
                    Return False
            End Select
            Dim d As Double
            If Double.TryParse(Valor, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, d) Then Return d <> 0
            Return PorDefecto
        End Function

        ''' <summary>
        ''' Texto para InnerHtml: codificado en HTML y con los saltos de línea como &lt;br/&gt;.
        ''' </summary>
        Public Shared Function Str2InnerHtmlEncode(ByVal Texto As String) As String
            If Texto Is Nothing Then Return String.Empty
            Return HttpUtility.HtmlEncode(Texto).Replace(vbCrLf, "<br/>").Replace(vbLf, "<br/>")
        End Function

        Public Shared Function Str2Int(ByVal Valor As String, ByVal PorDefecto As Integer) As Integer
            Dim i As Integer
            If Valor IsNot Nothing AndAlso Integer.TryParse(Valor.Trim, i) Then Return i
            Return PorDefecto
        End Function

        ''' <summary>
        ''' Literal de cadena JavaScript entre Comilla: la barra invertida se dobla, las comillas y
        ''' los saltos de línea van como escapes (\x27, \x22, \r, \n), de modo que el literal sirve
        ''' también dentro de un atributo HTML.
        ''' </summary>
        Public Shared Function Str2JavascriptParametro(ByVal Texto As String, Optional ByVal Comilla As String = "'") As String
            If String.IsNullOrEmpty(Comilla) Then Comilla = "'"
            If Texto Is Nothing Then Texto = String.Empty
            Dim sb As New StringBuilder(Texto.Length + 2)
            sb.Append(Comilla)
            For Each c As Char In Texto
                Select Case c
                    Case "\"c : sb.Append("\\")
                    Case "'"c : sb.Append("\x27")
                    Case """"c : sb.Append("\x22")
                    Case ChrW(13) : sb.Append("\r")
                    Case ChrW(10) : sb.Append("\n")
                    Case Else : sb.Append(c)
                End Select
            Next
            sb.Append(Comilla)
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Expresión JavaScript que devuelve el texto original de un valor codificado con
        ''' Str2URLParam: decodeURIComponent('…').
        ''' </summary>
        Public Shared Function str2JqueryParametro(ByVal Valor As Object) As String
            Return "decodeURIComponent(" & Str2JavascriptParametro(aPantalla(Valor), "'") & ")"
        End Function

        ''' <summary>
        ''' El valor si es numérico (recortado); si no, PorDefecto.
        ''' </summary>
        Public Shared Function Str2StrNum(ByVal Valor As String, ByVal PorDefecto As String) As String
            If Not IsNull(Valor) AndAlso IsNumeric(Valor) Then Return Valor.Trim
            Return PorDefecto
        End Function

        Public Shared Function Str2URLEncode(ByVal Texto As String) As String
            If Texto Is Nothing Then Return String.Empty
            Return HttpUtility.UrlEncode(Texto)
        End Function

        ''' <summary>
        ''' Valor de un parámetro de URL codificado por completo (%20 para el espacio), que
        ''' decodeURIComponent devuelve tal cual.
        ''' </summary>
        Public Shared Function Str2URLParam(ByVal Texto As String) As String
            If Texto Is Nothing Then Return String.Empty
            Return Uri.EscapeDataString(Texto)
        End Function

    End Class

End Namespace
