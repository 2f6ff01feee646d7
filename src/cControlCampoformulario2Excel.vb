' Option Strict Off
Option Strict Off
Option Explicit On
Imports Microsoft
Imports Microsoft.VisualBasic
Imports _Comunes
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Data

Imports System.Drawing
Imports _Comunes.Utilidades

Imports _Apunte

''' <summary>
''' The table is always built read-only, the first column of the result set is never shown, and a
''' field's column is kept according to its Excel-export visibility flag.
''' </summary>
Public Class cControlCampoformulario2Excel
    Inherits cControlCampoformulario
    ''' <summary>
    ''' When this is empty or null as cUtilCadena.IsNull judges it, CrearTabla gets the rows through
    ''' the field definition instead.
    ''' </summary>
    Protected pSQL As String = "" 'Ignora definicion de campo y usa campo SQL directamente
    ''' <summary>
    ''' Loaded at the start of every CrearTabla. The code compares it with "default", "eliminar",
    ''' "concatenar" and "pre". Any other value, including this initial empty string, leaves line
    ''' breaks in cell text as they are.
    ''' </summary>
    Protected pModoNewLine As String = String.Empty

    ''' <summary>
    ''' Only stores the SQL text here; CrearTabla builds the row source from it on each call.
    ''' </summary>
    Sub New(ByRef P As System.Web.UI.Page, ByVal aSQl As String)
        MyBase.New(P)
        pSQL = aSQl
    End Sub
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, _
                                            Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As System.Int32 = 0, Optional ByVal LeftBase As System.Int32 = 0, Optional ByVal EsVisible As Boolean = True)
        ' MiControl is set first because CreateControls passes it to CrearTabla; Contenedor is
        ' attached to Ctrl only once it holds the finished table.
        MiControl = Ctrl
        CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
        Ctrl.Controls.Add(Contenedor)
    End Sub
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, _
                            Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As System.Int32 = 0, Optional ByVal LeftBase As System.Int32 = 0, Optional ByVal EsVisible As Boolean = True)
        ' The caller's SoloLectura only reaches GuardaUltimasOpciones; the table itself is always
        ' requested with True.
        GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
        Contenedor.Controls.Add(CrearTabla(True, MiControl))
    End Sub
    ''' <summary>
    ''' The rows as a workbook, sent as the subform's Excel button sends it (xls/WFCampoForm2Excel).
    ''' </summary>
    Friend Sub Exportar()
        Export2Excel_Click(Me, Nothing)
    End Sub
    ''' <summary>
    ''' Returns whatever row source CrearTabla last assigned; each build replaces it.
    ''' </summary>
    Public ReadOnly Property Sel() As _Comunes.cSelectPaginacionManual_
        Get
            Return pSel
        End Get
    End Property
    ''' <summary>
    ''' Builds the header row, then the data rows in the order of the result set. It returns a table
    ''' with no rows when no columns could be prepared, and returns Nothing if anything throws.
    ''' </summary>
    Protected Overrides Function CrearTabla(ByVal SoloLectura As Boolean, ByVal Ctrl As System.Web.UI.Control, Optional ByVal obtenerSeleccionados As Boolean = True) As Web.UI.Control
        'Sacamos los datos de la tabla camposformularios...
        Dim AuxTabla As Web.UI.WebControls.Table
        Dim ColeccionDeCamposUtilizadosParaTabla As Collection
        Dim ListaColumnas As ArrayList 'columnas de la tabla que se mostraran en el grid
        Dim datRowPage As Boolean
        Dim ColeccionDeAgrupacionesAbiertas As ArrayList 'Metetemos lo grupos abiertos de la tabla
        Dim NombreColumnaCampoID As String 'Nombre de la columna identificador de la tabla
        Dim NivelDeAgrupacion As Integer

        Dim AuxFila As Web.UI.WebControls.TableRow
        Dim AuxIdValore As String
        Dim AuxValorCampo As String

        Dim PrimeraRowTablaAgrupada As Web.UI.WebControls.TableRow
        Dim SegundaRowTablaAgrupada As Web.UI.WebControls.TableRow
        Dim AuxAgrupacionAbierta As String

        Dim ModoSeleccion As Boolean
        ' This local Boolean hides the property of the same name and is True for any mode other
        ' than SinSeleccion.
        ModoSeleccion = (Me.ModoSeleccion <> eCampoFormularioModoSeleccion.SinSeleccion)

        ' Read again on every build, so each export follows the current configuration; the raw
        ' setting is mapped through Clave2Value before use.
        pModoNewLine = cSysConfiguracionWeb.cCONFIG_EXPORT_CAMPOFORM_NEWLINE_MODO.Clave2Value(MiCom.Get_ConfigValue2("CONFIG_EXPORT_CAMPOFORM_NEWLINE_MODO"))
        Try
            'Instanciamos a la tabla y le damos formato
            AuxTabla = New Web.UI.WebControls.Table
            AuxTabla.Style("width") = Me.ControlWidth.ToString & "px"
            AuxTabla.Style("overflow") = "visible"
            AuxTabla.ID = "CAMPOFORM_TABLADATOS" & Me.NombreControlUnico
            AuxTabla.CellPadding = 1
            AuxTabla.CellSpacing = 1
            AuxTabla.BorderStyle = borderStyle.Solid
            AuxTabla.BorderColor = Color.Black

            ColeccionDeCamposUtilizadosParaTabla = New Collection 'listado de campos que componen las columnas de la vista.'

            'Obtenemos los datos de la tabla
            datRowPage = cUtilCadena.IsNull(Datoform.IdRegistroDatos) And Not CampoForm.AuxOmitirPadreIdEnSQLColumnas(Datoform.IdRegistroDatos)
            NombreColumnaCampoID = CampoForm.Nombre

            'obtenemos pSel con los datos de la tabla...
            If cUtilCadena.IsNull(pSQL) Then
                ' The fixed SQL text wins when present; otherwise the field's own query is used
                ' with a zero final argument.
                pSel = CampoForm.ObtenerRowsParaMostrarTabla_(Datoform.IdRegistroDatos, datRowPage, ptxtSql, 0)
            Else
                pSel = New cSelectPaginacionManual_(MiCom.BaseDatos, pSQL, True, Datoform.NombreIdColumn, -1, Nothing, "")
            End If


            'Obtenemos las columnas que deberan componer nuestro grid....
            ListaColumnas = pPrepararColumnas()


            'Obtenemos los seleccionados....
            If ModoSeleccion Then
                'Si estamos en modo selección,Obtenemos los seleccionados....
                If pAux_ActualizarSeleccionados() Then
                    ' The selected ids are reloaded only when pAux_ActualizarSeleccionados says
                    ' so; otherwise the earlier Datoform.Seleccionados stays in place for the 1/0
                    ' cells.
                    Datoform.Seleccionados = CampoForm.ObtenerSeleccionados(Datoform.IdRegistroDatos)
                End If
            Else
                ' Outside selection mode the list is cleared, and no selection column is added to
                ' the header or the rows.
                Datoform.Seleccionados = Nothing
            End If


            ' Counts only data rows actually added, so ids that are skipped as duplicates are not
            ' included.
            pContRowsMostrados = 0

            If ListaColumnas IsNot Nothing Then


                'Creamos las cabeceras de la tabla
                pSel.MoveFirst()
                Dim NoImple As Integer = 0
                ' Must run before any data row, because it registers the form fields into
                ' ColeccionDeCamposUtilizadosParaTabla. NoImple receives, through Cont, the number
                ' of data header cells, not counting a selection cell.
                PrimeraRowTablaAgrupada = pCrearCabecerasParacolumnas(False, False, ModoSeleccion, False, ListaColumnas, ColeccionDeCamposUtilizadosParaTabla, 0, NoImple, False, 0)

                AuxTabla.Rows.Add(PrimeraRowTablaAgrupada)


                'Si no nos mandan la columnaId, ponemos por defecto...
                NombreColumnaCampoID = CampoForm.NombreIdColumnSQLObtenerDatosParaColumnas
                ' The value set earlier from CampoForm.Nombre is replaced here; with no configured
                ' id column the rows are keyed by a column named "Id".
                If NombreColumnaCampoID Is Nothing Or NombreColumnaCampoID = "" Then
                    NombreColumnaCampoID = "Id"
                End If


                ' Reset for each build. pCrearRowDeDatosVacio adds every id it renders, and that
                ' is what lets the loop spot repeats.
                pListaIds = New ArrayList 'listado de los Ids'

                ColeccionDeAgrupacionesAbiertas = New ArrayList

                'En un bucle todos los datos
                NivelDeAgrupacion = 1
                AuxAgrupacionAbierta = Nothing

                Dim AuxAgrupacionAbiertaNueva_ As Boolean
                AuxAgrupacionAbiertaNueva_ = True
                Dim AuxFilaPar As Boolean
                AuxFilaPar = False
                ' Ids are compared as text, and only the first row for each id is shown. For ids
                ' 7, 7 and 9, two rows appear, and the second 7 is skipped along with its values.
                While Not (pSel.EOF)

                    AuxIdValore = pSel.Campo(NombreColumnaCampoID).ToString
                    'Comprobamos si ya hemos añadido ese id a la tabla

                    If pListaIds.Contains(AuxIdValore) Then
                        'No lo añadimos
                        pSel.MoveNext()
                    Else
                        'Componemos la fila
                        AuxFila = pCrearRowDeDeDatos(AuxIdValore, AuxFilaPar, False, _
                                                 False, False, ModoSeleccion, False, 0, ListaColumnas, _
                                                 ColeccionDeCamposUtilizadosParaTabla, MiControlFormularioContenedor)

                        'Añadimos la fila
                        AuxTabla.Rows.Add(AuxFila)
                        ' Incremented after the row is in the table, once per distinct id.
                        pContRowsMostrados = pContRowsMostrados + 1
                        'Pasamos de fila 
                        pSel.MoveNext()
                    End If




                End While

                'Miramos dos casos especiales con sus son ordenaciones de mas de nivel
                If AuxTabla.Rows.Count > 1 Then
                    SegundaRowTablaAgrupada = AuxTabla.Rows(0)
                End If
            End If

            Return AuxTabla
        Catch ex As Exception
            ' AddInfo2Exception attaches this control's name to the exception; the caller then
            ' receives Nothing in place of a table.
            Call cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.CrearTabla[" & NombreControl & "]")
            Return Nothing
        End Try
    End Function

    Protected Overrides Function MostrarColumnaXPropiedadesDelCampo(ByVal aCampo As _Apunte.cCatalogProcesoCampo) As Boolean
        ' A column tied to a form field is kept only when that field is flagged as visible in
        ' Excel exports.
        Return aCampo.Visible_En_Exportacion_Excel
    End Function
    '
    ' Preparar la estructura de la tabla
    '
    Protected Overrides Function pPrepararColumnas() As ArrayList

        Try
            ' Without a row source there are no columns, and CrearTabla then adds neither headers
            ' nor rows.
            If pSel Is Nothing Then
                Return Nothing
            End If

            'En este momento tenemos un recorset con los datos a mostrar en la tabla...
            'En este punto hay que discernir que columnas hay que eliminar

            'Sacamos las columnas si no se ha seleccionado o se va a crear un fichero excel, se usaran todas ellas
            Dim CopiaColumnas As ArrayList
            CopiaColumnas = New ArrayList
            ' The columns chosen by pPrepararColumnas_Basica are used as they are, with no further
            ' filtering here.
            pPrepararColumnas_Basica(CopiaColumnas)

            Return CopiaColumnas
        Catch ex As Exception
            Call cUtilMisc.AddInfo2Exception(Me, ex, "pPrepararColumnas[" & NombreControl & "]")
            ' A failure is reported through AddInfo2Exception and treated like having no columns.
            Return Nothing
        End Try

    End Function

    Public Overrides Function pCrearCabecerasParacolumnas(ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, _
                                                          ByVal Columnas As ArrayList, ByVal ColeccionDeCamposUtilizadosParaTabla As Microsoft.VisualBasic.Collection, _
                                 ByVal NivelDeAgrupacion As Integer, ByRef Cont As Integer, _
                                 ByRef OcultarCabecera As Boolean, ByRef NoSeUsa As Integer) As System.Web.UI.WebControls.TableHeaderRow
        'Sacamos los datos de la tabla camposformularios...

        Dim AuxFila As Web.UI.WebControls.TableRow
        AuxFila = New Web.UI.WebControls.TableHeaderRow
        AuxFila.CssClass = " PWTableHeader "
        AuxFila.Style("text-align") = "center"
        ' NombreControlUnico keeps the row's ID distinct when more than one such control is on the
        ' page.
        AuxFila.ID = "CAMPOFORM_TRCAB_" & Me.NombreControlUnico

        If aVerSeleccion Then
            ' Matches the 1/0 cell that pCrearRowDeDatosVacio puts first in each data row, so
            ' header and data cells stay aligned.
            AuxFila.Cells.Add(pCrearCeldaCabeceraSeleccion(Me.ModoSeleccion, aPermitirSeleccionar))
        End If
        Cont = 0

        ' Passes a literal 0 to the last ByRef argument, so nothing comes back through it; Cont
        ' returns the header count to the caller.
        pCrearCabecerasParacolumnas_ModoNormal(AuxFila, aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar, Columnas, ColeccionDeCamposUtilizadosParaTabla, NivelDeAgrupacion, Cont, OcultarCabecera, 0)
        Return AuxFila
    End Function


    ''' <summary>
    ''' Both arguments are ignored; the cell is an empty, styled placeholder above the selection
    ''' column.
    ''' </summary>
    Protected Overrides Function pCrearCeldaCabeceraSeleccion(ByVal aModoseleccion As eCampoFormularioModoSeleccion, ByVal aSeleccionable As Boolean) As Web.UI.WebControls.TableHeaderCell

        Dim AuxCelda As New Web.UI.WebControls.TableHeaderCell

        AuxCelda.BackColor = Color.LightGray
        AuxCelda.BorderStyle = BorderStyle.Solid
        AuxCelda.BorderColor = Color.Black
        AuxCelda.HorizontalAlign = HorizontalAlign.Center
        AuxCelda.VerticalAlign = VerticalAlign.Top


        Return AuxCelda
    End Function

    Public Overrides Function pCrearCabecerasParacolumnas_ModoNormal(ByRef TH As System.Web.UI.WebControls.TableHeaderRow, ByVal aPermitirBorrar As Boolean, _
                                                                     ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, _
                                                                     ByVal Columnas As ArrayList, _
                                                                     ByVal ColeccionDeCamposUtilizadosParaTabla As Microsoft.VisualBasic.Collection, ByVal NivelDeAgrupacion As Integer, _
                                                                     ByRef Cont As Integer, ByRef OcultarCabecera As Boolean, ByRef NoSeUsa As Integer) As Web.UI.WebControls.TableHeaderRow
        Dim AuxColumna As System.Data.DataColumn


        Cont = 0
        For Each AuxColumna In Columnas
            ' The column at index 0 of the result set gets no header, and pCrearRowDeDeDatos skips
            ' the same index so cells stay under their headers. For columns Id, Nombre and
            ' Importe, the headers are Nombre and Importe, and Cont ends at 2. A column not found
            ' in the table has index -1 and is kept.
            If pSel.DataTable.Columns.IndexOf(AuxColumna) <> 0 Then

                Cont = Cont + 1
                TH.Cells.Add(pCrearCabeceraParaColumna(Cont, AuxColumna, ColeccionDeCamposUtilizadosParaTabla))
            End If
        Next

        Return TH
    End Function

    Public Overrides Function pCrearCabeceraParaColumna(ByRef cont As Integer, ByVal aCol As System.Data.DataColumn, ByVal ColeccionDeCamposUtilizadosParaTabla As Collection) As System.Web.UI.WebControls.TableCell
        Try
            Dim AuxNombreColumna As String
            Dim AuxCampo As _Apunte.cCatalogProcesoCampo

            ' Uses the same pAuxGenColumna mapping as pCrearRowDeDeDatos, so a data cell finds the
            ' field registered here under the same key.
            AuxNombreColumna = pAuxGenColumna(aCol.ColumnName)
            AuxCampo = Nothing

            If Me.CampoForm.FomularioParaColumnas IsNot Nothing Then
                ' Only columns that match a field of FomularioParaColumnas get a field definition;
                ' the others are formatted as plain values later.
                If CampoForm.FomularioParaColumnas.CamposFormulario.Contains(AuxNombreColumna) Then


                    AuxCampo = CampoForm.FomularioParaColumnas.CamposFormulario.Item(AuxNombreColumna)


                    ' Collection.Add throws on a key it already holds, so the check keeps repeated
                    ' column names from breaking the header.
                    If Not ColeccionDeCamposUtilizadosParaTabla.Contains(AuxNombreColumna) Then
                        ColeccionDeCamposUtilizadosParaTabla.Add(AuxCampo, AuxNombreColumna)
                    End If

                End If
            End If

            Dim Tc As Web.UI.WebControls.TableCell

            ' AuxCampo is Nothing for columns with no matching field, and AuxGenTitulo receives it
            ' that way.
            Tc = cUtilMisc.NewCell(" " & AuxGenTitulo(aCol.ColumnName, AuxCampo) & " ", "", " PWTableCell ")
            Tc.BackColor = Color.LightGray
            Tc.BorderStyle = BorderStyle.Solid
            Tc.BorderColor = Color.Black
            Tc.HorizontalAlign = HorizontalAlign.Center
            Tc.VerticalAlign = VerticalAlign.Top

            Return Tc
        Catch ex As Exception
            ' An error in one column still yields a cell, so the header keeps one cell for every
            ' data column.
            Return New System.Web.UI.WebControls.TableCell
        End Try
    End Function

    Public Overrides Function pCrearRowDeDeDatos(ByVal aId As String, ByVal aPar As Boolean, ByVal aPermitirEditar As Boolean, ByVal aPermitirBorrar As Boolean, _
                                                 ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, ByVal aNivelDeAgrupacion As Integer, _
                                                 ByVal Columnas As System.Collections.ArrayList, _
                                                 ByVal ColeccionDeCamposUtilizadosParaTabla As Collection, ByVal ControlFormularioContenedor As cControlFormulario) As System.Web.UI.WebControls.TableRow


        ''Vamos componiendo la tabla
        Dim AuxFila As Web.UI.WebControls.TableRow
        ' Besides creating the row, this records the id in pListaIds and adds the selection cell
        ' when aVerSeleccion is set.
        AuxFila = pCrearRowDeDatosVacio(aId, aPar, aPermitirEditar, aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar)

        Dim AuxColumna As System.Data.DataColumn
        Dim AuxContadorColumnas As Integer = 0
        Dim AuxNombreColumna As String
        Dim AuxContenidoCelda As String
        Dim AuxCeldaTabla As Web.UI.WebControls.TableCell

        'Ahora empezamos a entrar uno por uno en estos valores para meterlos en nuestra tablaDiv...
        For Each AuxColumna In Columnas
            ' Same index-0 skip as the header, so the first column of the result set never gets a
            ' cell.
            If pSel.DataTable.Columns.IndexOf(AuxColumna) = 0 Then

            Else
                AuxContadorColumnas = AuxContadorColumnas + 1

                'Obtenemos su nombre y su contenido para  AuxColumna.ColumnName
                AuxNombreColumna = pAuxGenColumna(AuxColumna.ColumnName)
                AuxContenidoCelda = " " & pSel.Campo(AuxColumna.ColumnName).ToString.Trim

                'Creamos la celda del tabla para todas las filas que no son la primero
                AuxCeldaTabla = New Web.UI.WebControls.TableCell
                AuxCeldaTabla.VerticalAlign = VerticalAlign.Top
                AuxCeldaTabla.BorderStyle = BorderStyle.Solid
                AuxCeldaTabla.BorderColor = Color.Black

                ' The cell is added to the row before it is filled, and the filler sets its text
                ' and style in place.
                AuxFila.Cells.Add(AuxCeldaTabla)

                'y por ultimo rellenamos la celda 
                'Ojo que puede ser alguna agregacion
                Dim AuxCampo As _Apunte.cCatalogProcesoCampo = Nothing
                ' A field is found only if the header step registered it under this name;
                ' otherwise AuxCampo stays Nothing and the generic text path is used.
                If ColeccionDeCamposUtilizadosParaTabla.Contains(AuxNombreColumna) Then
                    AuxCampo = ColeccionDeCamposUtilizadosParaTabla.Item(AuxNombreColumna)
                End If
                ' Receives the raw column value, not trimmed text, so the culture-aware number and
                ' date formatters can work on the original type.
                pAuxRellenarCelda(AuxCeldaTabla, pSel.Campo(AuxColumna.ColumnName), AuxCampo, aId, AuxNombreColumna)

            End If
        Next

        Return AuxFila
    End Function

    Public Overrides Function pCrearRowDeDatosVacio(ByVal Id As String, ByVal Par As Boolean, ByVal PermitirEditar As Boolean, ByVal PermitirBorrar As Boolean, _
                                                       ByVal PermitirAniadir As Boolean, ByVal VerSeleccion As Boolean, ByVal PermitirSeleccionar As Boolean) As System.Web.UI.WebControls.TableRow


        ''Vamos componiendo la tabla
        Dim AuxFila As Web.UI.WebControls.TableRow
        AuxFila = New Web.UI.WebControls.TableRow


        'Añadimos el control exterior
        pListaIds.Add(Id)

        If VerSeleccion Then
            Dim Tc As Web.UI.WebControls.TableCell
            Dim Par_ As Boolean

            'Hay que ver si esta marcada o no....
            Par_ = Datoform.Seleccionados.Contains(Id)
            ' The selection state is written as the text "1" or "0" instead of a control, since
            ' the table is for export.
            Tc = cUtilMisc.NewCell(IIf(Par_, "1", "0"), "", " PWTableCell ")
            Tc.BorderStyle = BorderStyle.Solid
            Tc.BorderColor = Color.Black
            AuxFila.Cells.Add(Tc)
        End If

        Return AuxFila
    End Function


   
    
    
    Protected Overrides Sub pAuxRellenarCelda(ByRef TC As Web.UI.WebControls.TableCell, ByVal ValorColumna As Object, ByRef AuxCampo As _Apunte.cCatalogProcesoCampo, ByVal ID As String, ByVal AuxColumnName As String, Optional ByVal Agrupacion As Boolean = False)


        Dim TextoColumna As String
        ' The raw value is converted to trimmed text for the text-based formatters; the number and
        ' date formatters still get the original object.
        TextoColumna = ValorColumna.ToString.Trim

        ' Columns with no field definition go through the generic path with language handling on.
        If AuxCampo Is Nothing Then
            'Estas son las columnas que intervienen en la colección de datos y no son un campo...
            Me.pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, True)
            Exit Sub
        End If

        ' A non-null AuxCampo was only ever found in FomularioParaColumnas, so that form is
        ' present here. Grouped style sets a CSS class and no explicit alignment.
        If CampoForm.FomularioParaColumnas.Estilo = cCatalogFormulario.eEstiloTabs.Agrupado Then
            TC.CssClass = " PWTableCellAgrupadoTab "
        Else
            ' Numbers align right, yes/no values center, and everything else aligns left.
            If AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.Num_Decimal Or AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.Num_Entero Then
                TC.Style.Item("text-align") = "right"
            ElseIf AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.Logico Then
                TC.Style.Item("text-align") = "center"

            Else
                TC.Style.Item("text-align") = "left"
            End If
        End If




        ' Each field type has its own formatter. Only the text-like types and columns with no
        ' field get language handling; dates without culture support and types not listed do not.
        Select Case AuxCampo.Tipo.TipoCampo
            Case _Apunte.eTipoCampoformulario.Logico

                'Por el idioma....
                pRellenarCelda_SiNo(TC, TextoColumna, AuxCampo)

            Case _Apunte.eTipoCampoformulario.TablaExterna
                pRellenarCelda_CampoFormulario(TC, TextoColumna, AuxCampo)


            Case _Apunte.eTipoCampoformulario.Num_Entero
                'JERARQUIA, IMAGEN y CAMPO_FORMULARIO = TIPO num_entero
                If MiCom.Habilitado("CONFIG_CULTURA") Then
                    pRellenarCelda_NumeroEntero(TC, ValorColumna, AuxCampo)
                Else
                    pRellenarCelda_Numerico(TC, TextoColumna, AuxCampo)
                End If

            Case _Apunte.eTipoCampoformulario.Num_Decimal
                If MiCom.Habilitado("CONFIG_CULTURA") Then
                    pRellenarCelda_NumeroDecimal(TC, ValorColumna, AuxCampo)
                Else
                    pRellenarCelda_Numerico(TC, TextoColumna, AuxCampo)
                End If

            Case _Apunte.eTipoCampoformulario.Texto,
               _Apunte.eTipoCampoformulario.Grafico,
               _Apunte.eTipoCampoformulario.LINK,
                  _Apunte.eTipoCampoformulario.INDEFINIDO,
                  _Apunte.eTipoCampoformulario.Personalizado, _Apunte.eTipoCampoformulario.JERARQUIA

                pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, True)

            ' With culture support, each date type gets its own format from MiCom; anything that
            ' reaches the final Else here is Hora. Without it, the date text is shown as stored.
            Case _Apunte.eTipoCampoformulario.Fecha,
                _Apunte.eTipoCampoformulario.FechaYHora,
                  _Apunte.eTipoCampoformulario.FechaYHoraYSegundos,
                  _Apunte.eTipoCampoformulario.Hora

                If MiCom.Habilitado("CONFIG_CULTURA") Then
                    Dim ff As String
                    ff = Nothing
                    If AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.Fecha Then
                        ff = MiCom.FormatoFecha
                    ElseIf AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.FechaYHora Then
                        ff = MiCom.FormatoFechaHora
                    ElseIf AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.FechaYHoraYSegundos Then
                        ff = MiCom.FormatoFechaHoraSegundos
                    Else
                        ff = MiCom.FormatoHora
                    End If
                    pRellenarCelda_Fecha_Con_formato(TC, ValorColumna, AuxCampo, ff)
                Else
                    pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, False)
                End If

            Case Else
                ' Mostramos lo que haya...
                pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, False)

        End Select



    End Sub

    Protected Overrides Sub pRellenarCelda_Numerico(ByRef TC As Web.UI.WebControls.TableCell, ByVal TextoColumna As String, ByRef AuxCampo As _Apunte.cCatalogProcesoCampo)
        ' The base class fills the cell first, and the separator swap below then works on the
        ' cell's text, not on the argument.
        MyBase.pRellenarCelda_Numerico(TC, TextoColumna, AuxCampo)


        'Ahora se va a cambiar....

        TextoColumna = TC.Text

        ' The first pair gives the separators wanted in the workbook, and the second pair the
        ' separators the stored text uses.
        Dim SeparadorDeDecimales As String
        Dim SeparadorDeMiles As String
        SeparadorDeDecimales = MiCom.Get_ConfigValue2("CONFIG_EXPORT_XLS_SEPARADORDECIMAL")
        SeparadorDeMiles = MiCom.Get_ConfigValue2("CONFIG_EXPORT_XLS_SEPARADORMILES")


        Dim SeparadorDeDecimalesCampaniaGuardadaEnBBDD As String
        Dim SeparadorDeMilesCampaniaGuardadaEnBBDD As String
        SeparadorDeDecimalesCampaniaGuardadaEnBBDD = MiCom.Get_ConfigValue2("CONFIG_EXPORT_CAMPOFORM_SEPARADORDECIMAL")
        SeparadorDeMilesCampaniaGuardadaEnBBDD = MiCom.Get_ConfigValue2("CONFIG_EXPORT_CAMPOFORM_SEPARADORMILES")


        ' The stored separators are swapped through placeholders so the two replacements cannot
        ' collide. With "." stored for thousands, "," stored for decimals, and the reverse
        ' configured for export, "1.234,5" becomes "1[M]234[D]5" and then "1,234.5". Replacing
        ' directly would give "1.234.5". An empty stored separator is skipped, because
        ' String.Replace throws on an empty or null search string.
        If Not String.IsNullOrEmpty(SeparadorDeMilesCampaniaGuardadaEnBBDD) Then TextoColumna = TextoColumna.Replace(SeparadorDeMilesCampaniaGuardadaEnBBDD, "[%*SEpMileS*%]")
        If Not String.IsNullOrEmpty(SeparadorDeDecimalesCampaniaGuardadaEnBBDD) Then TextoColumna = TextoColumna.Replace(SeparadorDeDecimalesCampaniaGuardadaEnBBDD, "[%*SEpDeccS*%]")

        ' If an export separator is empty or missing, the placeholder is simply removed. With no
        ' thousands separator configured, "1[M]234[D]5" becomes "1234.5".
        TextoColumna = TextoColumna.Replace("[%*SEpMileS*%]", SeparadorDeMiles)
        TextoColumna = TextoColumna.Replace("[%*SEpDeccS*%]", SeparadorDeDecimales)

        TC.Text = TextoColumna
    End Sub
    Protected Overrides Sub pRellenarCelda_NumeroEntero(ByRef TC As Web.UI.WebControls.TableCell, ByVal TextoColumna As Object, ByRef AuxCampo As _Apunte.cCatalogProcesoCampo)
        MyBase.pRellenarCelda_NumeroEntero(TC, TextoColumna, AuxCampo)
        ' The Excel number format is written as an mso- attribute on top of what the base
        ' formatter put in the cell.
        TC.Attributes("mso-number-format") = MiCom.msoNumberFormat_Entero

        ' Uses the currency group separator of MiCom.Cultura, with a leading backslash so it is
        ' taken as a literal character.
        TC.Attributes("mso-displayed-thousand-separator") = "\" & MiCom.Cultura.NumberFormat.CurrencyGroupSeparator
    End Sub
    Protected Overrides Sub pRellenarCelda_NumeroDecimal(ByRef TC As Web.UI.WebControls.TableCell, ByVal TextoColumna As Object, ByRef AuxCampo As _Apunte.cCatalogProcesoCampo)
        MyBase.pRellenarCelda_NumeroDecimal(TC, TextoColumna, AuxCampo)
        ' The number of decimals in the Excel format comes from the field's Decimales.
        TC.Attributes("mso-number-format") = MiCom.msoNumberFormat_Decimal(AuxCampo.Decimales)

        ' Both separators come from the currency settings of MiCom.Cultura and carry a backslash,
        ' the same as for integers.
        TC.Attributes("mso-displayed-decimal-separator") = "\" & MiCom.Cultura.NumberFormat.CurrencyDecimalSeparator
        TC.Attributes("mso-displayed-thousand-separator") = "\" & MiCom.Cultura.NumberFormat.CurrencyGroupSeparator

    End Sub

    Protected Overrides Sub pRellenarCelda_Fecha_Con_formato(ByRef TC As Web.UI.WebControls.TableCell, ByVal ValorColumna As Object, ByRef AuxCampo As _Apunte.cCatalogProcesoCampo, ByVal FormatoFecha As String)
        MyBase.pRellenarCelda_Fecha_Con_formato(TC, ValorColumna, AuxCampo, FormatoFecha)

        ' Only plain dates get the Excel date format; date-time and time cells keep only what the
        ' base formatter wrote.
        If AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.Fecha Then
            TC.Attributes("mso-number-format") = MiCom.msoNumberFormat_DateFormat
        End If
    End Sub


    ''' <summary>
    ''' Decides whether pRellenarCelda_Generico marks a cell as text for Excel; a missing field or a
    ''' missing type gives False.
    ''' </summary>
    Protected Function Aux_MostrarComoTexto(ByVal AuxCampo As _Apunte.cCatalogProcesoCampo) As Boolean
        If AuxCampo Is Nothing Then
            Return False
        End If

        If AuxCampo.Tipo Is Nothing Then
            Return False
        End If
        ' Only these listed types are forced to text; all other types are left for Excel to
        ' interpret.
        If AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.Imagen Or
            AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.Moneda Or
            AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.Cookie Or
                AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.INDEFINIDO Or
                     AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.Grafico Or
                   AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.ETIQUETA_CAMPO_FORMULARIO Or
                    AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.ETIQUETA_TABLA_EXTERNA Or
            AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.ETIQUETA_TABLA_EXTERNAMULTI Or
              AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.Secuencia Or
                    AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.ETIQUETA_CAMPO_PADRE Or
                     AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.ETIQUETA_IMAGEN_ALBUM Or
                    AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.Password Or
                     AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.ETIQUETA_DOCUMENTO Or
                AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.Logico Or
                AuxCampo.Tipo.TipoCampo = eTipoCampoformulario.Hora Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Always returns Nothing; its work is the text and style it writes into TC, and errors are
    ''' reported through AddInfo2Exception.
    ''' </summary>
    Protected Overrides Function pRellenarCelda_Generico(ByRef TC As Web.UI.WebControls.TableCell, ByVal TextoColumna As String, ByRef AuxCampo As _Apunte.cCatalogProcesoCampo, ByVal TraducirIdioma As Boolean) As System.Web.UI.HTMLControls.HtmlControl
        Try


            Dim AuxIconoColumna As String
            Dim AuxIconoColumnaFinal As String

            AuxIconoColumna = String.Empty
            AuxIconoColumnaFinal = String.Empty


            ' A null text becomes an empty string, so Trim and the checks below never see Nothing.
            If cUtilCadena.IsNull(TextoColumna) Then
                TextoColumna = String.Empty
            End If
            TextoColumna = TextoColumna.Trim

            Dim ModoInclusion As String
            Dim EsEstiloAgrupado As Boolean
            Dim SaltosLinea As String

            ModoInclusion = MiCom.Get_ConfigValue2("CONFIG_EXPORT_CAMPOFORM_NEWLINE_MODO")

            EsEstiloAgrupado = CampoForm.FomularioParaColumnas IsNot Nothing AndAlso CampoForm.FomularioParaColumnas.Estilo = cCatalogFormulario.eEstiloTabs.Agrupado
            ' Holds the line-break count as a string. Under Option Strict Off the later comparison
            ' with 0 converts it to a number.
            SaltosLinea = CStr(0)

            ' Language handling applies only when asked for and when the text is not a form-field
            ' reference; otherwise the text is kept and only its icon id is taken.
            If TraducirIdioma And Not (_Apunte.cUtilCaracteresEspeciales.CorrespondeAUncampoformulario(TextoColumna)) Then
                '
                ' Si la columna tiene contenido
                '
                Call _Apunte.cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, TextoColumna, AuxIconoColumna, AuxIconoColumnaFinal)
                ' Line breaks are counted before pPrepararTextoColumna_ runs, because in several
                ' newline modes that call replaces CRLF and the count would then be lost.
                SaltosLinea = _Comunes.cUtilCadena.CuentaOcurrencias(AuxIconoColumnaFinal, vbCrLf)
                AuxIconoColumnaFinal = pPrepararTextoColumna_(AuxIconoColumnaFinal, False)

                ' The prepared text is passed through MiCom.GetWord as the last step of this
                ' branch.
                AuxIconoColumnaFinal = MiCom.GetWord(AuxIconoColumnaFinal, Nothing)
            Else


                AuxIconoColumna = _Apunte.cUtilCaracteresEspeciales.IdDeIcono(TextoColumna, Nothing)
                ' Same counting order as above: the count is taken on the text before its line
                ' breaks are rewritten.
                SaltosLinea = _Comunes.cUtilCadena.CuentaOcurrencias(TextoColumna, vbCrLf)

                AuxIconoColumnaFinal = pPrepararTextoColumna_(TextoColumna, False)
            End If

            TC.Text = AuxIconoColumnaFinal


            'Para que los Iconos no interfieran en el estilo (XLSX)
            If MiCom.Habilitado("CONFIG_EXPORT_CAMPOFORM_FORZARESTILO") Then
                Dim AuxColSplit As SortedList
                ' The setting is split on ";" and ":" into a sorted list; each key becomes a style
                ' name on the cell, with its value.
                AuxColSplit = cUtilCadena.DobleSplit(MiCom.Get_ConfigValue2("CONFIG_EXPORT_CAMPOFORM_FORZARESTILO"), ";", ":")
                Dim clau As String
                For Each clau In AuxColSplit.Keys
                    TC.Style.Item(clau) = CStr(AuxColSplit.Item(clau))
                Next

            Else
                If Aux_MostrarComoTexto(AuxCampo) Then
                    ' "\@;" is the mso-number-format value that makes Excel treat the cell as
                    ' text.
                    TC.Style.Item("mso-number-format") = "\" & "@" & ";"
                End If

            End If

            If AuxCampo IsNot Nothing Then
                ' The width mode converts the field's Width to pixels. Any other mode falls back
                ' to wrapping rules based on the finished cell text.
                Select Case ModoAjustarAnchoColumnas
                    Case "min_width"
                        TC.Style.Item("min-width") = ConvertDim.Ancho2Px(AuxCampo.Width, MiCom).ToString & "px"
                    Case "max_width"
                        TC.Style.Item("max-width") = ConvertDim.Ancho2Px(AuxCampo.Width, MiCom).ToString & "px"
                    Case "same_width"
                        TC.Style.Item("width") = ConvertDim.Ancho2Px(AuxCampo.Width, MiCom).ToString & "px"
                    Case Else

                        ' Text of 52 characters or fewer with no line break stays on one line.
                        ' Longer text with no break gets no white-space rule and may wrap. Text
                        ' that still has CRLF, which happens only in newline modes that kept it,
                        ' keeps its breaks with "pre".
                        If TC.Text.Length <= 52 And Not (TC.Text.Contains(vbCrLf)) Then
                            TC.Style.Item("white-space") = "nowrap"
                        ElseIf TC.Text.Contains(vbCrLf) Then
                            TC.Style.Item("white-space") = "pre"
                        End If


                End Select

                'Minimo ancho fijo
                If AuxCampo.MinWidthCol > 0 Then
                    TC.Style.Item("min-width") = AuxCampo.MinWidthCol.ToString & "px"
                End If

                If AuxCampo.MaxWidthCol > 0 Then
                    TC.Style.Item("max-width") = AuxCampo.MaxWidthCol.ToString & "px"
                End If
                If AuxCampo.FixWidthCol > 0 Then
                    TC.Style.Item("width") = AuxCampo.FixWidthCol.ToString & "px"
                End If

            Else
                'Suponemos el caso de las demas columnas
                If TC.Text.Length <= 52 And Not (TC.Text.Contains(vbCrLf)) Then
                    TC.Style.Item("white-space") = "nowrap"
                ElseIf TC.Text.Contains(vbCrLf) Then
                    TC.Style.Item("white-space") = "pre"
                End If


            End If


            ' Any mode other than "default" sizes the cell height by its line breaks. With
            ' Ancho_Boton at 20 and three breaks, the height is 60px. Removing mso-number-format
            ' here also removes a text format or configured number format set above.
            If Me.pModoNewLine <> "default" And SaltosLinea > 0 Then
                TC.Style.Item("height") = (SaltosLinea * Me.Ancho_Boton).ToString & "px"
                TC.Style.Remove("mso-number-format")

            End If


            ' Set last, so "pre-wrap" overrides whatever white-space rule was chosen above.
            If pModoNewLine = "pre" Then
                TC.Style.Item("white-space") = "pre-wrap"
            End If


            ' The border and alignment are written as inline style, so they hold whatever width or
            ' newline rules were applied before.
            TC.Style.Item("border-style") = "solid"
            TC.Style.Item("vertical-align") = "top"
            TC.Style.Item("border-color") = "#000000"
            Return Nothing
        Catch ex As Exception
            Call cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.pCrearCelda[" & NombreControl & "]")
            Return Nothing
        End Try

    End Function
 
    Protected Overrides Function pPrepararTextoColumna_(ByVal Cad As String, ByVal SustiturSaltosDeLinaXBR As Boolean) As String
        ' The caller's flag is not passed on; the base class is always asked to leave line breaks
        ' alone, and pModoNewLine decides what happens to them below.
        Cad = MyBase.pPrepararTextoColumna_(Cad, False)

        'Si me lo pide conviertunos los retornos de carro enlos haldados por html
        If Cad.Contains(vbCrLf) Then
            ' "default" turns each CRLF into an HTML line break, and "eliminar" turns it into a
            ' space. For "a" CRLF "b", this gives "a<br/>b" or "a b".
            If Me.pModoNewLine = "default" Then
                Cad = Cad.Replace(vbCrLf, "<br/>")
            ElseIf Me.pModoNewLine = "eliminar" Then
                Cad = Cad.Replace(vbCrLf, " ")
            ElseIf Me.pModoNewLine = "concatenar" Then
                'Añadimos la formulo para que se concatene...
                Cad = "=CONCATENAR(""" & Cad.Replace("&quot;", "&quot;&quot;")
                ' This builds a spreadsheet formula with Spanish-locale names and ";" as the
                ' argument separator. Quotes are written as &quot;, and quotes already in the text
                ' are doubled to escape them. "a" CRLF "b" becomes
                ' =CONCATENAR("a&quot;;CARACTER(10);&quot;b"), which decodes to
                ' =CONCATENAR("a";CARACTER(10);"b").
                Cad = Cad.Replace(vbCrLf, "&quot;;CARACTER(10);&quot;") & """)"
            End If

        End If
        Return Cad

    End Function
End Class
