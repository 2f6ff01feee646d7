' Builds an Excel sheet of an activity list with NPOI from a query described by the node element
' given to the constructor. CrearWorkBook resolves the SQL fragments, loads the rows and columns
' through the base class, and writes a header row. It then writes one sheet row per distinct id
' and finally sizes the columns. GenerarTableRow picks a RellenarCelda_* filler for each cell by
' the field type. ContRows and ContCols are shared counters for the next row and cell, and each
' column caches its Style and data format so they are built once. WriteToFile only works after
' CrearWorkBook has created MiWorkbook.
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports NPOI.XSSF.UserModel.Helpers
Imports _Apunte
Imports _Comunes
Imports _Utlxls



<System.Serializable()> Public Class cTablaListaActividades_Xls
    Inherits cTablaListaActividades_Comun

    ''' <summary>
    ''' Index of the next sheet row to create. GenerarCabecera and GenerarTableRow each use it and
    ''' then advance it by one.
    ''' </summary>
    Protected ContRows As Integer = 0
    ''' <summary>
    ''' Index of the next cell within the current row. It is reset to zero at the start of each row.
    ''' </summary>
    Protected ContCols As Integer = 0
    ''' <summary>
    ''' Created by CrearWorkBook. It stays Nothing until then, so WriteToFile needs CrearWorkBook to
    ''' have run first.
    ''' </summary>
    Protected MiWorkbook As _Utlxls.c2ExcelNPOI_Base = Nothing


    ''' <summary>
    ''' Only stores the node element. CrearWorkBook returns False without building anything when the
    ''' element is Nothing.
    ''' </summary>
    Public Sub New(ByRef Com As cComunArea, ByVal aNodeElement As cPrimerVistazoAtributo)
        MyBase.New(Com)

        pNodeElement = aNodeElement

    End Sub


    ''' <summary>
    ''' Delegates to the workbook helper. It throws if CrearWorkBook has not created MiWorkbook yet.
    ''' </summary>
    Public Function WriteToFile(ByVal ruta As String) As Boolean
        WriteToFile = MiWorkbook.WriteToFile(ruta)
    End Function


    ''' <summary>
    ''' Returns True once every row and column width is written. Any exception is reported through
    ''' TrataError and gives False, which can leave a partly filled sheet.
    ''' </summary>
    Public Overridable Function CrearWorkBook() As Boolean
        Dim IdRowAux As String
        Dim ColWidth As Integer

        Try

            If pNodeElement Is Nothing Then
                Return False
            End If

            MiWorkbook = New _Utlxls.c2ExcelNPOI_Base(MiCom)

            MiWorkbook.Inicializar()


            ' The SQL fragments get their variables substituted through MiCom and are stored
            ' before ActualizarDatos runs.
            SqlSelect = _Apunte.cUtilSustituirVariables.SustituirVariables(Me.MiCom, pNodeElement.SqL4Select)
            SqlWhere = _Apunte.cUtilSustituirVariables.SustituirVariables(Me.MiCom, pNodeElement.SqlCond)
            SqlOrder = _Apunte.cUtilSustituirVariables.SustituirVariables(Me.MiCom, pNodeElement.SqlOrden)
            SqlGroup = _Apunte.cUtilSustituirVariables.SustituirVariables(Me.MiCom, pNodeElement.SqlGroup)
            SqlFromGroup = _Apunte.cUtilSustituirVariables.SustituirVariables(Me.MiCom, pNodeElement.SqlFromGroup)


            NombreForm = pNodeElement.CatalogFormularioDesigner

            SqlAdicionalcond = String.Empty
            Id = "MyGridView"

            ' Columns are reloaded only when the data refresh succeeds; otherwise the existing
            ' Columnas list is used as it stands.
            If ActualizarDatos() Then
                CargarColumnas(True)
            End If


            ChecksBoxes = New Collection

            Dim pintarEstadosSeguimiento As String

            pintarEstadosSeguimiento = MiCom.EsVisible("LISTAACTIVIDADES_VER_COLUMNA_MARCA")

            ContCols = 0
            ContCols = 0

            ' Rewinds the cursor so the row loop below starts at the first record.
            pSel.MoveFirst()
            GenerarCabecera(False, pintarEstadosSeguimiento)


            '2n. fila para (agrupar) los componetes
            IdRowAux = "Id"

            Dim ListadoIDFilas As New ArrayList
            Dim vRowAux As String
            Dim ItemRows As New Collection

            ' Each pass writes at most one row. A record whose id value is already in ItemRows is
            ' skipped, so every distinct id gives exactly one sheet row.
            While pAuxCondicionBucle(True)

                vRowAux = String.Empty
                If Not cUtilCadena.IsNull(ColumnaId) Then
                    vRowAux = pSel.Campo(ColumnaId).ToString
                End If

                If ItemRows.Contains(vRowAux) Then
                    Sel.MoveNext()
                Else
                    ' The id is both item and key, which makes the Contains check above a key
                    ' lookup.
                    ItemRows.Add(vRowAux, vRowAux)

                    GenerarTableRow(vRowAux)

                    Sel.MoveNext()

                End If

            End While


            ' c follows the position of Columnas, the same order used for cell indexes in the
            ' header and data rows.
            Dim c As Integer
            c = 0
            For Each Columna As cColumnaListaActividades In Columnas

                ' A text cell may already have copied Campo.Width into Columna.width while rows
                ' were written. Such a column therefore takes this pixel branch instead of
                ' auto-sizing.
                If Columna.width > 0 Then
                    ColWidth = ConvertDim.Ancho2Px(Columna.width, MiCom)
                    ' SetColumnWidth counts in 1/256 of a character, and the value is read as
                    ' pixels at seven per character. For example, 140 px becomes 140/7 = 20
                    ' characters, which is 5120 units.
                    MiWorkbook.MiSheet.SetColumnWidth(c, 256 * (ColWidth / 7))

                Else
                    ' Auto-sizes from the written cell contents, then keeps Campo.Width when it is
                    ' larger. That value is passed to the sheet unchanged, in its units.
                    MiWorkbook.MiSheet.AutoSizeColumn(c)

                    If Columna.Campo IsNot Nothing Then
                        Dim w As Integer
                        Dim w2 As Integer
                        'alternativa ......
                        w = Columna.Campo.Width
                        w2 = MiWorkbook.MiSheet.GetColumnWidth(c)
                        If w > MiWorkbook.MiSheet.GetColumnWidth(c) Then
                            MiWorkbook.MiSheet.SetColumnWidth(c, w)
                        End If
                    End If
                End If


                c += 1
            Next

            Return True

        Catch ex As Exception
            TrataError(ex, "CrearWorkBook")
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Both parameters go unread in this body. Every column gets a title cell in HeaderCellStyle,
    ''' in Columnas order, on the row at ContRows.
    ''' </summary>
    Public Function GenerarCabecera(ConCkeksDeSeleccion As Boolean, MarcasDeSeguimiento As Boolean) As IRow

        ContCols = 0


        Dim MiRow As IRow
        MiRow = MiWorkbook.Sheet.CreateRow(ContRows)

        ContRows += 1

        Dim auxc As NPOI.SS.UserModel.ICell
        auxc = Nothing

        For Each Columna As cColumnaListaActividades In Me.Columnas

            ' A column whose key is missing from the result set still gets its header cell, so
            ' titles stay aligned with the data cells.
            If pSel.DataTable.Columns(Columna.Clave) Is Nothing Then
                ' NO EXISTE la Columna en la tabla
                auxc = MiRow.CreateCell(ContCols)
                ContCols += 1
                auxc.CellStyle = MiWorkbook.HeaderCellStyle
                auxc.SetCellType(CellType.String)
                auxc.SetCellValue(Columna.Titulo)


            Else

                auxc = MiRow.CreateCell(ContCols)
                ContCols += 1
                auxc.CellStyle = MiWorkbook.HeaderCellStyle
                auxc.SetCellType(CellType.String)
                auxc.SetCellValue(Columna.Titulo)

            End If


        Next

        Return MiRow


    End Function


    ''' <summary>
    ''' Writes the current record as one row. ContCols rises once per column whichever filler runs,
    ''' so each data cell lines up with its header title.
    ''' </summary>
    Public Function GenerarTableRow(IdRowAux As String) As NPOI.SS.UserModel.IRow

        ContCols = 0

        Dim MiRow As NPOI.SS.UserModel.IRow
        MiRow = MiWorkbook.Sheet.CreateRow(ContRows)

        Dim objValue As Object

        ContRows += 1

        Dim MiCell As NPOI.SS.UserModel.ICell


        For Each Columna As cColumnaListaActividades In Me.Columnas

            MiCell = MiRow.CreateCell(ContCols)
            objValue = pSel.CampoSiExiste(Columna.Clave, String.Empty)


            ' Columns with no form component are written as translated generic text.
            If Columna.Campo Is Nothing Then
                RellenarCelda_Generico(MiCell, Columna, IdRowAux, True)
            Else

                Select Case Columna.Campo.Tipo(False).TipoCampo


                    Case eTipoCampoformulario.INT

                        ' The numerictxt advanced property makes an integer field export as
                        ' untranslated text instead of a number.
                        If CType(Columna.Campo, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueBool("numerictxt") Then
                            RellenarCelda_Generico(MiCell, Columna, IdRowAux, False)
                        Else
                            ' With CONFIG_CULTURA the value becomes a real numeric cell with a
                            ' number format. Without it, the value stays text with its separators
                            ' rewritten.
                            If MiCom.Habilitado("CONFIG_CULTURA") Then
                                RellenarCelda_NumeroEntero(MiCell, Columna)
                            Else
                                RellenarCelda_Numerico_OLDSTYLE(MiCell, Columna)
                            End If
                        End If

                    Case eTipoCampoformulario.DECIMAL

                        If MiCom.Habilitado("CONFIG_CULTURA") Then
                            RellenarCelda_NumeroDecimal(MiCell, Columna)
                        Else
                            RellenarCelda_Numerico_OLDSTYLE(MiCell, Columna)
                        End If

                    Case eTipoCampoformulario.TEXTAREA, eTipoCampoformulario.TEXTAREAHTML       '23-sep-15

                        RellenarCelda_TextoLargo(MiCell, Columna)

                    Case eTipoCampoformulario.TEXT, eTipoCampoformulario.TELEFONO, eTipoCampoformulario.FIRMA, eTipoCampoformulario.EMAILTEXT

                        RellenarCelda_Texto(MiCell, Columna)

                    Case eTipoCampoformulario.DATE, eTipoCampoformulario.DATETIME, eTipoCampoformulario.DATEYEAR

                        RellenarCelda_Fecha_Con_formato(MiCell, Columna, IdRowAux)

                    Case eTipoCampoformulario.HOUR24

                        RellenarCelda_Hora_Con_formato(MiCell, Columna, IdRowAux)

                    Case eTipoCampoformulario.ENTIDAD_COMPLETA, eTipoCampoformulario.ENTIDAD_COMPLETA_CON_ESTADO, eTipoCampoformulario.ENTIDAD_CON_AUTONUMERICO, eTipoCampoformulario.USUARIO_CON_EMAIL

                        ' The column gets its own style copy here because the line below changes
                        ' the alignment. Editing the shared GenericCellStyle would right-align
                        ' every cell that uses it.
                        If Columna.Style Is Nothing Then Columna.Style = ClonarEstilo(MiWorkbook.GenericCellStyle)
                        RellenarCelda_Generico(MiCell, Columna, IdRowAux, False)
                        ' Alignment is set on the style the cell shares with its column. That
                        ' style is this column's own copy of GenericCellStyle.
                        MiCell.CellStyle.Alignment = HorizontalAlignment.Right

                    Case eTipoCampoformulario.WEB

                        RellenarCelda_Web(MiCell, Columna)


                    Case eTipoCampoformulario.EMAIL

                        RellenarCelda_Mail(MiCell, Columna)


                        '7-10-2016
                    Case eTipoCampoformulario.SINO


                        RellenarCelda_SiNo(MiCell, Columna)

                    Case Else

                        RellenarCelda_Generico(MiCell, Columna, IdRowAux, True)

                End Select

            End If

            ContCols += 1

        Next


        Return MiRow


    End Function


    Protected Sub RellenarCelda_Web(ByVal FCell As NPOI.SS.UserModel.ICell, ByVal C As cColumnaListaActividades)
        RellenarCelda_Texto(FCell, C)
    End Sub


    Protected Sub RellenarCelda_Mail(ByVal FCell As NPOI.SS.UserModel.ICell, ByVal C As cColumnaListaActividades)
        RellenarCelda_Texto(FCell, C)
    End Sub


    ''' <summary>
    ''' Grupo_Icono_Idioma produces the visible text in VisiblePC from the raw value, and only
    ''' VisiblePC is written. The cell is always a wrapped string cell.
    ''' </summary>
    Protected Sub RellenarCelda_Texto(ByVal FCell As NPOI.SS.UserModel.ICell, ByVal C As cColumnaListaActividades)

        Dim aCaption As String
        Dim VisiblePC As String

        Dim CadenaValorTexto As String

        Try
            aCaption = String.Empty
            VisiblePC = String.Empty

            CadenaValorTexto = pSel.CampoSiExiste(C.Clave, String.Empty).ToString

            If cUtilCadena.IsNull(CadenaValorTexto) Then CadenaValorTexto = String.Empty

            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, CadenaValorTexto, aCaption, VisiblePC)


            If C.Style Is Nothing Then C.Style = ClonarEstilo(MiWorkbook.GenericCellStyle)

            FCell.CellStyle = C.Style
            ' WrapText goes on this column's own copy of GenericCellStyle.
            FCell.CellStyle.WrapText = True

            FCell.SetCellType(CellType.String)
            FCell.SetCellValue(VisiblePC)


            'si existe el componente rellenamos el width con el que tiene el componente
            If C.width <= 0 AndAlso C.Campo IsNot Nothing Then
                C.width = C.Campo.Width
            End If


            If C.Style Is Nothing Then C.Style = MiWorkbook.GenericCellStyle


        Catch ex As Exception
            TrataError(ex, "pRellenarCelda_Texto[" & C.Nombre & "]")
        End Try


    End Sub


    ''' <summary>
    ''' Works like RellenarCelda_Texto but also strips the HTML markers before writing. It uses
    ''' LTextCellStyle directly, without cloning it.
    ''' </summary>
    Protected Sub RellenarCelda_TextoLargo(ByVal FCell As NPOI.SS.UserModel.ICell, ByVal C As cColumnaListaActividades)

        Dim aCaption As String
        Dim VisiblePC As String
        Dim CadenaValorTextoLargo As String

        Try
            aCaption = String.Empty
            VisiblePC = String.Empty

            CadenaValorTextoLargo = pSel.CampoSiExiste(C.Clave, String.Empty).ToString

            If cUtilCadena.IsNull(CadenaValorTextoLargo) Then CadenaValorTextoLargo = String.Empty

            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, CadenaValorTextoLargo, aCaption, VisiblePC)


            'Limita la copia entre las propiedad Icon y el valor_campo
            If VisiblePC.Contains(cUtilCaracteresEspeciales.INDICADOR_CODIGOHTML_JPLAN) Then
                ' Removes every occurrence of the marker, wherever it appears.
                VisiblePC = VisiblePC.Replace(cUtilCaracteresEspeciales.INDICADOR_CODIGOHTML_JPLAN, String.Empty)
            End If

            'Limita la copia solo hacia la propiedad valor_campo
            If VisiblePC.Trim().StartsWith(cUtilCaracteresEspeciales.INDICADOR_CODIGOHTML_NET) Then
                ' Substring(1) drops exactly one character of the trimmed text, so a marker longer
                ' than one character would be cut only in part.
                VisiblePC = VisiblePC.Trim().Substring(1)
            End If


            If C.Style Is Nothing Then C.Style = MiWorkbook.LTextCellStyle
            FCell.CellStyle = C.Style
            ' When the column has no style of its own, this sets WrapText on the shared
            ' LTextCellStyle, which affects every cell using it.
            FCell.CellStyle.WrapText = True

            FCell.SetCellType(CellType.String)


            FCell.SetCellValue(VisiblePC)


            'si existe el componente rellenamos el width con el que tiene el componente
            If C.width <= 0 AndAlso C.Campo IsNot Nothing Then
                C.width = C.Campo.Width
            End If

            If C.Style Is Nothing Then C.Style = MiWorkbook.LTextCellStyle

        Catch ex As Exception
            TrataError(ex, "pRellenarCelda_TextoLargo[" & C.Nombre & "]")
        End Try


    End Sub


    ''' <summary>
    ''' This method has no Try block, so an error here propagates to CrearWorkBook's handler and
    ''' aborts the whole workbook. The translated text is written with the shared BooleanCellStyle.
    ''' </summary>
    Protected Sub RellenarCelda_SiNo(ByVal FCell As NPOI.SS.UserModel.ICell, ByVal C As cColumnaListaActividades)


        Dim aCaption As String = String.Empty
        Dim VisiblePC As String = String.Empty
        Dim pVaTexto As String

        pVaTexto = pSel.CampoSiExiste(C.Clave, String.Empty).ToString
        cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, pVaTexto, aCaption, VisiblePC)


        If C.Style Is Nothing Then C.Style = MiWorkbook.BooleanCellStyle
        FCell.CellStyle = C.Style

        FCell.SetCellValue(VisiblePC)


    End Sub


    ''' <summary>
    ''' Reached only from the INT branch, where Campo is set, so the CType of C.Campo works.
    ''' </summary>
    Protected Sub RellenarCelda_NumeroEntero(ByVal FCell As NPOI.SS.UserModel.ICell, ByVal C As cColumnaListaActividades)

        If C.Style Is Nothing Then C.Style = ClonarEstilo(MiWorkbook.NumericCellStyle)

        FCell.CellStyle = C.Style

        If CType(C.Campo, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueBool("numerictxt") Then

            FCell.SetCellType(CellType.String)

        Else
            If MiCom.Habilitado("CONFIG_CULTURA") Then
                FCell.SetCellType(CellType.Numeric)

                ' The "#,##0" format (thousands grouping, no decimals) is registered once per
                ' column and its index is cached in C.sDf for the following rows.
                If C.Df Is Nothing Then
                    C.Df = MiWorkbook.CreateDataFormat
                    C.sDf = C.Df.GetFormat("#,##0")
                End If

                ' C.Style is the style object itself, so setting DataFormat here changes every
                ' cell using it. C.Style is this column's own copy of NumericCellStyle.
                FCell.CellStyle.DataFormat = C.sDf

            End If
        End If


        If C.Campo IsNot Nothing Then
            C.Campo.MiDatoProceso.ObjValor = pSel.CampoNumSiExiste(C.Clave)

            ' CInt rounds fractional values to the nearest integer, with halves going to the even
            ' neighbour.
            FCell.SetCellValue(CInt(C.Campo.MiDatoProceso.ObjValor))
        End If


    End Sub


    ''' <summary>
    ''' Each column builds its format once. For example, Decimales = 2 gives "#,##0.00", and
    ''' Decimales = 0 leaves "#,##0".
    ''' </summary>
    Protected Sub RellenarCelda_NumeroDecimal(ByVal FCell As NPOI.SS.UserModel.ICell, ByVal C As cColumnaListaActividades)


        If C.Style Is Nothing Then C.Style = ClonarEstilo(MiWorkbook.NumericCellStyle)

        FCell.CellStyle = C.Style


        If MiCom.Habilitado("CONFIG_CULTURA") Then

            FCell.SetCellType(CellType.Numeric)

            If C.Df Is Nothing Then
                C.Df = MiWorkbook.CreateDataFormat
                Dim aformat As String = "#,##0"

                If C.Campo.Decimales > 0 Then
                    aformat += "." & String.Empty.PadLeft(C.Campo.Decimales, "0"c)
                End If

                C.sDf = C.Df.GetFormat(aformat)

            End If

            FCell.CellStyle.DataFormat = C.sDf

        End If


        If C.Campo IsNot Nothing Then
            C.Campo.MiDatoProceso.ObjValor = pSel.CampoNumSiExiste(C.Clave)

            ' The value is written as a Double, so the format above controls the decimals shown.
            FCell.SetCellValue(CDbl(C.Campo.MiDatoProceso.ObjValor))
        End If

    End Sub


    ''' <summary>
    ''' Rewrites the separators of the textual value from the form's configured ones to the export's
    ''' ones, and writes the result as text.
    ''' </summary>
    Protected Sub RellenarCelda_Numerico_OLDSTYLE(ByVal FCell As NPOI.SS.UserModel.ICell, ByVal C As cColumnaListaActividades)

        Dim Valor As String


        Dim PARAMETRO_PROGRAMA_SEPARADOR_DECIMAL As String = MiCom.Get_ConfigValue2("CONFIG_EXPORT_XLS_SEPARADORDECIMAL")
        Dim PARAMETRO_PROGRAMA_SEPARADOR_MILES As String = MiCom.Get_ConfigValue2("CONFIG_EXPORT_XLS_SEPARADORMILES")
        Dim OrigenSeparadorDecimal As String = MiCom.Get_ConfigValue2("CONFIG_EXPORT_CAMPOFORM_SEPARADORDECIMAL")
        Dim OrigenSeparadorMiles As String = MiCom.Get_ConfigValue2("CONFIG_EXPORT_CAMPOFORM_SEPARADORMILES")

        Dim pVaTexto As String = pSel.CampoSiExiste(C.Clave, String.Empty).ToString


        Valor = pVaTexto
        Valor = cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(Valor)
        Valor = cUtilCaracteresEspeciales.ExtraerValorParaTablaCamposFormularios(Valor)

        ' Placeholders keep the two swaps from interfering. With source "." for thousands and ","
        ' for decimals, and targets "," and ".", the text "1.234,5" becomes "1,234.5". Replacing
        ' directly would turn both separators into the same character.
        If Not String.IsNullOrEmpty(OrigenSeparadorMiles) Then Valor = Valor.Replace(OrigenSeparadorMiles, "[%*SEpMileS*%]")
        If Not String.IsNullOrEmpty(OrigenSeparadorDecimal) Then Valor = Valor.Replace(OrigenSeparadorDecimal, "[%*SEpDeccS*%]")

        Valor = Valor.Replace("[%*SEpMileS*%]", PARAMETRO_PROGRAMA_SEPARADOR_MILES)
        Valor = Valor.Replace("[%*SEpDeccS*%]", PARAMETRO_PROGRAMA_SEPARADOR_DECIMAL)


        ' Unlike the numeric fillers, this uses the shared NumericCellStyle without cloning it.
        If C.Style Is Nothing Then C.Style = MiWorkbook.NumericCellStyle
        FCell.CellStyle = C.Style

        FCell.SetCellValue(Valor)

    End Sub




    ''' <summary>
    ''' Without CONFIG_CULTURA, the date is written as untranslated generic text.
    ''' </summary>
    Protected Sub RellenarCelda_Fecha_Con_formato(ByVal FCell As NPOI.SS.UserModel.ICell, ByVal C As cColumnaListaActividades, ByVal IdRow As String)

        If MiCom.Habilitado("CONFIG_CULTURA") Then

            If C.Style Is Nothing Then C.Style = ClonarEstilo(MiWorkbook.DateCellStyle)

            FCell.CellStyle = C.Style

            FCell.SetCellType(CellType.Numeric) 'OJO xa que está el formato ya en el estilo

            Dim Df As NPOI.XSSF.UserModel.XSSFDataFormat
            Df = MiWorkbook.CreateDataFormat
            Dim aformat As String = Nothing

            ' DATE uses FormatoFecha, and DATEYEAR uses FormatoFechaHoraSegundos. DATETIME and any
            ' other type use FormatoFechaHora.
            If C.Campo.Tipo(False).TipoCampo = eTipoCampoformulario.DATE Then

                aformat = MiCom.FormatoFecha

            ElseIf C.Campo.Tipo(False).TipoCampo = eTipoCampoformulario.DATETIME Then

                aformat = MiCom.FormatoFechaHora

            ElseIf C.Campo.Tipo(False).TipoCampo = eTipoCampoformulario.DATEYEAR Then

                aformat = MiCom.FormatoFechaHoraSegundos
            Else

                aformat = MiCom.FormatoFechaHora

            End If

            ' The format is registered again on every call and set on the column's cloned style,
            ' so all cells in the column share the last format set.
            FCell.CellStyle.DataFormat = Df.GetFormat(aformat)


            If C.Campo IsNot Nothing Then
                C.Campo.MiDatoProceso.ObjValor = pSel.CampoNumSiExiste(C.Clave)

                ' The cell is filled only when the value is a non-empty cCIBFechaBase. Otherwise
                ' it stays blank but keeps the date style.
                If TypeOf (C.Campo.MiDatoProceso.ObjValor) Is cCIBFechaBase AndAlso Not CType(C.Campo.MiDatoProceso.ObjValor, cCIBFechaBase).IsNothing Then
                    FCell.SetCellValue(CType(C.Campo.MiDatoProceso.ObjValor, cCIBFechaBase).Fecha)
                End If
            End If
        Else
            RellenarCelda_Generico(FCell, C, IdRow, False)
        End If

    End Sub


    Protected Sub RellenarCelda_Hora_Con_formato(ByVal FCell As NPOI.SS.UserModel.ICell, ByVal C As cColumnaListaActividades, ByVal IdRow As String)         'ok 28-ene-2011

        ' The style is cloned before the CONFIG_CULTURA check, so the generic fallback below also
        ' writes with this column's date style.
        If C.Style Is Nothing Then C.Style = ClonarEstilo(MiWorkbook.DateCellStyle)

        FCell.CellStyle = C.Style

        If MiCom.Habilitado("CONFIG_CULTURA") Then

            FCell.SetCellType(CellType.Numeric) 'OJO xa que está el formato ya en el estilo

            Dim Df As NPOI.XSSF.UserModel.XSSFDataFormat
            Df = MiWorkbook.CreateDataFormat
            FCell.CellStyle.DataFormat = Df.GetFormat(MiCom.FormatoHora)

            Dim oObjetoJornadaLaboralConHorasListaActividades As cCIBHora

            'Jornada Laboral Horas
            C.Campo.MiDatoProceso.ObjValor = pSel.CampoNumSiExiste(C.Clave)

            If TypeOf (C.Campo.MiDatoProceso.ObjValor) Is cCIBHora Then
                oObjetoJornadaLaboralConHorasListaActividades = CType(C.Campo.MiDatoProceso.ObjValor, cCIBHora)

                ' Excel stores a time as a fraction of a day, so the value is Hora/24 +
                ' Minuto/1440. For example, 8:30 gives 0.3333 + 0.0208 ≈ 0.3542. Seconds are not
                ' included.
                FCell.SetCellValue(CDbl(oObjetoJornadaLaboralConHorasListaActividades.Hora / 24D +
                    oObjetoJornadaLaboralConHorasListaActividades.Minuto / 60D / 24D))

            End If

        Else
            RellenarCelda_Generico(FCell, C, IdRow, False)
        End If

    End Sub


    ''' <summary>
    ''' PredefinidaPGS columns compute their text from the record and row id through ValorCelda; all
    ''' others read the field and trim it. traducir decides whether Grupo_Icono_Idioma runs before
    ''' the icon markers are removed.
    ''' </summary>
    Protected Sub RellenarCelda_Generico(ByVal FCell As NPOI.SS.UserModel.ICell, ByVal C As cColumnaListaActividades, ByVal IdRow As String, ByVal traducir As Boolean)

        Dim aCaption As String
        Dim VisiblePC As String
        Dim CadenaValorGenerico As String

        Try
            aCaption = String.Empty
            VisiblePC = String.Empty

            CadenaValorGenerico = String.Empty

            If C.PredefinidaPGS Then
                CadenaValorGenerico = C.ValorCelda(pSel, MiCom, IdRow)
            Else
                CadenaValorGenerico = pSel.CampoSiExiste(C.Clave, String.Empty).ToString.Trim
            End If


            If cUtilCadena.IsNull(CadenaValorGenerico) Then CadenaValorGenerico = String.Empty

            If traducir = True Then
                cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, CadenaValorGenerico, aCaption, VisiblePC)
            Else
                VisiblePC = CadenaValorGenerico
            End If

            'Limpiamos de identificadores de iconos
            VisiblePC = cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(VisiblePC)
            VisiblePC = cUtilCaracteresEspeciales.ExtraerValorParaTablaCamposFormularios(VisiblePC)

            ' A column without its own style shares the workbook's GenericCellStyle.
            If C.Style Is Nothing Then C.Style = MiWorkbook.GenericCellStyle

            FCell.CellStyle = C.Style
            FCell.SetCellValue(VisiblePC)

        Catch ex As Exception
            TrataError(ex, "pRellenarCelda_Generico[" & C.Nombre & "]")
        End Try


    End Sub


    ''' <summary>
    ''' Creates a new style in the sheet's workbook and copies Origen into it. Per-column changes to
    ''' alignment, wrapping or data format then leave the shared base styles untouched. Callers
    ''' store the result in C.Style, so each column clones at most once.
    ''' </summary>
    Private Function ClonarEstilo(ByVal Origen As ICellStyle) As ICellStyle
        Dim Estilo As ICellStyle = MiWorkbook.Sheet.Workbook.CreateCellStyle()
        Estilo.CloneStyleFrom(Origen)
        Return Estilo
    End Function


End Class
