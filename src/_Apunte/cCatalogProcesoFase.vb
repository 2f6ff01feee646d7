Imports System.Data
Imports _Comunes

Namespace _Apunte

    ''' <summary>
    ''' A phase of a process (WF_CATALOGFASE): its text, the form it shows (read-only or not),
    ''' whether it ends the process, its level, who takes the control when the process reaches
    ''' it (and the word of that role), the calculation run then, and its branches.
    ''' </summary>
    Public Class cCatalogProcesoFase
        Inherits cClaseBaseConCCom

        Private ReadOnly pFila As DataRow
        Private ReadOnly pCatalogProceso As cCatalogProceso
        Private pBifurcaciones As Collection
        Private pFormulario As cCatalogFormulario

        Public Sub New(ByVal aCom As cComunArea, ByVal aCatalogProceso As cCatalogProceso, ByVal aFila As DataRow)
            MyBase.New(aCom)
            pCatalogProceso = aCatalogProceso
            pFila = aFila
        End Sub

        Public ReadOnly Property MiCatalogProceso As cCatalogProceso
            Get
                Return pCatalogProceso
            End Get
        End Property

        Public ReadOnly Property ID As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "id")
            End Get
        End Property

        ''' <summary>The phase's text (a word, which may carry an icon).</summary>
        Public ReadOnly Property Texto As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "nombre")
            End Get
        End Property

        Public ReadOnly Property EsFinal As Boolean
            Get
                Return cCatalogComponentePlan.Logico(pFila, "esfinal", False)
            End Get
        End Property

        Public ReadOnly Property Nivel As Integer
            Get
                Return cCatalogComponentePlan.Entero(pFila, "nivel", 0)
            End Get
        End Property

        ''' <summary>The name of the phase's form (empty: the phase has none).</summary>
        Public ReadOnly Property NombreFormulario As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "catalogformulariodesigner").Trim
            End Get
        End Property

        Public ReadOnly Property FormularioXParaLaFaseEnSoloLectura As Boolean
            Get
                Return cCatalogComponentePlan.Logico(pFila, "sololectura", False)
            End Get
        End Property

        ''' <summary>Who takes the control when the process reaches the phase (empty: who advanced it).</summary>
        Public ReadOnly Property IdContratoResponsable As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "idcontratoresponsable")
            End Get
        End Property

        ''' <summary>The word that names the role of who controls the phase.</summary>
        Public ReadOnly Property Rol As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "rol")
            End Get
        End Property

        Public ReadOnly Property CalculoAccion As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "calculo_accion")
            End Get
        End Property

        ''' <summary>
        ''' The phase's form, its structure read (Nothing when the phase has none or it does not
        ''' exist); read once.
        ''' </summary>
        Public ReadOnly Property Formulario As cCatalogFormulario
            Get
                If pFormulario Is Nothing AndAlso NombreFormulario <> String.Empty Then
                    Dim F As New cCatalogFormulario_Proceso(MiCom, pCatalogProceso)
                    If F.LoadXNombre(NombreFormulario, Nothing) Then pFormulario = F
                End If
                Return pFormulario
            End Get
        End Property

        ''' <summary>
        ''' The phase's branches by id, in their order.
        ''' </summary>
        Public ReadOnly Property Bifurcaciones As Collection
            Get
                If pBifurcaciones Is Nothing Then
                    Dim L As New Collection
                    For Each R As DataRow In MiCom.BaseDatos.Tabla("SELECT * FROM WF_CATALOGRESPUESTA WHERE IDFASEORIGEN = @p0 ORDER BY ORDEN, ID", CInt(ID)).Rows
                        Dim B As New cCatalogProcesoRespuesta(MiCom, R)
                        L.Add(B, B.Id)
                    Next
                    pBifurcaciones = L
                End If
                Return pBifurcaciones
            End Get
        End Property

        ''' <summary>
        ''' The branches the user may take.
        ''' </summary>
        Public ReadOnly Property Bifurcaciones_VisiblesLista As List(Of cCatalogProcesoRespuesta)
            Get
                Dim L As New List(Of cCatalogProcesoRespuesta)
                For Each B As cCatalogProcesoRespuesta In Bifurcaciones
                    If B.Visible Then L.Add(B)
                Next
                Return L
            End Get
        End Property

        ''' <summary>
        ''' The branches the user may take, by id, in their order.
        ''' </summary>
        Public ReadOnly Property Bifurcaciones_Visibles As Collection
            Get
                Dim L As New Collection
                For Each B As cCatalogProcesoRespuesta In Bifurcaciones_VisiblesLista
                    L.Add(B, B.Id)
                Next
                Return L
            End Get
        End Property

        ''' <summary>
        ''' The phase as a node of the process diagram: id, text, position and whether it ends the
        ''' process.
        ''' </summary>
        Public ReadOnly Property GeneraEstrucutraParaGrafico As Dictionary(Of String, Object)
            Get
                Return New Dictionary(Of String, Object) From {
                    {"id", "f" & ID}, {"tipo", "fs"}, {"idbd", ID},
                    {"label", MiCom.GetWord(cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(Texto))},
                    {"x", cCatalogComponentePlan.Entero(pFila, "posx", 0)}, {"y", cCatalogComponentePlan.Entero(pFila, "posy", 0)},
                    {"final", EsFinal}, {"inicial", pCatalogProceso IsNot Nothing AndAlso pCatalogProceso.IdFaseInicial = ID},
                    {"formulario", NombreFormulario}}
            End Get
        End Property

    End Class

End Namespace
