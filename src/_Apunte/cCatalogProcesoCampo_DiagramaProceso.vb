Imports System.Data
Imports System.Web.Script.Serialization

Namespace _Apunte

    ''' <summary>
    ''' A process diagram field: it draws and edits a kind of process (WF_CATALOGPROCESO) with its
    ''' phases (WF_CATALOGFASE) as nodes and its branches (WF_CATALOGRESPUESTA) as links. The
    ''' process is the form's record, or the value of the field named by property campoidproceso.
    ''' </summary>
    Public Class cCatalogProcesoCampo_DiagramaProceso
        Inherits cCatalogProcesoCampo

        Private pCatalogProcesoDiagrama As cCatalogProceso
        Private pIdProcesoCargado As String = String.Empty

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' The form that edits a phase when the user opens one in the diagram (property
        ''' formulario_edicion_fase).
        ''' </summary>
        Public ReadOnly Property NbFormulario_Edicion_fase As String
            Get
                Return pPropiedadesAvanzadas.ItemValueSTR("formulario_edicion_fase", "wf_catalogfase.edicion")
            End Get
        End Property

        ''' <summary>
        ''' The form that edits a branch when the user opens one in the diagram (property
        ''' formulario_edicion_bifurcacion).
        ''' </summary>
        Public ReadOnly Property NbFormulario_Edicion_bifurcacion As String
            Get
                Return pPropiedadesAvanzadas.ItemValueSTR("formulario_edicion_bifurcacion", "wf_catalogrespuesta.edicion")
            End Get
        End Property

        ''' <summary>
        ''' The id of the process the diagram shows: the value of the field named by property
        ''' campoidproceso when the form has it, otherwise the form's record id.
        ''' </summary>
        Private ReadOnly Property IdProceso As String
            Get
                If MiFormulario Is Nothing Then Return String.Empty
                Dim Campo As String = pPropiedadesAvanzadas.ItemValueSTR("campoidproceso", String.Empty)
                If Campo <> String.Empty AndAlso MiFormulario.CamposFormulario.Contains(Campo) Then
                    Dim D As cDatoProceso = CType(MiFormulario.CamposFormulario(Campo), cCatalogProcesoCampo).MiDatoProceso
                    If D Is Nothing OrElse cUtilCadena.IsNull(D.ObjValor) Then Return String.Empty
                    Return Convert.ToString(D.ObjValor)
                End If
                Return If(MiFormulario.IdRegistroDatos, String.Empty)
            End Get
        End Property

        ''' <summary>
        ''' The process the diagram shows, read again whenever its id changes or the diagram was
        ''' edited (Nothing when there is none).
        ''' </summary>
        Public ReadOnly Property MiCatalogProcesoParaDiagrama As cCatalogProceso
            Get
                Dim Id As String = IdProceso
                If pCatalogProcesoDiagrama Is Nothing OrElse Id <> pIdProcesoCargado Then
                    pCatalogProcesoDiagrama = Nothing
                    pIdProcesoCargado = Id
                    If Id = String.Empty Then Return Nothing
                    Dim P As New cCatalogProceso(MiCom)
                    If P.LoadXId(Id) Then pCatalogProcesoDiagrama = P
                End If
                Return pCatalogProcesoDiagrama
            End Get
        End Property

        ''' <summary>
        ''' The database id of a node or link as the diagram names it ("f12", "fs12", "b3", "rs3"
        ''' or just "12"); 0 when it names none.
        ''' </summary>
        Private Shared Function IdBD(ByVal aIdGrafico As String) As Integer
            Dim S As String = Convert.ToString(aIdGrafico).Trim.ToLowerInvariant
            For Each Prefijo As String In New String() {"fs", "rs", "bf", "f", "b"}
                If S.StartsWith(Prefijo) Then
                    S = S.Substring(Prefijo.Length)
                    Exit For
                End If
            Next
            Dim Id As Integer
            If Integer.TryParse(S, Id) Then Return Id
            Return 0
        End Function

        ''' <summary>
        ''' Phase aIdGrafico when it belongs to the diagram's process (Nothing and aMensaje set
        ''' otherwise).
        ''' </summary>
        Private Function FaseDelProceso(ByVal aIdGrafico As String, ByRef aMensaje As String) As cCatalogProcesoFase
            Dim P As cCatalogProceso = MiCatalogProcesoParaDiagrama
            If P Is Nothing Then
                aMensaje = MiCom.GetWord("¬No hay ningún proceso para el diagrama")
                Return Nothing
            End If
            Dim F As cCatalogProcesoFase = P.Fase(IdBD(aIdGrafico).ToString)
            If F Is Nothing Then aMensaje = MiCom.GetWord("¬La fase no pertenece al proceso") & " [" & aIdGrafico & "]"
            Return F
        End Function

        ''' <summary>
        ''' Branch aIdGrafico when it leaves a phase of the diagram's process (Nothing and
        ''' aMensaje set otherwise).
        ''' </summary>
        Private Function BifurcacionDelProceso(ByVal aIdGrafico As String, ByRef aMensaje As String) As cCatalogProcesoRespuesta
            Dim P As cCatalogProceso = MiCatalogProcesoParaDiagrama
            If P Is Nothing Then
                aMensaje = MiCom.GetWord("¬No hay ningún proceso para el diagrama")
                Return Nothing
            End If
            Dim Id As String = IdBD(aIdGrafico).ToString
            For Each F As cCatalogProcesoFase In P.Fases
                If F.Bifurcaciones.Contains(Id) Then Return CType(F.Bifurcaciones(Id), cCatalogProcesoRespuesta)
            Next
            aMensaje = MiCom.GetWord("¬La bifurcación no pertenece al proceso") & " [" & aIdGrafico & "]"
            Return Nothing
        End Function

        ''' <summary>The process is read again on the next use (after a change).</summary>
        Private Sub Recargar()
            pCatalogProcesoDiagrama = Nothing
        End Sub

        ''' <summary>
        ''' Adds a phase after phase aOrigen (one level further, to its right) with a branch from
        ''' aOrigen to it; with no origin, a phase alone. A refusal is raised (and left in aMensaje).
        ''' </summary>
        Public Function CrearNuevaFase(ByVal aOrigen As String, ByRef aMensaje As String) As cCatalogProcesoFase
            Dim P As cCatalogProceso = MiCatalogProcesoParaDiagrama
            If P Is Nothing Then
                aMensaje = MiCom.GetWord("¬No hay ningún proceso para el diagrama")
                Throw New ApplicationException(aMensaje)
            End If
            Dim Origen As cCatalogProcesoFase = Nothing
            If Not cUtilCadena.IsNull(aOrigen) Then
                Origen = FaseDelProceso(aOrigen, aMensaje)
                If Origen Is Nothing Then Throw New ApplicationException(aMensaje)
            End If
            Dim Nivel As Integer = If(Origen Is Nothing, P.Fases.Count + 1, Origen.Nivel + 1)
            Dim PosX As Integer = 40, PosY As Integer = 60
            If Origen IsNot Nothing Then
                Dim Fila As DataTable = MiCom.BaseDatos.Tabla("SELECT POSX, POSY FROM WF_CATALOGFASE WHERE ID = @p0", CInt(Origen.ID))
                If Fila.Rows.Count > 0 Then
                    PosX = cCatalogComponentePlan.Entero(Fila.Rows(0), "posx", 0) + 240
                    PosY = cCatalogComponentePlan.Entero(Fila.Rows(0), "posy", 0)
                End If
            End If
            Try
                MiCom.BaseDatos.begintransaction()
                Dim IdNueva As Integer = CInt(MiCom.BaseDatos.Escalar(
                    "INSERT INTO WF_CATALOGFASE (IDCATALOGPROCESO, NOMBRE, NIVEL, POSX, POSY) VALUES (@p0, @p1, @p2, @p3, @p4) RETURNING ID",
                    CInt(P.Id), MiCom.GetWord("¬Nueva fase"), Nivel, PosX, PosY))
                If Origen IsNot Nothing Then
                    MiCom.BaseDatos.Ejecutar(
                        "INSERT INTO WF_CATALOGRESPUESTA (IDFASEORIGEN, IDFASEDESTINO, NOMBRE, ORDEN) " &
                        "SELECT @p0, @p1, @p2, COALESCE(MAX(ORDEN), 0) + 1 FROM WF_CATALOGRESPUESTA WHERE IDFASEORIGEN = @p0",
                        CInt(Origen.ID), IdNueva, MiCom.GetWord("¬Avanzar"))
                End If
                MiCom.BaseDatos.committransaction()
                Recargar()
                Return MiCatalogProcesoParaDiagrama.Fase(IdNueva.ToString)
            Catch ex As Exception
                MiCom.BaseDatos.rollbacktransaction()
                aMensaje = ex.Message
                Throw New ApplicationException(aMensaje)
            End Try
        End Function

        ''' <summary>
        ''' Adds a branch from phase aOrigen to phase aDestino (the last of aOrigen's branches).
        ''' A refusal is raised (and left in aMensaje).
        ''' </summary>
        Public Function CrearNuevaBifurcacion(ByVal aOrigen As String, ByVal aDestino As String, ByRef aMensaje As String) As cCatalogProcesoRespuesta
            Dim Origen As cCatalogProcesoFase = FaseDelProceso(aOrigen, aMensaje)
            If Origen Is Nothing Then Throw New ApplicationException(aMensaje)
            Dim Destino As cCatalogProcesoFase = Nothing
            If Not cUtilCadena.IsNull(aDestino) Then
                Destino = FaseDelProceso(aDestino, aMensaje)
                If Destino Is Nothing Then Throw New ApplicationException(aMensaje)
            End If
            Try
                Dim IdNueva As Integer = CInt(MiCom.BaseDatos.Escalar(
                    "INSERT INTO WF_CATALOGRESPUESTA (IDFASEORIGEN, IDFASEDESTINO, NOMBRE, ORDEN) " &
                    "SELECT @p0, @p1, @p2, COALESCE(MAX(ORDEN), 0) + 1 FROM WF_CATALOGRESPUESTA WHERE IDFASEORIGEN = @p0 RETURNING ID",
                    CInt(Origen.ID), If(Destino Is Nothing, DBNull.Value, CObj(CInt(Destino.ID))), MiCom.GetWord("¬Nueva bifurcación")))
                Recargar()
                Dim F As cCatalogProcesoFase = MiCatalogProcesoParaDiagrama.Fase(Origen.ID)
                Return CType(F.Bifurcaciones(IdNueva.ToString), cCatalogProcesoRespuesta)
            Catch ex As Exception
                aMensaje = ex.Message
                Throw New ApplicationException(aMensaje)
            End Try
        End Function

        ''' <summary>
        ''' Removes phase aId with its branches and those that lead to it (as the diagram drops the
        ''' links of a node it removes). Refused for the process's initial phase and for a
        ''' phase some process has already gone through (its history keeps it).
        ''' </summary>
        Public Function BorrarFase(ByVal aId As String, ByRef aMensaje As String) As Boolean
            Dim F As cCatalogProcesoFase = FaseDelProceso(aId, aMensaje)
            If F Is Nothing Then Return False
            If F.MiCatalogProceso.IdFaseInicial = F.ID Then
                aMensaje = MiCom.GetWord("¬No se puede borrar la fase inicial del proceso")
                Return False
            End If
            If CInt(MiCom.BaseDatos.Escalar("SELECT COUNT(*) FROM WF_HISTORIALPROCESO WHERE IDCATALOGFASE = @p0", CInt(F.ID))) > 0 Then
                aMensaje = MiCom.GetWord("¬No se puede borrar una fase por la que ya han pasado procesos")
                Return False
            End If
            MiCom.BaseDatos.Ejecutar("DELETE FROM WF_CATALOGRESPUESTA WHERE IDFASEDESTINO = @p0", CInt(F.ID))
            MiCom.BaseDatos.Ejecutar("DELETE FROM WF_CATALOGFASE WHERE ID = @p0", CInt(F.ID))
            Recargar()
            Return True
        End Function

        ''' <summary>Removes branch aId of the process.</summary>
        Public Function BorrarBifurcacion(ByVal aId As String, ByRef aMensaje As String) As Boolean
            Dim B As cCatalogProcesoRespuesta = BifurcacionDelProceso(aId, aMensaje)
            If B Is Nothing Then Return False
            MiCom.BaseDatos.Ejecutar("DELETE FROM WF_CATALOGRESPUESTA WHERE ID = @p0", CInt(B.Id))
            Recargar()
            Return True
        End Function

        ''' <summary>
        ''' Points branch aIdBifurcacion at phase aIdFaseDestino (both of the process); aMensaje
        ''' says why when it cannot.
        ''' </summary>
        Public Sub ChangeDest(ByVal aIdBifurcacion As String, ByVal aIdFaseDestino As String, ByRef aMensaje As String)
            Dim B As cCatalogProcesoRespuesta = BifurcacionDelProceso(aIdBifurcacion, aMensaje)
            If B Is Nothing Then Exit Sub
            Dim F As cCatalogProcesoFase = FaseDelProceso(aIdFaseDestino, aMensaje)
            If F Is Nothing Then Exit Sub
            MiCom.BaseDatos.Ejecutar("UPDATE WF_CATALOGRESPUESTA SET IDFASEDESTINO = @p0 WHERE ID = @p1", CInt(F.ID), CInt(B.Id))
            Recargar()
        End Sub

        ''' <summary>
        ''' Keeps the place of a phase the user moved: aNodo is the node as JSON (its id and its
        ''' x and y, as GeneraEstrucutraParaGrafico gives them). Links and unknown nodes are left.
        ''' </summary>
        Public Sub Actualiza_NodoXGrafico(ByVal aNodo As String)
            If cUtilCadena.IsNull(aNodo) Then Exit Sub
            Dim Nodo As Dictionary(Of String, Object) = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(aNodo)
            If Nodo Is Nothing Then Exit Sub
            Dim Tipo As String = If(Nodo.ContainsKey("tipo"), Convert.ToString(Nodo("tipo")), "fs")
            If Tipo <> "fs" Then Exit Sub
            Dim IdGrafico As String = If(Nodo.ContainsKey("idbd"), Convert.ToString(Nodo("idbd")), If(Nodo.ContainsKey("id"), Convert.ToString(Nodo("id")), String.Empty))
            Dim Mensaje As String = String.Empty
            Dim F As cCatalogProcesoFase = FaseDelProceso(IdGrafico, Mensaje)
            If F Is Nothing Then Exit Sub
            Dim X As Object = If(Nodo.ContainsKey("x"), Nodo("x"), Nothing)
            Dim Y As Object = If(Nodo.ContainsKey("y"), Nodo("y"), Nothing)
            If Nodo.ContainsKey("position") AndAlso TypeOf Nodo("position") Is Dictionary(Of String, Object) Then
                Dim Posicion As Dictionary(Of String, Object) = CType(Nodo("position"), Dictionary(Of String, Object))
                If Posicion.ContainsKey("x") Then X = Posicion("x")
                If Posicion.ContainsKey("y") Then Y = Posicion("y")
            End If
            If X Is Nothing OrElse Y Is Nothing Then Exit Sub
            MiCom.BaseDatos.Ejecutar("UPDATE WF_CATALOGFASE SET POSX = @p0, POSY = @p1 WHERE ID = @p2",
                                     CInt(Math.Round(Convert.ToDouble(X))), CInt(Math.Round(Convert.ToDouble(Y))), CInt(F.ID))
            Recargar()
        End Sub

    End Class

End Namespace
