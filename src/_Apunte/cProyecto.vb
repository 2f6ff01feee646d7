' Loads projects from PROYECTO together with their client's name, either one project by id or a
' filtered list of them. LoadXId and ListaProyectosDisponibles both build on SQL_PROYECTO and fill
' each instance through CargarDesdeFila, so a column added to that select must also be read there.
' The database is reached through the cComunArea passed in, which is not serialized, so a
' deserialized instance keeps its data but cannot load again.
Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A project of a client (PROYECTO). A project with people assigned (PROYECTO_EMPLEADO) is
    ''' available only to them; one with nobody assigned is available to everyone.
    ''' </summary>
    <Serializable()>
    Public Class cProyecto

        ''' <summary>
        ''' The select ends with a space and no WHERE clause, so each caller appends its own filter.
        ''' The LEFT JOIN keeps projects that have no client; for those NbCliente is DBNull, which
        ''' Convert.ToString turns into an empty string.
        ''' </summary>
        Private Const SQL_PROYECTO As String = "SELECT p.IdProyecto, p.Nombre, p.IdCliente, cl.RazonSocial AS NbCliente " _
            & "FROM PROYECTO p LEFT JOIN CLIENTE cl ON cl.IdCliente = p.IdCliente "

        <NonSerialized()> Private ReadOnly pCom As cComunArea
        Private pId As String = String.Empty
        Private pNombre As String = String.Empty
        Private pIdCliente As String = String.Empty
        Private pNbCliente As String = String.Empty

        Public Sub New(ByVal aCom As cComunArea)
            pCom = aCom
        End Sub

        Private Sub CargarDesdeFila(ByVal aFila As DataRow)
            pId = Convert.ToString(aFila("IdProyecto"))
            pNombre = Convert.ToString(aFila("Nombre")).Trim
            pIdCliente = Convert.ToString(aFila("IdCliente"))
            pNbCliente = Convert.ToString(aFila("NbCliente")).Trim
        End Sub

        Public Function LoadXId(ByVal aId As String) As Boolean
            Dim Id As Integer
            ' A non-numeric id such as "12a" returns False without running any query.
            If Not Integer.TryParse(Convert.ToString(aId).Trim, Id) Then Return False
            Dim dt As DataTable = pCom.BaseDatos.Tabla(SQL_PROYECTO & "WHERE p.IdProyecto = @p0", Id)
            If dt.Rows.Count = 0 Then Return False
            CargarDesdeFila(dt.Rows(0))
            Return True
        End Function

        ''' <summary>
        ''' The active projects available to contract aIdContrato, of client aIdCliente only when
        ''' one is given, keyed by project id and sorted by client and project id as the quick
        ''' lists label them.
        ''' </summary>
        Public Shared Function ListaProyectosDisponibles(ByVal aCom As cComunArea, ByVal aIdContrato As Integer, ByVal aIdCliente As String) As Collection
            Dim sql As String = SQL_PROYECTO & "WHERE p.Activo <> 0 " _
                & "AND (NOT EXISTS (SELECT 1 FROM PROYECTO_EMPLEADO pe WHERE pe.IdProyecto = p.IdProyecto) " _
                & "OR EXISTS (SELECT 1 FROM PROYECTO_EMPLEADO pe WHERE pe.IdProyecto = p.IdProyecto AND pe.IdContrato = @p0)) "
            ' The contract is always @p0; the client filter becomes @p1 only when a client id is
            ' given.
            Dim Valores As New List(Of Object) From {aIdContrato}
            If Not String.IsNullOrEmpty(aIdCliente) Then
                Dim IdCliente As Integer
                ' A client id that is not a whole number gives an empty list rather than dropping
                ' the client filter.
                If Not Integer.TryParse(aIdCliente.Trim, IdCliente) Then Return New Collection
                sql &= "AND p.IdCliente = @p1 "
                Valores.Add(IdCliente)
            End If
            ' The id is sorted as text, so within one client "10" comes before "9".
            sql &= "ORDER BY LOWER(COALESCE(cl.RazonSocial, '')), CAST(p.IdProyecto AS VARCHAR)"

            Dim Lista As New Collection
            For Each Fila As DataRow In aCom.BaseDatos.Tabla(sql, Valores.ToArray).Rows
                Dim P As New cProyecto(aCom)
                P.CargarDesdeFila(Fila)
                ' Each project is added with its id as the key, so callers can look an entry up by
                ' project id.
                Lista.Add(P, P.Id)
            Next
            Return Lista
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

        Public ReadOnly Property IdCliente As String
            Get
                Return pIdCliente
            End Get
        End Property

        ''' <summary>
        ''' The client's name, as the quick project lists show it.
        ''' </summary>
        Public ReadOnly Property NBClienteParaListaRapida As String
            Get
                Return pNbCliente
            End Get
        End Property

        Public ReadOnly Property NombreClienteYProyecto As String
            Get
                ' A project with no client shows only its own name, without the " - " separator.
                If pNbCliente = String.Empty Then Return pNombre
                Return pNbCliente & " - " & pNombre
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return NombreClienteYProyecto
        End Function

    End Class

End Namespace
