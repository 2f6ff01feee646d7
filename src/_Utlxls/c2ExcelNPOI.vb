Imports System.Data
Imports NPOI.SS.UserModel

Namespace _Utlxls

    ''' <summary>
    ''' The rows of a subform (a field of form type) as an Excel sheet: every row read by its query
    ''' (once per id; column 0, the row's id, is left out), one column per column of the query whose field in the
    ''' form of columns is not hidden from the Excel export. The header carries the titles of the
    ''' fields (or, with the subform's own view SQL, the title after "|" in the column's name).
    ''' Values keep their kind: numbers, dates and yes/no as such, text without its icon marks.
    ''' </summary>
    Public Class c2ExcelNPOI
        Inherits c2ExcelNPOI_Base

        Private ReadOnly pCampoForm As _Apunte.cCatalogProcesoCampo_Formulario
        Private ReadOnly pSel As _Comunes.cSelectPaginacionManual_

        Public Sub New(ByVal aCampoForm As _Apunte.cCatalogProcesoCampo_Formulario, ByVal aSel As _Comunes.cSelectPaginacionManual_)
            MyBase.New(aCampoForm.MiCom)
            pCampoForm = aCampoForm
            pSel = aSel
        End Sub

        ''' <summary>
        ''' Makes the workbook and writes the rows (with the header row first when ConCabecera).
        ''' False, with the error logged, when there are no rows read or something fails.
        ''' </summary>
        Public Function CrearWorkBook(ByVal ConCabecera As Boolean) As Boolean
            Try
                If pSel Is Nothing OrElse pSel.DataTable Is Nothing Then Return False
                Inicializar()

                Dim Dt As DataTable = pSel.DataTable
                Dim Columnas As New List(Of DataColumn)
                Dim Titulos As New List(Of String)
                For i As Integer = 1 To Dt.Columns.Count - 1
                    Dim Titulo As String = String.Empty
                    If ColumnaVisible(Dt.Columns(i), Titulo) Then
                        Columnas.Add(Dt.Columns(i))
                        Titulos.Add(Titulo)
                    End If
                Next

                Dim NFila As Integer = 0
                If ConCabecera Then
                    Dim Cabecera As IRow = Sheet.CreateRow(NFila)
                    NFila += 1
                    For c As Integer = 0 To Columnas.Count - 1
                        Dim Celda As ICell = Cabecera.CreateCell(c)
                        Celda.CellStyle = HeaderCellStyle
                        Celda.SetCellValue(Titulos(c))
                    Next
                End If

                Dim Ids As New HashSet(Of String)
                For Each R As DataRow In Dt.Rows
                    If Not Ids.Add(Convert.ToString(R(0))) Then Continue For
                    Dim Fila As IRow = Sheet.CreateRow(NFila)
                    NFila += 1
                    For c As Integer = 0 To Columnas.Count - 1
                        EscribirCelda(Fila.CreateCell(c), R(Columnas(c)), Columnas(c).DataType)
                    Next
                Next

                For c As Integer = 0 To Columnas.Count - 1
                    Sheet.AutoSizeColumn(c)
                Next
                Return True
            Catch ex As Exception
                TrataError(ex, "CrearWorkBook", pCampoForm.Nombre)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Whether the column goes to Excel, and its title.
        ''' </summary>
        Private Function ColumnaVisible(ByVal aColumna As DataColumn, ByRef aTitulo As String) As Boolean
            Dim Nombre As String = aColumna.ColumnName
            If pCampoForm.UsarSqlCamposVista Then
                Dim Partes() As String = _Comunes.cUtilCadena.Split(Nombre, "|")
                aTitulo = MiCom.GetWord(If(Partes.Length = 2, Partes(1), Nombre), Nothing)
                If aTitulo.Contains("___") Then aTitulo = aTitulo.Replace("_", "")
                Return True
            End If
            aTitulo = MiCom.GetWord(Nombre, Nothing)
            Dim F As _Apunte.cCatalogFormulario = pCampoForm.FomularioParaColumnas
            If F Is Nothing Then Return True
            For Each O As Object In F.CamposFormulario
                Dim Campo As _Apunte.cCatalogProcesoCampo = TryCast(O, _Apunte.cCatalogProcesoCampo)
                If Campo Is Nothing Then Continue For
                If Not String.Equals(Campo.ColumnName, Nombre, StringComparison.OrdinalIgnoreCase) Then Continue For
                If Not Campo.Visible_En_Exportacion_Excel Then Return False
                aTitulo = MiCom.GetWord(Campo.Titulo, Nothing)
                Return True
            Next
            Return True
        End Function

        Private Sub EscribirCelda(ByVal aCelda As ICell, ByVal aValor As Object, ByVal aTipo As Type)
            If aValor Is Nothing OrElse IsDBNull(aValor) Then
                aCelda.CellStyle = GenericCellStyle
                Exit Sub
            End If
            Select Case Type.GetTypeCode(aTipo)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    aCelda.CellStyle = NumericCellStyle
                    aCelda.SetCellValue(Convert.ToDouble(aValor))
                Case TypeCode.DateTime
                    aCelda.CellStyle = DateCellStyle
                    aCelda.SetCellValue(CDate(aValor))
                Case TypeCode.Boolean
                    aCelda.CellStyle = BooleanCellStyle
                    aCelda.SetCellValue(MiCom.GetWord(If(CBool(aValor), "¬Sí", "¬No"), Nothing))
                Case Else
                    Dim Texto As String = Convert.ToString(aValor)
                    Texto = _Apunte.cUtilCaracteresEspeciales.ExtraerValorParaTablaCamposFormularios(Texto)
                    Texto = _Apunte.cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(Texto)
                    aCelda.CellStyle = If(Texto.Contains(vbLf), LTextCellStyle, GenericCellStyle)
                    aCelda.SetCellValue(Texto)
            End Select
        End Sub

    End Class

End Namespace
