Imports System.Data
Imports System.Diagnostics
Imports System.Xml

Namespace _Apunte

    ''' <summary>
    ''' A rule (a row of REGLA): conditions on the fields of a form that give a value to one of its
    ''' fields (CampoResultado: assigned, or added to for an increment rule) and a verdict to
    ''' another (CampoDictamen). Its conditions belong to its versions (REGLAVERSION); the active
    ''' one with the highest number is the one in force. Each execution can be recorded, as XML,
    ''' in the rule history of a process step (WF_HISTORIALPROCESO_REGLA), which
    ''' cGrupoReglaEjecucion reads back.
    ''' </summary>
    Public Class cRegla
        Inherits cClaseBaseConBd

        Public Enum eTipoRegla
            Asignacion = 0
            Incremento = 1
        End Enum

        ''' <summary>
        ''' When a rule runs: on demand (Individual, e.g. WSProceso_ExeRule), when its form is
        ''' saved, when the process advances a phase, or in sequence with other rules.
        ''' </summary>
        Public Enum eMomentoDeEjecucion
            Individual = 0
            AlGuardarFormulario = 1
            AlAvanzarFase = 2
            Secuencial = 3
        End Enum

        ''' <summary>
        ''' A version of a rule: its conditions, those at the top in order, each holding its own.
        ''' </summary>
        Public Class cReglaVersion
            Private ReadOnly pRegla As cRegla
            Private ReadOnly pId As String
            Private ReadOnly pVersion As Integer
            Private ReadOnly pCondiciones As New List(Of cReglaCondicion)

            Public Sub New(ByVal aRegla As cRegla, ByVal aId As String, ByVal aVersion As Integer)
                pRegla = aRegla
                pId = aId
                pVersion = aVersion
            End Sub

            Public ReadOnly Property MiRegla As cRegla
                Get
                    Return pRegla
                End Get
            End Property

            Public ReadOnly Property Id As String
                Get
                    Return pId
                End Get
            End Property

            Public ReadOnly Property Version As Integer
                Get
                    Return pVersion
                End Get
            End Property

            Public ReadOnly Property Condiciones As List(Of cReglaCondicion)
                Get
                    Return pCondiciones
                End Get
            End Property

            ''' <summary>
            ''' Reads the conditions of the version (REGLACONDICION), ordered by ORDEN.
            ''' </summary>
            Public Sub CargarCondiciones()
                pCondiciones.Clear()
                Dim dt As DataTable = pRegla.BaseDatos.TablaConTipo("SELECT * FROM REGLACONDICION WHERE IDVERSION = @p0 ORDER BY ORDEN, ID", _Comunes.CDebugItem.eTipoCodigo.Calculo, "cRegla.CargarCondiciones", -1, New Object() {CInt(pId)})
                Dim todas As New Dictionary(Of String, cReglaCondicion)
                Dim orden As New List(Of cReglaCondicion)
                For Each r As DataRow In dt.Rows
                    Dim c As New cReglaCondicion(pRegla.MiCom, Me)
                    c.LoadXRow(r)
                    todas(c.ID) = c
                    orden.Add(c)
                Next
                For Each c As cReglaCondicion In orden
                    If c.IdPadre <> String.Empty AndAlso todas.ContainsKey(c.IdPadre) Then
                        todas(c.IdPadre).Hijas.Add(c)
                    Else
                        pCondiciones.Add(c)
                    End If
                Next
            End Sub
        End Class

        ''' <summary>
        ''' What one execution of the rule gave: its result and verdict, and the XML of the
        ''' conditions evaluated.
        ''' </summary>
        Public Class cEjecucion
            Private ReadOnly pRegla As cRegla
            Private pResultado As String = String.Empty
            Private pDictamen As String = String.Empty
            Private pHayResultado As Boolean
            Private pHayDictamen As Boolean
            Public ReadOnly Documento As New XmlDocument

            Public Sub New(ByVal aRegla As cRegla, ByVal aValorInicial As String)
                pRegla = aRegla
                pResultado = If(aValorInicial, String.Empty)
            End Sub

            Public ReadOnly Property Regla As cRegla
                Get
                    Return pRegla
                End Get
            End Property

            ''' <summary>
            ''' A condition that holds gives its result: an assignment rule takes it as the value;
            ''' an increment rule adds it (as a number) to the value.
            ''' </summary>
            Public Sub Aplicar(ByVal aResultado As String, ByVal aDictamen As String)
                If pRegla.Tipo = eTipoRegla.Incremento Then
                    Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
                    Dim actual, suma As Decimal
                    Decimal.TryParse(pResultado, Globalization.NumberStyles.Number, inv, actual)
                    Decimal.TryParse(aResultado, Globalization.NumberStyles.Number, inv, suma)
                    pResultado = (actual + suma).ToString(inv)
                Else
                    pResultado = If(aResultado, String.Empty)
                End If
                pHayResultado = True
                If Not String.IsNullOrEmpty(aDictamen) Then
                    pDictamen = aDictamen
                    pHayDictamen = True
                End If
            End Sub

            Public ReadOnly Property Resultado As String
                Get
                    Return pResultado
                End Get
            End Property

            Public ReadOnly Property Dictamen As String
                Get
                    Return pDictamen
                End Get
            End Property

            ''' <summary>
            ''' Whether some condition that held gave a result.
            ''' </summary>
            Public ReadOnly Property HayResultado As Boolean
                Get
                    Return pHayResultado
                End Get
            End Property

            Public ReadOnly Property HayDictamen As Boolean
                Get
                    Return pHayDictamen
                End Get
            End Property
        End Class

        Private pId As String = String.Empty
        Private pNombre As String = String.Empty
        Private pTitulo As String = String.Empty
        Private pTipo As eTipoRegla = eTipoRegla.Asignacion
        Private pMomento As eMomentoDeEjecucion = eMomentoDeEjecucion.Individual
        Private pTipoOrigen As cReglaOrigenDatos.eTipo = cReglaOrigenDatos.eTipo.Normal
        Private pFormulario As String = String.Empty
        Private pCampoResultado As String = String.Empty
        Private pCampoDictamen As String = String.Empty
        Private pOrigenDeDatos As cReglaOrigenDatos
        Private pFormularioDefinicion As cReglaFormularioParaCampo
        Private pVersionActual As cReglaVersion
        Private ReadOnly pObjetoResultado As New cReglaDato
        Private ReadOnly pObjetoDictamen As New cReglaDato

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' The text (a word key) that names a moment of execution.
        ''' </summary>
        Public Shared Function shstrMomentoEjecucionRegla(ByVal aMomento As eMomentoDeEjecucion) As String
            Select Case aMomento
                Case eMomentoDeEjecucion.AlGuardarFormulario : Return "¬Ejecución al guardar el formulario"
                Case eMomentoDeEjecucion.AlAvanzarFase : Return "¬Ejecución al avanzar de fase"
                Case eMomentoDeEjecucion.Secuencial : Return "¬Ejecución secuencial"
                Case Else : Return "¬Ejecución individual"
            End Select
        End Function

        ''' <summary>
        ''' Reads the active rule of that name (or id). False when there is none.
        ''' </summary>
        Public Function Load(ByVal aNombreOId As String) As Boolean
            If _Comunes.cUtilCadena.IsNull(aNombreOId) Then Return False
            Dim dt As DataTable = BaseDatos.TablaConTipo("SELECT * FROM REGLA WHERE ACTIVA AND (NOMBRE = @p0 OR CAST(ID AS VARCHAR) = @p0)", _Comunes.CDebugItem.eTipoCodigo.Calculo, "cRegla.Load", -1, New Object() {aNombreOId.Trim})
            If dt.Rows.Count = 0 Then Return False
            Dim r As DataRow = dt.Rows(0)
            pId = r("ID").ToString
            pNombre = r("NOMBRE").ToString
            pTitulo = _Comunes.cUtilCadena.aPantalla(r("TITULO"))
            If pTitulo = String.Empty Then pTitulo = pNombre
            pTipo = CType(CInt(r("TIPO")), eTipoRegla)
            pMomento = CType(CInt(r("MOMENTO")), eMomentoDeEjecucion)
            pTipoOrigen = CType(CInt(r("ORIGENTIPO")), cReglaOrigenDatos.eTipo)
            pFormulario = _Comunes.cUtilCadena.aPantalla(r("FORMULARIO"))
            pCampoResultado = _Comunes.cUtilCadena.aPantalla(r("CAMPORESULTADO"))
            pCampoDictamen = _Comunes.cUtilCadena.aPantalla(r("CAMPODICTAMEN"))
            pOrigenDeDatos = Nothing
            pFormularioDefinicion = Nothing
            pVersionActual = Nothing
            Return True
        End Function

        Public ReadOnly Property Id As String
            Get
                Return pId
            End Get
        End Property

        Public ReadOnly Property Nombre As String
            Get
                Return pNombre
            End Get
        End Property

        ''' <summary>
        ''' The rule's title (a word key).
        ''' </summary>
        Public ReadOnly Property Titulo As String
            Get
                Return pTitulo
            End Get
        End Property

        Public ReadOnly Property Tipo As eTipoRegla
            Get
                Return pTipo
            End Get
        End Property

        Public ReadOnly Property Momento As eMomentoDeEjecucion
            Get
                Return pMomento
            End Get
        End Property

        ''' <summary>
        ''' The name of the rule's form.
        ''' </summary>
        Public ReadOnly Property Formulario As String
            Get
                Return pFormulario
            End Get
        End Property

        Public ReadOnly Property CampoResultado As String
            Get
                Return pCampoResultado
            End Get
        End Property

        Public ReadOnly Property CampoDictamen As String
            Get
                Return pCampoDictamen
            End Get
        End Property

        ''' <summary>
        ''' The form's definition (no record), read once.
        ''' </summary>
        Public ReadOnly Property FormularioDefinicion As cReglaFormularioParaCampo
            Get
                If pFormularioDefinicion Is Nothing AndAlso pFormulario <> String.Empty Then
                    Dim f As New cReglaFormularioParaCampo(MiCom)
                    If f.LoadXNombre(pFormulario, Nothing) Then pFormularioDefinicion = f
                End If
                Return pFormularioDefinicion
            End Get
        End Property

        Public ReadOnly Property OrigenDeDatos As cReglaOrigenDatos
            Get
                If pOrigenDeDatos Is Nothing Then pOrigenDeDatos = New cReglaOrigenDatos(MiCom, pTipoOrigen, pFormulario, FormularioDefinicion)
                Return pOrigenDeDatos
            End Get
        End Property

        ''' <summary>
        ''' The version in force (with its conditions), or Nothing when the rule has none.
        ''' </summary>
        Public ReadOnly Property VersionActual As cReglaVersion
            Get
                If pVersionActual Is Nothing Then
                    Dim dt As DataTable = BaseDatos.TablaConTipo("SELECT ID, VERSION FROM REGLAVERSION WHERE IDREGLA = @p0 AND ACTIVA ORDER BY VERSION DESC LIMIT 1", _Comunes.CDebugItem.eTipoCodigo.Calculo, "cRegla.VersionActual", -1, New Object() {CInt(pId)})
                    If dt.Rows.Count = 0 Then Return Nothing
                    pVersionActual = New cReglaVersion(Me, dt.Rows(0)("ID").ToString, CInt(dt.Rows(0)("VERSION")))
                    pVersionActual.CargarCondiciones()
                End If
                Return pVersionActual
            End Get
        End Property

        ''' <summary>
        ''' The field that receives the result, with the value the last condition shown gave.
        ''' </summary>
        Public ReadOnly Property ObjetoResultado As cReglaDato
            Get
                Return pObjetoResultado
            End Get
        End Property

        Public ReadOnly Property ObjetoDictamen As cReglaDato
            Get
                Return pObjetoDictamen
            End Get
        End Property

        ''' <summary>
        ''' Evaluates the rule on the record aIdRegistro of its form. Each condition at the top
        ''' starts a group; an assignment rule stops at the first group whose condition holds, an
        ''' increment rule looks at them all. With aIdHistorial the execution is recorded in that
        ''' step's rule history. Nothing (and aMensaje) on error.
        ''' </summary>
        Public Function Ejecutar(ByVal aIdRegistro As String, ByVal aIdHistorial As String, ByRef aMensaje As String) As cEjecucion
            Dim inicio As Date = Date.Now
            Dim reloj As Stopwatch = Stopwatch.StartNew
            Try
                Dim version As cReglaVersion = VersionActual
                If version Is Nothing Then
                    aMensaje = MiCom.GetWord("¬La regla no tiene una versión activa", Nothing) & " [" & pNombre & "]"
                    Return Nothing
                End If
                Dim f As New cReglaFormularioParaCampo(MiCom)
                If Not f.LoadXNombre(pFormulario, Nothing, True, True, aIdRegistro) Then
                    aMensaje = MiCom.GetWord("¬El formulario no existe", Nothing) & " [" & pFormulario & "]"
                    Return Nothing
                End If

                Dim valorInicial As String = If(pTipo = eTipoRegla.Incremento, cUtilSustituirVariables.ValorDelFormulario(f, pCampoResultado), String.Empty)
                Dim ejecucion As New cEjecucion(Me, valorInicial)
                Dim raiz As XmlElement = ejecucion.Documento.CreateElement("gre")
                ejecucion.Documento.AppendChild(raiz)
                raiz.SetAttribute("momento", CInt(pMomento).ToString)
                raiz.SetAttribute("nombre", pNombre)
                raiz.SetAttribute("fecha", Date.Now.ToString("dd/MM/yyyy HH:mm:ss"))
                raiz.SetAttribute("regla", pTitulo)
                raiz.SetAttribute("respuesta", String.Empty)
                raiz.SetAttribute("tregla", CInt(pTipo).ToString)
                raiz.SetAttribute("ejecmultiple", CInt(pTipoOrigen).ToString)
                raiz.SetAttribute("nres", TituloCampo(pCampoResultado))
                raiz.SetAttribute("ndict", TituloCampo(pCampoDictamen))

                For Each c As cReglaCondicion In version.Condiciones
                    Dim grupo As XmlElement = ejecucion.Documento.CreateElement("grupo")
                    raiz.AppendChild(grupo)
                    If c.Evaluar(f, ejecucion, grupo) AndAlso pTipo = eTipoRegla.Asignacion Then Exit For
                Next
                pObjetoResultado.SetValue(ejecucion.Resultado)
                pObjetoDictamen.SetValue(ejecucion.Dictamen)

                If Not _Comunes.cUtilCadena.IsNull(aIdHistorial) Then Registrar(aIdHistorial, ejecucion)
                Depurar(ejecucion.Documento.OuterXml, "[REGLA " & pNombre & "] [ID=" & aIdRegistro & "] RESULTADO=" & ejecucion.Resultado & " DICTAMEN=" & ejecucion.Dictamen, inicio, reloj, String.Empty)
                Return ejecucion
            Catch ex As Exception
                aMensaje = ex.Message
                Depurar(String.Empty, "[REGLA " & pNombre & "] [ID=" & aIdRegistro & "]", inicio, reloj, ex.Message)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Records an execution in the rule history of the process step aIdHistorial: after the
        ''' step's earlier ones; a sequential rule's from 99999999 on (shown with its name and
        ''' date).
        ''' </summary>
        Private Sub Registrar(ByVal aIdHistorial As String, ByVal aEjecucion As cEjecucion)
            Dim tabla As String = MiCom.DataModel.WF_HISTORIALPROCESO_REGLA
            Dim previas As Integer = CInt(BaseDatos.Escalar("SELECT COUNT(*) FROM " & tabla & " WHERE IDHISTORIAL = @p0", aIdHistorial))
            Dim orden As Integer = If(pMomento = eMomentoDeEjecucion.Secuencial, 99999999, 0) + previas + 1
            BaseDatos.Ejecutar("INSERT INTO " & tabla & " (IDHISTORIAL, ORDEN, IDREGLA, FECHA, XML) VALUES (@p0, @p1, @p2, LOCALTIMESTAMP, @p3)",
                               aIdHistorial, orden, CInt(pId), aEjecucion.Documento.OuterXml)
        End Sub

        Private Function TituloCampo(ByVal aCampo As String) As String
            If String.IsNullOrEmpty(aCampo) Then Return String.Empty
            Dim d As cReglaDato = OrigenDeDatos.DatoXNombre(aCampo)
            Return If(d Is Nothing, aCampo, MiCom.GetWord(d.Titulo, Nothing))
        End Function

        Private Sub Depurar(ByVal aTexto As String, ByVal aInfo As String, ByVal aInicio As Date, ByVal aReloj As Stopwatch, ByVal aError As String)
            If BaseDatos Is Nothing OrElse BaseDatos.debug Is Nothing Then Exit Sub
            BaseDatos.debug.Add(New _Comunes.CDebugItem(_Comunes.CDebugItem.eTipoCodigo.Trazas, aTexto, aInfo, aInicio, CInt(aReloj.ElapsedMilliseconds), aError))
        End Sub

    End Class

End Namespace
