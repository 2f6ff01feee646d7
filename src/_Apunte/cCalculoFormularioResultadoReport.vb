Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' The result of a report element's OnLoad calculation: the report to show, read from the
    ''' columns TITULO (translated through GetWord), RUTAINFORME (the report's path), PARAMETROS
    ''' and ATRIBUTOS (in the form cReportInfo.SetParametros and SetAtributos read), and VISIBLE.
    ''' With no RUTAINFORME column the first column is the report's path.
    ''' </summary>
    Public Class cCalculoFormularioResultadoReport
        Inherits cCalculoResultado

        Private ReadOnly pReportInfo As cReportInfo

        Public Sub New(ByVal aCom As cComunArea, ByVal aDatos As DataTable)
            If aDatos Is Nothing OrElse aDatos.Rows.Count = 0 Then Exit Sub
            Dim fila As DataRow = aDatos.Rows(0)
            Dim columnas As DataColumnCollection = aDatos.Columns
            Dim ruta As String
            If columnas.Contains("rutainforme") Then
                ruta = _Comunes.cUtilCadena.aPantalla(fila("rutainforme"))
            Else
                ruta = _Comunes.cUtilCadena.aPantalla(fila(0))
            End If
            If _Comunes.cUtilCadena.IsNull(ruta) Then Exit Sub
            pReportInfo = New cReportInfo(aCom)
            pReportInfo.RutaInforme = ruta.Trim
            If columnas.Contains("titulo") Then pReportInfo.Titulo = aCom.GetWord(_Comunes.cUtilCadena.aPantalla(fila("titulo")), Nothing)
            If columnas.Contains("parametros") AndAlso Not IsDBNull(fila("parametros")) Then pReportInfo.SetParametros = fila("parametros").ToString
            If columnas.Contains("atributos") AndAlso Not IsDBNull(fila("atributos")) Then pReportInfo.SetAtributos = fila("atributos").ToString
            pVisible = Entero(fila, "visible", -1)
        End Sub

        ''' <summary>
        ''' The report, or Nothing when the calculation named none.
        ''' </summary>
        Public ReadOnly Property miReportInfo As cReportInfo
            Get
                Return pReportInfo
            End Get
        End Property

        Public Overrides Function ToString() As String
            If pReportInfo Is Nothing Then Return "(sin informe)"
            Return "INFORME=" & pReportInfo.RutaInforme
        End Function

    End Class

End Namespace
