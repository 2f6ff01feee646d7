Imports System.Text

Namespace _Apunte

    ''' <summary>
    ''' Puts values in place of the variables of a calculation's (or any SQL's) text:
    ''' <list type="bullet">
    ''' <item>[@PGS!Campo]: the value of the field Campo of the form (its name, as the code editor's
    ''' snippets write it), or of an extra value given by the caller under that name.</item>
    ''' <item>[@PGSCte!NOMBRE]: a constant of the session, the form or the activity: IDCONTRATO,
    ''' USUARIO, DNI, IDEMPRESA, FECHA (today), FECHAHORA (now), IDREGISTRO (the form's record),
    ''' IDPADRE (its parent record), FORMULARIO (the form's name), IDAGENDA (the activity),
    ''' VALORPADRE (in a child combo's list SQL: the value just chosen in its parent).</item>
    ''' </list>
    ''' In SQL a value goes in as a literal: outside quotes a number as it is, other text between
    ''' single quotes with its quotes doubled, no value as NULL; inside a quoted string just its text
    ''' with its quotes doubled. So "SELECT [@PGS!importe] * 2" and "SELECT 'Hola [@PGS!nombre]'"
    ''' both work, and no value can break out of its literal. In JScript the same with JavaScript
    ''' literals. A variable that names nothing gets no value (NULL). [@PGSFunc!...] (result
    ''' functions) is left as it is.
    ''' </summary>
    Public Class cUtilSustituirVariables

        Public Const MARCA_CAMPO As String = "[@PGS!"
        Public Const MARCA_CONSTANTE As String = "[@PGSCte!"

        ''' <summary>
        ''' How a value is written into the text.
        ''' </summary>
        Public Enum eModoLiteral
            ''' <summary>As it is.</summary>
            Texto
            SQL
            JScript
        End Enum

        ''' <summary>
        ''' The names of the constants, for the code editor's snippets.
        ''' </summary>
        Public Shared ReadOnly Constantes As String() = {"IDCONTRATO", "USUARIO", "DNI", "IDEMPRESA", "FECHA", "FECHAHORA", "IDREGISTRO", "IDPADRE", "FORMULARIO", "IDAGENDA"}

        ''' <summary>
        ''' Substitutes the variables of an SQL text.
        ''' </summary>
        ''' <param name="aValoresAdicionales">Values that take the place of the form's fields and
        ''' constants of the same name (name without regard to case), e.g. IDREGISTRO for a row of a
        ''' table.</param>
        ''' <param name="aModoSqlValue">How the caller uses the SQL; No_usar_AplicarFiltros (the SQL
        ''' is handed to another page, which runs it as it is) is substituted like any other.</param>
        ''' <param name="aComoLiteralSQL">Values as SQL literals (see the class); False puts their
        ''' bare text.</param>
        ''' <param name="aSustituirConstantes">Whether [@PGSCte!...] is substituted.</param>
        ''' <param name="aSustituirCampos">Whether [@PGS!...] is substituted.</param>
        ''' <param name="aLongitudMaxima">When above 0, values are cut to this length.</param>
        Public Shared Function SustituirVariables(ByVal aCom As cComunArea, ByVal aTexto As String,
                                                  Optional ByVal aAgenda As cAgenda = Nothing,
                                                  Optional ByVal aValoresAdicionales As Dictionary(Of String, String) = Nothing,
                                                  Optional ByVal aCatalogProceso As cCatalogProceso = Nothing,
                                                  Optional ByVal aFormulario As cCatalogFormulario = Nothing,
                                                  Optional ByVal aModoSqlValue As cDatoProceso.eModoSqlValue = Nothing,
                                                  Optional ByVal aComoLiteralSQL As Boolean = True,
                                                  Optional ByVal aSustituirConstantes As Boolean = True,
                                                  Optional ByVal aSustituirCampos As Boolean = True,
                                                  Optional ByVal aLongitudMaxima As Integer = 0) As String
            Return Sustituir(aCom, aTexto, aAgenda, aValoresAdicionales, aFormulario, If(aComoLiteralSQL, eModoLiteral.SQL, eModoLiteral.Texto), aSustituirConstantes, aSustituirCampos, aLongitudMaxima)
        End Function

        ''' <summary>
        ''' Substitutes the SQL of a child combo's list: [@PGSCte!VALORPADRE] is aValorPadre (the
        ''' value just chosen in the parent combo, which the form does not hold yet); the rest as
        ''' SustituirVariables.
        ''' </summary>
        Public Shared Function SustituirVariablesParaCamposCombo(ByVal aCom As cComunArea, ByVal aSQL As String, ByVal aValorPadre As String, ByVal aFormulario As cCatalogFormulario) As String
            Dim valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            valores("VALORPADRE") = aValorPadre
            Return Sustituir(aCom, aSQL, Nothing, valores, aFormulario, eModoLiteral.SQL, True, True, 0)
        End Function

        ''' <summary>
        ''' The substitution itself, for a given way of writing the values.
        ''' </summary>
        Public Shared Function Sustituir(ByVal aCom As cComunArea, ByVal aTexto As String, ByVal aAgenda As cAgenda,
                                         ByVal aValoresAdicionales As Dictionary(Of String, String), ByVal aFormulario As cCatalogFormulario,
                                         ByVal aModo As eModoLiteral, ByVal aSustituirConstantes As Boolean, ByVal aSustituirCampos As Boolean,
                                         ByVal aLongitudMaxima As Integer) As String
            If String.IsNullOrEmpty(aTexto) Then Return String.Empty
            Dim adicionales As Dictionary(Of String, String) = Nothing
            If aValoresAdicionales IsNot Nothing Then adicionales = New Dictionary(Of String, String)(aValoresAdicionales, StringComparer.OrdinalIgnoreCase)

            Dim sb As New StringBuilder(aTexto.Length)
            Dim comilla As Char = Nothing
            Dim i As Integer = 0
            While i < aTexto.Length
                Dim c As Char = aTexto(i)
                If c = "["c Then
                    Dim esCampo As Boolean = aSustituirCampos AndAlso String.Compare(aTexto, i, MARCA_CAMPO, 0, MARCA_CAMPO.Length, StringComparison.OrdinalIgnoreCase) = 0
                    Dim esConstante As Boolean = aSustituirConstantes AndAlso String.Compare(aTexto, i, MARCA_CONSTANTE, 0, MARCA_CONSTANTE.Length, StringComparison.OrdinalIgnoreCase) = 0
                    Dim fin As Integer = aTexto.IndexOf("]"c, i)
                    If (esCampo OrElse esConstante) AndAlso fin > 0 Then
                        Dim inicio As Integer = i + If(esCampo, MARCA_CAMPO.Length, MARCA_CONSTANTE.Length)
                        Dim nombre As String = aTexto.Substring(inicio, fin - inicio).Trim
                        Dim valor As String
                        If esCampo Then
                            valor = ValorCampo(aCom, nombre, adicionales, aFormulario)
                        Else
                            valor = ValorConstante(aCom, nombre, adicionales, aAgenda, aFormulario)
                        End If
                        If valor IsNot Nothing AndAlso aLongitudMaxima > 0 AndAlso valor.Length > aLongitudMaxima Then valor = valor.Substring(0, aLongitudMaxima)
                        sb.Append(Literal(valor, aModo, comilla))
                        i = fin + 1
                        Continue While
                    End If
                End If
                ' Tracks whether the text is inside a quoted string of the language.
                If aModo = eModoLiteral.SQL Then
                    If c = "'"c Then comilla = If(comilla = "'"c, Nothing, "'"c)
                ElseIf aModo = eModoLiteral.JScript Then
                    If comilla = Nothing Then
                        If c = "'"c OrElse c = """"c Then comilla = c
                    ElseIf c = "\"c AndAlso i + 1 < aTexto.Length Then
                        sb.Append(c)
                        i += 1
                        c = aTexto(i)
                    ElseIf c = comilla Then
                        comilla = Nothing
                    End If
                End If
                sb.Append(c)
                i += 1
            End While
            Return sb.ToString
        End Function

        ''' <summary>
        ''' A value written for the language: aComilla is the quote of the string the variable
        ''' stands in, or Nothing outside strings.
        ''' </summary>
        Private Shared Function Literal(ByVal aValor As String, ByVal aModo As eModoLiteral, ByVal aComilla As Char) As String
            Select Case aModo
                Case eModoLiteral.SQL
                    If aComilla <> Nothing Then Return If(aValor, String.Empty).Replace("'", "''")
                    If aValor Is Nothing OrElse aValor = String.Empty Then Return "NULL"
                    If EsNumero(aValor) Then Return aValor.Trim
                    Return "'" & aValor.Replace("'", "''") & "'"
                Case eModoLiteral.JScript
                    If aComilla <> Nothing Then
                        Dim js As String = _Comunes.cUtilCadena.Str2JavascriptParametro(If(aValor, String.Empty), "'")
                        Return js.Substring(1, js.Length - 2)
                    End If
                    If aValor Is Nothing OrElse aValor = String.Empty Then Return "null"
                    If EsNumero(aValor) Then Return aValor.Trim
                    Return _Comunes.cUtilCadena.Str2JavascriptParametro(aValor, "'")
                Case Else
                    Return If(aValor, String.Empty)
            End Select
        End Function

        ''' <summary>
        ''' A number written the invariant way (digits, an optional sign and decimal point).
        ''' </summary>
        Private Shared Function EsNumero(ByVal aValor As String) As Boolean
            Return Text.RegularExpressions.Regex.IsMatch(aValor, "^\s*-?\d+(\.\d+)?\s*$")
        End Function

        ''' <summary>
        ''' The value of a field of the form (an extra value of that name first); Nothing when the
        ''' form has no such field.
        ''' </summary>
        Private Shared Function ValorCampo(ByVal aCom As cComunArea, ByVal aNombre As String, ByVal aAdicionales As Dictionary(Of String, String), ByVal aFormulario As cCatalogFormulario) As String
            If aAdicionales IsNot Nothing AndAlso aAdicionales.ContainsKey(aNombre) Then Return aAdicionales(aNombre)
            Return ValorDelFormulario(aFormulario, aNombre)
        End Function

        ''' <summary>
        ''' The value of the field aNombre in the form's data; Nothing when the form (or its data)
        ''' has no such field.
        ''' </summary>
        Public Shared Function ValorDelFormulario(ByVal aFormulario As cCatalogFormulario, ByVal aNombre As String) As String
            If aFormulario Is Nothing OrElse String.IsNullOrEmpty(aNombre) Then Return Nothing
            Dim dato As cDatoProceso
            Try
                dato = aFormulario.DatosFormulario(aNombre)
            Catch ex As ArgumentException
                ' The data collection has no item of that name.
                Return Nothing
            End Try
            If dato Is Nothing Then Return Nothing
            If TypeOf dato.ObjValor Is String Then Return ValorComoTexto(NumeroDelTexto(aFormulario, dato.MiCampo, CStr(dato.ObjValor)))
            Return ValorComoTexto(dato.ObjValor)
        End Function

        ''' <summary>
        ''' The value of a number field as the page sends it (text in the user's culture, with its
        ''' group separators, or with a decimal point), as a number; any other text as it is.
        ''' </summary>
        Private Shared Function NumeroDelTexto(ByVal aFormulario As cCatalogFormulario, ByVal aCampo As cCatalogProcesoCampo, ByVal aTexto As String) As Object
            If aCampo Is Nothing OrElse TypeOf aCampo Is cCatalogProcesoCampo_Combo OrElse aCampo.Tipo(False) Is Nothing Then Return aTexto
            Dim tipo As eTipoCampoformulario = aCampo.Tipo(False).TipoCampo
            If tipo <> eTipoCampoformulario.Num_Entero AndAlso tipo <> eTipoCampoformulario.Num_Decimal AndAlso tipo <> eTipoCampoformulario.Moneda Then Return aTexto
            Dim cultura As Globalization.CultureInfo = aFormulario.MiCom.Cultura
            Dim n As Decimal
            If tipo <> eTipoCampoformulario.Num_Entero AndAlso aTexto.Contains(".") AndAlso Not aTexto.Contains(",") Then cultura = Globalization.CultureInfo.InvariantCulture
            If Decimal.TryParse(aTexto.Trim, Globalization.NumberStyles.Number, cultura, n) Then Return n
            Return aTexto
        End Function

        ''' <summary>
        ''' A value as text that reads the same in any language: numbers with a decimal point,
        ''' dates as yyyy-MM-dd (and HH:mm:ss when they have a time), true and false as 1 and 0;
        ''' Nothing for no value.
        ''' </summary>
        Public Shared Function ValorComoTexto(ByVal aValor As Object) As String
            If aValor Is Nothing OrElse IsDBNull(aValor) Then Return Nothing
            If TypeOf aValor Is Boolean Then Return If(CBool(aValor), "1", "0")
            If TypeOf aValor Is Date Then
                Dim f As Date = CDate(aValor)
                Return If(f.TimeOfDay = TimeSpan.Zero, f.ToString("yyyy-MM-dd"), f.ToString("yyyy-MM-dd HH:mm:ss"))
            End If
            If TypeOf aValor Is IFormattable Then Return CType(aValor, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
            Return aValor.ToString
        End Function

        ''' <summary>
        ''' The value of a constant (an extra value of that name first); Nothing for an unknown one.
        ''' </summary>
        Private Shared Function ValorConstante(ByVal aCom As cComunArea, ByVal aNombre As String, ByVal aAdicionales As Dictionary(Of String, String), ByVal aAgenda As cAgenda, ByVal aFormulario As cCatalogFormulario) As String
            If aAdicionales IsNot Nothing AndAlso aAdicionales.ContainsKey(aNombre) Then Return aAdicionales(aNombre)
            Select Case aNombre.ToUpper
                Case "IDCONTRATO"
                    If aCom IsNot Nothing Then Return aCom.MiContratoId.ToString(Globalization.CultureInfo.InvariantCulture)
                Case "USUARIO"
                    If aCom IsNot Nothing Then Return aCom.MiNombre
                Case "DNI"
                    If aCom IsNot Nothing Then Return aCom.MiDNI
                Case "IDEMPRESA"
                    If aCom IsNot Nothing Then Return aCom.IdEmpresa
                Case "FECHA"
                    Return Date.Today.ToString("yyyy-MM-dd")
                Case "FECHAHORA"
                    Return Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
                Case "IDREGISTRO"
                    If aFormulario IsNot Nothing Then Return aFormulario.IdRegistroDatos
                Case "IDPADRE"
                    If aFormulario IsNot Nothing Then Return aFormulario.IdRegistroDatosPadre
                Case "FORMULARIO"
                    If aFormulario IsNot Nothing Then Return aFormulario.Nombre
                Case "IDAGENDA"
                    If aAgenda IsNot Nothing Then Return aAgenda.IdAgenda
            End Select
            Return Nothing
        End Function

    End Class

End Namespace
