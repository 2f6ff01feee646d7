Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A repository (REPOSITORIO): an entry of the header menu that opens a page by its kind
    ''' (Tipo). The repositories hang from one another (IDPADRE) to make the menu's levels, each
    ''' level in the order of ORDENGRUPO and ORDEN; how an entry shows its children
    ''' (ModoPresentacionHijos) is a dropdown or a panel. A repository of structure shows the tree
    ''' of its elements (get_Elementos, REPOSITORIO_ELEMENTO), whose first Nivel2Expand levels start
    ''' expanded; one of first glance shows its folders and attributes (PRIMERVISTAZO_ITEM).
    ''' Development repositories (DESARROLLO, ids starting with "DEV") are kept apart.
    ''' </summary>
    Public Class cRepositorio
        Inherits cClaseBaseConCCom

        ''' <summary>
        ''' The kind of a repository, as the column TIPO names it.
        ''' </summary>
        Public Enum eTipo
            ESTRUCTURA = 0
            PRIMERVISTAZO = 1
            BUSCADOR = 2
            CALENDARIO = 3
            DIAGRAMA = 4
            Documental = 5
            NOTICIAS = 6
            RECURSOS = 7
            WIKI = 8
        End Enum

        ''' <summary>
        ''' How the menu shows the children of an entry: a dropdown list, or a panel with a column
        ''' per group (WUCBarraPrincipal3_Tab.Exposicion).
        ''' </summary>
        Public Enum eModoPresentacionHijos
            Desplegable = 0
            Exposicion = 1
        End Enum

        Private Const SQL_REPOSITORIO As String = "SELECT ID, NOMBRE, DESCRIPCION, TIPO, IDPADRE, ORDEN, ORDENGRUPO, MODOPRESENTACIONHIJOS, ICONO, NIVEL2EXPAND, DESARROLLO FROM REPOSITORIO"

        Private pId As String = String.Empty
        Private pNombre As String = String.Empty
        Private pDescripcion As String = String.Empty
        Private pTipo As eTipo = eTipo.ESTRUCTURA
        Private pIdPadre As String = String.Empty
        Private pOrdenGrupo As Integer
        Private pModo As eModoPresentacionHijos = eModoPresentacionHijos.Desplegable
        Private pIdIcono As String = String.Empty
        Private pNivel2Expand As Integer = 1
        Private pCargado As Boolean
        Private ReadOnly pHijos As New List(Of cRepositorio)
        Private pElementos As cRepositorioElemento.cListaElementos

        ''' <summary>
        ''' The repository aId, read from the database (Cargado tells whether it exists).
        ''' </summary>
        Public Sub New(ByVal aCom As cComunArea, ByVal aId As String)
            MyBase.New(aCom)
            pId = If(aId, String.Empty).Trim()
            Dim Dt As DataTable = aCom.BaseDatos.Tabla(SQL_REPOSITORIO & " WHERE ID = @p0 AND ACTIVO", pId)
            If Dt.Rows.Count > 0 Then Leer(Dt.Rows(0))
        End Sub

        Private Sub New(ByVal aCom As cComunArea, ByVal aFila As DataRow)
            MyBase.New(aCom)
            Leer(aFila)
        End Sub

        Private Sub Leer(ByVal R As DataRow)
            pId = Convert.ToString(R("ID")).Trim()
            pNombre = Convert.ToString(R("NOMBRE"))
            pDescripcion = Convert.ToString(R("DESCRIPCION"))
            If Not [Enum].TryParse(Convert.ToString(R("TIPO")).Trim(), True, pTipo) Then pTipo = eTipo.ESTRUCTURA
            pIdPadre = Convert.ToString(R("IDPADRE")).Trim()
            pOrdenGrupo = CInt(R("ORDENGRUPO"))
            pModo = CType(CInt(R("MODOPRESENTACIONHIJOS")), eModoPresentacionHijos)
            pIdIcono = Convert.ToString(R("ICONO")).Trim()
            pNivel2Expand = CInt(R("NIVEL2EXPAND"))
            pCargado = True
        End Sub

        ''' <summary>
        ''' The repository aId; Nothing when there is no such active repository.
        ''' </summary>
        Public Shared Function Cargar(ByVal aCom As cComunArea, ByVal aId As String) As cRepositorio
            Dim R As New cRepositorio(aCom, aId)
            If Not R.Cargado Then Return Nothing
            Return R
        End Function

        ''' <summary>
        ''' The active repositories at the top of the menu (development ones or the others), each
        ''' with its children (Hijos).
        ''' </summary>
        Public Shared Function Repositorios(ByVal aCom As cComunArea, ByVal aDesarrollo As Boolean) As List(Of cRepositorio)
            Dim Dt As DataTable = aCom.BaseDatos.Tabla(SQL_REPOSITORIO & " WHERE ACTIVO AND DESARROLLO = @p0 ORDER BY ORDENGRUPO, ORDEN, ID", aDesarrollo)
            Dim PorId As New Dictionary(Of String, cRepositorio)(StringComparer.OrdinalIgnoreCase)
            Dim Todos As New List(Of cRepositorio)
            For Each Fila As DataRow In Dt.Rows
                Dim Rep As New cRepositorio(aCom, Fila)
                PorId(Rep.Id) = Rep
                Todos.Add(Rep)
            Next
            Dim Raices As New List(Of cRepositorio)
            For Each Rep As cRepositorio In Todos
                Dim Padre As cRepositorio = Nothing
                If Rep.IdPadre <> String.Empty AndAlso PorId.TryGetValue(Rep.IdPadre, Padre) AndAlso Padre IsNot Rep Then
                    Padre.pHijos.Add(Rep)
                Else
                    Raices.Add(Rep)
                End If
            Next
            Return Raices
        End Function

        Public ReadOnly Property Cargado As Boolean
            Get
                Return pCargado
            End Get
        End Property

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

        Public ReadOnly Property Descripcion As String
            Get
                Return pDescripcion
            End Get
        End Property

        Public ReadOnly Property Tipo As eTipo
            Get
                Return pTipo
            End Get
        End Property

        Public ReadOnly Property IdPadre As String
            Get
                Return pIdPadre
            End Get
        End Property

        Public ReadOnly Property OrdenGrupo As Integer
            Get
                Return pOrdenGrupo
            End Get
        End Property

        Public ReadOnly Property ModoPresentacionHijos As eModoPresentacionHijos
            Get
                Return pModo
            End Get
        End Property

        Public ReadOnly Property IdIcono As String
            Get
                Return pIdIcono
            End Get
        End Property

        ''' <summary>
        ''' The levels of the tree that start expanded (1: the first level).
        ''' </summary>
        Public ReadOnly Property Nivel2Expand As Integer
            Get
                Return pNivel2Expand
            End Get
        End Property

        ''' <summary>
        ''' The repositories that hang from this one in the menu (filled by Repositorios).
        ''' </summary>
        Public ReadOnly Property Hijos As List(Of cRepositorio)
            Get
                Return pHijos
            End Get
        End Property

        ''' <summary>
        ''' The elements at the top of the repository's tree, each with the ones that hang from it;
        ''' read once, or again with aRecargar.
        ''' </summary>
        Public Function get_Elementos(ByVal aRecargar As Boolean) As cRepositorioElemento.cListaElementos
            If pElementos Is Nothing OrElse aRecargar Then pElementos = cRepositorioElemento.CargarElementos(Me)
            Return pElementos
        End Function

        ''' <summary>
        ''' The element aId of the repository, at any level; Nothing when there is none.
        ''' </summary>
        Public Function EncontrarElemento(ByVal aId As String) As cRepositorioElemento
            For Each E As cRepositorioElemento In get_Elementos(False).InnerCollection
                Dim R As cRepositorioElemento = E.BuscarElemento(aId)
                If R IsNot Nothing Then Return R
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The page that opens the repository, by its kind ("./WFRepositorioForm.aspx?id=3").
        ''' </summary>
        Public ReadOnly Property UrlPagina As String
            Get
                Dim Parametros As String = "?id=" & Uri.EscapeDataString(pId)
                Select Case pTipo
                    Case eTipo.PRIMERVISTAZO
                        Return "./WFPrimerVistazoForm.aspx?Id=" & Uri.EscapeDataString(pId)
                    Case eTipo.BUSCADOR
                        Return "./WFInicioform.aspx" & Parametros
                    Case eTipo.CALENDARIO, eTipo.RECURSOS
                        Return "./WFCalendario.aspx" & Parametros
                    Case eTipo.DIAGRAMA
                        Return "./WFGantt.aspx" & Parametros
                    Case eTipo.Documental
                        Return "./WFgesus.aspx" & Parametros
                    Case Else
                        Return "./WFRepositorioForm.aspx" & Parametros
                End Select
            End Get
        End Property

    End Class

End Namespace
