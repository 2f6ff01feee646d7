Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A block of a form (wf_catalogformulariobloque): a group of fields, design elements and
    ''' other blocks, inside a tab or another block. A tab is a block of the first level
    ''' (cCatalogFormularioTab).
    ''' </summary>
    Public Class cCatalogFormularioBloque
        Inherits cCatalogFormularioElementoGenerico

        Protected pTipo As eTipoBloque = eTipoBloque.Bloque
        Protected pTitulo As String = String.Empty
        Protected pVisible As Boolean = True
        Protected pSoloLectura As Boolean = False
        Protected pCssClass As String = String.Empty
        Protected pPrimeroEnLinea As Boolean = False
        Protected pTituloXCalculo As String = Nothing
        Protected pCssClassXCalculo As String = Nothing
        Protected pCalculoOnLoad As cCalculo = Nothing

        ''' <summary>
        ''' Everything the block holds (fields, design elements and blocks), keyed "C:name",
        ''' "E:id" and "B:id".
        ''' </summary>
        Protected pControles As New Collection

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        Protected Overrides ReadOnly Property TipoComponente As String
            Get
                Return "B"
            End Get
        End Property

        Protected Overrides ReadOnly Property TablaCatalogo As String
            Get
                Return "wf_catalogformulariobloque"
            End Get
        End Property

        Protected Overrides ReadOnly Property ColumnaContenedor As String
            Get
                Return "idbloquepadre"
            End Get
        End Property

        ''' <summary>
        ''' Reads a row of wf_catalogformulariobloque (and the block's calculation, when it has
        ''' one).
        ''' </summary>
        Friend Sub Cargar(ByVal aFormulario As cCatalogFormulario, ByVal aFila As DataRow, ByVal aPropiedades As cListaDePropiedades)
            pFormulario = aFormulario
            CargarDesdeFila(aFila, aPropiedades)
        End Sub

        Protected Overrides Sub CargarDesdeFila(ByVal aFila As DataRow, ByVal aPropiedades As cListaDePropiedades)
            MyBase.CargarDesdeFila(aFila, aPropiedades)
            pTipo = CType(Entero(aFila, "tipo", eTipoBloque.Bloque), eTipoBloque)
            pTitulo = Texto(aFila, "titulo")
            pVisible = Logico(aFila, "visible", True)
            pSoloLectura = Logico(aFila, "sololectura", False)
            pCssClass = Texto(aFila, "cssclass")
            pPrimeroEnLinea = Logico(aFila, "primeroenlinea", False)
            pCalculoOnLoad = cCatalogFormulario.NuevoCalculo(MiCom, Texto(aFila, "calculo_onload"))
        End Sub

        Public ReadOnly Property Tipo As eTipoBloque
            Get
                Return pTipo
            End Get
        End Property

        ''' <summary>
        ''' The block that holds this one (for a tab, Nothing).
        ''' </summary>
        Public ReadOnly Property Bloquecontenedor As cCatalogFormularioBloque
            Get
                Return pBloqueContenedor
            End Get
        End Property

        Public Overrides ReadOnly Property MiTab As cCatalogFormularioTab
            Get
                If TypeOf Me Is cCatalogFormularioTab Then Return CType(Me, cCatalogFormularioTab)
                Return MyBase.MiTab
            End Get
        End Property

        ''' <summary>
        ''' The title as the catalog keeps it (it may carry an icon, ¤id¤, and words, ¬).
        ''' </summary>
        Public ReadOnly Property Titulo_ As String
            Get
                Return pTitulo
            End Get
        End Property

        ''' <summary>
        ''' The title shown: the one a calculation gave, else the catalog's, in the user's
        ''' language and without the icon. The responsive designer gives it a new one, which Save
        ''' stores.
        ''' </summary>
        Public Property Titulo As String
            Get
                If pTituloXCalculo IsNot Nothing Then Return pTituloXCalculo
                Return cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, pTitulo)
            End Get
            Set(ByVal value As String)
                pTitulo = If(value, String.Empty)
                pTituloModificado = pTitulo
            End Set
        End Property

        Public Property TituloXCalculo As String
            Get
                Return pTituloXCalculo
            End Get
            Set(ByVal value As String)
                pTituloXCalculo = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return pVisible
            End Get
            Set(ByVal value As Boolean)
                pVisible = value
            End Set
        End Property

        Public Property SoloLectura As Boolean
            Get
                Return pSoloLectura
            End Get
            Set(ByVal value As Boolean)
                pSoloLectura = value
            End Set
        End Property

        ''' <summary>
        ''' The CSS class of the block: the one a calculation gave, else the catalog's.
        ''' </summary>
        Public ReadOnly Property CssClass As String
            Get
                If Not String.IsNullOrEmpty(pCssClassXCalculo) Then Return pCssClassXCalculo
                Return pCssClass
            End Get
        End Property

        Public Property CssClassXCalculo As String
            Get
                Return pCssClassXCalculo
            End Get
            Set(ByVal value As String)
                pCssClassXCalculo = value
            End Set
        End Property

        ''' <summary>
        ''' Whether the block starts a new row of the grid.
        ''' </summary>
        Public ReadOnly Property primeroenlinea As Boolean
            Get
                Return pPrimeroEnLinea
            End Get
        End Property

        ''' <summary>
        ''' The calculation run when the form loads the block (Nothing when it has none).
        ''' </summary>
        Public ReadOnly Property Calculo_OnLoad As cCalculo
            Get
                Return pCalculoOnLoad
            End Get
        End Property

        Public Overrides ReadOnly Property TrazaParaDebug As String
            Get
                Return "[" & If(pTipo = eTipoBloque.Tabs, "TAB", "BLOQUE") & " " & pId & "] " & pTitulo
            End Get
        End Property

#Region "Contenido"

        Private Shared Function Clave(ByVal aElemento As Object) As String
            If TypeOf aElemento Is cCatalogProcesoCampo Then Return "C:" & CType(aElemento, cCatalogProcesoCampo).Nombre
            If TypeOf aElemento Is cCatalogFormularioElementoDiseno Then Return "E:" & CType(aElemento, cCatalogFormularioElementoDiseno).Id
            Return "B:" & CType(aElemento, cCatalogComponentePlan).Id
        End Function

        Private Sub pAdd(ByVal aElemento As cCatalogComponentePlan, ByVal aAsignarContenedor As Boolean)
            If aElemento Is Nothing Then Exit Sub
            Dim K As String = Clave(aElemento)
            If pControles.Contains(K) Then pControles.Remove(K)
            pControles.Add(aElemento, K)
            If aAsignarContenedor Then aElemento.MiTabBloqueContenedor = Me
        End Sub

        Private Sub pRemove(ByVal aElemento As cCatalogComponentePlan)
            If aElemento Is Nothing Then Exit Sub
            Dim K As String = Clave(aElemento)
            If pControles.Contains(K) Then pControles.Remove(K)
            If aElemento.MiTabBloqueContenedor Is Me Then aElemento.UnassigendTAB()
        End Sub

        ''' <summary>
        ''' Puts a block inside this one. With aAsignarContenedor False the block is only listed
        ''' here and keeps its own container (the designer's tab of loose blocks does so).
        ''' </summary>
        Public Sub AddBloqueHijo(ByVal aBloque As cCatalogFormularioBloque, Optional ByVal aAsignarContenedor As Boolean = True)
            pAdd(aBloque, aAsignarContenedor)
        End Sub

        Public Sub RemoveBloqueHijo(ByVal aBloque As cCatalogFormularioBloque)
            pRemove(aBloque)
        End Sub

        Public Sub AddCampo(ByVal aCampo As cCatalogProcesoCampo, Optional ByVal aAsignarContenedor As Boolean = True)
            pAdd(aCampo, aAsignarContenedor)
        End Sub

        Public Sub RemoveCampo(ByVal aCampo As cCatalogProcesoCampo)
            pRemove(aCampo)
        End Sub

        Public Sub AddED(ByVal aElemento As cCatalogFormularioElementoDiseno)
            pAdd(aElemento, True)
        End Sub

        Public Sub RemoveED(ByVal aElemento As cCatalogFormularioElementoDiseno)
            pRemove(aElemento)
        End Sub

        ''' <summary>
        ''' Everything the block holds directly, in the order it was added.
        ''' </summary>
        Public ReadOnly Property Controles As Collection
            Get
                Return pControles
            End Get
        End Property

        ''' <summary>
        ''' Everything the block holds directly, by Orden (a new collection each time, so the
        ''' caller may reorder it).
        ''' </summary>
        Public Function ControlesOrdenados() As Collection
            Dim L As New List(Of cCatalogComponentePlan)
            For Each O As cCatalogComponentePlan In pControles
                L.Add(O)
            Next
            Dim Ordenada = L.Select(Function(C, i) New With {.C = C, .i = i}).OrderBy(Function(x) x.C.Orden).ThenBy(Function(x) x.i).Select(Function(x) x.C)
            Dim Res As New Collection
            For Each O As cCatalogComponentePlan In Ordenada
                Res.Add(O)
            Next
            Return Res
        End Function

        ''' <summary>
        ''' The blocks held directly, by Orden.
        ''' </summary>
        Public ReadOnly Property BloquesHijos As IEnumerable
            Get
                Return ControlesOrdenados().Cast(Of Object).Where(Function(O) TypeOf O Is cCatalogFormularioBloque).ToList()
            End Get
        End Property

        ''' <summary>
        ''' The fields held by the block or by its blocks, by Orden within each.
        ''' </summary>
        Public ReadOnly Property Campos As IEnumerable
            Get
                Dim Res As New List(Of cCatalogProcesoCampo)
                For Each O As Object In ControlesOrdenados()
                    If TypeOf O Is cCatalogProcesoCampo Then
                        Res.Add(CType(O, cCatalogProcesoCampo))
                    ElseIf TypeOf O Is cCatalogFormularioBloque Then
                        For Each C As cCatalogProcesoCampo In CType(O, cCatalogFormularioBloque).Campos
                            Res.Add(C)
                        Next
                    End If
                Next
                Return Res
            End Get
        End Property

        ''' <summary>
        ''' The design elements held by the block or by its blocks, by Orden within each.
        ''' </summary>
        Public ReadOnly Property ElementosDiseno As IEnumerable
            Get
                Dim Res As New List(Of cCatalogFormularioElementoDiseno)
                For Each O As Object In ControlesOrdenados()
                    If TypeOf O Is cCatalogFormularioElementoDiseno Then
                        Res.Add(CType(O, cCatalogFormularioElementoDiseno))
                    ElseIf TypeOf O Is cCatalogFormularioBloque Then
                        For Each E As cCatalogFormularioElementoDiseno In CType(O, cCatalogFormularioBloque).ElementosDiseno
                            Res.Add(E)
                        Next
                    End If
                Next
                Return Res
            End Get
        End Property

        ''' <summary>
        ''' Before the block is removed, hands everything it holds to its container.
        ''' </summary>
        Public Sub ReasignarAlPadre()
            Dim Padre As cCatalogFormularioBloque = pBloqueContenedor
            If Padre Is Nothing Then Exit Sub
            Dim Orden As Integer = Padre.pControles.Count
            For Each O As cCatalogComponentePlan In ControlesOrdenados()
                Orden += 1
                O.Orden = Orden
                If TypeOf O Is cCatalogProcesoCampo Then
                    Padre.AddCampo(CType(O, cCatalogProcesoCampo))
                ElseIf TypeOf O Is cCatalogFormularioElementoDiseno Then
                    Padre.AddED(CType(O, cCatalogFormularioElementoDiseno))
                Else
                    Padre.AddBloqueHijo(CType(O, cCatalogFormularioBloque))
                End If
                O.Save(False)
            Next
            pControles = New Collection
        End Sub

#End Region

#Region "Diseño"

        ''' <summary>
        ''' Stores the block (container, order, and the fields of its row); with aGuardarHijos,
        ''' the container and order of everything it holds instead of its own order (the
        ''' designer numbers its tabs and blocks in memory as it draws them).
        ''' </summary>
        Public Overrides Sub Save(ByVal aGuardarHijos As Boolean, Optional ByVal aGuardarOrden As Boolean = True)
            MyBase.Save(False, aGuardarOrden AndAlso Not aGuardarHijos)
            If aGuardarHijos Then
                For Each O As cCatalogComponentePlan In pControles
                    If O.MiTabBloqueContenedor Is Me Then O.Save(False, aGuardarOrden)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Removes the block; with aBorrarHijos, also every component it holds (otherwise they
        ''' are left with no container).
        ''' </summary>
        Public Overrides Function Delete(Optional ByVal aBorrarHijos As Boolean = False) As Boolean
            For Each O As cCatalogComponentePlan In ControlesOrdenados()
                If aBorrarHijos Then
                    O.Delete(True)
                ElseIf O.MiTabBloqueContenedor Is Me Then
                    O.UnassigendTAB()
                    O.Save(False)
                End If
            Next
            pControles = New Collection
            If pFormulario IsNot Nothing Then pFormulario.QuitarComponente(Me)
            Return MyBase.Delete(aBorrarHijos)
        End Function

        ''' <summary>
        ''' A new block at the end of this one.
        ''' </summary>
        Public Function AddNewBloque() As cCatalogFormularioBloque
            Try
                Dim Id As Object = MiCom.BaseDatos.Escalar("INSERT INTO wf_catalogformulariobloque (idformulario, idbloquepadre, tipo, orden, titulo) VALUES (@p0, @p1, @p2, @p3, @p4) RETURNING id",
                                                           CInt(pFormulario.Id), CInt(pId), CInt(eTipoBloque.Bloque), pControles.Count + 1, String.Empty)
                Return pFormulario.IncorporarBloque(CStr(Id))
            Catch ex As Exception
                TrataError(ex.Message, "AddNewBloque", TrazaParaDebug, False)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A new design element of the given kind at the end of this block.
        ''' </summary>
        Public Function AddNewED_Resp(ByVal aCom As cComunArea, ByVal aTipo As cCatalogFormularioElementoDiseno.eTipoElementoDiseno) As cCatalogFormularioElementoDiseno
            Try
                Dim Id As Object = aCom.BaseDatos.Escalar("INSERT INTO wf_catalogelementodiseno (idformulario, idbloque, tipo, nombre, titulo, orden) VALUES (@p0, @p1, @p2, @p3, @p4, @p5) RETURNING id",
                                                          CInt(pFormulario.Id), CInt(pId), CInt(aTipo), String.Empty, aCom.GetWord("¬Nuevo texto"), pControles.Count + 1)
                aCom.BaseDatos.Ejecutar("UPDATE wf_catalogelementodiseno SET nombre = @p0 WHERE id = @p1", "ED" & Id.ToString, CInt(Id))
                Return pFormulario.IncorporarElementoDiseno(CStr(Id))
            Catch ex As Exception
                TrataError(ex.Message, "AddNewED_Resp", TrazaParaDebug, False)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A new field at the end of this block, over column aColumna of the form's table, of data
        ''' type aIdTipoDatos (wf_catalogtipodatos.id). With aCrearColumna the column is first
        ''' added to the table. ScriptError gets the reason when it fails.
        ''' </summary>
        Public Function AddNewCTRL(ByVal aColumna As String, ByVal aIdTipoDatos As Integer, ByVal aAyuda As String, ByVal aVisible As Boolean, ByVal aTitulo As String,
                                   ByVal aCatalogo As String, ByVal aObligatorio As Boolean, ByVal aSinComentario As Boolean, ByVal aCrearColumna As Boolean, ByRef ScriptError As String) As cCatalogProcesoCampo
            Try
                Dim BD As _Comunes.cbasedatos = MiCom.BaseDatos
                If Not BD.IsValidColumnName(aColumna) Then ScriptError = aColumna : Return Nothing
                If pFormulario.CamposFormulario.Contains(aColumna) Then ScriptError = MiCom.GetWord("¬El campo ya existe") & ": " & aColumna : Return Nothing
                If aCrearColumna AndAlso Not BD.ExisteColumna(aColumna, pFormulario.TablaDatos) Then
                    Dim TipoSQL As String = cCatalogFormularioTipoDatos.TipoSQL(BD, aIdTipoDatos)
                    BD.Ejecutar("ALTER TABLE " & pFormulario.TablaDatos & " ADD COLUMN " & aColumna.ToLower & " " & TipoSQL)
                End If
                ' A new field goes under the block's last field (50 below its foot; the first at 40,
                ' under the tabs), with a width.
                Dim Id As Object = BD.Escalar("INSERT INTO wf_catalogcampo (idformulario, idbloque, nombre, titulo, columnname, idtipodatos, orden, visible, obligatorio, ayuda, catalogo, ptop, pleft, width) " &
                                              "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, (SELECT COALESCE(MAX(ptop + height), -10) + 50 FROM wf_catalogcampo WHERE idbloque = @p1), 20, 200) RETURNING id",
                                              CInt(pFormulario.Id), CInt(pId), aColumna.ToLower, aTitulo, aColumna.ToLower, aIdTipoDatos, pControles.Count + 1, aVisible, aObligatorio, aAyuda, aCatalogo)
                If aSinComentario Then
                    BD.Ejecutar("INSERT INTO wf_catalogpropiedad (tipocomponente, idcomponente, idformulario, nombre, valor) VALUES ('C', @p0, @p1, 'sincomentario', '1')", CInt(Id), CInt(pFormulario.Id))
                End If
                Return pFormulario.IncorporarCampo(CStr(Id))
            Catch ex As Exception
                ScriptError = ex.Message
                TrataError(ex.Message, "AddNewCTRL", TrazaParaDebug, False)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A new field at the end of this block over a column that another field of the form
        ''' already shows (the new one copies its data type).
        ''' </summary>
        Public Function DuplicarCtrl(ByVal aTitulo As String, ByVal aColumna As String, ByRef ScriptError As String) As cCatalogProcesoCampo
            Try
                Dim Original As cCatalogProcesoCampo = Nothing
                For Each C As cCatalogProcesoCampo In pFormulario.CamposFormulario
                    If String.Equals(C.ColumnName, aColumna, StringComparison.OrdinalIgnoreCase) Then Original = C : Exit For
                Next
                If Original Is Nothing Then ScriptError = MiCom.GetWord("¬El campo no pertenece al formulario") & ": " & aColumna : Return Nothing
                ' The next number after the form's fields, or the first one after it that no field's
                ' name takes (the count drops when a field is deleted).
                Dim N As Integer = pFormulario.CamposFormulario.Count + 1
                Do While pFormulario.CamposFormulario.Contains(aColumna.ToLower & "_" & N.ToString)
                    N += 1
                Loop
                Dim Nombre As String = aColumna.ToLower & "_" & N.ToString
                Dim Id As Object = MiCom.BaseDatos.Escalar("INSERT INTO wf_catalogcampo (idformulario, idbloque, nombre, titulo, columnname, idtipodatos, orden, visible, sololectura, ptop, pleft, width) " &
                                                           "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, true, true, (SELECT COALESCE(MAX(ptop + height), -10) + 50 FROM wf_catalogcampo WHERE idbloque = @p1), 20, 200) RETURNING id",
                                                           CInt(pFormulario.Id), CInt(pId), Nombre, aTitulo, Original.ColumnName, CInt(Original.Tipo(False).Id), pControles.Count + 1)
                Return pFormulario.IncorporarCampo(CStr(Id))
            Catch ex As Exception
                ScriptError = ex.Message
                Return Nothing
            End Try
        End Function

#End Region

    End Class

End Namespace
