Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A component of a form's catalog: a tab, a block, a design element or a field. Holds what
    ''' they share: the id, the order inside its container, the grid columns, the container, the
    ''' advanced properties and the catalog row it was read from, with which the designer lists and
    ''' changes its properties.
    ''' </summary>
    Public MustInherit Class cCatalogComponentePlan
        Inherits cClaseBaseConCCom

        Protected pId As String = String.Empty
        Protected pOrden As Integer
        Protected pNcol As cNcol = Nothing
        Protected pFila As DataRow = Nothing
        Protected pPropiedadesAvanzadas As New cListaDePropiedades
        Protected pFormulario As cCatalogFormulario = Nothing
        Protected pBloqueContenedor As cCatalogFormularioBloque = Nothing
        ''' <summary>
        ''' What the responsive designer changed in memory for Save to store: the grid columns and
        ''' the title (Nothing: unchanged).
        ''' </summary>
        Protected pNcolModificado As Boolean = False
        Protected pTituloModificado As String = Nothing

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' The code of this kind of component in wf_catalogpropiedad and
        ''' wf_catalogpropiedadposible ("T" tab, "B" block, "E" design element, "C" field).
        ''' </summary>
        Protected MustOverride ReadOnly Property TipoComponente As String

        ''' <summary>
        ''' The catalog table that holds this kind of component.
        ''' </summary>
        Protected MustOverride ReadOnly Property TablaCatalogo As String

        ''' <summary>
        ''' Reads the common columns of the component's catalog row (id, orden and the grid
        ''' columns ncolxs…ncollg when the table has them) and keeps the row.
        ''' </summary>
        Protected Overridable Sub CargarDesdeFila(ByVal aFila As DataRow, ByVal aPropiedades As cListaDePropiedades)
            pFila = aFila
            pId = aFila("id").ToString
            pOrden = Entero(aFila, "orden", 0)
            If aFila.Table.Columns.Contains("ncolxs") Then
                pNcol = New cNcol(Entero(aFila, "ncolxs", 12), Entero(aFila, "ncolsm", 12), Entero(aFila, "ncolmd", 12), Entero(aFila, "ncollg", 12))
            End If
            If aPropiedades IsNot Nothing Then pPropiedadesAvanzadas = aPropiedades
        End Sub

#Region "Lectura de columnas"

        Friend Shared Function Texto(ByVal aFila As DataRow, ByVal aColumna As String, Optional ByVal aDefecto As String = "") As String
            If aFila Is Nothing OrElse Not aFila.Table.Columns.Contains(aColumna) OrElse IsDBNull(aFila(aColumna)) Then Return aDefecto
            Return aFila(aColumna).ToString
        End Function

        Friend Shared Function Entero(ByVal aFila As DataRow, ByVal aColumna As String, Optional ByVal aDefecto As Integer = 0) As Integer
            If aFila Is Nothing OrElse Not aFila.Table.Columns.Contains(aColumna) OrElse IsDBNull(aFila(aColumna)) Then Return aDefecto
            Dim v As Object = aFila(aColumna)
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            Return CInt(cListaDePropiedades.Texto2Dbl(v.ToString, aDefecto))
        End Function

        Friend Shared Function Logico(ByVal aFila As DataRow, ByVal aColumna As String, Optional ByVal aDefecto As Boolean = False) As Boolean
            If aFila Is Nothing OrElse Not aFila.Table.Columns.Contains(aColumna) OrElse IsDBNull(aFila(aColumna)) Then Return aDefecto
            Dim v As Object = aFila(aColumna)
            If TypeOf v Is Boolean Then Return CBool(v)
            Return cListaDePropiedades.Texto2Bool(v.ToString, aDefecto)
        End Function

        ''' <summary>
        ''' A column of the component's catalog row, as text (empty when missing).
        ''' </summary>
        Friend Function TextoColumna(ByVal aColumna As String) As String
            Return Texto(pFila, aColumna)
        End Function

