' Builds an in-memory tree of cMemoriaNodoPrimervistazo nodes from cPrimerVistazoAtributo items.
' CargarAtributo creates one node, attaches it under its parent, records the attribute in a flat
' collection keyed by Key, optionally refreshes its count and decides whether the parent starts
' expanded. CargarAgrupacionesSegunNodo loads an attribute's groupings and recurses through its
' descendants, calling CargarAtributo for each. A second class holds SQL fragments and joins them
' into query text.
Imports _Apunte

Public Class cPrimervistazo2Tool

    ''' <summary>
    ''' PNode is dereferenced when the node is attached, so a parent node must always be passed.
    ''' </summary>
    Public Shared Function CargarAtributo(ByRef Elemento As cPrimerVistazoAtributo, ByRef PNode As cMemoriaNodoPrimervistazo _
                                          , DentroDeAgrupacion As Boolean, CONFIG_ARBOL_MAXCHAR_LINEA As String, ByRef ArbolCollection As Collection) As cMemoriaNodoPrimervistazo

        Dim MiComR As cComunArea = Elemento.MiCom
        Dim lclNodeNew As cMemoriaNodoPrimervistazo
        Dim lStrId As String = Elemento.IdIcono
        Dim lStrNombre As String = Elemento.NombreTraducido
        Dim lcNewNode As cMemoriaNodoPrimervistazo

        If lStrNombre.Length > CONFIG_ARBOL_MAXCHAR_LINEA Then lStrNombre = cUtilMisc.pAuxPreparaTextoArbol(lStrNombre, CONFIG_ARBOL_MAXCHAR_LINEA, False)
        lclNodeNew = New cMemoriaNodoPrimervistazo(Elemento, PNode Is Nothing)

        ' The displayed text is the translated NombreOriginal, wrapped by pAuxPreparaTextoArbol
        ' when longer than the line limit.
        lclNodeNew.Texto = MiComR.GetWord(Elemento.NombreOriginal, Nothing)
        lclNodeNew.Numero = Elemento.Numero
        lclNodeNew.Clave = Elemento.Key

        lclNodeNew.ParentNode = PNode
        ' Children are keyed by Clave, and Collection.Add throws on a duplicate key, so one parent
        ' cannot hold two children with the same Key.
        PNode.chilNodes.Add(lclNodeNew, lclNodeNew.Clave)

        If lclNodeNew.Texto.Length > CONFIG_ARBOL_MAXCHAR_LINEA Then lclNodeNew.Texto = cUtilMisc.pAuxPreparaTextoArbol(lclNodeNew.Texto, CONFIG_ARBOL_MAXCHAR_LINEA, False)

        ' Guarded so an attribute reached more than once stays registered only once, with its
        ' first occurrence.
        If Not ArbolCollection.Contains(Elemento.Key) Then
            ArbolCollection.Add(Elemento, Elemento.Key)
        End If

        ' Stays 0 unless the attribute asks for an update and the count is read without error.
        Dim NumerosActualizados As Integer = 0
        If Elemento.ActualizarNumero Then
            ActualizarNumeroNodo(Elemento, lclNodeNew, NumerosActualizados)
        End If

        ' Nodes with a grouping start collapsed. Their groupings are marked pending only when not
        ' already being loaded from inside a grouping.
        If Elemento.SqlGroup <> "" AndAlso Elemento.SqlGroup <> "" Then
            lclNodeNew.Expandido = False
            lclNodeNew.PendienteAgrupaciones = Not DentroDeAgrupacion
        End If

        ' A parent with pending groupings stays collapsed. Otherwise a child with a positive count
        ' expands it, and a first child with no count collapses it. Example: first child count 0
        ' collapses the parent, then a second child with count 5 expands it.
        If PNode.PendienteAgrupaciones Then
            PNode.Expandido = False
        Else
            If NumerosActualizados > 0 Then
                PNode.Expandido = True
            Else
                If PNode.chilNodes.Count = 1 And NumerosActualizados = 0 Then PNode.Expandido = False
            End If
        End If

        If lStrId <> "" Then
            lclNodeNew.URLIcono = cAppIco.UrlIcoXId(lStrId, MiComR)
        End If


        lcNewNode = lclNodeNew

        Return lcNewNode
    End Function

    ''' <summary>
    ''' On failure aNumero keeps its prior value and "?" is appended to the node's number, for
    ''' example "12" becomes "12?".
    ''' </summary>
    Public Shared Sub ActualizarNumeroNodo(Elemento As cPrimerVistazoAtributo, ByRef PNode As cMemoriaNodoPrimervistazo, ByRef aNumero As Integer)
        Try
            aNumero = Elemento.NumeroElementosNodo
            PNode.Numero = aNumero.ToString()
        Catch ex As Exception
            PNode.Numero = PNode.Numero & "?"
        End Try
    End Sub

    ''' <summary>
    ''' When no attribute is given it is looked up by the node's Clave. The pending flag is cleared
    ''' once groupings are loaded. Each child is loaded with DentroDeAgrupacion True, so nested
    ''' grouping nodes are not marked pending. The recursion passes the child attribute directly to
    ''' skip the lookup.
    ''' </summary>
    Public Shared Sub CargarAgrupacionesSegunNodo(ByRef aNodePadreGrupo As cMemoriaNodoPrimervistazo, CONFIG_ARBOL_MAXCHAR_LINEA As String, ByRef ArbolCollection As Collection _
                                                  , ByRef ArbolPrimerVistazo As cPrimerVistazo, Optional ByRef aAtributo As cPrimerVistazoAtributo = Nothing)

        If aNodePadreGrupo Is Nothing Then Exit Sub

        If aAtributo Is Nothing Then aAtributo = ArbolPrimerVistazo.FindItem(aNodePadreGrupo.Clave)
        If aAtributo Is Nothing Then Exit Sub

        aAtributo.CargarAgrupacionesSegunNodo()
        aNodePadreGrupo.PendienteAgrupaciones = False

        For Each lclElemento As cPrimerVistazoAtributo In aAtributo.Inferiores
            Dim lcNewNode As cMemoriaNodoPrimervistazo
            lcNewNode = CargarAtributo(lclElemento, aNodePadreGrupo, True, CONFIG_ARBOL_MAXCHAR_LINEA, ArbolCollection)
            If lclElemento.Inferiores.Count > 0 Then
                CargarAgrupacionesSegunNodo(lcNewNode, CONFIG_ARBOL_MAXCHAR_LINEA, ArbolCollection, ArbolPrimerVistazo, lclElemento)
            End If
        Next
    End Sub
End Class

''' <summary>
''' Query pieces for a node, defaulting to a select, count and order on Vw_Tarea_Trabajo_Corta. Only
''' TxtSql and TxtSqlOrder combine them.
''' </summary>
Public Class XXXXPrimerVistazoArbolNodeTag
    Public pSqlVariables As String
    Public pSqlSelect As String = SQL_CON_CAMPOS
    Public pSql4Count As String = SQL_COUNT
    Public pSqlCond As String = ""
    Public pSQLGroup As String = ""
    Public pSqlFromGroup As String = ""
    Public pSqlOrden As String = SQL_ORDER
    Public pSqlSum As String = ""
    Public pNbFormulario As String = ""
    Public pNombre As String = ""
    Public Identif As String = ""
    Public CatalogFormDessigner As String = ""

    Public Const SQL_CON_CAMPOS As String = " SELECT ID, FECHA, HORA, ASUNTO, TIPO,  NBPROYECTO, NBCLIENTE, CREADOR, NBCREADOR, APELLCREADOR, FACT, MODO, MARCA, VISTO,NBACTIVIDAD " _
    + " FROM Vw_Tarea_Trabajo_Corta"
    Public Const SQL_COUNT As String = " SELECT COUNT(*) FROM Vw_Tarea_Trabajo_Corta "
    Public Const SQL_ORDER As String = " ORDER BY FECHA ASC, HORA ASC "

    ''' <summary>
    ''' Only the condition is set. pSqlVariables stays Nothing, which VB string concatenation treats
    ''' as empty.
    ''' </summary>
    Public Sub New(aSqlCond As String)
        Me.pSqlCond = aSqlCond
    End Sub

    ''' <summary>
    ''' pSql4Count and pSqlSum are not parameters here, so they keep their defaults.
    ''' </summary>
    Public Sub New(aSqlSelect As String, aSqlCond As String, aSqlOrden As String, aSQLGroup As String _
                   , aSqlFromGroup As String, aNbFormulario As String, aSqlVariables As String _
                   , aNombre As String, aCatalogFormDessiger As String)
        With Me
            .pSqlSelect = aSqlSelect
            .pSqlCond = aSqlCond
            .pSqlOrden = aSqlOrden
            .pSQLGroup = aSQLGroup
            .pSqlFromGroup = aSqlFromGroup
            .pNbFormulario = aNbFormulario
            .pSqlVariables = aSqlVariables
            .pNombre = aNombre
            .CatalogFormDessigner = aCatalogFormDessiger
        End With
    End Sub

    ReadOnly Property TxtSql() As String
        Get
            ' Pieces are joined with single spaces and no keyword is added, so the condition must
            ' carry its own WHERE. Example: Nothing, " SELECT ...", "WHERE A=1" gives "  SELECT
            ' ... WHERE A=1".
            TxtSql = pSqlVariables + " " + pSqlSelect + " " + pSqlCond
        End Get
    End Property

    ReadOnly Property TxtSqlOrder() As String
        Get
            ' Appends the order clause after the condition.
            TxtSqlOrder = Me.TxtSql + " " + Me.pSqlOrden
        End Get
    End Property

End Class
