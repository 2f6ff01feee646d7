Imports _Apunte
Imports _Comunes

''' <summary>
''' What the process page (WFProceso.aspx) keeps of an open activity in the session, under
''' "WFProceso" &amp; its id (vSesionName), for the page's postbacks and its ajax calls: the
''' common area, the activity, the buttons of the process, the day shown in the participants'
''' timetable, the file being uploaded, and when the user had last seen the activity.
''' </summary>
<Serializable()>
Public Class cWFProcesoAux_
    Inherits cAuxPage_

    Private pAgenda_ As cAgenda
    Private pFechaAnteriorAcceso As cCIBFecha
    Private pBotones As SortedList

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The helper of activity aAgenda, opened by the current user of aCom.
    ''' </summary>
    Public Sub New(ByVal aCom As cComunArea, ByVal aAgenda As cAgenda)
        pb_Com = aCom
        pAgenda_ = aAgenda
        vSesionName = ClaveSesion(aAgenda.IdAgenda)
        pFechaAnteriorAcceso = New cCIBFecha(aAgenda.ParticipanteActual.OriginalFUlAcc)
        Fecha_Horario = New cCIBFecha(aAgenda.Fecha)
    End Sub

    ''' <summary>The session key of the helper of activity aIdAgenda.</summary>
    Public Shared Function ClaveSesion(ByVal aIdAgenda As String) As String
        Return "WFProceso" & aIdAgenda
    End Function

    Public ReadOnly Property pAgenda As cAgenda
        Get
            Return pAgenda_
        End Get
    End Property

    ''' <summary>When the user had seen the activity before this access.</summary>
    Public ReadOnly Property Fecha_AnteriorAcceso As cCIBFecha
        Get
            Return pFechaAnteriorAcceso
        End Get
    End Property

    ''' <summary>The day (and time) shown in the participants' timetable.</summary>
    Public Property Fecha_Horario As cCIBFecha

    ''' <summary>The document being uploaded to the activity.</summary>
    Public Property pFicheroTemporal As cAgendaArchivo

    ''' <summary>The user has answered in the current phase.</summary>
    Public Property YaHayRespuestasEnEstaFase As Boolean

    Public ReadOnly Property ContadorDeArchivos As Integer
        Get
            If pAgenda_ Is Nothing Then Return 0
            Return pAgenda_.Archivos(False).Count
        End Get
    End Property

    Public ReadOnly Property ContadorDeParticipantes As Integer
        Get
            If pAgenda_ Is Nothing Then Return 0
            Return pAgenda_.Participantes(False).Count
        End Get
    End Property

    ''' <summary>
    ''' The buttons of the current phase of the process: by phase id, then by order, a list of
    ''' buttons (Nothing for an activity that is not a process).
    ''' </summary>
    Public ReadOnly Property SListBotones As SortedList
        Get
            If pBotones Is Nothing Then CargarBotones()
            Return pBotones
        End Get
    End Property

    ''' <summary>
    ''' Reads the buttons of the current phase again (after the process moved on).
    ''' </summary>
    Public Sub CargarBotones()
        pBotones = Nothing
        If pAgenda_ Is Nothing OrElse pAgenda_.Proceso Is Nothing OrElse pAgenda_.Proceso.CatalogProceso Is Nothing Then Exit Sub
        Dim Fase As cCatalogProcesoFase = pAgenda_.Proceso.CatalogFase(False)
        Dim IdFase As String = If(Fase Is Nothing, String.Empty, Fase.ID)
        Dim PorOrden As New SortedList
        For Each B As cCatalogProcesoBoton In pAgenda_.Proceso.CatalogProceso.Botones(IdFase)
            Dim Clave As String = B.Orden.ToString("000000")
            If Not PorOrden.ContainsKey(Clave) Then PorOrden.Add(Clave, New ArrayList)
            CType(PorOrden(Clave), ArrayList).Add(B)
        Next
        pBotones = New SortedList
        pBotones.Add(IdFase, PorOrden)
    End Sub

End Class
