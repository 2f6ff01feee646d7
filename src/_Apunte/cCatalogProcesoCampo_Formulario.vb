Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A form field (subform): a table of the child records of the form's record, each edited in
    ''' a form of its own. The catalog names the form that edits a row (formulario), the form
    ''' whose fields are the table's columns (formulariocolumnas, the same one by default) and the
    ''' column of the child table that holds the parent's id (campopadreid). The rows are read
    ''' from the child form's table, or from property sql_vista. Calculations may run before a
    ''' row is added (sql_antesdeinsertar), when one is edited (sql_aleditar) or cancelled
    ''' (sql_alcancelar), after one is removed (sql_despuesdeeliminar) and when a card of a kanban
    ''' moves (sql_almovercard, sql_validaralmovercard, sql_formularioparamovercard).
    ''' </summary>
    Public Class cCatalogProcesoCampo_Formulario
        Inherits cCatalogProcesoCampo

        Public Const CLAVE_CIFRADO_SELECCION As String = "<AJAXFORM_ENCRYPTION_KEY>"

        Private pFormularioParaDatos As cCatalogFormulario = Nothing
        Private pFormularioParaColumnas As cCatalogFormulario = Nothing
        Private pFormularioParaInsert As cCatalogFormulario_ParaTabla = Nothing
        Private ReadOnly pFormulariosDeLaTabla As New Collection
        Private pNPagina As Integer = 1
        Private pNColumnOrderNumber As Integer = 0
        Private pNColumnOrderASC As Boolean = True
        Private pOrdenLeido As Boolean = False

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

