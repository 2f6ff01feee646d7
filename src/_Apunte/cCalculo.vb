Imports System.Data
Imports System.Diagnostics
Imports System.Text

Namespace _Apunte

    ''' <summary>
    ''' A calculation of a form: a text (StrCalculo) that is run on the form's data and whose
    ''' result changes the form (a field's value, visibility, writability, whether it is required,
    ''' its CSS class; a tab's title; which page an iframe shows; ...) and may ask for actions
    ''' (result functions, [@PGSFunc!Nombre(p1, ...)], see cCalculoAccionResultados).
    ''' <para>The text is SQL run on the database (on Oracle with FROM DUAL; the database has a
    ''' DUAL view so that such text runs here too), or, when it holds the mark /*[type=jscript]*/,
    ''' JScript. Before it runs, its variables take the form's values (cUtilSustituirVariables:
    ''' [@PGS!Campo], [@PGSCte!NOMBRE]). Its first row is read by column name (cCalculoResultado and
    ''' the other result classes); every text it returns is searched for result functions.</para>
    ''' <para>Example: "SELECT [@PGS!precio] * [@PGS!unidades] AS resultado,
    ''' CASE WHEN [@PGS!unidades] > 0 THEN 1 ELSE 0 END AS visible".</para>
    ''' <para>Each step (the text with its values, the run, the result and the functions read)
    ''' goes to the debug buffer of the database (cbasedatos.debug), which the step debugger
    ''' reads.</para>
    ''' </summary>
    Public Class cCalculo
        Inherits cClaseBaseConBd

        ''' <summary>
        ''' The language of a calculation's text.
        ''' </summary>
        Public Enum eTipoMotorCalculo
            SQL
            JScript
        End Enum

        Public Const MARCA_JSCRIPT As String = "/*[type=jscript]*/"
        Public Const MARCA_SQL As String = "/*[type=sql]*/"

        Protected pStrCalculo As String
        Protected pResultado As Object
        Protected pFunciones As cCalculoAccionResultados

        Public Sub New(ByVal aCom As cComunArea, ByVal aStrCalculo As String)
            MyBase.New(aCom)
            pStrCalculo = If(aStrCalculo, String.Empty)
        End Sub

        ''' <summary>
        ''' JScript when the text holds the mark /*[type=jscript]*/; SQL otherwise (with or without
        ''' the mark /*[type=sql]*/).
        ''' </summary>
        Public Shared Function StrScript2TipoCalculo(ByVal aStrCalculo As String) As eTipoMotorCalculo
            If aStrCalculo IsNot Nothing AndAlso aStrCalculo.IndexOf(MARCA_JSCRIPT, StringComparison.OrdinalIgnoreCase) >= 0 Then Return eTipoMotorCalculo.JScript
            Return eTipoMotorCalculo.SQL
        End Function

        ''' <summary>
        ''' The calculation's text as it is defined.
        ''' </summary>
        Public ReadOnly Property StrCalculo As String
            Get
                Return pStrCalculo
            End Get
        End Property

        ''' <summary>
        ''' The result of the last run (Nothing before the first, or when it failed): a
        ''' cCalculoResultado_ParaTabOnload; a cCalculoFormularioResultado for a form's general
        ''' calculation or a result with a CAMPO column; a cCalculoFormularioResultadoIframe for a
        ''' result with a URL column. The subclasses give their own.
        ''' </summary>
        Public ReadOnly Property Resultado As Object
            Get
                Return pResultado
            End Get
        End Property

        ''' <summary>
        ''' The result functions of the last run (empty before the first).
        ''' </summary>
        Public ReadOnly Property FuncionesResultadoCalculo As cCalculoAccionResultados
            Get
                If pFunciones Is Nothing Then pFunciones = New cCalculoAccionResultados(BaseDatos, String.Empty)
                Return pFunciones
            End Get
        End Property

        Public ReadOnly Property ContieneFunciones As Boolean
            Get
                Return FuncionesResultadoCalculo.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Whether the functions ask to save the form (ACtualizaFormulario), which its button
        ''' does before running them.
        ''' </summary>
        Public ReadOnly Property ContieneUpdateForm As Boolean
            Get
                Return FuncionesResultadoCalculo.Contiene(cAccionResultadoCalculo.eTipoFuncion.ACtualizaFormulario)
            End Get
        End Property

        ''' <summary>
        ''' Whether some function must be carried out by the form's postback rather than by browser
        ''' script (see cCalculoAccionResultados.ContieneFuncionesDeRefresco). The tab style of the
        ''' form makes no difference: the tab switch is answered with script in every style.
        ''' </summary>
        Public Function get_ContieneFuncionesRefresco(ByVal aEstilo As cCatalogFormulario.eEstiloTabs) As Boolean
            Return FuncionesResultadoCalculo.ContieneFuncionesDeRefresco()
        End Function

        ''' <summary>
        ''' Runs the calculation on the form's current data and keeps its result (Resultado) and
        ''' functions (FuncionesResultadoCalculo).
        ''' </summary>
        ''' <param name="aAgenda">The activity, for [@PGSCte!IDAGENDA].</param>
        ''' <param name="aCatalogProceso">The form's process, when it is a process form.</param>
        ''' <param name="aMensaje">Receives the error of the run, if any.</param>
        ''' <param name="aTipoDebug">The kind of the calculation in the debug buffer.</param>
        ''' <param name="aTrazaDebug">Names the calculation in the debug buffer.</param>
        Public Sub ActualizarResultadoCalculo(ByVal aAgenda As cAgenda, ByVal aCatalogProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario,
                                              ByRef aMensaje As String, ByVal aTipoDebug As _Comunes.CDebugItem.eTipoCodigo, ByVal aTrazaDebug As String)
            Ejecutar(aAgenda, aFormulario, Nothing, aMensaje, aTipoDebug, aTrazaDebug)
        End Sub

        ''' <summary>
        ''' Runs the calculation as ActualizarResultadoCalculo and answers its result.
        ''' </summary>
        Public Function ResultadoCalculo(ByVal aAgenda As cAgenda, ByVal aCatalogProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario,
                                         ByRef aMensaje As String, ByVal aTipoDebug As _Comunes.CDebugItem.eTipoCodigo, ByVal aTrazaDebug As String) As Object
            Ejecutar(aAgenda, aFormulario, Nothing, aMensaje, aTipoDebug, aTrazaDebug)
            Return pResultado
        End Function

        ''' <summary>
        ''' Runs the text with the values substituted and reads its result. aValoresAdicionales are
        ''' values that take the place of fields and constants of the same name. An error leaves
        ''' no result and goes to aMensaje (and to the debug buffer).
        ''' </summary>
        Protected Sub Ejecutar(ByVal aAgenda As cAgenda, ByVal aFormulario As cCatalogFormulario, ByVal aValoresAdicionales As Dictionary(Of String, String),
                               ByRef aMensaje As String, ByVal aTipoDebug As _Comunes.CDebugItem.eTipoCodigo, ByVal aTrazaDebug As String)
            pResultado = Nothing
            pFunciones = Nothing
            If _Comunes.cUtilCadena.IsNull(pStrCalculo) Then Exit Sub

            Dim bd As _Comunes.cbasedatos = BaseDatos
            Dim motor As eTipoMotorCalculo = StrScript2TipoCalculo(pStrCalculo)
            Dim texto As String = QuitarMarca(pStrCalculo)
            Dim traza As String = If(aTrazaDebug, String.Empty)

            ' 1. The values of the form in place of the variables.
            Dim inicio As Date = Date.Now
            Dim reloj As Stopwatch = Stopwatch.StartNew
            Dim sustituido As String = cUtilSustituirVariables.Sustituir(MiCom, texto, aAgenda, aValoresAdicionales, aFormulario,
                                                                         If(motor = eTipoMotorCalculo.JScript, cUtilSustituirVariables.eModoLiteral.JScript, cUtilSustituirVariables.eModoLiteral.SQL),
                                                                         True, True, 0)
            Depurar(_Comunes.CDebugItem.eTipoCodigo.Trazas, sustituido, traza & " [" & motor.ToString & ": variables]", inicio, reloj, String.Empty, texto)

            ' 2. The run.
            Dim datos As DataTable
            Try
                If motor = eTipoMotorCalculo.JScript Then
                    inicio = Date.Now
                    reloj = Stopwatch.StartNew
                    Try
                        datos = cMotorJScript.Ejecutar(sustituido, aFormulario, aValoresAdicionales)
                    Catch ex As Exception
                        Depurar(aTipoDebug, sustituido, traza, inicio, reloj, ex.Message)
                        Throw
                    End Try
                    Depurar(aTipoDebug, sustituido, traza, inicio, reloj, String.Empty)
                Else
                    datos = bd.TablaConTipo(sustituido, aTipoDebug, traza, -1, Nothing)
                End If
            Catch ex As Exception
                aMensaje = ex.Message
                Exit Sub
            End Try

            ' 3. Its result and its functions.
            inicio = Date.Now
            reloj = Stopwatch.StartNew
            pResultado = ConstruirResultado(datos, aTipoDebug)
            pFunciones = New cCalculoAccionResultados(bd, TextosDe(datos))
            Dim resumen As New StringBuilder
            resumen.Append(If(pResultado Is Nothing, "(sin resultado)", pResultado.ToString))
            For Each a As cAccionResultadoCalculo In pFunciones
                resumen.Append(vbCrLf & a.ToString)
            Next
            Dim noReconocidas As String = String.Empty
            If pFunciones.NoReconocidas.Count > 0 Then noReconocidas = "¬Funciones desconocidas: " & String.Join(", ", pFunciones.NoReconocidas)
            Depurar(_Comunes.CDebugItem.eTipoCodigo.Trazas, resumen.ToString, traza & " [resultado]", inicio, reloj, noReconocidas)
        End Sub

        ''' <summary>
        ''' The result object for the rows of a run (see Resultado).
        ''' </summary>
        Protected Overridable Function ConstruirResultado(ByVal aDatos As DataTable, ByVal aTipoDebug As _Comunes.CDebugItem.eTipoCodigo) As Object
            If aDatos.Columns.Contains("url") Then Return New cCalculoFormularioResultadoIframe(aDatos)
            If aTipoDebug = _Comunes.CDebugItem.eTipoCodigo.CalculoGeneralFormulario OrElse aDatos.Columns.Contains("campo") Then Return New cCalculoFormularioResultado(aDatos)
            Return New cCalculoResultado_ParaTabOnload(aDatos)
        End Function

        ''' <summary>
        ''' Every text of the rows, one after another, where result functions are searched.
        ''' </summary>
        Protected Shared Function TextosDe(ByVal aDatos As DataTable) As String
            Dim sb As New StringBuilder
            For Each r As DataRow In aDatos.Rows
                For Each v As Object In r.ItemArray
                    If TypeOf v Is String Then sb.Append(CStr(v))
                Next
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' The text without its language mark.
        ''' </summary>
        Protected Shared Function QuitarMarca(ByVal aTexto As String) As String
            Dim t As String = aTexto
            For Each marca As String In New String() {MARCA_JSCRIPT, MARCA_SQL}
                Dim p As Integer = t.IndexOf(marca, StringComparison.OrdinalIgnoreCase)
                If p >= 0 Then t = t.Remove(p, marca.Length)
            Next
            Return t.Trim
        End Function

        ''' <summary>
        ''' One step in the debug buffer of the database.
        ''' </summary>
        Protected Sub Depurar(ByVal aTipo As _Comunes.CDebugItem.eTipoCodigo, ByVal aTexto As String, ByVal aInfo As String, ByVal aInicio As Date, ByVal aReloj As Stopwatch, ByVal aError As String, Optional ByVal aInfoAdicional As String = "")
            Dim bd As _Comunes.cbasedatos = BaseDatos
            If bd Is Nothing OrElse bd.debug Is Nothing Then Exit Sub
            bd.debug.Add(New _Comunes.CDebugItem(aTipo, aTexto, aInfo, aInicio, CInt(aReloj.ElapsedMilliseconds), aError, aInfoAdicional))
        End Sub


        ''' <summary>
        ''' Runs the JScript of a calculation with the JavaScript interpreter Jint (the package the
        ''' program references). The script sees the form's fields through $F.getValue('Campo');
        ''' its last value is the result: an object gives one row with a column per property, an
        ''' array of objects one row per item, any other value one row with the column RESULTADO.
        ''' </summary>
        Protected Class cMotorJScript

            ''' <summary>
            ''' The form's values, as $F in the script.
            ''' </summary>
            Public Class cValoresFormulario
                Private ReadOnly pFormulario As cCatalogFormulario
                Private ReadOnly pAdicionales As Dictionary(Of String, String)

                Public Sub New(ByVal aFormulario As cCatalogFormulario, ByVal aAdicionales As Dictionary(Of String, String))
                    pFormulario = aFormulario
                    If aAdicionales IsNot Nothing Then pAdicionales = New Dictionary(Of String, String)(aAdicionales, StringComparer.OrdinalIgnoreCase)
                End Sub

                ''' <summary>
                ''' The value of a field of the form (Nothing when it has no such field).
                ''' </summary>
                Public Function getValue(ByVal aCampo As String) As String
                    If pAdicionales IsNot Nothing AndAlso pAdicionales.ContainsKey(aCampo) Then Return pAdicionales(aCampo)
                    Return cUtilSustituirVariables.ValorDelFormulario(pFormulario, aCampo)
                End Function
            End Class

            Public Shared Function Ejecutar(ByVal aScript As String, ByVal aFormulario As cCatalogFormulario, ByVal aAdicionales As Dictionary(Of String, String)) As DataTable
                Dim motor As New Jint.Engine()
                motor.SetValue("$F", New cValoresFormulario(aFormulario, aAdicionales))
                Return ATabla(motor.Execute(aScript).GetCompletionValue().ToObject())
            End Function

            ''' <summary>
            ''' The script's value as rows (see the class).
            ''' </summary>
            Private Shared Function ATabla(ByVal aValor As Object) As DataTable
                Dim filas As New List(Of IDictionary(Of String, Object))
                Dim elementos As Object() = If(TryCast(aValor, Object()), New Object() {aValor})
                For Each e As Object In elementos
                    Dim propiedades As IDictionary(Of String, Object) = TryCast(e, IDictionary(Of String, Object))
                    If propiedades Is Nothing Then propiedades = New Dictionary(Of String, Object) From {{"resultado", e}}
                    filas.Add(propiedades)
                Next
                Dim dt As New DataTable
                For Each f As IDictionary(Of String, Object) In filas
                    For Each k As String In f.Keys
                        If Not dt.Columns.Contains(k) Then dt.Columns.Add(k, GetType(Object))
                    Next
                Next
                For Each f As IDictionary(Of String, Object) In filas
                    Dim r As DataRow = dt.NewRow
                    For Each kv As KeyValuePair(Of String, Object) In f
                        r(kv.Key) = If(kv.Value, DBNull.Value)
                    Next
                    dt.Rows.Add(r)
                Next
                Return dt
            End Function

        End Class

    End Class

End Namespace