#End Region

        Public ReadOnly Property Id As String
            Get
                Return pId
            End Get
        End Property

        ''' <summary>
        ''' The position inside its container (tab or block); the form lays its components out in
        ''' this order.
        ''' </summary>
        Public Property Orden As Integer
            Get
                Return pOrden
            End Get
            Set(ByVal value As Integer)
                pOrden = value
            End Set
        End Property

        ''' <summary>
        ''' Gives the component a new position (the responsive form numbers its components as it
        ''' lays them out).
        ''' </summary>
        Public Sub ChangeOrder(ByVal aOrden As Integer)
            pOrden = aOrden
        End Sub

        ''' <summary>
        ''' Columns of the grid (of 12) the component takes in a responsive form; 12 at every size
        ''' when the catalog has none.
        ''' </summary>
        Public Property Ncol As cNcol
            Get
                If pNcol Is Nothing Then pNcol = New cNcol(12)
                Return pNcol
            End Get
            Set(ByVal value As cNcol)
                pNcol = value
            End Set
        End Property

        ''' <summary>
        ''' The responsive designer sets the columns the component takes on the screens it shows
        ''' (medium and large; the small ones keep theirs), from 1 to 12. Save stores them.
        ''' </summary>
        Public Sub setNColumns(ByVal aNcol As Integer)
            Dim N As Integer = Math.Max(1, Math.Min(cNcol.MAXNCOL, aNcol))
            Ncol.NcolMd = N
            Ncol.NcolLg = N
            pNcolModificado = True
        End Sub

        ''' <summary>
        ''' Widens (aIncremento &gt; 0) or narrows the component on those screens, from 1 to 12.
        ''' </summary>
        Public Sub IncrementNColumns(ByVal aIncremento As Integer)
            setNColumns(Ncol.NcolLg + aIncremento)
        End Sub

        ''' <summary>
        ''' The properties stored for this component (wf_catalogpropiedad).
        ''' </summary>
        Public ReadOnly Property PropiedadesAvanzadas As cListaDePropiedades
            Get
                Return pPropiedadesAvanzadas
            End Get
        End Property

        ''' <summary>
        ''' The form the component belongs to.
        ''' </summary>
        Public Overridable Property MiFormulario As cCatalogFormulario
            Get
                Return pFormulario
            End Get
            Set(ByVal value As cCatalogFormulario)
                pFormulario = value
            End Set
        End Property

        ''' <summary>
        ''' The tab or block that holds the component (Nothing for a tab, or for a component the
        ''' form shows in no tab).
        ''' </summary>
        Public Property MiTabBloqueContenedor As cCatalogFormularioBloque
            Get
                Return pBloqueContenedor
            End Get
            Set(ByVal value As cCatalogFormularioBloque)
                pBloqueContenedor = value
            End Set
        End Property

        ''' <summary>
        ''' The tab that holds the component, directly or through its blocks.
        ''' </summary>
        Public Overridable ReadOnly Property MiTab As cCatalogFormularioTab
            Get
                Dim B As cCatalogFormularioBloque = pBloqueContenedor
                Do While B IsNot Nothing
                    If TypeOf B Is cCatalogFormularioTab Then Return CType(B, cCatalogFormularioTab)
                    B = B.Bloquecontenedor
                Loop
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Takes the component out of its tab or block; Save then stores it with no container.
        ''' </summary>
        Public Sub UnassigendTAB()
            pBloqueContenedor = Nothing
        End Sub

        ''' <summary>
        ''' The id of the tab or block that holds it, as stored (idbloque), or empty.
        ''' </summary>
        Public Overridable Property idbloque As String
            Get
                If pBloqueContenedor Is Nothing Then Return String.Empty
                Return pBloqueContenedor.Id
            End Get
            Set(ByVal value As String)
                If pFormulario IsNot Nothing AndAlso Not String.IsNullOrEmpty(value) Then
                    pBloqueContenedor = pFormulario.BuscarBloque(value)
                Else
                    pBloqueContenedor = Nothing
                End If
            End Set
        End Property

#Region "Miembros que cada clase de componente concreta"

        ''' <summary>
        ''' The component's data type; only fields have one.
        ''' </summary>
        Public Overridable Function Tipo(Optional ByVal aRecargar As Boolean = False) As cCatalogFormularioTipoDatos
            Return Nothing
        End Function

        ''' <summary>
        ''' Width in design units (ConvertDim turns it into pixels).
        ''' </summary>
        Public Overridable ReadOnly Property Width As Integer
            Get
                Return Entero(pFila, "width", 0)
            End Get
        End Property

        Public Overridable ReadOnly Property Decimales As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The value the component holds for the form's record; only fields hold one.
        ''' </summary>
        Public Overridable ReadOnly Property MiDatoProceso As cDatoProceso
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' A short description for traces and the step debugger: "[kind id] name".
        ''' </summary>
        Public Overridable ReadOnly Property TrazaParaDebug As String
            Get
                Return "[" & TipoComponente & " " & pId & "] " & If(pFormulario IsNot Nothing, pFormulario.Nombre, String.Empty)
            End Get
        End Property

