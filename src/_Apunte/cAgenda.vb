Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' An activity of the agenda (AGENDA): a task, visit, meeting, incident, holiday or process,
    ''' with its creator, its participants (AGENDA_TRABAJO) and their answers
    ''' (AGENDA_RESPUESTA) and requests for answers (AGENDA_SOLICITUDRESPUESTA), its client and
    ''' project, and its documents (AGENDA_ARCHIVO). Participants, documents and requests are read
    ''' once and kept; the current user's own participation is ParticipanteActual.
    ''' </summary>
    <Serializable()>
    Public Class cAgenda

        Private Const SQL_AGENDA As String = "SELECT a.IdAgenda, a.Tipo, a.Fecha, a.Hora, a.DuracionEstimada, a.Asunto, a.Descripcion, a.IdCreador, a.FNew, a.FAct, " _
            & "a.IdCliente, cl.RazonSocial AS NbCliente, a.IdProyecto, p.Nombre AS NbProyecto, a.Anulada, a.NbFormulario " _
            & "FROM AGENDA a LEFT JOIN CLIENTE cl ON cl.IdCliente = a.IdCliente LEFT JOIN PROYECTO p ON p.IdProyecto = a.IdProyecto "

        Private Const SQL_PARTICIPANTES As String = "SELECT t.IdContrato, t.Modo, t.Minutos, t.Visto, t.Marca, t.Confirmado, t.FUltAcc, t.IdContratoIncorpora, t.FIncorpora, " _
            & "e.Nombre, e.Apellidos, q.Nombre AS NbIncorpora, q.Apellidos AS ApellIncorpora " _
            & "FROM AGENDA_TRABAJO t LEFT JOIN VW_EMPLEADO e ON e.IdContrato = t.IdContrato LEFT JOIN VW_EMPLEADO q ON q.IdContrato = t.IdContratoIncorpora " _
            & "WHERE t.IdAgenda = @p0 ORDER BY e.Apellidos, e.Nombre, t.IdContrato"

        ''' <summary>
        ''' One busy slot of a participant on the day asked for, with where it starts and how much
        ''' of that day it takes, in percent of the 24 hours.
        ''' </summary>
        <Serializable()>
        Public Class cActividadHorario
            Private ReadOnly pAgenda As String
            Private ReadOnly pTipo As eCatalogAgenda
            Private ReadOnly pDia As Date

            Public Property FechaHoraInicio As _Comunes.cCIBFecha
            Public Property FechaHoraFin As _Comunes.cCIBFecha

            Friend Sub New(ByVal aAgenda As String, ByVal aTipo As eCatalogAgenda, ByVal aInicio As Date, ByVal aFin As Date, ByVal aDia As Date)
                pAgenda = aAgenda
                pTipo = aTipo
                FechaHoraInicio = pFechaCIB(aInicio)
                FechaHoraFin = pFechaCIB(aFin)
                pDia = aDia
            End Sub

            ''' <summary>The subject of the activity that fills the slot.</summary>
            Public ReadOnly Property Agenda As String
                Get
                    Return pAgenda
                End Get
            End Property

            Public ReadOnly Property Tipo As eCatalogAgenda
                Get
                    Return pTipo
                End Get
            End Property

            Public ReadOnly Property SonVacaciones As Boolean
                Get
                    Return pTipo = eCatalogAgenda.Vacaciones
                End Get
            End Property

            ''' <summary>Where the slot starts on the day, from the start it holds now.</summary>
            Public ReadOnly Property PercentIni As Double
                Get
                    Return (pDesde() - pDia).TotalMinutes / 1440 * 100
                End Get
            End Property

            Public ReadOnly Property PercentDay As Double
                Get
                    Dim Hasta As Date = If(FechaHoraFin.Fecha < pDia.AddDays(1), FechaHoraFin.Fecha, pDia.AddDays(1))
                    Return Math.Max(0, (Hasta - pDesde()).TotalMinutes) / 1440 * 100
                End Get
            End Property

            Private Function pDesde() As Date
                Return If(FechaHoraInicio.Fecha > pDia, FechaHoraInicio.Fecha, pDia)
            End Function
        End Class

        <NonSerialized()> Private ReadOnly pCom As cComunArea
        Private pIdAgenda As String = String.Empty
        Private pTipo As eCatalogAgenda
        Private pFecha As _Comunes.cCIBFecha
        Private pHora As _Comunes.cCIBFecha
        Private pDuracionEstimada As Double
        Private pAsunto As String = String.Empty
        Private pDescripcion As String = String.Empty
        Private pIdCreador As String = String.Empty
        Private pFNew As Object
        Private pFUltAcc As Object
        Private pIdCliente As String = String.Empty
        Private pNbCliente As String = String.Empty
        Private pIdProyecto As String = String.Empty
        Private pNbProyecto As String = String.Empty
        Private pAnulada As Boolean
        Private pNbFormulario As String = String.Empty
        Private pUltimoError As String = String.Empty

        Private pCreador As cEmpleadoBase
        Private pParticipantes As Collection
        Private pParticipanteAjeno As cAgendaTrabajo
        Private pArchivos As Collection
        Private pSolicitudes As Collection
        Private pProceso As cProceso
        Private pFormulario As cCatalogFormulario
        Private pCatalogo As cCatalogAgenda

        Public Sub New(ByVal aCom As cComunArea)
            pCom = aCom
        End Sub

        Private Shared Function pFechaCIB(ByVal aValor As Object) As _Comunes.cCIBFecha
            If aValor IsNot Nothing AndAlso IsDBNull(aValor) Then aValor = Nothing
            Return New _Comunes.cCIBFecha(aValor)
        End Function

        Private Shared Function pTexto(ByVal aValor As Object) As String
            If aValor Is Nothing OrElse IsDBNull(aValor) Then Return String.Empty
            Return Convert.ToString(aValor).Trim
        End Function

        Public Function MiCom() As cComunArea
            Return pCom
        End Function

        Private ReadOnly Property MiId As String
            Get
                Return CStr(pCom.MiContratoId)
            End Get
        End Property

        ''' <summary>
        ''' Reads activity aIdAgenda; what was read of another activity before is dropped. On
        ''' False, UltimoError says why.
        ''' </summary>
        Public Function LoadXId(ByVal aIdAgenda As String) As Boolean
            Try
                pUltimoError = String.Empty
                Dim Id As Integer
                If Not Integer.TryParse(Convert.ToString(aIdAgenda).Trim, Id) Then
                    pUltimoError = pCom.GetWord("¬No existe la actividad", Nothing) & " (" & aIdAgenda & ")"
                    Return False
                End If
                Dim dt As DataTable = pCom.BaseDatos.Tabla(SQL_AGENDA & "WHERE a.IdAgenda = @p0", Id)
                If dt.Rows.Count = 0 Then
                    pUltimoError = pCom.GetWord("¬No existe la actividad", Nothing) & " (" & aIdAgenda & ")"
                    Return False
                End If
                With dt.Rows(0)
                    pIdAgenda = Convert.ToString(.Item("IdAgenda"))
                    pTipo = CType(CInt(.Item("Tipo")), eCatalogAgenda)
                    pFecha = pFechaCIB(.Item("Fecha"))
                    pHora = pFechaCIB(.Item("Hora"))
                    pDuracionEstimada = If(IsDBNull(.Item("DuracionEstimada")), 0, CDbl(.Item("DuracionEstimada")))
                    pAsunto = pTexto(.Item("Asunto"))
                    pDescripcion = pTexto(.Item("Descripcion"))
                    pIdCreador = pTexto(.Item("IdCreador"))
                    pFNew = If(IsDBNull(.Item("FNew")), Nothing, .Item("FNew"))
                    pIdCliente = pTexto(.Item("IdCliente"))
                    pNbCliente = pTexto(.Item("NbCliente"))
                    pIdProyecto = pTexto(.Item("IdProyecto"))
                    pNbProyecto = pTexto(.Item("NbProyecto"))
                    pAnulada = Not IsDBNull(.Item("Anulada")) AndAlso CInt(.Item("Anulada")) <> 0
                    pNbFormulario = pTexto(.Item("NbFormulario"))
                End With
                pFUltAcc = pCom.BaseDatos.Now()
                pCreador = Nothing
                pParticipantes = Nothing
                pParticipanteAjeno = Nothing
                pArchivos = Nothing
                pSolicitudes = Nothing
                pProceso = Nothing
                pFormulario = Nothing
                Return True
            Catch ex As Exception
                pUltimoError = ex.Message
                pCom.TrataError(ex.Message, "cAgenda.LoadXId", aIdAgenda, False)
                Return False
            End Try
        End Function

#Region "Datos de la actividad"

        ''' <summary>The id, empty while the activity is not stored yet.</summary>
        Public ReadOnly Property IdAgenda As String
            Get
                Return pIdAgenda
            End Get
        End Property

        Public ReadOnly Property Tipo As eCatalogAgenda
            Get
                Return pTipo
            End Get
        End Property

        Public ReadOnly Property EsProceso As Boolean
            Get
                Return pTipo = eCatalogAgenda.Proceso
            End Get
        End Property

        Public ReadOnly Property UltimoError As String
            Get
                Return pUltimoError
            End Get
        End Property

        Friend ReadOnly Property Anulada As Boolean
            Get
                Return pAnulada
            End Get
        End Property

        ''' <summary>The day of the activity (system time zone).</summary>
        Public Property Fecha As _Comunes.cCIBFecha
            Get
                If pFecha Is Nothing Then pFecha = pFechaCIB(Nothing)
                Return pFecha
            End Get
            Set(ByVal value As _Comunes.cCIBFecha)
                pFecha = value
            End Set
        End Property

        ''' <summary>The time of the activity, in the time part of its date.</summary>
        Public Property Hora As _Comunes.cCIBFecha
            Get
                If pHora Is Nothing Then pHora = pFechaCIB(Nothing)
                Return pHora
            End Get
            Set(ByVal value As _Comunes.cCIBFecha)
                pHora = value
            End Set
        End Property

        ''' <summary>Expected length, in minutes.</summary>
        Public Property DuracionEstimada As Double
            Get
                Return pDuracionEstimada
            End Get
            Set(ByVal value As Double)
                pDuracionEstimada = value
            End Set
        End Property

        ''' <summary>
        ''' What the activity is about: its subject, or its description when it has no subject.
        ''' </summary>
        Public ReadOnly Property Descripcion_ As String
            Get
                If pAsunto <> String.Empty Then Return pAsunto
                Return pDescripcion
            End Get
        End Property

        ''' <summary>When the activity was created.</summary>
        Public ReadOnly Property FNew As _Comunes.cCIBFecha
            Get
                Return pFechaCIB(pFNew)
            End Get
        End Property

        ''' <summary>This access: the time at which the activity was read.</summary>
        Public ReadOnly Property FUltAcc As _Comunes.cCIBFecha
            Get
                Return pFechaCIB(pFUltAcc)
            End Get
        End Property

        Public Property IdCliente As String
            Get
                Return pIdCliente
            End Get
            Set(ByVal value As String)
                pIdCliente = If(value, String.Empty).Trim
                pNbCliente = String.Empty
                If pIdCliente <> String.Empty Then
                    Dim C As New cCliente(pCom)
                    If C.LoadXId(pIdCliente) Then pNbCliente = C.RazonSocial
                End If
            End Set
        End Property

        Public ReadOnly Property NbCliente As String
            Get
                Return pNbCliente
            End Get
        End Property

        ''' <summary>
        ''' The project; choosing one also takes its client.
        ''' </summary>
        Public Property IdProyecto As String
            Get
                Return pIdProyecto
            End Get
            Set(ByVal value As String)
                pIdProyecto = If(value, String.Empty).Trim
                pNbProyecto = String.Empty
                If pIdProyecto <> String.Empty Then
                    Dim P As New cProyecto(pCom)
                    If P.LoadXId(pIdProyecto) Then
                        pNbProyecto = P.Nombre
                        If P.IdCliente <> String.Empty Then
                            pIdCliente = P.IdCliente
                            pNbCliente = P.NBClienteParaListaRapida
                        End If
                    End If
                End If
            End Set
        End Property

        Public ReadOnly Property NBProyecto As String
            Get
                Return pNbProyecto
            End Get
        End Property

        ''' <summary>
        ''' Who created the activity (the current user while it is not stored yet).
        ''' </summary>
        Public ReadOnly Property Creador As cEmpleadoBase
            Get
                If pCreador Is Nothing Then
                    If pIdCreador = String.Empty Then
                        pCreador = pCom.MiEmpleadoObject
                    Else
                        Dim E As New cEmpleado(pCom)
                        E.LoadXContrato(pIdCreador)
                        pCreador = E
                    End If
                    If pCreador Is Nothing Then pCreador = New cEmpleado(pCom)
                End If
                Return pCreador
            End Get
        End Property

        Private ReadOnly Property IdCreador As String
            Get
                If pIdCreador = String.Empty Then Return MiId
                Return pIdCreador
            End Get
        End Property

        ''' <summary>
        ''' The form of an activity that has one (AGENDA.NbFormulario), read by its name.
        ''' </summary>
        Public ReadOnly Property Formulario As cCatalogFormulario
            Get
                If pFormulario Is Nothing AndAlso pNbFormulario <> String.Empty Then
                    Dim F As New cCatalogFormulario(pCom)
                    If F.LoadXNombre(pNbFormulario, Nothing) Then pFormulario = F
                End If
                Return pFormulario
            End Get
        End Property

        ''' <summary>
        ''' The workflow of a process activity; Nothing for any other kind.
        ''' </summary>
        Public ReadOnly Property Proceso As cProceso
            Get
                If Not EsProceso Then Return Nothing
                If pProceso Is Nothing Then pProceso = New cProceso(Me)
                Return pProceso
            End Get
        End Property

        ''' <summary>
        ''' Stamps the activity as changed now.
        ''' </summary>
        Public Sub Actualizar_FechaDeActualizacion()
            If pIdAgenda = String.Empty Then Exit Sub
            pCom.BaseDatos.Ejecutar("UPDATE AGENDA SET FAct = LOCALTIMESTAMP WHERE IdAgenda = @p0", CInt(pIdAgenda))
        End Sub

#End Region

#Region "Estado"

        ''' <summary>
        ''' The state of the activity for the current user.
        ''' </summary>
        Public ReadOnly Property EstadoActividad As eEstadoActividad
            Get
                If pAnulada Then Return eEstadoActividad.Anulada
                Return ParticipanteActual.Estado
            End Get
        End Property

        ''' <summary>
        ''' The states the current user can choose for the activity, with their words: pending
        ''' and finished, and informative when they may change their own mode (or it already is).
        ''' A cancelled activity, or one the user does not take part in, offers only its state.
        ''' </summary>
        Public ReadOnly Property ListaDe_EstadosActividad As Dictionary(Of eEstadoActividad, String)
            Get
                Dim Lista As New Dictionary(Of eEstadoActividad, String)
                Dim Actual As eEstadoActividad = EstadoActividad
                If pAnulada OrElse Not Participantes(False).Contains(MiId) Then
                    Lista.Add(Actual, strXEstadoActividad(Actual))
                    Return Lista
                End If
                Lista.Add(eEstadoActividad.Pendiente, strXEstadoActividad(eEstadoActividad.Pendiente))
                Lista.Add(eEstadoActividad.Finalizada, strXEstadoActividad(eEstadoActividad.Finalizada))
                If Actual = eEstadoActividad.Informativa OrElse PuedoModificarAlParticipante(ParticipanteActual) Then
                    Lista.Add(eEstadoActividad.Informativa, strXEstadoActividad(eEstadoActividad.Informativa))
                End If
                Return Lista
            End Get
        End Property

        ''' <summary>The word (to translate) of a state.</summary>
        Public Shared Function strXEstadoActividad(ByVal aEstado As eEstadoActividad) As String
            Select Case aEstado
                Case eEstadoActividad.Finalizada : Return "¬Finalizada"
                Case eEstadoActividad.Informativa : Return "¬Informativa"
                Case eEstadoActividad.Anulada : Return "¬Anulada"
                Case Else : Return "¬Pendiente"
            End Select
        End Function

        ''' <summary>The icon id of a state.</summary>
        Public Shared Function IcoXEstadoActividad(ByVal aEstado As eEstadoActividad) As String
            Select Case aEstado
                Case eEstadoActividad.Finalizada : Return "actividad_estado_finalizada"
                Case eEstadoActividad.Informativa : Return "actividad_estado_informativa"
                Case eEstadoActividad.Anulada : Return "actividad_estado_anulada"
                Case Else : Return "actividad_estado_pendiente"
            End Select
        End Function

        ''' <summary>
        ''' The current user's follow-up mark on the activity.
        ''' </summary>
        Public Property Marca As Boolean
            Get
                Return ParticipanteActual.Marca
            End Get
            Set(ByVal value As Boolean)
                ParticipanteActual.Marca = value
            End Set
        End Property

        ''' <summary>
        ''' Stores the follow-up mark (a nonzero number or True sets it) of the current user on
        ''' activity aIdAgenda. False when the user does not take part in it.
        ''' </summary>
        Public Shared Function CambiarMarcaSeguimiento(ByVal aIdAgenda As String, ByVal aMarca As Object, ByVal aCom As cComunArea) As Boolean
            Dim Id As Integer
            If Not Integer.TryParse(Convert.ToString(aIdAgenda).Trim, Id) Then Return False
            Dim n As Integer = aCom.BaseDatos.Ejecutar("UPDATE AGENDA_TRABAJO SET Marca = @p0 WHERE IdAgenda = @p1 AND IdContrato = @p2",
                If(CBool(aMarca), 1, 0), Id, CInt(aCom.MiContratoId))
            Return n > 0
        End Function

        ''' <summary>
        ''' Records that the current user has seen activity aIdAgenda now (nothing to record when
        ''' they do not take part in it).
        ''' </summary>
        Public Shared Function CambiarVisto(ByVal aIdAgenda As String, ByVal aCom As cComunArea) As Boolean
            Dim Id As Integer
            If Not Integer.TryParse(Convert.ToString(aIdAgenda).Trim, Id) Then Return False
            aCom.BaseDatos.Ejecutar("UPDATE AGENDA_TRABAJO SET Visto = 1, FUltAcc = LOCALTIMESTAMP WHERE IdAgenda = @p0 AND IdContrato = @p1", Id, CInt(aCom.MiContratoId))
            Return True
        End Function

#End Region

#Region "Participantes"

        ''' <summary>
        ''' The participants, keyed by contract id and sorted by surnames; read once unless
        ''' aRecargar. Those added and not yet stored are kept here too.
        ''' </summary>
        Public Function Participantes(Optional ByVal aRecargar As Boolean = False) As Collection
            If pParticipantes Is Nothing OrElse aRecargar Then
                Dim Lista As New Collection
                If pIdAgenda <> String.Empty Then
                    For Each Fila As DataRow In pCom.BaseDatos.Tabla(SQL_PARTICIPANTES, CInt(pIdAgenda)).Rows
                        Dim T As New cAgendaTrabajo(Me, Fila)
                        Lista.Add(T, T.ContratoId)
                    Next
                End If
                pParticipantes = Lista
                pParticipanteAjeno = Nothing
            End If
            Return pParticipantes
        End Function

        Public Function Participantes_OrdenadaXNombre(ByVal aRecargar As Boolean) As SortedDictionary(Of String, cAgendaTrabajo)
            Dim Lista As New SortedDictionary(Of String, cAgendaTrabajo)(StringComparer.CurrentCultureIgnoreCase)
            For Each T As cAgendaTrabajo In Participantes(aRecargar)
                Lista.Add(T.ParticipanteNombreCompleto & "|" & T.ContratoId, T)
            Next
            Return Lista
        End Function

        ''' <summary>
        ''' The current user's participation; for a user who does not take part, a view of the
        ''' activity from them that is never stored.
        ''' </summary>
        Public ReadOnly Property ParticipanteActual As cAgendaTrabajo
            Get
                If Participantes(False).Contains(MiId) Then Return CType(Participantes(False).Item(MiId), cAgendaTrabajo)
                If pParticipanteAjeno Is Nothing Then pParticipanteAjeno = cAgendaTrabajo.NuevoAjeno(Me)
                Return pParticipanteAjeno
            End Get
        End Property

        ''' <summary>
        ''' Adds aEmpleado as participant in mode aModo, added by the current user now; it is stored
        ''' by its Insert (or with the activity). Nothing, with aMensaje, when there is no such
        ''' employee or they already take part.
        ''' </summary>
        Public Function AddParticipante(ByVal aEmpleado As cEmpleado, ByVal aModo As eModoAgenda, ByRef aMensaje As String) As cAgendaTrabajo
            If aEmpleado Is Nothing OrElse aEmpleado.IDContrato = String.Empty Then
                aMensaje = "¬No existe"
                Return Nothing
            End If
            If Participantes(False).Contains(aEmpleado.IDContrato) Then
                aMensaje = "¬El participante ya existe"
                Return Nothing
            End If
            Dim T As New cAgendaTrabajo(Me, aEmpleado, aModo)
            Participantes(False).Add(T, T.ContratoId)
            If T.ContratoId = MiId Then pParticipanteAjeno = Nothing
            Return T
        End Function

        ''' <summary>
        ''' Whether the current user may change aParticipante's mode: never one who is waiting;
        ''' otherwise the creator, who added them, or they themselves, and a super administrator.
        ''' </summary>
        Public Function PuedoModificarAlParticipante(ByVal aParticipante As cAgendaTrabajo) As Boolean
            If aParticipante Is Nothing Then Return False
            If aParticipante.Modo = eModoAgenda.Espera Then Return False
            If MiId = IdCreador OrElse MiId = aParticipante.IdContratoQuienIncorpora OrElse MiId = aParticipante.ContratoId Then Return True
            Return pCom.SUPERADMINISTRADOR
        End Function

        ''' <summary>
        ''' Whether the current user may remove aParticipante: never the creator; otherwise the
        ''' creator, who added them, or they themselves, and a super administrator.
        ''' </summary>
        Public Function PuedoEliminarDeLaAgendaAlParticipante(ByVal aParticipante As cAgendaTrabajo) As Boolean
            If aParticipante Is Nothing Then Return False
            If aParticipante.ContratoId = IdCreador Then Return False
            If MiId = IdCreador OrElse MiId = aParticipante.IdContratoQuienIncorpora OrElse MiId = aParticipante.ContratoId Then Return True
            Return pCom.SUPERADMINISTRADOR
        End Function

        ''' <summary>
        ''' Makes the activity new again (not seen) for the other participants: the notified ones
        ''' only with aIncluirNotificados, only those waiting for the current user's answer with
        ''' aSoloInteresados, and the creator only with aIncluirCreador.
        ''' </summary>
        Public Sub CambiarANoVistoRestoDeParticipantes(ByVal aIncluirNotificados As Boolean, ByVal aSoloInteresados As Boolean, ByVal aIncluirCreador As Boolean)
            Dim Interesados As Collection = ParticipantesInteresados_En_Respuesta(ParticipanteActual)
            For Each T As cAgendaTrabajo In Participantes(False)
                If T.ContratoId = MiId Then Continue For
                If T.Modo = eModoAgenda.Notificar AndAlso Not aIncluirNotificados Then Continue For
                If T.ContratoId = IdCreador AndAlso Not aIncluirCreador Then Continue For
                If aSoloInteresados AndAlso Not Interesados.Contains(T.ContratoId) Then Continue For
                T.MarcarcomoVisto(False)
            Next
        End Sub

#End Region

#Region "Respuestas"

        ''' <summary>
        ''' The requests for answers in the activity, oldest first; read again with aRecargar.
        ''' </summary>
        Public Function SolicitudesDeRespuesta(ByVal aRecargar As Boolean) As Collection
            If pSolicitudes Is Nothing OrElse aRecargar Then
                If pIdAgenda = String.Empty Then
                    pSolicitudes = New Collection
                Else
                    pSolicitudes = cAgendaSolicitudRespuesta.SolicitudesXAgenda(pCom.BaseDatos, CInt(pIdAgenda))
                End If
            End If
            Return pSolicitudes
        End Function

        ''' <summary>
        ''' The contract ids (keyed by themselves) of those who asked aParticipante for an answer
        ''' and are still waiting for it.
        ''' </summary>
        Public Function ParticipantesInteresados_En_Respuesta(ByVal aParticipante As cAgendaTrabajo) As Collection
            If aParticipante Is Nothing Then Return Nothing
            Dim Lista As New Collection
            For Each S As cAgendaSolicitudRespuesta In SolicitudesDeRespuesta(False)
                If S.IdPerseguido = aParticipante.ContratoId AndAlso Not Lista.Contains(S.IdSolicitante) Then Lista.Add(S.IdSolicitante, S.IdSolicitante)
            Next
            Return Lista
        End Function

        ''' <summary>
        ''' Stores the current user's answer aTexto in the stored activity. It is new to every
        ''' other participant with aATodos, else only to those who asked this user for an answer;
        ''' those requests are then answered and removed. With aConcluir the user also finishes
        ''' their part (the expected length, or the predefined minutes of the kind, as time spent).
        ''' False for an activity not stored yet, whose answer waits for it.
        ''' </summary>
        Public Function AddRespuesta(ByVal aTexto As String, ByVal aATodos As Boolean, ByVal aConcluir As Boolean) As Boolean
            If pIdAgenda = String.Empty Then Return False
            pCom.BaseDatos.Ejecutar("INSERT INTO AGENDA_RESPUESTA (IdAgenda, IdContrato, FechaHora, Texto) VALUES (@p0, @p1, LOCALTIMESTAMP, @p2)",
                CInt(pIdAgenda), CInt(pCom.MiContratoId), If(aTexto, String.Empty))
            CambiarANoVistoRestoDeParticipantes(aATodos, Not aATodos, True)
            pCom.BaseDatos.Ejecutar("DELETE FROM AGENDA_SOLICITUDRESPUESTA WHERE IdAgenda = @p0 AND IdPerseguido = @p1", CInt(pIdAgenda), CInt(pCom.MiContratoId))
            pSolicitudes = Nothing
            If aConcluir Then
                Dim P As cAgendaTrabajo = ParticipanteActual
                If P.Minutos <= 0 Then
                    Dim Minutos As Integer = CInt(pDuracionEstimada)
                    If Minutos <= 0 Then Minutos = MinutosPredefinidos(pTipo)
                    P.Minutos = Math.Max(1, Minutos)
                    P.Update()
                End If
            End If
            Actualizar_FechaDeActualizacion()
            Return True
        End Function

        ''' <summary>
        ''' The minutes the catalogue of kinds predefines for aTipo (0 when it has none).
        ''' </summary>
        Private Function MinutosPredefinidos(ByVal aTipo As eCatalogAgenda) As Integer
            If pCatalogo Is Nothing Then pCatalogo = New cCatalogAgenda(pCom.BaseDatos)
            Return pCatalogo.MinutosPredefinidosXtipo(aTipo)
        End Function

#End Region

#Region "Archivos"

        ''' <summary>
        ''' The documents, keyed by id (those not stored yet by the key their uploader gave them);
        ''' read once unless aRecargar.
        ''' </summary>
        Public Function Archivos(ByVal aRecargar As Boolean) As Collection
            If pArchivos Is Nothing OrElse aRecargar Then
                If pIdAgenda = String.Empty Then
                    If pArchivos Is Nothing Then pArchivos = New Collection
                Else
                    pArchivos = cAgendaArchivo.ArchivosXOrigen(pCom, 0, pIdAgenda)
                End If
            End If
            Return pArchivos
        End Function

#End Region

#Region "Horario"

        ''' <summary>
        ''' What keeps each participant (not the notified ones) busy on the day of aFecha, apart from
        ''' this activity: for each contract id that has something, the slots (cActividadHorario)
        ''' in time order. An activity without an hour, and holidays, fill the whole day; one with
        ''' an hour lasts its expected length, or the predefined minutes of its kind.
        ''' </summary>
        Public Function ActividadParticipantesXFecha(ByVal aFecha As _Comunes.cCIBFechaHora) As Collection
            Dim Resultado As New Collection
            Dim Dia As Date = CDate(aFecha.Fecha).Date
            Dim Ids As New List(Of Integer)
            For Each T As cAgendaTrabajo In Participantes(False)
                If T.Modo <> eModoAgenda.Notificar Then Ids.Add(CInt(T.ContratoId))
            Next
            If Ids.Count = 0 Then Return Resultado

            Dim dt As DataTable = pCom.BaseDatos.Tabla("SELECT t.IdContrato, a.IdAgenda, a.Tipo, a.Asunto, a.Fecha, a.Hora, a.DuracionEstimada " _
                & "FROM AGENDA_TRABAJO t JOIN AGENDA a ON a.IdAgenda = t.IdAgenda " _
                & "WHERE t.IdContrato = ANY(@p0) AND t.Modo <> @p1 AND a.Anulada = 0 AND a.IdAgenda <> @p2 AND a.Fecha >= @p3 AND a.Fecha < @p4 " _
                & "ORDER BY a.Fecha, a.Hora, a.IdAgenda",
                Ids.ToArray, CInt(eModoAgenda.Notificar), If(pIdAgenda = String.Empty, 0, CInt(pIdAgenda)), Dia.AddDays(-1), Dia.AddDays(1))

            For Each Fila As DataRow In dt.Rows
                Dim Tipo As eCatalogAgenda = CType(CInt(Fila("Tipo")), eCatalogAgenda)
                Dim Inicio As Date = CDate(Fila("Fecha")).Date
                Dim Minutos As Double = If(IsDBNull(Fila("DuracionEstimada")), 0, CDbl(Fila("DuracionEstimada")))
                If IsDBNull(Fila("Hora")) OrElse Tipo = eCatalogAgenda.Vacaciones Then
                    Minutos = 1440
                Else
                    Inicio = Inicio.Add(CDate(Fila("Hora")).TimeOfDay)
                    If Minutos <= 0 Then Minutos = MinutosPredefinidos(Tipo)
                End If
                Dim Fin As Date = Inicio.AddMinutes(Minutos)
                If Fin <= Dia OrElse Inicio >= Dia.AddDays(1) Then Continue For

                Dim Clave As String = Convert.ToString(Fila("IdContrato"))
                If Not Resultado.Contains(Clave) Then Resultado.Add(New ArrayList, Clave)
                CType(Resultado.Item(Clave), ArrayList).Add(New cActividadHorario(pTexto(Fila("Asunto")), Tipo, Inicio, Fin, Dia))
            Next
            Return Resultado
        End Function

#End Region

        ''' <summary>
        ''' Creates and stores the activity that follows this one: kind aTipo on aFecha at its time
        ''' (as the caller gives it, in the system's zone; aHora is the time as entered), aMinutos
        ''' long, about aAsunto, with this one's client and project, created by the current user,
        ''' who takes part in it, as do this one's other participants with aCopiarParticipantes.
        ''' A process gets its kind of process aTipoProceso. Nothing (with UltimoError) when it
        ''' could not be stored.
        ''' </summary>
        Public Function CrearSiguiente(ByVal aTipo As eCatalogAgenda, ByVal aFecha As _Comunes.cCIBFecha, ByVal aHora As _Comunes.cCIBHora, ByVal aMinutos As Integer, ByVal aAsunto As String, ByVal aCopiarParticipantes As Boolean, ByVal aTipoProceso As String) As cAgenda
            Dim BD As _Comunes.cbasedatos = pCom.BaseDatos
            Try
                pUltimoError = String.Empty
                Dim Dia As Date = aFecha.Fecha.Date
                Dim Hora As Date = aFecha.Fecha
                Dim TipoProceso As Object = Nothing
                Dim IdTipoProceso As Integer
                If aTipo = eCatalogAgenda.Proceso AndAlso Integer.TryParse(Convert.ToString(aTipoProceso).Trim, IdTipoProceso) Then TipoProceso = IdTipoProceso

                BD.begintransaction()
                Dim NuevoId As Integer = CInt(BD.Escalar("INSERT INTO AGENDA (Tipo, Fecha, Hora, DuracionEstimada, Asunto, IdCreador, FNew, FAct, IdCliente, IdProyecto, IdAgendaAnterior, IdCatalogProceso, Anulada) " _
                    & "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, LOCALTIMESTAMP, LOCALTIMESTAMP, @p6, @p7, @p8, @p9, 0) RETURNING IdAgenda",
                    CInt(aTipo), Dia, Hora, aMinutos, If(aAsunto, String.Empty), CInt(pCom.MiContratoId),
                    If(pIdCliente = String.Empty, Nothing, CObj(CInt(pIdCliente))), If(pIdProyecto = String.Empty, Nothing, CObj(CInt(pIdProyecto))),
                    If(pIdAgenda = String.Empty, Nothing, CObj(CInt(pIdAgenda))), TipoProceso))

                Const SQL_PARTICIPANTE As String = "INSERT INTO AGENDA_TRABAJO (IdAgenda, IdContrato, Modo, Minutos, Visto, Marca, Confirmado, IdContratoIncorpora, FIncorpora) " _
                    & "VALUES (@p0, @p1, @p2, 0, @p3, 0, -1, @p4, LOCALTIMESTAMP)"
                BD.Ejecutar(SQL_PARTICIPANTE, NuevoId, CInt(pCom.MiContratoId), CInt(eModoAgenda.Normal), 1, CInt(pCom.MiContratoId))
                If aCopiarParticipantes Then
                    For Each T As cAgendaTrabajo In Participantes(False)
                        If T.ContratoId = MiId Then Continue For
                        BD.Ejecutar(SQL_PARTICIPANTE, NuevoId, CInt(T.ContratoId), CInt(T.Modo), 0, CInt(pCom.MiContratoId))
                    Next
                End If
                BD.committransaction()

                Dim Siguiente As New cAgenda(pCom)
                If Not Siguiente.LoadXId(CStr(NuevoId)) Then
                    pUltimoError = Siguiente.UltimoError
                    Return Nothing
                End If
                Return Siguiente
            Catch ex As Exception
                BD.rollbacktransaction()
                pUltimoError = ex.Message
                pCom.TrataError(ex.Message, "cAgenda.CrearSiguiente", pIdAgenda, False)
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
