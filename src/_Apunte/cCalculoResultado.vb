Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' What a calculation says about the field (or element, tab, block) it belongs to, read from the
    ''' first row of its result by column name (without regard to case):
    ''' <list type="bullet">
    ''' <item>RESULTADO: the new value (or, with no such column, the first column whose name is not
    ''' one of these, e.g. the nameless column of "SELECT [@PGS!importe] * 2"); ModificarCampo says
    ''' whether there is one.</item>
    ''' <item>VISIBLE: 0 hides, any other number shows.</item>
    ''' <item>ESCRITURA: 0 makes it read-only, any other number writable.</item>
    ''' <item>OBLIGATORIO: 0 optional, any other number required.</item>
    ''' <item>CSSCLASS: CSS classes to add.</item>
    ''' </list>
    ''' A column that is missing (or NULL) leaves that aspect as it is: -1 (or "" for the class).
    ''' A boolean column counts as 1 or 0.
    ''' </summary>
    Public Class cCalculoResultado

        Public Enum eEscritura
            SinCambio = -1
            no = 0
            si = 1
        End Enum

        ''' <summary>
        ''' The column names that are not a value.
        ''' </summary>
        Protected Shared ReadOnly ColumnasReservadas As String() = {"resultado", "visible", "escritura", "obligatorio", "cssclass", "estatico", "ponerfoco", "campo"}

        Protected pResultado As Object
        Protected pModificarCampo As Boolean
        Protected pVisible As Integer = -1
        Protected pEscritura As Integer = -1
        Protected pObligatorio As Integer = -1
        Protected pCssClass As String = String.Empty

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads the first row of aDatos (no row: nothing changes).
        ''' </summary>
        Public Sub New(ByVal aDatos As DataTable)
            If aDatos IsNot Nothing AndAlso aDatos.Rows.Count > 0 Then LeerFila(aDatos.Rows(0), ColumnasReservadas)
        End Sub

        ''' <summary>
        ''' Reads one row; aNoValor are the column names that never hold the value.
        ''' </summary>
        Protected Overridable Sub LeerFila(ByVal aFila As DataRow, ByVal aNoValor As String())
            Dim columnas As DataColumnCollection = aFila.Table.Columns
            If columnas.Contains("resultado") Then
                pModificarCampo = True
                pResultado = ValorDe(aFila("resultado"))
            Else
                For Each c As DataColumn In columnas
                    If Array.IndexOf(aNoValor, c.ColumnName.ToLower) < 0 Then
                        pModificarCampo = True
                        pResultado = ValorDe(aFila(c))
                        Exit For
                    End If
                Next
            End If
            pVisible = Entero(aFila, "visible", -1)
            pEscritura = Entero(aFila, "escritura", -1)
            pObligatorio = Entero(aFila, "obligatorio", -1)
            If columnas.Contains("cssclass") AndAlso Not IsDBNull(aFila("cssclass")) Then pCssClass = aFila("cssclass").ToString
        End Sub

        ''' <summary>
        ''' A cell as the value of a field: NULL is "", a number the number itself (its control
        ''' shows it in the user's culture), anything else its text.
        ''' </summary>
        Protected Shared Function ValorDe(ByVal aValor As Object) As Object
            If aValor Is Nothing OrElse IsDBNull(aValor) Then Return String.Empty
            If TypeOf aValor Is Date Then
                Dim f As Date = CDate(aValor)
                Return If(f.TimeOfDay = TimeSpan.Zero, f.ToString("dd/MM/yyyy"), f.ToString("dd/MM/yyyy HH:mm:ss"))
            End If
            If TypeOf aValor Is Decimal OrElse TypeOf aValor Is Double OrElse TypeOf aValor Is Single Then Return aValor
            Return aValor.ToString
        End Function

        ''' <summary>
        ''' An integer column: aPorDefecto when missing, NULL or not a number; a boolean is 1 or 0.
        ''' </summary>
        Protected Shared Function Entero(ByVal aFila As DataRow, ByVal aColumna As String, ByVal aPorDefecto As Integer) As Integer
            If Not aFila.Table.Columns.Contains(aColumna) Then Return aPorDefecto
            Dim v As Object = aFila(aColumna)
            If IsDBNull(v) Then Return aPorDefecto
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            Dim s As String = v.ToString.Trim
            Select Case s.ToLower
                Case "true", "si", "sí", "s" : Return 1
                Case "false", "no", "n" : Return 0
            End Select
            Dim d As Double
            If Double.TryParse(s, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then Return CInt(Math.Truncate(d))
            Return aPorDefecto
        End Function

        ''' <summary>
        ''' The new value, when ModificarCampo.
        ''' </summary>
        Public ReadOnly Property Resultado As Object
            Get
                Return pResultado
            End Get
        End Property

        ''' <summary>
        ''' Whether the calculation gives a value for the field.
        ''' </summary>
        Public ReadOnly Property ModificarCampo As Boolean
            Get
                Return pModificarCampo
            End Get
        End Property

        ''' <summary>
        ''' -1 unchanged, 0 hidden, otherwise visible.
        ''' </summary>
        Public ReadOnly Property Visible As Integer
            Get
                Return pVisible
            End Get
        End Property

        ''' <summary>
        ''' -1 unchanged, 0 (eEscritura.no) read-only, otherwise writable.
        ''' </summary>
        Public ReadOnly Property Escritura As Integer
            Get
                Return pEscritura
            End Get
        End Property

        ''' <summary>
        ''' -1 unchanged, 0 optional, otherwise required.
        ''' </summary>
        Public ReadOnly Property Obligatorio As Integer
            Get
                Return pObligatorio
            End Get
        End Property

        Public ReadOnly Property CssClass As String
            Get
                Return pCssClass
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "RESULTADO=" & If(pModificarCampo, _Comunes.cUtilCadena.aPantalla(pResultado), "(sin cambio)") & " VISIBLE=" & pVisible & " ESCRITURA=" & pEscritura & " OBLIGATORIO=" & pObligatorio & If(pCssClass = String.Empty, String.Empty, " CSSCLASS=" & pCssClass)
        End Function

    End Class

End Namespace
