Imports System.Web
Imports System.Web.UI.WebControls

Namespace _Comunes

    ''' <summary>
    ''' Columna de la lista de actividades: de qué campo de la consulta sale (Clave), cómo se titula
    ''' y ordena, y cómo se transforma su valor (Metodo_PorCampo recibe el valor del campo,
    ''' Metodo_PorRow la fila entera). Las columnas agrupadas bajo ella se muestran en la misma
    ''' celda, con un desplegable en la cabecera para elegir cuál se ve.
    ''' </summary>
    <Serializable()>
    Public Class cColumnaListaActividades

        ''' <summary>
        ''' Transformación de un valor en el texto (o HTML) de la celda: Valor es el del campo o la
        ''' fila (cSelect_), con el área común y el id de la fila.
        ''' </summary>
        Public Delegate Function DelTrasform(ByVal Valor As Object, ByVal Com As _Apunte.cComunArea, ByVal IdAgenda As String) As String

        Private ReadOnly pTabla As cTablaListaActividades_Comun
        Private ReadOnly pColumnasAgrupadas As New Collection
        <NonSerialized()> Private pStyle As NPOI.SS.UserModel.ICellStyle
        <NonSerialized()> Private pDf As NPOI.SS.UserModel.IDataFormat

        Public Sub New(ByVal Tabla As cTablaListaActividades_Comun)
            pTabla = Tabla
        End Sub

        ''' <summary>
        ''' Nombre de la columna en la consulta, y clave en la colección de columnas.
        ''' </summary>
        Public Property Clave As String = String.Empty
        Public Property Nombre As String = String.Empty
        Public Property Titulo As String = String.Empty
        ''' <summary>
        ''' Ancho CSS de la columna en pantalla ("50px"); vacío, el automático.
        ''' </summary>
        Public Property Ancho As String = String.Empty
        ''' <summary>
        ''' Ancho de la columna en la hoja Excel (unidades de ConvertDim.Ancho2Px); 0, automático.
        ''' </summary>
        Public Property width As Integer
        Public Property Campo As _Apunte.cCatalogComponentePlan
        Public Property EsAgrupable As Boolean
        Public Property OrdcolumnXOrderBy As Integer
        ''' <summary>
        ''' Columna predefinida de la lista (no un campo de formulario): su valor sale de ValorCelda.
        ''' </summary>
        Public Property PredefinidaPGS As Boolean
        Public Property SqlOrderColumn As String = String.Empty
        Public Property Metodo_PorCampo As DelTrasform
        Public Property Metodo_PorRow As DelTrasform
        ''' <summary>
        ''' Formato numérico ya registrado en el libro Excel (índice de Df.GetFormat).
        ''' </summary>
        Public Property sDf As Short

        Public Property Style As NPOI.SS.UserModel.ICellStyle
            Get
                Return pStyle
            End Get
            Set(ByVal value As NPOI.SS.UserModel.ICellStyle)
                pStyle = value
            End Set
        End Property

        Public Property Df As NPOI.SS.UserModel.IDataFormat
            Get
                Return pDf
            End Get
            Set(ByVal value As NPOI.SS.UserModel.IDataFormat)
                pDf = value
            End Set
        End Property

        ''' <summary>
        ''' Columnas agrupadas bajo esta, con su Clave como clave.
        ''' </summary>
        Public ReadOnly Property ColumnasAgrupadas As Collection
            Get
                Return pColumnasAgrupadas
            End Get
        End Property

        ''' <summary>
        ''' Alias de tabla que precede a SqlOrderColumn en el ORDER BY; las columnas de la lista se
        ''' ordenan por su nombre en la consulta, sin alias.
        ''' </summary>
        Public ReadOnly Property PrefijoParaOrderBy As String
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Texto de la celda en la fila actual de Sel: el de Metodo_PorRow si lo hay, si no el de
        ''' Metodo_PorCampo con el valor del campo, y si no el valor tal cual (fechas con el formato
        ''' del área: solo fecha si son las 00:00, fecha y hora si no). Un campo que falta o es nulo
        ''' da cadena vacía.
        ''' </summary>
        Public Function ValorCelda(ByVal Sel As cSelect_, ByVal Com As _Apunte.cComunArea, ByVal IdRow As String) As String
            If Metodo_PorRow IsNot Nothing Then Return Metodo_PorRow(Sel, Com, IdRow)
            Dim Valor As Object = Sel.CampoSiExiste(Clave, String.Empty)
            If Metodo_PorCampo IsNot Nothing Then Return Metodo_PorCampo(Valor, Com, IdRow)
            If Valor Is Nothing OrElse Valor Is DBNull.Value Then Return String.Empty
            If TypeOf Valor Is Date Then
                Dim f As Date = CDate(Valor)
                Return f.ToString(CStr(IIf(f.TimeOfDay = TimeSpan.Zero, Com.FormatoFecha, Com.FormatoFechaHora)))
            End If
            Return Valor.ToString
        End Function

        ''' <summary>
        ''' Celda de la fila actual. Los valores de los métodos de transformación van como HTML; los
        ''' valores tal cual se codifican y, si MaxLongitud es mayor que 0, se cortan a esa longitud
        ''' con el texto completo como tooltip. Con columnas agrupadas la celda lleva un span por
        ''' columna y solo el primero visible.
        ''' </summary>
        Public Function GenerarCelda(ByVal Com As _Apunte.cComunArea, ByVal Sel As cSelect_, ByVal IdRow As String, ByVal ComDelegados As _Apunte.cComunArea, ByVal MaxLongitud As Integer, ByVal ParaImprimir As Boolean) As TableCell
            Dim td As New TableCell
            If Ancho <> String.Empty Then td.Style("width") = Ancho
            If pColumnasAgrupadas.Count = 0 Then
                td.Text = HtmlCelda(Sel, ComDelegados, IdRow, MaxLongitud, td)
            Else
                Dim sb As New Text.StringBuilder
                Dim i As Integer = 0
                For Each Col As cColumnaListaActividades In Grupo()
                    sb.Append("<span class='" & ClaseGrupo(i) & "'" & IIf(i > 0, " style='display:none'", String.Empty) & ">")
                    sb.Append(Col.HtmlCelda(Sel, ComDelegados, IdRow, MaxLongitud, Nothing))
                    sb.Append("</span>")
                    i += 1
                Next
                td.Text = sb.ToString
            End If
            Return td
        End Function

        ''' <summary>
        ''' Cabecera con el título. Con columnas agrupadas (y no para imprimir) es un desplegable
        ''' con sus títulos que muestra en cada fila el valor de la columna elegida.
        ''' </summary>
        Public Function GenerarCeldaCabecera(ByVal ParaImprimir As Boolean) As TableCell
            Dim th As New TableHeaderCell
            th.CssClass = IIf(ParaImprimir, " PWTableCell print", " PWTableCellHeader ")
            If Ancho <> String.Empty Then th.Style("width") = Ancho
            If pColumnasAgrupadas.Count = 0 OrElse ParaImprimir Then
                th.Text = HttpUtility.HtmlEncode(Titulo)
                Return th
            End If
            Dim Grupo_ As List(Of cColumnaListaActividades) = Grupo()
            Dim sb As New Text.StringBuilder
            sb.Append("<select class='PWComboColumnaAgrupada' onclick='event.stopPropagation();' onchange=""")
            sb.Append("var t=this;while(t&&t.tagName!='TABLE'){t=t.parentNode;}if(!t)return;")
            sb.Append("for(var i=0;i<" & Grupo_.Count & ";i++){var l=t.querySelectorAll('." & ClaseGrupo(-1) & "'+i);")
            sb.Append("for(var j=0;j<l.length;j++){l[j].style.display=(i==this.selectedIndex?'':'none');}}"">")
            For i As Integer = 0 To Grupo_.Count - 1
                sb.Append("<option value='" & i & "'>" & HttpUtility.HtmlEncode(Grupo_(i).Titulo) & "</option>")
            Next
            sb.Append("</select>")
            th.Text = sb.ToString
            Return th
        End Function

        Private Function HtmlCelda(ByVal Sel As cSelect_, ByVal Com As _Apunte.cComunArea, ByVal IdRow As String, ByVal MaxLongitud As Integer, ByVal td As TableCell) As String
            Dim Texto As String = ValorCelda(Sel, Com, IdRow)
            If Metodo_PorRow IsNot Nothing OrElse Metodo_PorCampo IsNot Nothing Then Return Texto
            If MaxLongitud > 0 AndAlso Texto.Length > MaxLongitud Then
                If td IsNot Nothing Then td.ToolTip = Texto
                Texto = cUtilCadena.EfectoTruncar(Texto, MaxLongitud)
            End If
            Return HttpUtility.HtmlEncode(Texto)
        End Function

        ''' <summary>
        ''' Esta columna seguida de las agrupadas.
        ''' </summary>
        Private Function Grupo() As List(Of cColumnaListaActividades)
            Dim l As New List(Of cColumnaListaActividades) From {Me}
            For Each c As cColumnaListaActividades In pColumnasAgrupadas
                l.Add(c)
            Next
            Return l
        End Function

        ''' <summary>
        ''' Clase CSS del span de la columna Indice del grupo (-1: el prefijo común).
        ''' </summary>
        Private Function ClaseGrupo(ByVal Indice As Integer) As String
            Dim Prefijo As String = "PWColGrupo_" & Text.RegularExpressions.Regex.Replace(Clave, "[^A-Za-z0-9_]", "_") & "_"
            If Indice < 0 Then Return Prefijo
            Return Prefijo & Indice.ToString
        End Function

    End Class

End Namespace
