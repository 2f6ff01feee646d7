Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' The result of a form's general calculation: one item per field it changes. Either one row
    ''' per field, naming the field's column in CAMPO with the columns of cCalculoResultado
    ''' (RESULTADO, VISIBLE, ESCRITURA, OBLIGATORIO, CSSCLASS), or one row whose columns are named
    ''' after the fields' columns and hold their new values
    ''' ("SELECT [@PGS!precio] * [@PGS!unidades] AS importe").
    ''' </summary>
    Public Class cCalculoFormularioResultado

        Private ReadOnly pLista As New List(Of cCalculoFormularioResultado_Item)

        Public Sub New(ByVal aDatos As DataTable)
            If aDatos Is Nothing Then Exit Sub
            If aDatos.Columns.Contains("campo") Then
                For Each r As DataRow In aDatos.Rows
                    If Not IsDBNull(r("campo")) Then pLista.Add(New cCalculoFormularioResultado_Item(r))
                Next
            ElseIf aDatos.Rows.Count > 0 Then
                For Each c As DataColumn In aDatos.Columns
                    pLista.Add(New cCalculoFormularioResultado_Item(c.ColumnName, aDatos.Rows(0)(c)))
                Next
            End If
        End Sub

        Public ReadOnly Property ListaDeResultados As List(Of cCalculoFormularioResultado_Item)
            Get
                Return pLista
            End Get
        End Property

        Public Overrides Function ToString() As String
            Dim partes As New List(Of String)
            For Each i As cCalculoFormularioResultado_Item In pLista
                partes.Add(i.ToString)
            Next
            Return String.Join("; ", partes)
        End Function

    End Class

End Namespace
