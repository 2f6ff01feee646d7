Imports System.Data
Imports _Comunes

Namespace _Apunte

    ''' <summary>
    ''' The workflow of an activity of kind process (AGENDA.IDCATALOGPROCESO): its kind of process,
    ''' the phase it is in (the pending step of its history, WF_HISTORIALPROCESO), who holds its
    ''' control (WF_PROCESO_CONTROL: the holder and the delegates), and the ways to move it on
    ''' through a branch, take over, delegate or add a delegate. A process without history starts
    ''' in its first phase, under its creator's control.
    ''' </summary>
    Public Class cProceso
        Inherits cClaseBaseConCCom

        Private ReadOnly pAgenda As cAgenda
        Private pCatalogProceso As cCatalogProceso
        Private pFila As DataRow
        Private pHistorial As List(Of cProcesoHistorialApunte)
        Private pControl As DataTable

        Public Sub New(ByVal aAgenda As cAgenda)
            MyBase.New(aAgenda.MiCom)
            pAgenda = aAgenda
        End Sub

        Public ReadOnly Property Agenda As cAgenda
            Get
                Return pAgenda
            End Get
        End Property

        Public ReadOnly Property AgendaId As String
            Get
                Return pAgenda.IdAgenda
            End Get
        End Property

        Private ReadOnly Property MiId As String
            Get
                Return MiCom.MiContratoId.ToString(Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property

        ''' <summary>The kind of process (read once).</summary>
        Public ReadOnly Property CatalogProceso As cCatalogProceso
            Get
                If pCatalogProceso Is Nothing AndAlso Not cUtilCadena.IsNull(AgendaId) Then
                    Dim Id As Object = MiCom.BaseDatos.Escalar("SELECT IDCATALOGPROCESO FROM AGENDA WHERE IDAGENDA = @p0", CInt(AgendaId))
                    Dim C As New cCatalogProceso(MiCom)
                    If Id IsNot Nothing AndAlso C.LoadXId(Id.ToString) Then pCatalogProceso = C
                End If
                Return pCatalogProceso
            End Get
        End Property

        ''' <summary>
        ''' The step the process is in: the pending one, or the last when it has ended. A process
        ''' without history is started here.
        ''' </summary>
        Private Function PasoActual(ByVal aRecargar As Boolean) As DataRow
            If pFila IsNot Nothing AndAlso Not aRecargar Then Return pFila
            pFila = Nothing
            If cUtilCadena.IsNull(AgendaId) OrElse CatalogProceso Is Nothing Then Return Nothing
            Const SQL As String = "SELECT ID, IDCATALOGFASE FROM WF_HISTORIALPROCESO WHERE IDAGENDA = @p0 ORDER BY (FECHAHORA IS NULL) DESC, ID DESC LIMIT 1"
            Dim T As DataTable = MiCom.BaseDatos.Tabla(SQL, CInt(AgendaId))
            If T.Rows.Count = 0 Then
                Dim Inicial As cCatalogProcesoFase = CatalogProceso.Fase(CatalogProceso.IdFaseInicial)
                If Inicial Is Nothing Then Return Nothing
                Dim Creador As Integer = CInt(pAgenda.Creador.IDContrato)
                MiCom.BaseDatos.Ejecutar("INSERT INTO WF_HISTORIALPROCESO (IDAGENDA, IDCATALOGFASE, NIVEL, FECHAHORAINI, IDCONTRATO) VALUES (@p0, @p1, @p2, LOCALTIMESTAMP, @p3)",
                                         CInt(AgendaId), CInt(Inicial.ID), Inicial.Nivel, Creador)
                MiCom.BaseDatos.Ejecutar("INSERT INTO WF_PROCESO_CONTROL (IDAGENDA, IDCONTRATO, DELEGADO) VALUES (@p0, @p1, 0) ON CONFLICT DO NOTHING", CInt(AgendaId), Creador)
                T = MiCom.BaseDatos.Tabla(SQL, CInt(AgendaId))
            End If
            If T.Rows.Count > 0 Then pFila = T.Rows(0)
            Return pFila
        End Function

        ''' <summary>The id of the current step of the history.</summary>
        Public Function IdHistorialActual(Optional ByVal aRecargar As Boolean = False) As String
            Dim F As DataRow = PasoActual(aRecargar)
            If F Is Nothing Then Return String.Empty
            Return F("ID").ToString
        End Function

        ''' <summary>
        ''' The phase the process is in (Nothing when it can't be told); aRecargar reads it again.
        ''' </summary>
        Public Function CatalogFase(Optional ByVal aRecargar As Boolean = False) As cCatalogProcesoFase
            Dim F As DataRow = PasoActual(aRecargar)
            If F Is Nothing Then Return Nothing
            Return CatalogProceso.Fase(F("IDCATALOGFASE").ToString)
        End Function

        Private Function Control(ByVal aRecargar As Boolean) As DataTable
            If pControl Is Nothing OrElse aRecargar Then
                pControl = MiCom.BaseDatos.Tabla("SELECT IDCONTRATO, DELEGADO FROM WF_PROCESO_CONTROL WHERE IDAGENDA = @p0 ORDER BY DELEGADO, FECHA", If(cUtilCadena.IsNull(AgendaId), 0, CInt(AgendaId)))
            End If
            Return pControl
        End Function

        ''' <summary>
        ''' The contract ids of who holds the control of the current phase: its holder and the
        ''' delegates (none when the process has ended).
        ''' </summary>
        Public Function ContratosFaseActual(Optional ByVal aRecargar As Boolean = False) As List(Of String)
            Dim L As New List(Of String)
            Dim Fase As cCatalogProcesoFase = CatalogFase(aRecargar)
            If Fase Is Nothing OrElse Fase.EsFinal Then Return L
            For Each R As DataRow In Control(aRecargar).Rows
                L.Add(R("IDCONTRATO").ToString)
            Next
            Return L
        End Function

        Private ReadOnly Property SoyTitular As Boolean
            Get
                For Each R As DataRow In Control(False).Rows
                    If R("IDCONTRATO").ToString = MiId AndAlso CInt(R("DELEGADO")) = 0 Then Return True
                Next
                Return False
            End Get
        End Property

        Private ReadOnly Property Finalizado As Boolean
            Get
                Dim Fase As cCatalogProcesoFase = CatalogFase(False)
                Return Fase Is Nothing OrElse Fase.EsFinal
            End Get
        End Property

        ''' <summary>The holder of the control (or a super administrator) may hand it over.</summary>
        Public ReadOnly Property ElUsuarioActualPuedeDelegar As Boolean
            Get
                If Finalizado Then Return False
                Return SoyTitular OrElse MiCom.SUPERADMINISTRADOR
            End Get
        End Property

        ''' <summary>Who holds the control (or a super administrator) may add a delegate.</summary>
        Public ReadOnly Property ElUsuarioActualPuedeAniadirDelegado As Boolean
            Get
                If Finalizado Then Return False
                Return ContratosFaseActual(False).Contains(MiId) OrElse MiCom.SUPERADMINISTRADOR
            End Get
        End Property

        ''' <summary>
        ''' A participant who does not hold the control may take it over with the process's
        ''' button of that kind (aBoton) while the process goes on.
        ''' </summary>
        Public Function ElUsuarioActualPuedeAsumir(ByVal aBoton As cCatalogProcesoBoton) As Boolean
            If aBoton Is Nothing OrElse Not aBoton.Visible OrElse Finalizado Then Return False
            If ContratosFaseActual(False).Contains(MiId) Then Return False
            Return pAgenda.Participantes(False).Contains(MiId) OrElse MiCom.SUPERADMINISTRADOR
        End Function

        ''' <summary>
        ''' Makes aIdContrato take part in the activity when it does not yet.
        ''' </summary>
        Private Sub AsegurarParticipante(ByVal aIdContrato As String)
            MiCom.BaseDatos.Ejecutar("INSERT INTO AGENDA_TRABAJO (IDAGENDA, IDCONTRATO, MODO, MINUTOS, VISTO, MARCA, CONFIRMADO, IDCONTRATOINCORPORA, FINCORPORA) " _
                & "VALUES (@p0, @p1, @p2, 0, 0, 0, -1, @p3, LOCALTIMESTAMP) ON CONFLICT (IDAGENDA, IDCONTRATO) DO NOTHING",
                CInt(AgendaId), CInt(aIdContrato), CInt(eModoAgenda.Normal), CInt(MiId))
        End Sub

        Private Sub PonerTitular(ByVal aIdContrato As String)
            MiCom.BaseDatos.Ejecutar("DELETE FROM WF_PROCESO_CONTROL WHERE IDAGENDA = @p0", CInt(AgendaId))
            MiCom.BaseDatos.Ejecutar("INSERT INTO WF_PROCESO_CONTROL (IDAGENDA, IDCONTRATO, DELEGADO) VALUES (@p0, @p1, 0)", CInt(AgendaId), CInt(aIdContrato))
            MiCom.BaseDatos.Ejecutar("UPDATE WF_HISTORIALPROCESO SET IDCONTRATO = @p1 WHERE ID = @p0", CInt(IdHistorialActual(True)), CInt(aIdContrato))
            AsegurarParticipante(aIdContrato)
            pControl = Nothing
            pHistorial = Nothing
        End Sub

        ''' <summary>
        ''' aIdContrato as the contract to take the control of the process; Nothing with aMensaje
        ''' when it is no contract or the process has finished.
        ''' </summary>
        Private Function ContratoValido(ByVal aIdContrato As Object, ByRef aMensaje As String) As String
            Dim Id As Integer
            If Not Integer.TryParse(Convert.ToString(aIdContrato).Trim, Id) Then
                aMensaje = "¬No existe"
                Return Nothing
            End If
            If Finalizado Then
                aMensaje = "¬proceso finalizado"
                Return Nothing
            End If
            Return Id.ToString
        End Function

        ''' <summary>
        ''' aIdContrato (the current user) takes over the control of the current phase; aMensaje
        ''' is recorded as their answer in the activity.
        ''' </summary>
        Public Function AsumirControlDelProceso(ByVal aIdContrato As String, ByVal aMensaje As String) As Boolean
            Dim Err As String = String.Empty
            Dim Id As String = ContratoValido(aIdContrato, Err)
            If Id Is Nothing Then Return False
            PonerTitular(Id)
            If Not cUtilCadena.IsNull(aMensaje) Then pAgenda.AddRespuesta(aMensaje, True, False)
            pAgenda.Participantes(True)
            Return True
        End Function

        ''' <summary>
        ''' aIdContratoActual hands the control of the current phase over to aIdContratoNuevo, who
        ''' takes part in the activity from then on. False with aMensaje when it can't.
        ''' </summary>
        Public Function DelegarControlDelProceso(ByVal aIdContratoActual As String, ByVal aIdContratoNuevo As Object, ByRef aMensaje As String) As Boolean
            Dim Id As String = ContratoValido(aIdContratoNuevo, aMensaje)
            If Id Is Nothing Then Return False
            If Id = aIdContratoActual Then
                aMensaje = "¬El usuario ya tiene el control del proceso"
                Return False
            End If
            PonerTitular(Id)
            pAgenda.CambiarANoVistoRestoDeParticipantes(True, False, True)
            pAgenda.Participantes(True)
            Return True
        End Function

        ''' <summary>
        ''' aIdContratoActual adds aIdContratoNuevo as a delegate: they share the control of the
        ''' current phase. False with aMensaje when it can't.
        ''' </summary>
        Public Function AniadirDelegadoControlDelProceso(ByVal aIdContratoActual As String, ByVal aIdContratoNuevo As Object, ByRef aMensaje As String) As Boolean
            Dim Id As String = ContratoValido(aIdContratoNuevo, aMensaje)
            If Id Is Nothing Then Return False
            If ContratosFaseActual(True).Contains(Id) Then
                aMensaje = "¬El usuario ya tiene el control del proceso"
                Return False
            End If
            MiCom.BaseDatos.Ejecutar("INSERT INTO WF_PROCESO_CONTROL (IDAGENDA, IDCONTRATO, DELEGADO) VALUES (@p0, @p1, 1)", CInt(AgendaId), CInt(Id))
            AsegurarParticipante(Id)
            pControl = Nothing
            pAgenda.Participantes(True)
            Return True
        End Function

        ''' <summary>
        ''' The history of the process, oldest step first (read once unless aRecargar).
        ''' </summary>
        Public Function HistorialProceso(ByVal aRecargar As Boolean) As List(Of cProcesoHistorialApunte)
            If pHistorial Is Nothing OrElse aRecargar Then
                PasoActual(aRecargar)
                Dim L As New List(Of cProcesoHistorialApunte)
                If Not cUtilCadena.IsNull(AgendaId) Then
                    Dim T As DataTable = MiCom.BaseDatos.Tabla("SELECT h.ID, h.IDCATALOGFASE, h.NIVEL, h.FECHAHORAINI, h.FECHAHORA, h.IDCATALOGRESPUESTA, h.RESPUESTA, h.IDCONTRATO, " _
                        & "f.NOMBRE AS NBFASE, f.ESFINAL, f.ROL, r.NOMBRE AS NBRESPUESTA, e.NOMBRE, e.APELLIDOS, " _
                        & "(SELECT COUNT(*) FROM WF_HISTORIALPROCESO_REGLA x WHERE x.IDHISTORIAL = CAST(h.ID AS varchar)) AS CONTREGLAS " _
                        & "FROM WF_HISTORIALPROCESO h JOIN WF_CATALOGFASE f ON f.ID = h.IDCATALOGFASE " _
                        & "LEFT JOIN WF_CATALOGRESPUESTA r ON r.ID = h.IDCATALOGRESPUESTA LEFT JOIN VW_EMPLEADO e ON e.IDCONTRATO = h.IDCONTRATO " _
                        & "WHERE h.IDAGENDA = @p0 ORDER BY h.ID", CInt(AgendaId))
                    For Each R As DataRow In T.Rows
                        L.Add(New cProcesoHistorialApunte(R))
                    Next
                End If
                pHistorial = L
            End If
            Return pHistorial
        End Function

        Private Function Traza(ByVal aQue As String) As String
            Return "[PROCESO " & AgendaId & "] " & aQue
        End Function

        ''' <summary>
        ''' Moves the process on through branch aIdBifurcacion of its current phase, with the
        ''' written answer aRespuesta, for the current user, who must hold its control. As asked it
        ''' checks the branch (visible, its validation), the answer (when the branch needs one) and
        ''' the phase's form (complete); then it closes the step, opens the one of the next phase
        ''' (whose responsible, else the user, takes the control; a final phase ends the process),
        ''' records the answer, runs the rules of the phase's form on advancing and, with
        ''' aEjecutarAccion, the actions of the branch and of the new phase (on aPagina, or as a
        ''' web service would). Answers the new phase, or Nothing with MensajeError.
        ''' </summary>
        Public Function AvanzarProceso(ByVal aIdBifurcacion As String, ByVal aRespuesta As String, ByVal aValidarFormulario As Boolean, ByVal aValidarBifurcacion As Boolean,
                                       ByVal aValidarRespuesta As Boolean, ByVal aEjecutarAccion As Boolean, ByVal aDesdeWebService As Boolean,
                                       ByVal aPagina As System.Web.UI.Page, ByRef MensajeError As String) As cCatalogProcesoFase
            Dim Fase As cCatalogProcesoFase = CatalogFase(True)
            If Fase Is Nothing Then
                MensajeError &= MiCom.GetWord("¬No se ha podido determinar la fase actual del proceso")
                Return Nothing
            End If
            If Fase.EsFinal Then
                MensajeError &= MiCom.GetWord("¬proceso finalizado")
                Return Nothing
            End If
            If Not ContratosFaseActual(True).Contains(MiId) Then
                MensajeError &= MiCom.GetWord("¬El usuario no tiene el control del proceso")
                Return Nothing
            End If
            If cUtilCadena.IsNull(aIdBifurcacion) OrElse Not Fase.Bifurcaciones.Contains(aIdBifurcacion.Trim) Then
                MensajeError &= MiCom.GetWord("¬La bifurcación no existe en la fase actual") & " (" & aIdBifurcacion & ")"
                Return Nothing
            End If
            Dim Bif As cCatalogProcesoRespuesta = CType(Fase.Bifurcaciones(aIdBifurcacion.Trim), cCatalogProcesoRespuesta)
            Dim FormularioFase As cCatalogFormulario = Fase.Formulario

            If aValidarBifurcacion Then
                If Not Bif.Visible Then
                    MensajeError &= MiCom.GetWord("¬El recurso al que intenta acceder no se encuentra o está deshabilitado")
                    Return Nothing
                End If
                If Not cUtilCadena.IsNull(Bif.CalculoValidar) Then
                    Dim V As New cCalculo_ValidacionDeEtiqueta(MiCom, Bif.CalculoValidar)
                    Dim ErrCalc As String = String.Empty
                    V.ActualizarResultadoCalculo(pAgenda, CatalogProceso, FormularioFase, ErrCalc, CDebugItem.eTipoCodigo.Calculo, Traza("Validar bifurcación " & Bif.Id))
                    If Not cUtilCadena.IsNull(ErrCalc) Then
                        MensajeError &= ErrCalc
                        Return Nothing
                    End If
                    If Not V.ResultadoValidacion.Valido Then
                        MensajeError &= MiCom.GetWord(V.ResultadoValidacion.MensajeValidador)
                        Return Nothing
                    End If
                End If
            End If
            If aValidarRespuesta AndAlso Bif.PedirRespuesta AndAlso cUtilCadena.IsNull(aRespuesta) Then
                MensajeError &= MiCom.GetWord("¬Falta la respuesta")
                Return Nothing
            End If
            If aValidarFormulario AndAlso Bif.ValidarFormulario AndAlso FormularioFase IsNot Nothing AndAlso Not Fase.FormularioXParaLaFaseEnSoloLectura Then
                Dim Msj As String = String.Empty
                If Not FormularioFase.CargarEstructuraFormulario() OrElse Not FormularioFase.CargarDatosDelformularioXId(AgendaId) Then
                    MensajeError &= MiCom.GetWord("¬Error al cargar los datos del formulario")
                    Return Nothing
                End If
                If Not FormularioFase.ComprobarSiFormularioEstaCompleto(Msj, False) Then
                    MensajeError &= If(cUtilCadena.IsNull(Msj), MiCom.GetWord("¬El formulario no está completo"), Msj)
                    Return Nothing
                End If
            End If

            Dim Destino As cCatalogProcesoFase = CatalogProceso.Fase(Bif.IdFaseDestino)
            If Destino Is Nothing Then
                MensajeError &= MiCom.GetWord("¬La bifurcación no lleva a ninguna fase") & " (" & Bif.Id & ")"
                Return Nothing
            End If

            Dim IdPaso As String = IdHistorialActual(False)
            Dim Responsable As String = If(cUtilCadena.IsNull(Destino.IdContratoResponsable), MiId, Destino.IdContratoResponsable)
            Dim BD As cbasedatos = MiCom.BaseDatos
            Try
                BD.begintransaction()
                BD.Ejecutar("UPDATE WF_HISTORIALPROCESO SET FECHAHORA = LOCALTIMESTAMP, IDCATALOGRESPUESTA = @p1, RESPUESTA = @p2, IDCONTRATO = @p3 WHERE ID = @p0",
                            CInt(IdPaso), CInt(Bif.Id), If(cUtilCadena.IsNull(aRespuesta), Nothing, aRespuesta), CInt(MiId))
                BD.Ejecutar("INSERT INTO WF_HISTORIALPROCESO (IDAGENDA, IDCATALOGFASE, NIVEL, FECHAHORAINI, FECHAHORA, IDCONTRATO) " _
                            & "VALUES (@p0, @p1, @p2, LOCALTIMESTAMP, CASE WHEN @p3 THEN LOCALTIMESTAMP END, @p4)",
                            CInt(AgendaId), CInt(Destino.ID), Destino.Nivel, Destino.EsFinal, CInt(Responsable))
                BD.Ejecutar("DELETE FROM WF_PROCESO_CONTROL WHERE IDAGENDA = @p0", CInt(AgendaId))
                If Destino.EsFinal Then
                    BD.Ejecutar("UPDATE AGENDA SET FECHAHORAFINAL = LOCALTIMESTAMP WHERE IDAGENDA = @p0", CInt(AgendaId))
                Else
                    BD.Ejecutar("INSERT INTO WF_PROCESO_CONTROL (IDAGENDA, IDCONTRATO, DELEGADO) VALUES (@p0, @p1, 0)", CInt(AgendaId), CInt(Responsable))
                    AsegurarParticipante(Responsable)
                End If
                BD.committransaction()
            Catch ex As Exception
                BD.rollbacktransaction()
                MensajeError &= ex.Message
                TrataError(ex, "AvanzarProceso", aIdBifurcacion)
                Return Nothing
            End Try
            pFila = Nothing
            pControl = Nothing
            pHistorial = Nothing

            If cUtilCadena.IsNull(aRespuesta) Then
                pAgenda.CambiarANoVistoRestoDeParticipantes(True, False, True)
                pAgenda.Actualizar_FechaDeActualizacion()
            Else
                pAgenda.AddRespuesta(aRespuesta, True, False)
            End If
            pAgenda.Participantes(True)
            cAuditoria.LogAudit_Proceso_(MiCom, Me, cAuditoria.eAuditoriaAccion.Modificacion, Fase.Texto & " -> " & Destino.Texto, FormularioFase, Bif.Id)

            If MiCom.Habilitado("CONFIG_PROCESO_MOTOR_DE_REGLAS") AndAlso Fase.NombreFormulario <> String.Empty Then
                For Each R As DataRow In BD.Tabla("SELECT ID FROM REGLA WHERE MOMENTO = @p0 AND FORMULARIO = @p1 ORDER BY ID", CInt(cRegla.eMomentoDeEjecucion.AlAvanzarFase), Fase.NombreFormulario).Rows
                    Dim Regla As New cRegla(MiCom)
                    Dim ErrRegla As String = String.Empty
                    If Regla.Load(R("ID").ToString) Then Regla.Ejecutar(AgendaId, IdPaso, ErrRegla)
                    If Not cUtilCadena.IsNull(ErrRegla) Then MensajeError &= ErrRegla
                Next
            End If

            If aEjecutarAccion Then
                EjecutarAccion(Bif.CalculoAccion, FormularioFase, aPagina, Traza("Bifurcación " & Bif.Id), MensajeError)
                EjecutarAccion(Destino.CalculoAccion, Destino.Formulario, aPagina, Traza("Fase " & Destino.ID), MensajeError)
            End If
            Return Destino
        End Function

        ''' <summary>
        ''' Runs calculation aCalculo and its result functions: on page aPagina, or, from a web
        ''' service, those that need no page.
        ''' </summary>
        Private Sub EjecutarAccion(ByVal aCalculo As String, ByVal aFormulario As cCatalogFormulario, ByVal aPagina As System.Web.UI.Page, ByVal aTraza As String, ByRef MensajeError As String)
            If cUtilCadena.IsNull(aCalculo) Then Exit Sub
            Dim C As New cCalculo_ConFuncionesComoResultados(MiCom, aCalculo)
            Dim Msj As String = String.Empty
            C.ActualizarResultadoCalculo(pAgenda, CatalogProceso, aFormulario, Msj, CDebugItem.eTipoCodigo.Calculo, aTraza)
            If Not cUtilCadena.IsNull(Msj) Then
                MensajeError &= Msj
                Exit Sub
            End If
            If Not C.ContieneFunciones Then Exit Sub
            Dim E As cEjecutorDeFuncionesResultado
            If aPagina IsNot Nothing Then
                E = New cEjecutorDeFuncionesResultado_En_WFProceso_Al_AvanzarFase(MiCom, aPagina, pAgenda, False)
            Else
                E = New cEjecutorDeFuncionesResultado(MiCom, MiCom.RutaFicherosTemporales)
            End If
            E.EjecutarFuncionesResultado(C.FuncionesResultadoCalculo, Msj)
            If Not cUtilCadena.IsNull(Msj) Then MensajeError &= Msj
        End Sub

    End Class

End Namespace
