Imports System.Data
Imports System.Globalization

Namespace _Apunte

    ''' <summary>
    ''' An element of a repository's tree (REPOSITORIO_ELEMENTO): a kind of record whose rows are
    ''' the tree's nodes, read with its SQL (SQLNODOS). The elements hang from one another
    ''' (IDPADRE): the nodes of an element hang from the node of the element above that was
    ''' expanded, whose id its SQL reads as [@PGS!IDPADRE] (the one above that as [@PGS!IDPADRE2],
    ''' and so on; [@PGS!IDNODOPADRE] is the node it hangs from). The SQL answers a row per node
    ''' with the columns ID and DESCRIPCION, and may add ICONO (its icon, else the element's) and
    ''' IDSUPERIOR (another node of the same rows it hangs from).
    ''' NivelDeRepositorio is the element's depth (0 at the top).
    ''' </summary>
    Public Class cRepositorioElemento
        Inherits cClaseBaseConCCom

        ''' <summary>
        ''' The elements that hang from one (or the top ones of a repository), in order.
        ''' </summary>
        Public Class cListaElementos
            Private ReadOnly pLista As New Collection

            Public ReadOnly Property InnerCollection As Collection
                Get
                    Return pLista
                End Get
            End Property

            Public ReadOnly Property CountEL As Integer
                Get
                    Return pLista.Count
                End Get
            End Property

            Friend Sub Add(ByVal aElemento As cRepositorioElemento)
                pLista.Add(aElemento, aElemento.Id)
            End Sub
        End Class

        Public Const VARIABLE_PADRE As String = "IDPADRE"
        Public Const VARIABLE_NODO_PADRE As String = "IDNODOPADRE"

        Private ReadOnly pRepositorio As cRepositorio
        Private ReadOnly pId As String
        Private ReadOnly pNombre As String
        Private ReadOnly pIdIcono As String
        Private ReadOnly pSqlNodos As String
        Private ReadOnly pNivel As Integer
        Private ReadOnly pHijos As New cListaElementos

        Private Sub New(ByVal aRepositorio As cRepositorio, ByVal aPadre As cRepositorioElemento, ByVal R As DataRow)
            MyBase.New(aRepositorio.MiCom)
            pRepositorio = aRepositorio
            pNivel = If(aPadre Is Nothing, 0, aPadre.NivelDeRepositorio + 1)
            pId = Convert.ToString(R("ID"), CultureInfo.InvariantCulture)
            pNombre = Convert.ToString(R("NOMBRE"))
            pIdIcono = Convert.ToString(R("ICONO")).Trim()
            pSqlNodos = Convert.ToString(R("SQLNODOS"))
        End Sub

        ''' <summary>
        ''' The elements of aRepositorio from the database, the top ones in the list and the rest
        ''' under them, each level in the order of ORDEN.
        ''' </summary>
        Friend Shared Function CargarElementos(ByVal aRepositorio As cRepositorio) As cListaElementos
            Dim Dt As DataTable = aRepositorio.MiCom.BaseDatos.Tabla("SELECT ID, IDPADRE, NOMBRE, ICONO, SQLNODOS FROM REPOSITORIO_ELEMENTO WHERE IDREPOSITORIO = @p0 ORDER BY ORDEN, ID", aRepositorio.Id)
            Dim Lista As New cListaElementos
            AniadirHijos(aRepositorio, Nothing, Dt, Lista)
            Return Lista
        End Function

        Private Shared Sub AniadirHijos(ByVal aRepositorio As cRepositorio, ByVal aPadre As cRepositorioElemento, ByVal aDt As DataTable, ByVal aLista As cListaElementos)
            Dim IdPadre As String = If(aPadre Is Nothing, String.Empty, aPadre.Id)
            For Each R As DataRow In aDt.Rows
                If Convert.ToString(R("IDPADRE"), CultureInfo.InvariantCulture) <> IdPadre Then Continue For
                Dim E As New cRepositorioElemento(aRepositorio, aPadre, R)
                aLista.Add(E)
                AniadirHijos(aRepositorio, E, aDt, E.pHijos)
            Next
        End Sub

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

        Public ReadOnly Property IdIcono As String
            Get
                Return pIdIcono
            End Get
        End Property

        Public ReadOnly Property NivelDeRepositorio As Integer
            Get
                Return pNivel
            End Get
        End Property

        Public ReadOnly Property MiRepositorio As cRepositorio
            Get
                Return pRepositorio
            End Get
        End Property

        Public ReadOnly Property ElementosHijos As cListaElementos
            Get
                Return pHijos
            End Get
        End Property

        ''' <summary>
        ''' This element or one below it whose id is aId; Nothing when there is none.
        ''' </summary>
        Public Function BuscarElemento(ByVal aId As String) As cRepositorioElemento
            If pId = aId Then Return Me
            For Each E As cRepositorioElemento In pHijos.InnerCollection
                Dim R As cRepositorioElemento = E.BuscarElemento(aId)
                If R IsNot Nothing Then Return R
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The nodes of the element that hang from a node of the element above: aIdsNodosPadre are
        ''' the ids of the expanded nodes of the elements above, the farthest first (the last one is
        ''' [@PGS!IDPADRE]; empty entries are skipped), aNodoPadre the node they hang from (Nothing at
        ''' the top). The answer holds the nodes of the first level; the others hang from them
        ''' (NodosHijo).
        ''' </summary>
        Public Function CargarNodosDelRepositorio(ByVal aIdsNodosPadre() As String, ByVal aIdNodoPadre As String, ByVal aNodoPadre As cRespositorioNodo) As Collection
            Dim Valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim n As Integer = 1
            If aIdsNodosPadre IsNot Nothing Then
                For i As Integer = aIdsNodosPadre.Length - 1 To 0 Step -1
                    If String.IsNullOrEmpty(aIdsNodosPadre(i)) Then Continue For
                    Valores(VARIABLE_PADRE & If(n = 1, String.Empty, n.ToString(CultureInfo.InvariantCulture))) = aIdsNodosPadre(i)
                    n += 1
                Next
            End If
            Valores(VARIABLE_NODO_PADRE) = If(aIdNodoPadre, String.Empty)

            Dim SQL As String = cUtilSustituirVariables.SustituirVariables(MiCom, pSqlNodos, Nothing, Valores)
            Dim Dt As DataTable = MiCom.BaseDatos.Tabla(SQL)
            Dim ConIcono As Boolean = Dt.Columns.Contains("ICONO")
            Dim ConSuperior As Boolean = Dt.Columns.Contains("IDSUPERIOR")
            Dim IdContexto As String = If(aNodoPadre Is Nothing, String.Empty, aNodoPadre.Id)

            Dim PorId As New Dictionary(Of String, cRespositorioNodo)
            Dim Orden As New List(Of KeyValuePair(Of cRespositorioNodo, String))
            For Each R As DataRow In Dt.Rows
                Dim IdNodo As String = Convert.ToString(R("ID"), CultureInfo.InvariantCulture)
                If PorId.ContainsKey(IdNodo) Then Continue For
                Dim Icono As String = pIdIcono
                If ConIcono AndAlso Not IsDBNull(R("ICONO")) AndAlso Convert.ToString(R("ICONO")).Trim() <> String.Empty Then Icono = Convert.ToString(R("ICONO")).Trim()
                Dim Superior As String = If(ConSuperior, Convert.ToString(R("IDSUPERIOR"), CultureInfo.InvariantCulture), String.Empty)
                Dim Nodo As New cRespositorioNodo(Me, IdNodo, Convert.ToString(R("DESCRIPCION")), Icono, R)
                PorId(IdNodo) = Nodo
                Orden.Add(New KeyValuePair(Of cRespositorioNodo, String)(Nodo, Superior))
            Next

            Dim Resultado As New Collection
            For Each Par As KeyValuePair(Of cRespositorioNodo, String) In Orden
                Dim Superior As cRespositorioNodo = Nothing
                If Par.Value <> String.Empty AndAlso Par.Value <> Par.Key.Id Then PorId.TryGetValue(Par.Value, Superior)
                If Superior Is Nothing Then
                    Par.Key.Contexto = IdContexto
                    Resultado.Add(Par.Key, Par.Key.claveParaId)
                Else
                    Par.Key.Contexto = Superior.Id
                    Superior.NodosHijo.Add(Par.Key, Par.Key.claveParaId)
                End If
            Next
            Return Resultado
        End Function

    End Class

End Namespace
