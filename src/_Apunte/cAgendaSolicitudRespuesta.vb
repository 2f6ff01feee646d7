Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A request, made by one participant of an activity (the requester) to another (the one
    ''' pursued), to answer in it (AGENDA_SOLICITUDRESPUESTA). It stays pending until the pursued
    ''' one answers or the requester withdraws it.
    ''' </summary>
    <Serializable()>
    Public Class cAgendaSolicitudRespuesta

        <NonSerialized()> Private ReadOnly pBD As _Comunes.cbasedatos
        Private pId As String = String.Empty
        Private pSolicitanteNB As String = String.Empty
        Private pSolicitanteApell As String = String.Empty

        Public Property IdAgenda As String = String.Empty
        Public Property IdSolicitante As String = String.Empty
        Public Property IdPerseguido As String = String.Empty
        Public Property FechaHora As _Comunes.cALVAVEXFecha

        Public Sub New(ByVal aBD As _Comunes.cbasedatos)
            pBD = aBD
        End Sub

        ''' <summary>
        ''' The requests of activity aIdAgenda, oldest first, with the requester's names.
        ''' </summary>
        Friend Shared Function SolicitudesXAgenda(ByVal aBD As _Comunes.cbasedatos, ByVal aIdAgenda As Integer) As Collection
            Dim Lista As New Collection
            Dim dt As DataTable = aBD.Tabla("SELECT s.IdSolicitud, s.IdAgenda, s.IdSolicitante, s.IdPerseguido, s.FechaHora, e.Nombre, e.Apellidos " _
                & "FROM AGENDA_SOLICITUDRESPUESTA s LEFT JOIN VW_EMPLEADO e ON e.IdContrato = s.IdSolicitante " _
                & "WHERE s.IdAgenda = @p0 ORDER BY s.FechaHora, s.IdSolicitud", aIdAgenda)
            For Each Fila As DataRow In dt.Rows
                Dim S As New cAgendaSolicitudRespuesta(aBD)
                S.pId = Convert.ToString(Fila("IdSolicitud"))
                S.IdAgenda = Convert.ToString(Fila("IdAgenda"))
                S.IdSolicitante = Convert.ToString(Fila("IdSolicitante"))
                S.IdPerseguido = Convert.ToString(Fila("IdPerseguido"))
                S.FechaHora = New _Comunes.cALVAVEXFecha(If(IsDBNull(Fila("FechaHora")), Nothing, CDate(Fila("FechaHora"))))
                S.pSolicitanteNB = Convert.ToString(Fila("Nombre")).Trim
                S.pSolicitanteApell = Convert.ToString(Fila("Apellidos")).Trim
                Lista.Add(S, S.pId)
            Next
            Return Lista
        End Function

        Public ReadOnly Property SolicitanteNB As String
            Get
                Return pSolicitanteNB
            End Get
        End Property

        Public ReadOnly Property SolicitanteApell As String
            Get
                Return pSolicitanteApell
            End Get
        End Property

        ''' <summary>
        ''' Stores the request with aObservaciones as its note (empty for none); its time is the
        ''' one set in FechaHora, or the database's clock when none is set.
        ''' </summary>
        Public Sub Save(ByVal aObservaciones As String)
            Dim Fecha As Object = Nothing
            If FechaHora IsNot Nothing AndAlso Not FechaHora.IsNothing Then Fecha = CDate(FechaHora.Fecha)
            pId = Convert.ToString(pBD.Escalar("INSERT INTO AGENDA_SOLICITUDRESPUESTA (IdAgenda, IdSolicitante, IdPerseguido, FechaHora, Observaciones) " _
                & "VALUES (@p0, @p1, @p2, COALESCE(@p3, LOCALTIMESTAMP), @p4) RETURNING IdSolicitud",
                CInt(IdAgenda), CInt(Val(IdSolicitante)), CInt(Val(IdPerseguido)), Fecha, If(aObservaciones, String.Empty)))
        End Sub

        ''' <summary>
        ''' Withdraws the requests that aIdSolicitante made to aIdPerseguido in activity aIdAgenda.
        ''' </summary>
        Public Shared Sub EliminarSolicitudResuestaXInfo(ByVal aBD As _Comunes.cbasedatos, ByVal aIdAgenda As String, ByVal aIdSolicitante As Integer, ByVal aIdPerseguido As String)
            aBD.Ejecutar("DELETE FROM AGENDA_SOLICITUDRESPUESTA WHERE IdAgenda = @p0 AND IdSolicitante = @p1 AND IdPerseguido = @p2",
                CInt(aIdAgenda), aIdSolicitante, CInt(Val(aIdPerseguido)))
        End Sub

    End Class

End Namespace
