Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A kind of process (WF_CATALOGPROCESO): its phases (WF_CATALOGFASE), with their branches,
    ''' the phase it starts in, and the buttons of its page (WF_CATALOGBOTON).
    ''' </summary>
    Public Class cCatalogProceso
        Inherits cClaseBaseConCCom

        Private pFila As DataRow
        Private pFases As Collection
        Private pBotones As List(Of cCatalogProcesoBoton)

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' Reads kind of process aId; False when it does not exist.
        ''' </summary>
        Public Function LoadXId(ByVal aId As String) As Boolean
            Dim Id As Integer
            If Not Integer.TryParse(Convert.ToString(aId).Trim, Id) Then Return False
            Dim T As DataTable = MiCom.BaseDatos.Tabla("SELECT * FROM WF_CATALOGPROCESO WHERE ID = @p0", Id)
            If T.Rows.Count = 0 Then Return False
            pFila = T.Rows(0)
            pFases = Nothing
            pBotones = Nothing
            Return True
        End Function

        Public ReadOnly Property Id As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "id")
            End Get
        End Property

        Public ReadOnly Property Nombre As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "nombre")
            End Get
        End Property

        ''' <summary>The phase a new process starts in (the first by level when none is named).</summary>
        Public ReadOnly Property IdFaseInicial As String
            Get
                Dim F As String = cCatalogComponentePlan.Texto(pFila, "idfaseinicial")
                If F <> String.Empty OrElse Fases.Count = 0 Then Return F
                Return CType(Fases(1), cCatalogProcesoFase).ID
            End Get
        End Property

        ''' <summary>The phases by id, by level (read once).</summary>
        Public ReadOnly Property Fases As Collection
            Get
                If pFases Is Nothing Then
                    Dim L As New Collection
                    If pFila IsNot Nothing Then
                        For Each R As DataRow In MiCom.BaseDatos.Tabla("SELECT * FROM WF_CATALOGFASE WHERE IDCATALOGPROCESO = @p0 ORDER BY NIVEL, ID", CInt(Id)).Rows
                            Dim F As New cCatalogProcesoFase(MiCom, Me, R)
                            L.Add(F, F.ID)
                        Next
                    End If
                    pFases = L
                End If
                Return pFases
            End Get
        End Property

        ''' <summary>Phase aIdFase (Nothing when the process has no such phase).</summary>
        Public Function Fase(ByVal aIdFase As String) As cCatalogProcesoFase
            If String.IsNullOrEmpty(aIdFase) OrElse Not Fases.Contains(aIdFase) Then Return Nothing
            Return CType(Fases(aIdFase), cCatalogProcesoFase)
        End Function

        ''' <summary>
        ''' The buttons of phase aIdFase (those of every phase too), in their order.
        ''' </summary>
        Public Function Botones(ByVal aIdFase As String) As List(Of cCatalogProcesoBoton)
            If pBotones Is Nothing Then
                pBotones = New List(Of cCatalogProcesoBoton)
                If pFila IsNot Nothing Then
                    For Each R As DataRow In MiCom.BaseDatos.Tabla("SELECT * FROM WF_CATALOGBOTON WHERE IDCATALOGPROCESO = @p0 ORDER BY ORDEN, ID", CInt(Id)).Rows
                        pBotones.Add(New cCatalogProcesoBoton(MiCom, Me, R))
                    Next
                End If
            End If
            Return pBotones.FindAll(Function(B) B.IdFase = String.Empty OrElse B.IdFase = aIdFase)
        End Function

        ''' <summary>
        ''' The diagram of the process (its phases as nodes, its branches as links) for the
        ''' process diagram field aCampo of form aFormulario.
        ''' </summary>
        Public Function GeneraEstructuraParaGrafico(ByVal aFormulario As String, ByVal aCampo As String) As cDiagramaWFProceso
            Dim D As New cDiagramaWFProceso(Id, MiCom.GetWord(cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(Nombre)), aFormulario, aCampo)
            For Each F As cCatalogProcesoFase In Fases
                D.Nodos.Add(F.GeneraEstrucutraParaGrafico)
                For Each B As cCatalogProcesoRespuesta In F.Bifurcaciones
                    D.Enlaces.Add(B.GeneraEstrucutraParaGrafico)
                Next
            Next
            Return D
        End Function

    End Class

End Namespace
