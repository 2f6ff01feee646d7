Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' The result of a subform element's calculation: which form it embeds and for which record,
    ''' read from the columns NBFORMULARIO (the form's name; with no such column, the first
    ''' column), IDVALUE (the record's id), SLVALUE (1: read-only) and PADREIDVALUE (the id of the
    ''' parent record), and VISIBLE.
    ''' </summary>
    Public Class cCalculoFormularioResultadoSubformulario
        Inherits cCalculoResultado

        Private pNbFormulario As String = String.Empty
        Private pIdValue As String = String.Empty
        Private pSLValue As String = "0"
        Private pPadreIDValue As String = String.Empty

        Public Sub New(ByVal aDatos As DataTable)
            If aDatos Is Nothing OrElse aDatos.Rows.Count = 0 Then Exit Sub
            Dim fila As DataRow = aDatos.Rows(0)
            Dim columnas As DataColumnCollection = aDatos.Columns
            pNbFormulario = _Comunes.cUtilCadena.aPantalla(If(columnas.Contains("nbformulario"), fila("nbformulario"), fila(0))).Trim
            If columnas.Contains("idvalue") Then pIdValue = Convert.ToString(ValorDe(fila("idvalue")), Globalization.CultureInfo.InvariantCulture)
            If columnas.Contains("padreidvalue") Then pPadreIDValue = Convert.ToString(ValorDe(fila("padreidvalue")), Globalization.CultureInfo.InvariantCulture)
            pSLValue = If(Entero(fila, "slvalue", 0) <> 0, "1", "0")
            pVisible = Entero(fila, "visible", -1)
        End Sub

        Public ReadOnly Property NbFormulario As String
            Get
                Return pNbFormulario
            End Get
        End Property

        Public ReadOnly Property IdValue As String
            Get
                Return pIdValue
            End Get
        End Property

        ''' <summary>
        ''' "1" read-only, "0" editable.
        ''' </summary>
        Public ReadOnly Property SLValue As String
            Get
                Return pSLValue
            End Get
        End Property

        Public ReadOnly Property PadreIDValue As String
            Get
                Return pPadreIDValue
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "FORMULARIO=" & pNbFormulario & " ID=" & pIdValue & " PADRE=" & pPadreIDValue & " SL=" & pSLValue
        End Function

    End Class

End Namespace
