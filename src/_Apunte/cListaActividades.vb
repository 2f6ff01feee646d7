Imports System.Web.UI

Namespace _Apunte

    ''' <summary>
    ''' The query and state behind a list of activities: the parts of its SQL (select, condition,
    ''' extra condition, order), the rows read (pSel) and the page shown, the sort chosen by the
    ''' user, the selected row and the columns (keyed by their database name), plus the form whose
    ''' fields describe columns that are not predefined.
    ''' </summary>
    <Serializable()>
    Public Class cListaActividades

        ''' <summary>Rows per page when the setting LISTAACTIVIDADES_REGISTROS_POR_PAGINA is not set.</summary>
        Private Const TAMANIO_PAGINA_POR_DEFECTO As Integer = 20

        Private ReadOnly pCom As cComunArea
        Private ReadOnly pColumnas As New Collection
        <NonSerialized()> Private pPagina As Page
        <NonSerialized()> Private pForm As cCatalogFormulario
        Private pSqlValores As Object()
        Private pNombreForm As String = String.Empty
        Private pMenuContextual As Object
        Private pEventoAbrirNuevaVentana As System.Web.UI.ImageClickEventHandler

        Public Property Id As String = String.Empty
        ''' <summary>The column that identifies each row (one row per id is shown).</summary>
        Public Property ColumnaId As String = String.Empty
        Public Property SqlSelect As String = String.Empty
        ''' <summary>The text that follows the FROM of SqlSelect (normally WHERE ...).</summary>
        Public Property SqlWhere As String = String.Empty
        ''' <summary>
        ''' The values of the parameters that SqlWhere names (@p0, @p1, ...): those of the tree node
        ''' the list comes from, or else the ones set.
        ''' </summary>
        Public Property SqlValores As Object()
            Get
                If pNodeElement IsNot Nothing Then Return pNodeElement.SqlValores
                Return pSqlValores
            End Get
            Set(ByVal value As Object())
                pSqlValores = value
            End Set
        End Property
        ''' <summary>A further condition added to SqlWhere (without WHERE).</summary>
        Public Property SqlAdicionalcond As String = String.Empty
        Public Property SqlOrder As String = String.Empty
        ''' <summary>The grouping of the tree node the list comes from.</summary>
        Public Property SqlGroup As String = String.Empty
        Public Property SqlFromGroup As String = String.Empty
        Public Property pSelSQL As String = String.Empty
        Public Property pSel As _Comunes.cSelect_
        ''' <summary>The page shown, from 1; 0 shows every row.</summary>
        Public Property pPaginaActual As Integer = 1
        Public Property NumeroResultados As Integer
        Public Property SelectedRowId As String = String.Empty
        ''' <summary>The column last sorted by, and whether ascending.</summary>
        Public Property UltimoOrden As String = String.Empty
        Public Property UltimoAsc As Boolean = True
        Public Property pNodeElement As cPrimerVistazoAtributo

        Public Sub New(ByVal aCom As cComunArea)
            pCom = aCom
        End Sub

        Public ReadOnly Property MiCom As cComunArea
            Get
                Return pCom
            End Get
        End Property

        Public ReadOnly Property BaseDatos As _Comunes.cbasedatos
            Get
                Return pCom.BaseDatos
            End Get
        End Property

        Public Property pPag As Page
            Get
                Return pPagina
            End Get
            Set(ByVal value As Page)
                pPagina = value
            End Set
        End Property

        ''' <summary>
        ''' The columns shown, keyed by database column name.
        ''' </summary>
        Public ReadOnly Property Columnas As Collection
            Get
                Return pColumnas
            End Get
        End Property

        Public ReadOnly Property Sel As _Comunes.cSelect_
            Get
                Return pSel
            End Get
        End Property

        ''' <summary>
        ''' The form (by name) whose fields give the columns that are not predefined; Nothing
        ''' without one.
        ''' </summary>
        Public Property NombreForm As String
            Get
                Return pNombreForm
            End Get
            Set(ByVal value As String)
                If value <> pNombreForm Then pForm = Nothing
                pNombreForm = If(value, String.Empty)
            End Set
        End Property

        Public ReadOnly Property Form As cCatalogFormulario
            Get
                If pForm Is Nothing AndAlso pNombreForm.Trim <> String.Empty Then
                    Dim F As New cCatalogFormulario(pCom)
                    If F.LoadXNombre(pNombreForm.Trim, Nothing) Then pForm = F
                End If
                Return pForm
            End Get
        End Property

        ''' <summary>
        ''' The whole query: select, condition with the extra condition, and order.
        ''' </summary>
        Public ReadOnly Property SqlCompleta As String
            Get
                Dim Where As String = If(SqlWhere, String.Empty).Trim
                Dim Adicional As String = If(SqlAdicionalcond, String.Empty).Trim
                If Adicional <> String.Empty Then
                    If Where.StartsWith("WHERE", StringComparison.OrdinalIgnoreCase) Then
                        Where = "WHERE (" & Where.Substring(5).Trim & ") AND (" & Adicional & ")"
                    ElseIf Where = String.Empty Then
                        Where = "WHERE " & Adicional
                    Else
                        Where &= " AND (" & Adicional & ")"
                    End If
                End If
                Return SqlSelect & " " & Where & " " & pSqlOrder
            End Get
        End Property

        ''' <summary>
        ''' The order as a clause (ORDER BY added when SqlOrder only names the columns).
        ''' </summary>
        Public ReadOnly Property pSqlOrder As String
            Get
                Dim Orden As String = If(SqlOrder, String.Empty).Trim
                If Orden = String.Empty OrElse Orden.StartsWith("ORDER BY", StringComparison.OrdinalIgnoreCase) Then Return Orden
                Return "ORDER BY " & Orden
            End Get
        End Property

        ''' <summary>
        ''' Rows per page (setting LISTAACTIVIDADES_REGISTROS_POR_PAGINA, 20 when not set).
        ''' </summary>
        Public ReadOnly Property TamanioPagina As Integer
            Get
                Dim n As Integer = CInt(Val(pCom.Get_ConfigValue2("LISTAACTIVIDADES_REGISTROS_POR_PAGINA")))
                If n <= 0 Then n = TAMANIO_PAGINA_POR_DEFECTO
                Return n
            End Get
        End Property

        ''' <summary>
        ''' Whether one page is shown rather than every row.
        ''' </summary>
        Public ReadOnly Property PaginarResultados As Boolean
            Get
                Return pPaginaActual > 0 AndAlso TamanioPagina > 0
            End Get
        End Property

        Public ReadOnly Property CSSHead As String
            Get
                Return " PWTableHeader "
            End Get
        End Property

        Public ReadOnly Property CSSRow1 As String
            Get
                Return " PWTableRow PWTableRow1 "
            End Get
        End Property

        Public ReadOnly Property CSSRow2 As String
            Get
                Return " PWTableRow PWTableRow2 "
            End Get
        End Property

        Public ReadOnly Property CSSRowSelected As String
            Get
                Return " PWTableRow PWTableRowSelected "
            End Get
        End Property

        ''' <summary>
        ''' What the open-in-a-new-window button of each row does; Nothing for no such button.
        ''' </summary>
        Public Property EventoSeleccionarAbrirNuevaVentana As System.Web.UI.ImageClickEventHandler
            Get
                Return pEventoAbrirNuevaVentana
            End Get
            Set(ByVal value As System.Web.UI.ImageClickEventHandler)
                pEventoAbrirNuevaVentana = value
            End Set
        End Property

        ''' <summary>
        ''' The context menu of the rows (its context name and the attributes it reads from each
        ''' row); Nothing for none.
        ''' </summary>
        Public ReadOnly Property m_Menucontextual As Object
            Get
                Return pMenuContextual
            End Get
        End Property

        Public Sub TrataError(ByVal aEx As Exception, ByVal aDonde As String, Optional ByVal aInfo As String = "", Optional ByVal aMostrar As Boolean = False)
            pCom.TrataError(aEx.Message, Me.GetType.Name & "." & aDonde, aInfo, aMostrar)
        End Sub

    End Class

End Namespace