#Region "Definición"

        ''' <summary>
        ''' The form that edits a row.
        ''' </summary>
        Public ReadOnly Property NombreFormulario As String
            Get
                Return Texto(pFila, "formulario").Trim
            End Get
        End Property

        ''' <summary>
        ''' The form whose fields are the columns of the table (the row's form by default).
        ''' </summary>
        Public ReadOnly Property NombreFormularioColumnas As String
            Get
                Dim N As String = Texto(pFila, "formulariocolumnas").Trim
                If N = String.Empty Then Return NombreFormulario
                Return N
            End Get
        End Property

        Private Function CargarFormulario(ByVal aNombre As String) As cCatalogFormulario
            If cUtilCadena.IsNull(aNombre) Then Return Nothing
            Dim F As New cCatalogFormulario(MiCom)
            If Not F.LoadXNombre(aNombre, Nothing, True, False) Then Return Nothing
            Return F
        End Function

        ''' <summary>
        ''' The structure of the form that edits a row (read once).
        ''' </summary>
        Public ReadOnly Property FormularioParaDatos As cCatalogFormulario
            Get
                If pFormularioParaDatos Is Nothing Then pFormularioParaDatos = CargarFormulario(NombreFormulario)
                Return pFormularioParaDatos
            End Get
        End Property

        ''' <summary>
        ''' The structure of the form whose fields are the table's columns (read once).
        ''' </summary>
        Public ReadOnly Property FomularioParaColumnas As cCatalogFormulario
            Get
                If pFormularioParaColumnas Is Nothing Then
                    If String.Equals(NombreFormularioColumnas, NombreFormulario, StringComparison.OrdinalIgnoreCase) Then
                        pFormularioParaColumnas = CargarFormulario(NombreFormulario)
                    Else
                        pFormularioParaColumnas = CargarFormulario(NombreFormularioColumnas)
                    End If
                End If
                Return pFormularioParaColumnas
            End Get
        End Property

        ''' <summary>
        ''' The column of the child table that holds the parent record's id.
        ''' </summary>
        Public ReadOnly Property NombreCampoPadreId As String
            Get
                Dim N As String = Texto(pFila, "campopadreid").Trim
                If N <> String.Empty Then Return N
                If FormularioParaDatos IsNot Nothing Then Return FormularioParaDatos.NombreColumnaPadreId
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' The id column of the rows (column 0 of ObtenerRowsParaMostrarTabla_).
        ''' </summary>
        Public ReadOnly Property NombreIdColumnSQLObtenerDatosParaColumnas As String
            Get
                If FomularioParaColumnas Is Nothing Then Return "id"
                Return FomularioParaColumnas.NbCampoID
            End Get
        End Property

        ''' <summary>
        ''' The rows come from the SQL of property sql_vista rather than from the child table.
        ''' </summary>
        Public ReadOnly Property UsarSqlCamposVista As Boolean
            Get
                Return Not cUtilCadena.IsNull(pPropiedadesAvanzadas.SQLxClave("sql_vista"))
            End Get
        End Property

        Public ReadOnly Property ModoSeleccion As eCampoFormularioModoSeleccion
            Get
                Return CType(pPropiedadesAvanzadas.ItemValueInt("modoseleccion", eCampoFormularioModoSeleccion.PorDefecto), eCampoFormularioModoSeleccion)
            End Get
        End Property

        Public ReadOnly Property ModoVisualizarFormularioEmergente As eCampoFormularioModoFormularioemergente
            Get
                Return CType(pPropiedadesAvanzadas.ItemValueInt("modoformulario", eCampoFormularioModoFormularioemergente.Modal), eCampoFormularioModoFormularioemergente)
            End Get
        End Property

        Public ReadOnly Property ModoInsercionNuevosRegistros As cControlCampo.eCampoFormularioModoInsercionNuevosRegistros
            Get
                Return CType(pPropiedadesAvanzadas.ItemValueInt("modoinsercion", cControlCampo.eCampoFormularioModoInsercionNuevosRegistros.Al_Pulsar_Botón), cControlCampo.eCampoFormularioModoInsercionNuevosRegistros)
            End Get
        End Property

        Public ReadOnly Property PermitidoAniadir As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("permitidoaniadir", True)
            End Get
        End Property

        Public ReadOnly Property PermitidoEditar As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("permitidoeditar", True)
            End Get
        End Property

        Public ReadOnly Property PermitidoBorrar As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("permitidoborrar", True)
            End Get
        End Property

        ''' <summary>
        ''' Removing a row marks it as removed (column fechabaja of the child table) instead of
        ''' deleting it.
        ''' </summary>
        Public ReadOnly Property ConBajas As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("conbajas", False)
            End Get
        End Property

        Public ReadOnly Property ConContadorDeRegistros As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("contador", False)
            End Get
        End Property

        Public ReadOnly Property ExportarAExcel As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("exportarexcel", False)
            End Get
        End Property

        Public ReadOnly Property MostrarCabecera As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("mostrarcabecera", True)
            End Get
        End Property

        ''' <summary>
        ''' The table grows with its rows instead of scrolling (height, width).
        ''' </summary>
        Public ReadOnly Property ExpandirALoAlto As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("expandiraloalto", False)
            End Get
        End Property

        Public ReadOnly Property ExpandirALoAncho As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("expandiraloancho", False)
            End Get
        End Property

        ''' <summary>
        ''' Rows per page (0: all on one page).
        ''' </summary>
        Public ReadOnly Property TamanioDePagina As Integer
            Get
                Return pPropiedadesAvanzadas.ItemValueInt("tamaniopagina", 0)
            End Get
        End Property

        Public ReadOnly Property PaginarVerTodos As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("paginarvertodos", False)
            End Get
        End Property

        ''' <summary>
        ''' The page of rows shown (from 1).
        ''' </summary>
        Public Property NPagina As Integer
            Get
                Return pNPagina
            End Get
            Set(ByVal value As Integer)
                pNPagina = value
            End Set
        End Property

        ''' <summary>
        ''' How many of the first columns group the rows (0: no groups).
        ''' </summary>
        Public ReadOnly Property NivelDeAgrupacion As Integer
            Get
                Return pPropiedadesAvanzadas.ItemValueInt("nivelagrupacion", 0)
            End Get
        End Property

        Private Sub LeerOrden()
            If pOrdenLeido Then Exit Sub
            pOrdenLeido = True
            pNColumnOrderNumber = pPropiedadesAvanzadas.ItemValueInt("ordencolumna", 0)
            pNColumnOrderASC = Not pPropiedadesAvanzadas.ItemValueBool("ordendesc", False)
        End Sub

        ''' <summary>
        ''' The column the rows are ordered by (from 1, as listed; 0: the id) and the direction.
        ''' </summary>
        Public Property NColumnOrderNumber As Integer
            Get
                LeerOrden()
                Return pNColumnOrderNumber
            End Get
            Set(ByVal value As Integer)
                LeerOrden()
                pNColumnOrderNumber = value
            End Set
        End Property

        Public Property NColumnOrderASC As Boolean
            Get
                LeerOrden()
                Return pNColumnOrderASC
            End Get
            Set(ByVal value As Boolean)
                LeerOrden()
                pNColumnOrderASC = value
            End Set
        End Property

        ''' <summary>
        ''' Size of the row's form when it opens apart, in design units.
        ''' </summary>
        Public ReadOnly Property AltoFormulario As Integer
            Get
                Return pPropiedadesAvanzadas.ItemValueInt("altoformulario", If(FormularioParaDatos IsNot Nothing, FormularioParaDatos.Alto, 0))
            End Get
        End Property

        Public ReadOnly Property AnchoFormulario As Integer
            Get
                Return pPropiedadesAvanzadas.ItemValueInt("anchoformulario", If(FormularioParaDatos IsNot Nothing, FormularioParaDatos.Ancho, 0))
            End Get
        End Property

        ''' <summary>
        ''' Rows are validated before another page is shown.
        ''' </summary>
        Public ReadOnly Property ValidarGridEnCambioDePagina As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("validarcambiopagina", False)
            End Get
        End Property

        ''' <summary>
        ''' The name of the procedure the page runs, from the browser, for a row (property
        ''' procedimientoasincrono).
        ''' </summary>
        Public ReadOnly Property ProcedimientoFormularioAsincrono As String
            Get
                Return pPropiedadesAvanzadas.ItemValueSTR("procedimientoasincrono", String.Empty)
            End Get
        End Property

        Public ReadOnly Property TxtSQLAccionAlEditar As String
            Get
                Return pPropiedadesAvanzadas.SQLxClave("sql_aleditar")
            End Get
        End Property

        Public ReadOnly Property TxtSQLAccionAntesDeInsertar As String
            Get
                Return pPropiedadesAvanzadas.SQLxClave("sql_antesdeinsertar")
            End Get
        End Property

        Public ReadOnly Property TxtSQLAccionDespuesDeEliminar As String
            Get
                Return pPropiedadesAvanzadas.SQLxClave("sql_despuesdeeliminar")
            End Get
        End Property

        Public ReadOnly Property TxtSQLAccionAlCancelar As String
            Get
                Return pPropiedadesAvanzadas.SQLxClave("sql_alcancelar")
            End Get
        End Property

        ''' <summary>
        ''' An extra condition of the rows (SQL, ANDed to the parent's id).
        ''' </summary>
        Public ReadOnly Property TxtSQLCondicion As String
            Get
                Return pPropiedadesAvanzadas.SQLxClave("sql_condicion")
            End Get
        End Property

        ''' <summary>
        ''' The order of the rows (SQL ORDER BY list) when no column is chosen.
        ''' </summary>
        Public ReadOnly Property TxtSQLOrden As String
            Get
                Return pPropiedadesAvanzadas.SQLxClave("sql_orden")
            End Get
        End Property

        Public ReadOnly Property TxtSQLAccionAlMoverCard As String
            Get
                Return pPropiedadesAvanzadas.SQLxClave("sql_almovercard")
            End Get
        End Property

        Public ReadOnly Property TxtSQLValidarAlMoverCard As String
            Get
                Return pPropiedadesAvanzadas.SQLxClave("sql_validaralmovercard")
            End Get
        End Property

        Public ReadOnly Property TXTSQLFormularioParaMoverCard As String
            Get
                Return pPropiedadesAvanzadas.SQLxClave("sql_formularioparamovercard")
            End Get
        End Property

        ''' <summary>
        ''' The field's value holder (cDatoProcesoFormulario: the child rows and the row edited).
        ''' </summary>
        Public ReadOnly Property MiDatoProcesoFormulario As cDatoProcesoFormulario
            Get
                Return TryCast(MiDatoProceso, cDatoProcesoFormulario)
            End Get
        End Property

#End Region

#Region "Filas"

        ''' <summary>
        ''' The parent id the child rows are read with: the record's id, or the value of property
        ''' campopadrevalor (a field of the form whose value links the rows) when it has one.
        ''' </summary>
        Public Function ObtenerPadreIDApropiadoParaElCampoFormulario(ByVal aIdRegistroPadre As Object) As String
            Dim CampoValor As String = pPropiedadesAvanzadas.ItemValueSTR("campopadrevalor", String.Empty)
            If Not cUtilCadena.IsNull(CampoValor) AndAlso pFormulario IsNot Nothing AndAlso pFormulario.DatosFormulario.Contains(CampoValor) Then
                Dim D As cDatoProceso = pFormulario.DatosFormulario(CampoValor)
                If D IsNot Nothing AndAlso D.ObjValor IsNot Nothing Then Return D.ObjValor.ToString
                Return String.Empty
            End If
            If aIdRegistroPadre Is Nothing OrElse IsDBNull(aIdRegistroPadre) Then Return String.Empty
            Return aIdRegistroPadre.ToString
        End Function

        ''' <summary>
        ''' The rows can be listed with no parent record (the rows of sql_vista don't read the
        ''' parent's id, or property sinpadre is on).
        ''' </summary>
        Public Function AuxOmitirPadreIdEnSQLColumnas(ByVal aIdRegistroPadre As String) As Boolean
            If pPropiedadesAvanzadas.ItemValueBool("sinpadre", False) Then Return True
            If UsarSqlCamposVista Then Return pPropiedadesAvanzadas.SQLxClave("sql_vista").IndexOf(cUtilSustituirVariables.MARCA_CONSTANTE & "IDPADRE]", StringComparison.OrdinalIgnoreCase) < 0
            Return False
        End Function

        ''' <summary>
        ''' The columns of the table: the fields of the columns' form shown in tables, whose
        ''' column the child table has.
        ''' </summary>
        Private Function ColumnasDeLaTabla(ByVal aBD As _Comunes.cbasedatos, ByVal aF As cCatalogFormulario) As List(Of String)
            Dim Res As New List(Of String)
            Dim Existentes As HashSet(Of String) = aF.ColumnasDeTablaDatos
            For Each O As Object In aF.CamposYBotones(False)
                Dim C As cCatalogProcesoCampo = TryCast(O, cCatalogProcesoCampo)
                If C Is Nothing OrElse Not C.Visible_En_Tabla Then Continue For
                Dim Col As String = C.ColumnName.ToLowerInvariant
                If Not Existentes.Contains(Col) OrElse Res.Contains(Col) Then Continue For
                If Not aBD.IsValidColumnName(Col) Then Continue For
                Res.Add(Col)
            Next
            Return Res
        End Function

        ''' <summary>
        ''' The rows of the table for parent record aIdRegistroPadre: column 0 is the row's id,
        ''' then a column for each field of the columns' form (a field over the id column is read
        ''' as ColumnaRenombradaPorCoincidirConElId). With aSoloColumnas no rows are read; with aSQL
        ''' that SQL is read instead. The rows are in pages of TamanioDePagina.
        ''' </summary>
        Public Function ObtenerRowsParaMostrarTabla_(ByVal aIdRegistroPadre As String, Optional ByVal aSoloColumnas As Boolean = False, Optional ByVal aSQL As String = "", Optional ByVal aTimeOut As Integer = 0) As _Comunes.cSelectPaginacionManual_
            Dim BD As _Comunes.cbasedatos = MiCom.BaseDatos
            Dim SQL As String
            Dim Valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"IDPADRE", If(aIdRegistroPadre, String.Empty)}}
            If Not cUtilCadena.IsNull(aSQL) Then
                SQL = aSQL
            ElseIf UsarSqlCamposVista Then
                SQL = pPropiedadesAvanzadas.SQLxClave("sql_vista")
            Else
                Dim F As cCatalogFormulario = FomularioParaColumnas
                If F Is Nothing Then Throw New ApplicationException(MiCom.GetWord("¬El formulario no existe") & " [" & NombreFormularioColumnas & "]")
                Dim IdCol As String = F.NbCampoID.ToLowerInvariant
                Dim Columnas As New List(Of String) From {IdCol}
                For Each Col As String In ColumnasDeLaTabla(BD, F)
                    If Col = IdCol Then
                        Columnas.Add(Col & " AS " & F.ColumnaRenombradaPorCoincidirConElId)
                    Else
                        Columnas.Add(Col)
                    End If
                Next
                Dim Donde As New List(Of String)
                If aSoloColumnas Then
                    Donde.Add("1 = 0")
                ElseIf Not cUtilCadena.IsNull(NombreCampoPadreId) AndAlso Not AuxOmitirPadreIdEnSQLColumnas(aIdRegistroPadre) Then
                    Donde.Add(NombreCampoPadreId & " = " & cUtilSustituirVariables.MARCA_CONSTANTE & "IDPADRE]")
                End If
                If ConBajas AndAlso F.ColumnasDeTablaDatos.Contains("fechabaja") Then Donde.Add("fechabaja IS NULL")
                If Not cUtilCadena.IsNull(TxtSQLCondicion) Then Donde.Add("(" & TxtSQLCondicion & ")")
                SQL = "SELECT " & String.Join(", ", Columnas) & " FROM " & F.TablaDatos & If(Donde.Count > 0, " WHERE " & String.Join(" AND ", Donde), String.Empty)
                If NColumnOrderNumber > 0 AndAlso NColumnOrderNumber < Columnas.Count Then
                    SQL &= " ORDER BY " & (NColumnOrderNumber + 1).ToString & If(NColumnOrderASC, " ASC", " DESC")
                ElseIf Not cUtilCadena.IsNull(TxtSQLOrden) Then
                    SQL &= " ORDER BY " & TxtSQLOrden
                Else
                    SQL &= " ORDER BY 1"
                End If
            End If
            SQL = cUtilSustituirVariables.Sustituir(MiCom, SQL, Nothing, Valores, pFormulario, cUtilSustituirVariables.eModoLiteral.SQL, True, True, 0)
            Dim Sel As New _Comunes.cSelectPaginacionManual_(BD, SQL, TamanioDePagina > 0, NombreIdColumnSQLObtenerDatosParaColumnas, aTimeOut, _Comunes.CDebugItem.eTipoCodigo.CampoForm, TrazaParaDebug)
            If TamanioDePagina > 0 Then Sel.PageSize = TamanioDePagina
            Return Sel
        End Function

        ''' <summary>
        ''' The rows of parent aIdRegistroPadre and whether each is selected: the column of
        ''' property columnaseleccion of the child table (no selection when it has none).
        ''' </summary>
        Public Function ObtenerSeleccionados(ByVal aIdRegistroPadre As String) As cSeleccionCampoFormulario
            Dim Res As New cSeleccionCampoFormulario(Nothing, False)
            Dim Columna As String = pPropiedadesAvanzadas.ItemValueSTR("columnaseleccion", String.Empty)
            Dim F As cCatalogFormulario = FormularioParaDatos
            If cUtilCadena.IsNull(Columna) OrElse F Is Nothing OrElse cUtilCadena.IsNull(NombreCampoPadreId) Then Return Res
            Dim BD As _Comunes.cbasedatos = MiCom.BaseDatos
            If Not BD.IsValidColumnName(Columna) Then Return Res
            For Each R As DataRow In BD.Tabla("SELECT " & F.NbCampoID & ", " & Columna & " FROM " & F.TablaDatos & " WHERE CAST(" & NombreCampoPadreId & " AS text) = @p0", If(aIdRegistroPadre, String.Empty)).Rows
                Res.Add(New cSeleccionCampoFormulario.cItemSeleccionado(R(0).ToString, Not IsDBNull(R(1)) AndAlso cListaDePropiedades.Texto2Bool(R(1).ToString, False)))
            Next
            Return Res
        End Function

        ''' <summary>
        ''' Marks a row as selected or not: aClaveInsercion is the sentence that selects it
        ''' (encrypted for the page), where [@PGSCte!VALOR] stands for true or false.
        ''' </summary>
        Public Shared Function GetQuery2Seleccionados(ByVal aCom As cComunArea, ByVal aClaveInsercion As String, ByVal aValor As Boolean) As Boolean
            Dim SQL As String = _Comunes.cUtilCrypto.FastDecrypt(aClaveInsercion, CLAVE_CIFRADO_SELECCION)
            If cUtilCadena.IsNull(SQL) Then Return False
            Dim Valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"VALOR", If(aValor, "true", "false")}}
            aCom.BaseDatos.EjecutarComando(cUtilSustituirVariables.Sustituir(aCom, SQL, Nothing, Valores, Nothing, cUtilSustituirVariables.eModoLiteral.SQL, True, False, 0))
            Return True
        End Function

        ''' <summary>
        ''' A form for each row of aSel (by row id) for a table whose rows are edited in place:
        ''' the forms already made are kept, the new rows get one with their record loaded, and the
        ''' pending new row's form is included under the empty id.
        ''' </summary>
        Public Function pActualizarTablaDeFormularios(ByVal aSel As _Comunes.cSelectPaginacionManual_) As Collection
            Dim Res As New Collection
            If aSel Is Nothing Then Return Res
            aSel.MoveFirst()
            Do While Not aSel.EOF
                Dim Id As String = If(aSel.Campo(0), String.Empty).ToString
                If Id <> String.Empty AndAlso Not Res.Contains(Id) Then
                    Dim F As cCatalogFormulario_ParaTabla
                    If pFormulariosDeLaTabla.Contains(Id) Then
                        F = CType(pFormulariosDeLaTabla(Id), cCatalogFormulario_ParaTabla)
                    Else
                        F = New cCatalogFormulario_ParaTabla(MiCom)
                        If F.LoadXNombre(NombreFormularioColumnas, Nothing, True, True, Id, If(pFormulario IsNot Nothing, pFormulario.IdRegistroDatos, String.Empty)) Then
                            pFormulariosDeLaTabla.Add(F, Id)
                        Else
                            F = Nothing
                        End If
                    End If
                    If F IsNot Nothing Then Res.Add(F, Id)
                End If
                aSel.MoveNext()
            Loop
            aSel.MoveFirst()
            If pFormularioParaInsert IsNot Nothing AndAlso Not Res.Contains(String.Empty) Then Res.Add(pFormularioParaInsert, String.Empty)
            Return Res
        End Function

        ''' <summary>
        ''' The form of a new row of a table edited in place (under parent aIdRegistroPadre), kept
        ''' until it is saved or dropped. aConValoresXDefecto fills the defaults.
        ''' </summary>
        Public Function AniadirFormularioParaInsert(ByVal aIdRegistroPadre As String, ByVal aConValoresXDefecto As Boolean) As cCatalogFormulario_ParaTabla
            Dim F As New cCatalogFormulario_ParaTabla(MiCom)
            If Not F.LoadXNombre(NombreFormularioColumnas, Nothing, True, False, String.Empty, aIdRegistroPadre) Then Return Nothing
            F.IdRegistroDatosPadre = aIdRegistroPadre
            If aConValoresXDefecto Then F.LimpiarDatosDelFormulario(True)
            pFormularioParaInsert = F
            Return F
        End Function

        Public Sub QuitarFormularioParaInsert()
            pFormularioParaInsert = Nothing
        End Sub

        ''' <summary>
        ''' Forgets the form kept for row aIdRegistro (read again next time).
        ''' </summary>
        Public Sub QuitarFormularioDeLaLista(ByVal aIdRegistro As Object)
            Dim Id As String = If(aIdRegistro, String.Empty).ToString
            If pFormulariosDeLaTabla.Contains(Id) Then pFormulariosDeLaTabla.Remove(Id)
        End Sub

        ''' <summary>
        ''' Removes row aIdRegistro (with aDarDeBaja, marks it removed in column fechabaja), only
        ''' a row of the form's own record. aMensaje gets the reason when it fails.
        ''' </summary>
        Public Function EliminarRegistro(ByVal aIdRegistro As String, ByVal aDarDeBaja As Boolean, ByRef aMensaje As String) As Boolean
            Dim F As cCatalogFormulario = FormularioParaDatos
            If F Is Nothing Then aMensaje = MiCom.GetWord("¬El formulario no existe") : Return False
            Dim IdPadre As String = If(pFormulario IsNot Nothing, pFormulario.IdRegistroDatos, String.Empty)
            If Not cUtilCadena.IsNull(NombreCampoPadreId) AndAlso Not AuxOmitirPadreIdEnSQLColumnas(IdPadre) AndAlso
                CLng(MiCom.BaseDatos.Escalar("SELECT COUNT(*) FROM " & F.TablaDatos & " WHERE CAST(" & F.NbCampoID & " AS text) = @p0 AND CAST(" & NombreCampoPadreId & " AS text) = @p1", aIdRegistro, IdPadre)) = 0 Then
                aMensaje = MiCom.GetWord("¬El registro no pertenece al formulario") & " [" & aIdRegistro & "]" : Return False
            End If
            Dim Ok As Boolean
            If aDarDeBaja Then
                Ok = F.DarDeBajaRegistroDelFormulario(aIdRegistro, aMensaje, False)
            Else
                Ok = F.EliminarRegistroDelFormulario(aIdRegistro, aMensaje, False)
            End If
            If Ok Then QuitarFormularioDeLaLista(aIdRegistro)
            Return Ok
        End Function

        ''' <summary>
        ''' EliminarRegistro for a removal asked from the browser.
        ''' </summary>
        Public Function EliminarRegistroAsincrono(ByVal aIdRegistro As String, ByVal aDarDeBaja As Boolean, ByRef aMensaje As String) As Boolean
            Return EliminarRegistro(aIdRegistro, aDarDeBaja, aMensaje)
        End Function

#End Region

#Region "Acciones"

        ''' <summary>
        ''' Runs calculation aTexto for row aIdRegistro, with [@PGSCte!IDREGISTRO] and
        ''' [@PGSCte!IDPADRE] standing for the row and the parent record; Nothing when there is
        ''' no calculation.
        ''' </summary>
        Private Function EjecutarAccion(ByVal aTexto As String, ByVal aIdRegistro As String, ByRef aMensaje As String, ByVal aMomento As String) As cCalculo_EdicionCampoFormulario
            If cUtilCadena.IsNull(aTexto) Then Return Nothing
            Dim C As New cCalculo_EdicionCampoFormulario(MiCom, aTexto, Me)
            C.ActualizarResultadoCalculo(Nothing, MiCatalogProceso(), FormularioConFila(aIdRegistro), aMensaje, _Comunes.CDebugItem.eTipoCodigo.CampoForm, TrazaParaDebug & " [ " & aMomento & " ]")
            Return C
        End Function

        ''' <summary>
        ''' The form whose values a row's calculation reads: the parent's, with the row's id as
        ''' IdRegistroDatos of the row's form when there is a row.
        ''' </summary>
        Private Function FormularioConFila(ByVal aIdRegistro As String) As cCatalogFormulario
            If cUtilCadena.IsNull(aIdRegistro) Then Return pFormulario
            Dim F As cCatalogFormulario = FormularioParaDatos
            If F Is Nothing Then Return pFormulario
            F.IdRegistroDatosPadre = If(pFormulario IsNot Nothing, pFormulario.IdRegistroDatos, String.Empty)
            F.CargarDatosDelformularioXId(aIdRegistro)
            Return F
        End Function

        Public Function AccionAntesDeDeInsertar(ByRef aMensaje As String) As cCalculo_EdicionCampoFormulario
            Return EjecutarAccion(TxtSQLAccionAntesDeInsertar, String.Empty, aMensaje, "Antes de insertar")
        End Function

        Public Function AccionParaEditar(ByVal aIdRegistro As String) As cCalculo_EdicionCampoFormulario
            Dim Mensaje As String = String.Empty
            Return EjecutarAccion(TxtSQLAccionAlEditar, aIdRegistro, Mensaje, "Al editar")
        End Function

        Public Function AccionDespuesDeBorrar(ByVal aIdRegistro As String, ByRef aMensaje As String) As cCalculo_EdicionCampoFormulario
            Return EjecutarAccion(TxtSQLAccionDespuesDeEliminar, String.Empty, aMensaje, "Después de eliminar " & aIdRegistro)
        End Function

        Public Sub EjecutarAccionAlCancelar(ByVal aIdRegistro As String, ByRef aMensaje As String)
            Dim C As cCalculo_EdicionCampoFormulario = EjecutarAccion(TxtSQLAccionAlCancelar, aIdRegistro, aMensaje, "Al cancelar")
            If C IsNot Nothing AndAlso C.Resultado IsNot Nothing AndAlso TypeOf C.Resultado Is cCalculoResultado Then
                Dim R As Object = CType(C.Resultado, cCalculoResultado).Resultado
                If R IsNot Nothing AndAlso Not cUtilCadena.IsNull(R.ToString) Then aMensaje = R.ToString
            End If
        End Sub

        ''' <summary>
        ''' The actions a row shows when it is picked from the browser: those of its edit
        ''' calculation, else none.
        ''' </summary>
        Public Function AccionResultadoPorDefectoAsincrono(ByVal aIdRegistro As String) As cCalculoAccionResultados
            Dim C As cCalculo_EdicionCampoFormulario = AccionParaEditar(aIdRegistro)
            If C Is Nothing Then Return New cCalculoAccionResultados(MiCom.BaseDatos, String.Empty)
            Return C.FuncionesResultadoCalculo
        End Function

        ''' <summary>
        ''' A kanban card aIdRegistro moves from group aValorOrigen to aValorDestino: when
        ''' sql_formularioparamovercard names a form, that form with the card's record, to be
        ''' filled before the move; otherwise Nothing.
        ''' </summary>
        Public Function AbrirFormularioParaMover(ByVal aIdRegistro As String, ByVal aValorOrigen As String, ByVal aValorDestino As String, ByVal aFormularioColumnas As Object, ByRef aMensaje As String) As cCatalogFormulario
            Dim SQL As String = TXTSQLFormularioParaMoverCard
            If cUtilCadena.IsNull(SQL) Then Return Nothing
            Dim Valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"IDREGISTRO", aIdRegistro}, {"ORIGEN", aValorOrigen}, {"DESTINO", aValorDestino}}
            Dim T As DataTable = MiCom.BaseDatos.Tabla(cUtilSustituirVariables.Sustituir(MiCom, SQL, Nothing, Valores, pFormulario, cUtilSustituirVariables.eModoLiteral.SQL, True, True, 0))
            If T.Rows.Count = 0 OrElse IsDBNull(T.Rows(0)(0)) OrElse cUtilCadena.IsNull(T.Rows(0)(0).ToString) Then Return Nothing
            Dim F As New cCatalogFormulario(MiCom)
            If Not F.LoadXNombre(T.Rows(0)(0).ToString, Nothing, True, True, aIdRegistro, If(pFormulario IsNot Nothing, pFormulario.IdRegistroDatos, String.Empty)) Then
                aMensaje = MiCom.GetWord("¬El formulario no existe") & " [" & T.Rows(0)(0).ToString & "]"
                Return Nothing
            End If
            Return F
        End Function

        ''' <summary>
        ''' The calculation run when card aIdRegistro moves to group aValorDestino (the move is
        ''' first validated by sql_validaralmovercard, whose result is the refusal message): its
        ''' text sees the card as [@PGSCte!IDREGISTRO] and the new group as [@PGSCte!DESTINO];
        ''' aContinuar is cleared when nothing more is to be done.
        ''' </summary>
        Public Function AccionesAlMoverCard(ByVal aIdRegistro As String, ByVal aValorDestino As String, ByVal aCampoAgrupacion As String, ByRef aMensaje As String, ByRef aContinuar As Boolean) As cCalculo_EdicionCampoFormularioKanban_MoverCard
            Dim Valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"IDREGISTRO", aIdRegistro}, {"DESTINO", aValorDestino}}
            If Not cUtilCadena.IsNull(TxtSQLValidarAlMoverCard) Then
                Dim T As DataTable = MiCom.BaseDatos.Tabla(cUtilSustituirVariables.Sustituir(MiCom, TxtSQLValidarAlMoverCard, Nothing, Valores, pFormulario, cUtilSustituirVariables.eModoLiteral.SQL, True, True, 0))
                If T.Rows.Count > 0 AndAlso Not IsDBNull(T.Rows(0)(0)) AndAlso Not cUtilCadena.IsNull(T.Rows(0)(0).ToString) Then
                    aMensaje = T.Rows(0)(0).ToString
                    aContinuar = False
                    Return Nothing
                End If
            End If
            aContinuar = False
            If cUtilCadena.IsNull(TxtSQLAccionAlMoverCard) Then Return Nothing
            Dim C As New cCalculo_EdicionCampoFormularioKanban_MoverCard(MiCom, cUtilSustituirVariables.Sustituir(MiCom, TxtSQLAccionAlMoverCard, Nothing, Valores, Nothing, cUtilSustituirVariables.eModoLiteral.SQL, True, False, 0), Me)
            C.ActualizarResultadoCalculo(Nothing, MiCatalogProceso(), FormularioConFila(aIdRegistro), aMensaje, _Comunes.CDebugItem.eTipoCodigo.CampoForm, TrazaParaDebug & " [ Al mover ]")
            Return C
        End Function

        ''' <summary>
        ''' Stores the move of card aIdRegistro: column aCampoAgrupacion of its record takes
        ''' aValorDestino.
        ''' </summary>
        Public Sub AccionesDespuesDeMover(ByVal aIdRegistro As String, ByVal aValorDestino As String, ByVal aCampoAgrupacion As String, ByVal aCalculo As cCalculo_EdicionCampoFormularioKanban_MoverCard, ByRef aMensaje As String)
            Try
                Dim F As cCatalogFormulario = FomularioParaColumnas
                If F Is Nothing OrElse cUtilCadena.IsNull(aCampoAgrupacion) Then Exit Sub
                Dim Columna As String = aCampoAgrupacion
                If F.CamposFormulario.Contains(aCampoAgrupacion) Then Columna = CType(F.CamposFormulario(aCampoAgrupacion), cCatalogProcesoCampo).ColumnName
                If Not MiCom.BaseDatos.IsValidColumnName(Columna) Then Exit Sub
                MiCom.BaseDatos.Ejecutar("UPDATE " & F.TablaDatos & " SET " & Columna & " = @p0 WHERE CAST(" & F.NbCampoID & " AS text) = @p1", If(cUtilCadena.IsNull(aValorDestino), CObj(DBNull.Value), CObj(aValorDestino)), aIdRegistro)
                QuitarFormularioDeLaLista(aIdRegistro)
            Catch ex As Exception
                aMensaje = ex.Message
            End Try
        End Sub

#End Region

    End Class

End Namespace