#End Region

#Region "Propiedades y diseño"

        ''' <summary>
        ''' Every property this kind of component may have, with this component's values.
        ''' </summary>
        Public Overridable ReadOnly Property Todas_Las_Propiedades_Posibles As cListaDePropiedades
            Get
                Return cListaDePropiedades.CargarPosibles(MiCom.BaseDatos, TipoComponente, pPropiedadesAvanzadas, pFila)
            End Get
        End Property

        ''' <summary>
        ''' Stores P.ValorModificado as the value of property P of this component, and re-reads
        ''' the component's row so that it takes the value. Err gets the reason when it fails.
        ''' </summary>
        Public Overridable Function Modifica_propiedad(ByRef Err As String, ByVal P As cPropiedad) As Boolean
            Dim IdFormulario As String = If(pFormulario IsNot Nothing, pFormulario.Id, String.Empty)
            If Not cListaDePropiedades.GuardarPropiedad(MiCom.BaseDatos, TipoComponente, pId, IdFormulario, TablaCatalogo, P, pPropiedadesAvanzadas, Err) Then Return False
            If P.Columna <> String.Empty Then RecargarFila()
            Return True
        End Function

        ''' <summary>
        ''' Reads the component's catalog row again.
        ''' </summary>
        Protected Sub RecargarFila()
            Dim T As DataTable = MiCom.BaseDatos.Tabla("SELECT * FROM " & TablaCatalogo & " WHERE id = @p0", CInt(pId))
            If T.Rows.Count > 0 Then CargarDesdeFila(T.Rows(0), pPropiedadesAvanzadas)
        End Sub

        ''' <summary>
        ''' Stores the component's position: its container (idbloque) and, with aGuardarOrden, its
        ''' order; and the grid columns and title the designer changed. A block also stores its
        ''' children when aGuardarHijos is set.
        ''' </summary>
        Public Overridable Sub Save(ByVal aGuardarHijos As Boolean, Optional ByVal aGuardarOrden As Boolean = True)
            Dim IdB As Object = DBNull.Value
            If pBloqueContenedor IsNot Nothing AndAlso IsNumeric(pBloqueContenedor.Id) Then IdB = CInt(pBloqueContenedor.Id)
            If Not IsNumeric(pId) Then Exit Sub
            MiCom.BaseDatos.Ejecutar("UPDATE " & TablaCatalogo & " SET " & ColumnaContenedor & " = @p0" & If(aGuardarOrden, ", orden = @p1", String.Empty) & " WHERE id = @p2", IdB, pOrden, CInt(pId))
            If pNcolModificado Then
                MiCom.BaseDatos.Ejecutar("UPDATE " & TablaCatalogo & " SET ncolxs = @p0, ncolsm = @p1, ncolmd = @p2, ncollg = @p3 WHERE id = @p4",
                                         Ncol.NcolXs, Ncol.NcolSm, Ncol.NcolMd, Ncol.NcolLg, CInt(pId))
                pNcolModificado = False
            End If
            If pTituloModificado IsNot Nothing Then
                MiCom.BaseDatos.Ejecutar("UPDATE " & TablaCatalogo & " SET titulo = @p0 WHERE id = @p1", pTituloModificado, CInt(pId))
                pTituloModificado = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The column of the catalog table that holds the container's id.
        ''' </summary>
        Protected Overridable ReadOnly Property ColumnaContenedor As String
            Get
                Return "idbloque"
            End Get
        End Property

        ''' <summary>
        ''' Removes the component from the catalog, with its properties.
        ''' </summary>
        Public Overridable Function Delete(Optional ByVal aBorrarHijos As Boolean = False) As Boolean
            Try
                If Not IsNumeric(pId) Then Return False
                MiCom.BaseDatos.Ejecutar("DELETE FROM wf_catalogpropiedad WHERE tipocomponente = @p0 AND idcomponente = @p1", TipoComponente, CInt(pId))
                MiCom.BaseDatos.Ejecutar("DELETE FROM " & TablaCatalogo & " WHERE id = @p0", CInt(pId))
                Return True
            Catch ex As Exception
                TrataError(ex.Message, "Delete", TrazaParaDebug, False)
                Return False
            End Try
        End Function

#End Region

    End Class

End Namespace
