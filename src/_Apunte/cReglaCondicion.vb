Imports System.Data
Imports System.Xml

Namespace _Apunte

    ''' <summary>
    ''' A condition of a rule (a row of REGLACONDICION): a field of the rule's form (operand 1)
    ''' compared with a value or another field (operands 2 and 3, the third for Entre), or an SQL
    ''' expression; when it holds and its result redefines the value, it gives the rule's result
    ''' (RESULTADO) and verdict (DICTAMEN). A condition may hold conditions (Hijas) that are only
    ''' looked at when it holds, so that a deeper condition refines the result of its parent.
    ''' </summary>
    Public Class cReglaCondicion
        Inherits cClaseBaseConCCom

        ''' <summary>
        ''' What an operand is. The values of Campo and Valor are the ones of the editor's combo.
        ''' </summary>
        Public Enum eTipoOperador
            Ninguno = 0
            Campo = 1
            Valor = 2
        End Enum

        Public Enum eTipoReglaOperadorCondicion
            SinCondicion = 0
            Igual = 1
            Mayor = 2
            MayorIgual = 3
            Menor = 4
            MenorIgual = 5
            Diferente = 6
            Entre = 7
            Expresion = 8
        End Enum

        Public Enum eTipoReglaResultado
            SinResultado = 0
            RedefinirValor = 1
        End Enum

        Private pId As String = String.Empty
        Private pIdPadre As String = String.Empty
        Private pVersion As cRegla.cReglaVersion
        Private ReadOnly pHijas As New List(Of cReglaCondicion)

        Public Property Descripcion As String = String.Empty
        Public Property Expresion As String = String.Empty
        Public Property TipoOperador1 As eTipoOperador = eTipoOperador.Campo
        Public Property TipoOperador2 As eTipoOperador = eTipoOperador.Valor
        Public Property TipoOperador3 As eTipoOperador = eTipoOperador.Valor
        Public Property TipoOperadorCondicion As eTipoReglaOperadorCondicion = eTipoReglaOperadorCondicion.SinCondicion
        Public Property NombreOperador1 As String = String.Empty
        Public Property NombreOperador2 As String = String.Empty
        Public Property NombreOperador3 As String = String.Empty
        Private pValorOperador2 As String = String.Empty
        Private pValorOperador3 As String = String.Empty
        Private pTipoResultado As eTipoReglaResultado = eTipoReglaResultado.SinResultado
        Private pResultado As String = String.Empty
        Private pDictamen As String = String.Empty

        Public Sub New(ByVal aCom As cComunArea, ByVal aVersion As cRegla.cReglaVersion)
            MyBase.New(aCom)
            pVersion = aVersion
        End Sub

        ''' <summary>
        ''' Reads a row of REGLACONDICION.
        ''' </summary>
        Public Sub LoadXRow(ByVal aFila As DataRow)
            pId = aFila("ID").ToString
            pIdPadre = _Comunes.cUtilCadena.aPantalla(aFila("IDPADRE"))
            Descripcion = _Comunes.cUtilCadena.aPantalla(aFila("DESCRIPCION"))
            Expresion = _Comunes.cUtilCadena.aPantalla(aFila("EXPRESION"))
            TipoOperador1 = CType(CInt(aFila("TIPOOPERADOR1")), eTipoOperador)
            TipoOperador2 = CType(CInt(aFila("TIPOOPERADOR2")), eTipoOperador)
            TipoOperador3 = CType(CInt(aFila("TIPOOPERADOR3")), eTipoOperador)
            TipoOperadorCondicion = CType(CInt(aFila("TIPOOPERADORCONDICION")), eTipoReglaOperadorCondicion)
            NombreOperador1 = _Comunes.cUtilCadena.aPantalla(aFila("NOMBREOPERADOR1"))
            NombreOperador2 = _Comunes.cUtilCadena.aPantalla(aFila("NOMBREOPERADOR2"))
            NombreOperador3 = _Comunes.cUtilCadena.aPantalla(aFila("NOMBREOPERADOR3"))
            pValorOperador2 = _Comunes.cUtilCadena.aPantalla(aFila("VALOROPERADOR2"))
            pValorOperador3 = _Comunes.cUtilCadena.aPantalla(aFila("VALOROPERADOR3"))
            pTipoResultado = CType(CInt(aFila("TIPORESULTADO")), eTipoReglaResultado)
            pResultado = _Comunes.cUtilCadena.aPantalla(aFila("RESULTADO"))
            pDictamen = _Comunes.cUtilCadena.aPantalla(aFila("DICTAMEN"))
        End Sub

        Public ReadOnly Property ID As String
            Get
                Return pId
            End Get
        End Property

        ''' <summary>
        ''' The condition that holds this one ("" for a condition at the top).
        ''' </summary>
        Public ReadOnly Property IdPadre As String
            Get
                Return pIdPadre
            End Get
        End Property

        Public ReadOnly Property MiReglaVersion As cRegla.cReglaVersion
            Get
                Return pVersion
            End Get
        End Property

        Public ReadOnly Property Hijas As List(Of cReglaCondicion)
            Get
                Return pHijas
            End Get
        End Property

        Public ReadOnly Property TipoResultado As eTipoReglaResultado
            Get
                Return pTipoResultado
            End Get
        End Property

        ''' <summary>
        ''' The value the condition gives the rule when it holds.
        ''' </summary>
        Public ReadOnly Property Resultado As String
            Get
                Return pResultado
            End Get
        End Property

        ''' <summary>
        ''' The verdict the condition gives the rule when it holds.
        ''' </summary>
        Public ReadOnly Property Dictamen As String
            Get
                Return pDictamen
            End Get
        End Property

        ''' <summary>
        ''' The datum of that name among the rule's data, or Nothing.
        ''' </summary>
        Public Function pDatoXNombre(ByVal aNombre As String) As cReglaDato
            If pVersion Is Nothing Then Return Nothing
            Return pVersion.MiRegla.OrigenDeDatos.DatoXNombre(aNombre)
        End Function

        ''' <summary>
        ''' Sets the field compared (operand 1).
        ''' </summary>
        Public Sub ActualizaOperadorPrincipal_(ByVal aNombre As String)
            NombreOperador1 = If(aNombre, String.Empty)
        End Sub

        Public ReadOnly Property DatoOperador1 As cReglaDato
            Get
                Return pDatoXNombre(NombreOperador1)
            End Get
        End Property

        ''' <summary>
        ''' Operand 2: the field it names (Campo), or its field type with the value compared with
        ''' (Valor, the field of operand 1 holding the value).
        ''' </summary>
        Public ReadOnly Property DatoOperador2 As cReglaDato
            Get
                Return DatoOperando(TipoOperador2, NombreOperador2, pValorOperador2)
            End Get
        End Property

        Public ReadOnly Property DatoOperador3 As cReglaDato
            Get
                Return DatoOperando(TipoOperador3, NombreOperador3, pValorOperador3)
            End Get
        End Property

        ''' <summary>
        ''' The field that receives the rule's result, with this condition's result as its value.
        ''' </summary>
        Public ReadOnly Property DatoResultado_ As cReglaDato
            Get
                If pVersion Is Nothing Then Return Nothing
                Return DatoConValor(pDatoXNombre(pVersion.MiRegla.CampoResultado), pResultado)
            End Get
        End Property

        Public ReadOnly Property DatoDictamen_ As cReglaDato
            Get
                If pVersion Is Nothing Then Return Nothing
                Return DatoConValor(pDatoXNombre(pVersion.MiRegla.CampoDictamen), pDictamen)
            End Get
        End Property

        ''' <summary>
        ''' The rule's form, whose fields give the editor its controls for values.
        ''' </summary>
        Public ReadOnly Property FormularioCondicion As cReglaFormularioParaCampo
            Get
                If pVersion Is Nothing Then Return Nothing
                Return pVersion.MiRegla.FormularioDefinicion
            End Get
        End Property

        Private Function DatoOperando(ByVal aTipo As eTipoOperador, ByVal aNombre As String, ByVal aValor As String) As cReglaDato
            Select Case aTipo
                Case eTipoOperador.Campo
                    Return pDatoXNombre(aNombre)
                Case eTipoOperador.Valor
                    Return DatoConValor(pDatoXNombre(NombreOperador1), aValor)
                Case Else
                    Return Nothing
            End Select
        End Function

        Private Shared Function DatoConValor(ByVal aDato As cReglaDato, ByVal aValor As String) As cReglaDato
            If aDato Is Nothing Then Return Nothing
            Dim d As New cReglaDato(aDato.Nombre, aDato.Titulo, aDato.MiCampo)
            d.SetValue(aValor)
            Return d
        End Function

        ''' <summary>
        ''' The operator as the editor shows it (a word key).
        ''' </summary>
        Public Shared Function TextoOperador(ByVal aOperador As eTipoReglaOperadorCondicion) As String
            Select Case aOperador
                Case eTipoReglaOperadorCondicion.Igual : Return "¬="
                Case eTipoReglaOperadorCondicion.Mayor : Return "¬>"
                Case eTipoReglaOperadorCondicion.MayorIgual : Return "¬>="
                Case eTipoReglaOperadorCondicion.Menor : Return "¬<"
                Case eTipoReglaOperadorCondicion.MenorIgual : Return "¬<="
                Case eTipoReglaOperadorCondicion.Diferente : Return "¬!="
                Case eTipoReglaOperadorCondicion.Entre : Return "¬Entre"
                Case eTipoReglaOperadorCondicion.Expresion : Return "¬Expresión"
                Case Else : Return "¬Sin condición"
            End Select
        End Function

        ''' <summary>
        ''' Evaluates the condition on the data of aFormulario (a record of the rule's form): adds
        ''' its node (see cGrupoReglaEjecucion) under aNodoPadre and, when it holds, gives its
        ''' result to aEjecucion and evaluates its own conditions. For an assignment rule only the
        ''' first of these that holds is followed.
        ''' </summary>
        Public Function Evaluar(ByVal aFormulario As cCatalogFormulario, ByVal aEjecucion As cRegla.cEjecucion, ByVal aNodoPadre As XmlElement) As Boolean
            Dim nodo As XmlElement = aNodoPadre.OwnerDocument.CreateElement("cond")
            aNodoPadre.AppendChild(nodo)
            Dim dato1 As cReglaDato = pDatoXNombre(NombreOperador1)
            Dim valor1 As String = If(cUtilSustituirVariables.ValorDelFormulario(aFormulario, NombreOperador1), String.Empty)
            Dim valor2 As String = ValorOperando(aFormulario, TipoOperador2, NombreOperador2, pValorOperador2)
            Dim valor3 As String = ValorOperando(aFormulario, TipoOperador3, NombreOperador3, pValorOperador3)

            Dim cumple As Boolean
            Select Case TipoOperadorCondicion
                Case eTipoReglaOperadorCondicion.SinCondicion
                    cumple = True
                Case eTipoReglaOperadorCondicion.Expresion
                    cumple = EvaluarExpresion(aFormulario)
                    valor2 = Expresion
                Case eTipoReglaOperadorCondicion.Igual
                    cumple = Comparar(valor1, valor2) = 0
                Case eTipoReglaOperadorCondicion.Diferente
                    cumple = Comparar(valor1, valor2) <> 0
                Case eTipoReglaOperadorCondicion.Mayor
                    cumple = Comparar(valor1, valor2) > 0
                Case eTipoReglaOperadorCondicion.MayorIgual
                    cumple = Comparar(valor1, valor2) >= 0
                Case eTipoReglaOperadorCondicion.Menor
                    cumple = Comparar(valor1, valor2) < 0
                Case eTipoReglaOperadorCondicion.MenorIgual
                    cumple = Comparar(valor1, valor2) <= 0
                Case eTipoReglaOperadorCondicion.Entre
                    cumple = Comparar(valor1, valor2) >= 0 AndAlso Comparar(valor1, valor3) <= 0
            End Select

            If TipoOperadorCondicion <> eTipoReglaOperadorCondicion.SinCondicion AndAlso TipoOperadorCondicion <> eTipoReglaOperadorCondicion.Expresion Then
                nodo.SetAttribute("op1nb", If(dato1 Is Nothing, NombreOperador1, dato1.Titulo))
                nodo.SetAttribute("op1", valor1)
            Else
                nodo.SetAttribute("op1nb", Descripcion)
            End If
            nodo.SetAttribute("cond", TextoOperador(TipoOperadorCondicion))
            If TipoOperadorCondicion <> eTipoReglaOperadorCondicion.SinCondicion Then nodo.SetAttribute("op2", valor2)
            If TipoOperadorCondicion = eTipoReglaOperadorCondicion.Entre Then nodo.SetAttribute("op3", valor3)
            nodo.SetAttribute("eval", If(cumple, "1", "0"))
            Dim asigna As Boolean = cumple AndAlso pTipoResultado = eTipoReglaResultado.RedefinirValor
            nodo.SetAttribute("asig", If(asigna, "1", "0"))
            If asigna Then
                nodo.SetAttribute("res", pResultado)
                nodo.SetAttribute("dict", pDictamen)
                aEjecucion.Aplicar(pResultado, pDictamen)
            End If

            If cumple Then
                For Each h As cReglaCondicion In pHijas
                    If h.Evaluar(aFormulario, aEjecucion, nodo) AndAlso aEjecucion.Regla.Tipo = cRegla.eTipoRegla.Asignacion Then Exit For
                Next
            End If
            Return cumple
        End Function

        Private Shared Function ValorOperando(ByVal aFormulario As cCatalogFormulario, ByVal aTipo As eTipoOperador, ByVal aNombre As String, ByVal aValor As String) As String
            Select Case aTipo
                Case eTipoOperador.Campo
                    Return If(cUtilSustituirVariables.ValorDelFormulario(aFormulario, aNombre), String.Empty)
                Case eTipoOperador.Valor
                    Return aValor
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Compares two values: as numbers when both are numbers, as dates when both are dates,
        ''' otherwise as text without regard to case.
        ''' </summary>
        Public Shared Function Comparar(ByVal a As String, ByVal b As String) As Integer
            Dim na, nb As Decimal
            Dim estilo As Globalization.NumberStyles = Globalization.NumberStyles.Number
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            If Decimal.TryParse(a, estilo, inv, na) AndAlso Decimal.TryParse(b, estilo, inv, nb) Then Return na.CompareTo(nb)
            Dim fa As New _Comunes.cCIBFecha(a, "dd/MM/yyyy", Nothing)
            Dim fb As New _Comunes.cCIBFecha(b, "dd/MM/yyyy", Nothing)
            If Not _Comunes.cCIBFechaBase.IsNothingOrNull(fa) AndAlso Not _Comunes.cCIBFechaBase.IsNothingOrNull(fb) Then Return fa.Fecha.CompareTo(fb.Fecha)
            Return String.Compare(If(a, String.Empty).Trim, If(b, String.Empty).Trim, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' An Expresion condition: the SQL condition, with the form's values in place of its
        ''' variables, run on the database.
        ''' </summary>
        Private Function EvaluarExpresion(ByVal aFormulario As cCatalogFormulario) As Boolean
            If _Comunes.cUtilCadena.IsNull(Expresion) Then Return False
            Dim sql As String = "SELECT CASE WHEN (" & cUtilSustituirVariables.Sustituir(MiCom, Expresion, Nothing, Nothing, aFormulario, cUtilSustituirVariables.eModoLiteral.SQL, True, True, 0) & ") THEN 1 ELSE 0 END"
            Dim dt As DataTable = MiCom.BaseDatos.TablaConTipo(sql, _Comunes.CDebugItem.eTipoCodigo.Calculo, "[REGLA " & If(pVersion Is Nothing, String.Empty, pVersion.MiRegla.Nombre) & "] [COND " & pId & "]", -1, Nothing)
            Return dt.Rows.Count > 0 AndAlso CInt(dt.Rows(0)(0)) = 1
        End Function

    End Class

End Namespace
