Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Namespace _Utlxls

    ''' <summary>
    ''' An Excel workbook (.xlsx, through NPOI) with one sheet to fill, and the cell styles the
    ''' exports share: headers (bold on grey, bordered), text, long text (wrapped), numbers, dates
    ''' (in the user's date format) and yes/no values (centred). Inicializar makes the workbook;
    ''' WriteToFile saves it.
    ''' </summary>
    Public Class c2ExcelNPOI_Base
        Inherits _Apunte.cClaseBaseConCCom

        Public Const NOMBRE_HOJA As String = "Datos"

        Protected pWorkbook As XSSFWorkbook
        Protected pSheet As ISheet
        Protected pHeaderCellStyle As ICellStyle
        Protected pGenericCellStyle As ICellStyle
        Protected pLTextCellStyle As ICellStyle
        Protected pNumericCellStyle As ICellStyle
        Protected pDateCellStyle As ICellStyle
        Protected pBooleanCellStyle As ICellStyle

        Public Sub New(ByVal aCom As _Apunte.cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' Makes a new workbook with its sheet and styles (what was there before is dropped).
        ''' </summary>
        Public Overridable Sub Inicializar()
            pWorkbook = New XSSFWorkbook()
            pSheet = pWorkbook.CreateSheet(NOMBRE_HOJA)

            Dim Negrita As IFont = pWorkbook.CreateFont()
            Negrita.IsBold = True

            pHeaderCellStyle = pWorkbook.CreateCellStyle()
            pHeaderCellStyle.SetFont(Negrita)
            pHeaderCellStyle.FillForegroundColor = IndexedColors.Grey25Percent.Index
            pHeaderCellStyle.FillPattern = FillPattern.SolidForeground
            pHeaderCellStyle.Alignment = HorizontalAlignment.Center
            pHeaderCellStyle.VerticalAlignment = VerticalAlignment.Top
            pHeaderCellStyle.BorderBottom = BorderStyle.Thin
            pHeaderCellStyle.BorderTop = BorderStyle.Thin
            pHeaderCellStyle.BorderLeft = BorderStyle.Thin
            pHeaderCellStyle.BorderRight = BorderStyle.Thin

            pGenericCellStyle = pWorkbook.CreateCellStyle()
            pGenericCellStyle.VerticalAlignment = VerticalAlignment.Top

            pLTextCellStyle = pWorkbook.CreateCellStyle()
            pLTextCellStyle.VerticalAlignment = VerticalAlignment.Top
            pLTextCellStyle.WrapText = True

            pNumericCellStyle = pWorkbook.CreateCellStyle()
            pNumericCellStyle.VerticalAlignment = VerticalAlignment.Top
            pNumericCellStyle.Alignment = HorizontalAlignment.Right

            pDateCellStyle = pWorkbook.CreateCellStyle()
            pDateCellStyle.VerticalAlignment = VerticalAlignment.Top
            pDateCellStyle.DataFormat = pWorkbook.CreateDataFormat().GetFormat(FormatoFecha)

            pBooleanCellStyle = pWorkbook.CreateCellStyle()
            pBooleanCellStyle.VerticalAlignment = VerticalAlignment.Top
            pBooleanCellStyle.Alignment = HorizontalAlignment.Center
        End Sub

        ''' <summary>
        ''' The user's date format for Excel ("dd/MM/yyyy" becomes "dd/mm/yyyy").
        ''' </summary>
        Protected ReadOnly Property FormatoFecha As String
            Get
                Dim F As String = "dd/MM/yyyy"
                If MiCom IsNot Nothing AndAlso Not _Comunes.cUtilCadena.IsNull(MiCom.FormatoFecha) Then F = MiCom.FormatoFecha
                Return F.Replace("MM", "mm")
            End Get
        End Property

        ''' <summary>
        ''' The sheet the rows are written to.
        ''' </summary>
        Public ReadOnly Property Sheet As ISheet
            Get
                Return pSheet
            End Get
        End Property

        ''' <summary>
        ''' The same sheet, for its column widths.
        ''' </summary>
        Public ReadOnly Property MiSheet As ISheet
            Get
                Return pSheet
            End Get
        End Property

        ''' <summary>
        ''' A data format table of the workbook, to make number and date formats.
        ''' </summary>
        Public ReadOnly Property CreateDataFormat As XSSFDataFormat
            Get
                Return CType(pWorkbook.CreateDataFormat(), XSSFDataFormat)
            End Get
        End Property

        Public ReadOnly Property HeaderCellStyle As ICellStyle
            Get
                Return pHeaderCellStyle
            End Get
        End Property

        Public ReadOnly Property GenericCellStyle As ICellStyle
            Get
                Return pGenericCellStyle
            End Get
        End Property

        Public ReadOnly Property LTextCellStyle As ICellStyle
            Get
                Return pLTextCellStyle
            End Get
        End Property

        Public ReadOnly Property NumericCellStyle As ICellStyle
            Get
                Return pNumericCellStyle
            End Get
        End Property

        Public ReadOnly Property DateCellStyle As ICellStyle
            Get
                Return pDateCellStyle
            End Get
        End Property

        Public ReadOnly Property BooleanCellStyle As ICellStyle
            Get
                Return pBooleanCellStyle
            End Get
        End Property

        ''' <summary>
        ''' Saves the workbook as the file aRuta (replacing it). False, with the error logged, when
        ''' it cannot be written.
        ''' </summary>
        Public Function WriteToFile(ByVal aRuta As String) As Boolean
            Try
                Using Fichero As New IO.FileStream(aRuta, IO.FileMode.Create, IO.FileAccess.Write)
                    pWorkbook.Write(Fichero, False)
                End Using
                Return True
            Catch ex As Exception
                TrataError(ex, "WriteToFile", aRuta)
                Return False
            End Try
        End Function

    End Class

End Namespace
