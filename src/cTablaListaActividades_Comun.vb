' Builds the activity list for one page: ActualizarDatos turns the current order and timeout
' setting into a paged query in pSel, and CargarColumnas then maps the result columns to
' cColumnaListaActividades entries in Columnas. Known columns get a translated title and a
' formatting delegate. Any column not named in the switch is loaded under its own name with its
' result-set position for ordering. Agruparcolumnas then drops numbered agenda columns and folds
' numbered groupable columns into their base column. pAuxCondicionBucle is the row-loop test that
' keeps output to the current page unless printing.
Imports _Apunte
Imports _Comunes

<Serializable()> Public Class cTablaListaActividades_Comun
    Inherits cListaActividades

    Public ChecksBoxes As New Collection

    ''' <summary>
    ''' The shared area object is handed unchanged to cListaActividades, which keeps it for MiCom,
    ''' BaseDatos and the other inherited members used below.
    ''' </summary>
    Sub New(ByRef Com As cComunArea)
        MyBase.New(Com)
    End Sub

    ''' <summary>
    ''' Solo es necesario generar la consulta SQL de base de datos
    ''' </summary>
    Public Overridable Function ActualizarDatos(Optional ByRef ColumnOrder As cColumnaListaActividades = Nothing) As Boolean
        Try
            ' The default order comes from pSqlOrder; a column passed in, such as one picked from
            ' the header, replaces it with its SqlOrderColumn, which may be a name, a bracketed
            ' name or a result-set position.
            Dim Order As String = pSqlOrder
            If ColumnOrder IsNot Nothing Then Order = ColumnOrder.SqlOrderColumn
            SqlOrder = Order

            ' -1 is passed on when the timeout setting is not enabled; if the setting is enabled
            ' but not numeric, CInt throws and the method returns False through the catch.
            Dim mTimeOutConsulta As Integer = -1
            If MiCom.Habilitado("PRIMERVISTAZO_CONSULTA_TIMEOUT") Then mTimeOutConsulta = CInt(MiCom.Get_ConfigValue2("PRIMERVISTAZO_CONSULTA_TIMEOUT"))

            pSelSQL = Me.SqlCompleta
            pSel = New cSelectPaginacionManual_(BaseDatos, pSelSQL, True, "ID", mTimeOutConsulta, CDebugItem.eTipoCodigo.ActualizacionListaTareas, "", SqlValores)
            ' The page size is only overridden for a positive TamanioPagina; zero or less keeps
            ' whatever cSelectPaginacionManual_ starts with.
            If TamanioPagina > 0 Then pSel.PageSize = TamanioPagina

            ' pSel was just assigned from New, so this returns True whenever it is reached; every
            ' failure leaves through the catch below with False.
            Return (pSel IsNot Nothing)

        Catch ex As Exception
            TrataError(ex, "ActualizarDatos", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Carga el DataTable en la Tabla Html
    ''' </summary>
    ''' <param name="Excel">
    ''' En el caso de que sea para ver la tabla en Excel no carga todas las columnas
    ''' </param>
    Public Overridable Sub CargarColumnas(ByVal Excel As Boolean)
        Try
            ' The column list is read from Sel's DataTable, so Sel must already hold a loaded
            ' cSelect_ or the cast throws and no columns are built.
            Dim sqlSel As DataTable = DirectCast(Sel, cSelect_).DataTable
            ' borramos las columnas
            Columnas.Clear()

            ' Rows are keyed by the "Id" column whether or not the Id column itself is shown.
            ColumnaId = "Id"

            ' Tipo is shown as an image per row, so it is left out when the table is exported to
            ' Excel; the other three fixed columns load in both cases.
            If MiCom.EsVisible("LISTAACTIVIDADES_VER_COLUMNA_TIPO") AndAlso Excel = False Then CargarColumna(sqlSel, "Tipo", MiCom.GetWord("¬Tipo", Nothing), Deleg_PorRow:=AddressOf cAuxListaActividades.GetImage, PredefinidaPGS:=True)
            If MiCom.EsVisible("LISTAACTIVIDADES_VER_COLUMNA_ID") Then CargarColumna(sqlSel, "Id", MiCom.GetWord("¬Id", Nothing), Deleg_PorCampo:=AddressOf cAuxListaActividades.AuxNumero, PredefinidaPGS:=True)
            If MiCom.EsVisible("LISTAACTIVIDADES_VER_COLUMNA_FECHA") Then CargarColumna(sqlSel, "Fecha", MiCom.GetWord("¬Fecha", Nothing), Deleg_PorRow:=AddressOf cAuxListaActividades.AuxFechaActividad, PredefinidaPGS:=True)
            If MiCom.EsVisible("LISTAACTIVIDADES_VER_COLUMNA_ASUNTO") Then CargarColumna(sqlSel, "Asunto", MiCom.GetWord("¬Asunto", Nothing), PredefinidaPGS:=True)

            ' Si está omitida o no está visible, no la cargamos.
            Dim bVerColumnaSoloAsunto As Boolean = True
            Dim bVerColumnaTiempo As Boolean = True
            Dim bVerColumnaObjetivo As Boolean = True
            Dim bVerColumnaCreador As Boolean = True
            Dim bVerColumnaCliente As Boolean = True
            Dim bVerColumnaEstado As Boolean = True
            Dim bVerColumnaEsperando As Boolean = True
            Dim bVerColumnaClaves As Boolean = True
            Dim bVerColumnaTipoTarea As Boolean = True
            Dim bVerColumnaFActualizacion As Boolean = True

            ' Counts every result column, skipped ones included, so the value equals the column's
            ' 1-based position in the query output.
            Dim iordcolumn As Integer = 0

            For Each columna As DataColumn In sqlSel.Columns
                iordcolumn += 1

                ' Names are compared trimmed and lower-cased, while CargarColumna looks them up
                ' again with the spelling given in each case.
                Select Case columna.ColumnName.ToLower.Trim

                    ' Ya han sido cargadas
                    Case "marca", "tipo"
                        ' Marca and the three fixed columns above must be skipped here, or they
                        ' would reach Case Else and be loaded a second time under the same key.
                        Continue For

                    Case "id"
                        Continue For

                    Case "fecha"
                        Continue For

                    ' Ya han sido cargadas
                    Case "asunto"
                        Continue For

                    ' Se utiliza en las opciones de Order, pero
                    ' no aporta información directamente.
                    Case "agenda"
                        Continue For

                    ' An empty name covers an unnamed computed column in the result set.
                    Case "", "modo", "hora"
                        Continue For

                        ' Nos despistan porque son uniqueidentifier
                    Case "visto"
                        Continue For

                    Case "soloasunto"
                        If bVerColumnaSoloAsunto Then CargarColumna(sqlSel, "SoloAsunto", MiCom.GetWord("¬Asunto", Nothing))

                    Case "tiempo"
                        If bVerColumnaTiempo Then CargarColumna(sqlSel, "Tiempo", MiCom.GetWord("¬Tiempo", Nothing), Deleg_PorRow:=AddressOf cAuxListaActividades.AuxTiempo, PredefinidaPGS:=True)

                    Case "contacto"
                        ' Contacto only shows when the activity-list search option is present.
                        If MiCom.Opcion(cComunArea.EnumOpciones.BuscadoresListaActividades) IsNot Nothing Then CargarColumna(sqlSel, "Contacto", MiCom.GetWord("¬Contacto", Nothing), Deleg_PorCampo:=AddressOf cAuxListaActividades.AuxOmitir, PredefinidaPGS:=True)

                    Case "objetivo"
                        If bVerColumnaObjetivo Then CargarColumna(sqlSel, "Objetivo", MiCom.GetWord("¬Objetivo", Nothing), PredefinidaPGS:=True)

                    Case "creador"
                        If bVerColumnaCreador Then CargarColumna(sqlSel, "Creador", MiCom.GetWord("¬Creador", Nothing), Deleg_PorRow:=AddressOf cAuxListaActividades.AuxCreador, PredefinidaPGS:=True)

                        ' Estas columnas de creador no las queremos maquetar, las dejamos ocultas
                    Case "nbcreador", "apellcreador"
                        Continue For

                    Case "nbproyecto"
                        CargarColumna(sqlSel, "NBProyecto", MiCom.GetWord("¬Proyecto", Nothing), PredefinidaPGS:=True)

                    Case "nbcliente"
                        If bVerColumnaCliente Then CargarColumna(sqlSel, "NBCliente", MiCom.GetWord("¬Cliente", Nothing), PredefinidaPGS:=True)

                    Case "estadowf"
                        ' The state column needs both its flag and the LCS_Estados option.
                        If bVerColumnaEstado And MiCom.Opcion(cComunArea.EnumOpciones.LCS_Estados) IsNot Nothing Then CargarColumna(sqlSel, "EstadoWF", MiCom.GetWord("¬Estado", Nothing), PredefinidaPGS:=True)

                    Case "esperandorespuesta"
                        If bVerColumnaEsperando Then CargarColumna(sqlSel, "Esperandorespuesta", MiCom.GetWord("¬Esperando respuesta", Nothing), PredefinidaPGS:=True)

                    Case "claves"
                        If bVerColumnaClaves Then CargarColumna(sqlSel, "Claves", MiCom.GetWord("¬Claves", Nothing), PredefinidaPGS:=True)

                    Case "nbtipotarea"
                        If bVerColumnaTipoTarea Then CargarColumna(sqlSel, "NbTipoTarea", MiCom.GetWord("¬Tipo area", Nothing), PredefinidaPGS:=True)

                    Case "nbactividad"
                        CargarColumna(sqlSel, "NbActividad", MiCom.GetWord("¬Detalle", Nothing), PredefinidaPGS:=True)

                    Case "nbproceso"
                        CargarColumna(sqlSel, "NbProceso", MiCom.GetWord("¬Tipo proceso", Nothing), PredefinidaPGS:=True)

                    Case "fechahorafinal"
                        CargarColumna(sqlSel, "FechaHoraFinal", MiCom.GetWord("¬Estado Proceso", Nothing), Deleg_PorRow:=AddressOf cAuxListaActividades.AuxFechaHoraFinal, PredefinidaPGS:=True)

                    Case "atrasadahoyplanificada"
                        CargarColumna(sqlSel, "AtrasadaHoyPlanificada", MiCom.GetWord("¬Tipo fecha", Nothing), Deleg_PorRow:=AddressOf cAuxListaActividades.AuxAtrasadaHoyPlanificada, PredefinidaPGS:=True)

                    Case "confirmado"
                        CargarColumna(sqlSel, "Confirmado", MiCom.GetWord("¬Invitación", Nothing), Deleg_PorRow:=AddressOf cAuxListaActividades.AuxConfirmado, PredefinidaPGS:=True)

                    Case "fnew"
                        CargarColumna(sqlSel, "FNew", MiCom.GetWord("¬Fecha creación", Nothing), Deleg_PorCampo:=AddressOf cAuxListaActividades.AuxFechaHora2Formato, PredefinidaPGS:=True)

                    Case "fact"
                        If bVerColumnaFActualizacion Then CargarColumna(sqlSel, "FAct", MiCom.GetWord("¬F.Actualización", Nothing), Deleg_PorCampo:=AddressOf cAuxListaActividades.AuxFechaHora2Formato, PredefinidaPGS:=True)

                    Case "fultacc"
                        CargarColumna(sqlSel, "FUltAcc", MiCom.GetWord("¬F.Ultimo acceso", Nothing), Deleg_PorCampo:=AddressOf cAuxListaActividades.AuxFechaHora2Formato, PredefinidaPGS:=True)

                    ' An unknown column uses its database name as display name and orders by
                    ' position: the seventh result column gets SqlOrderColumn "7". A name
                    ' containing "|" becomes a groupable column.
                    Case Else
                        CargarColumna(sqlSel,
                                      columna.ColumnName,
                                      columna.ColumnName,
                                      OrdcolumnXOrderBy:=iordcolumn,
                                      PredefinidaPGS:=False)

                End Select
            Next
            ' Agrupamos las que empiezan igual.

            Agruparcolumnas(sqlSel)

        Catch ex As Exception
            ' A failure leaves Columnas with whatever was loaded before it.
            TrataError(ex, "CargarColumnas", "", False)
        End Try
    End Sub

    Protected Overridable Sub CargarColumna(ByRef ASel As DataTable, ByVal DBColumnName As String, ByVal ColumnName As String, Optional Size As Integer = 0, Optional ByVal Deleg_PorCampo As cColumnaListaActividades.DelTrasform = Nothing, Optional ByVal Deleg_PorRow As cColumnaListaActividades.DelTrasform = Nothing, Optional ByVal OrdcolumnXOrderBy As Integer = 0, Optional ByVal PredefinidaPGS As Boolean = False)
        Try

            ' A name absent from the result set is ignored silently, so callers can ask for
            ' optional columns without checking.
            If ASel.Columns.Contains(DBColumnName) Then

                Dim c As New cColumnaListaActividades(Me)
                c.Clave = DBColumnName
                c.OrdcolumnXOrderBy = OrdcolumnXOrderBy
                c.PredefinidaPGS = PredefinidaPGS
                ' A bar at index 0 is not treated as a split. "Nivel|Titulo" gives Nombre "Nivel"
                ' and a title translated from "Titulo", while Clave keeps the full "Nivel|Titulo".
                If ColumnName.IndexOf("|") > 0 Then
                    Dim strsplit() As String = ColumnName.Split("|".ToCharArray)

                    c.Titulo = MiCom.GetWord(strsplit(1), Nothing)
                    c.Nombre = strsplit(0)

                    ' elegimos si el nombre de campo o el order
                    c.SqlOrderColumn = DBColumnName
                    ' A non-zero position wins over the name, so ordering uses the column's place
                    ' in the result set.
                    c.SqlOrderColumn = CStr(IIf(OrdcolumnXOrderBy <> 0, OrdcolumnXOrderBy.ToString, DBColumnName))

                    ' ahora las columnas se agrupan y tienen un elemento del combo para cambiar.
                    c.EsAgrupable = True
                Else
                    c.Nombre = ColumnName
                    c.Titulo = MiCom.GetWord(ColumnName, Nothing)

                    ' Unbracketed names with spaces are wrapped for SQL: "Fecha alta" orders as
                    ' "[Fecha alta]".
                    If DBColumnName.Trim.Contains(" ") And Not DBColumnName.Trim.StartsWith("[") Then
                        c.SqlOrderColumn = "[" & DBColumnName & "]"
                    Else
                        c.SqlOrderColumn = DBColumnName
                    End If
                End If
                c.Metodo_PorCampo = Deleg_PorCampo
                c.Metodo_PorRow = Deleg_PorRow

                ' Size is in pixels; the zero default leaves Ancho unset.
                If Size > 0 Then c.Ancho = Size.ToString & "px"

                ' Only columns outside the predefined set are linked to a form field, matched by
                ' Nombre against Form.CamposFormulario.
                If c.PredefinidaPGS = False Then
                    If Form IsNot Nothing Then
                        If Form.CamposFormulario.Contains(c.Nombre) Then
                            c.Campo = Form.CamposFormulario(c.Nombre)
                        End If
                    End If
                End If

                ' Columns are keyed by their database name. Any exception here, such as from this
                ' Add, goes to TrataError and only this column is left out, while CargarColumnas
                ' carries on with the next.
                Columnas.Add(c, c.Clave)

            End If

        Catch ex As Exception
            TrataError(ex, "CargarColumna", "", False)
        End Try
    End Sub


    ' Cargar una Columna en una celda
    Private Sub CargarColumna(ByRef T As cTablaListaActividades, ByRef ASel As DataTable, ByVal DBColumnName As String,
                             ByVal ColumnName As String, Optional Size As Integer = 0)

        Try
            If ASel.Columns.Contains(DBColumnName) Then

                Dim campo As New System.Web.UI.WebControls.BoundField

                ' The Integer converts to a pixel width for the header.
                If Size > 0 Then campo.HeaderStyle.Width = Size
                campo.HeaderText = ColumnName
                campo.DataField = DBColumnName
                campo.HtmlEncode = False
                campo.DataFormatString = String.Empty
                campo.SortExpression = DBColumnName

                T.Columnas.Add(campo)
            End If

        Catch ex As Exception
            TrataError(ex, "CargarColumna", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' En una colección de columnas, realiza un loop por todas ellas y localiza las que comienzan igual agrupandolas
    ''' </summary>
    Overridable Sub Agruparcolumnas(ByRef ASel As DataTable)
        ' EN cada itearcion una columna
        For Each columna As DataColumn In ASel.Columns
            Dim columnaname As String = columna.ColumnName

            ' Columns skipped in CargarColumnas, or already folded into a group earlier in this
            ' loop, are no longer in Columnas.
            If Columnas.Contains(columnaname) = False Then
                ' Se ha quitado antes de itarar alguna
            Else

                If columnaname.ToLower.IndexOf("agenda") = 0 Then
                    ' Plain "agenda" and numbered ones such as "agenda2" are dropped, since "2" is
                    ' numeric after the replace; "agendaX" stays.
                    If IsNumeric(columnaname.ToLower.Replace("agenda", String.Empty)) Or columnaname.ToLower = "agenda" Then Columnas.Remove(columnaname)

                Else
                    Dim ElemS As cColumnaListaActividades = Columnas(columnaname)

                    ' Only columns split on "|" in CargarColumna are groupable, so every other
                    ' column keeps its numbered siblings as separate columns.
                    If ElemS.EsAgrupable = False Then Continue For

                    Dim x As Integer = 1
                    ' Mientras sea contenido el nombre y correlativo vaomos quitando elementos
                    While Columnas.Contains(columnaname & x.ToString)
                        Dim newName As String = (columnaname & x.ToString)

                        ' x is advanced before the checks, so the Continue While below moves on to
                        ' the next suffix instead of repeating the same one.
                        x += 1

                        If Columnas.Contains(newName) = False Then
                        Else

                            Dim Elem As cColumnaListaActividades = Columnas(newName)

                            If Elem.EsAgrupable = False Then Continue While

                            Columnas.Remove(newName)

                            ElemS.ColumnasAgrupadas.Add(Elem, Elem.Clave)

                            ' Marks the absorbed column so it cannot take part in another
                            ' grouping.
                            Elem.EsAgrupable = False

                        End If
                    End While
                End If

            End If
        Next
    End Sub

    Protected Function pAuxCondicionBucle(ParaImprimir As Boolean) As Boolean
        ' Returns False at the end of the rows, ending the caller's loop.
        If CType(pSel, cSelect_).EOF Then
            pAuxCondicionBucle = False
        Else
            ' excel siempre saca todos los resultados 
            If PaginarResultados And ParaImprimir = False Then
                ' With paging on and not printing, rows count only while pSel's AbsolutePage
                ' equals pPaginaActual, so the loop stops once the cursor leaves the current page.
                Return pSel.AbsolutePage = pPaginaActual
            Else
                ' Printing or export, or paging switched off, takes every remaining row.
                Return True
            End If
        End If
    End Function

End Class
