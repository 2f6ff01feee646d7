Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' What a form's general calculation says about one of its fields: the field (NombreCampo,
    ''' its column name in lower case) and what cCalculoResultado reads.
    ''' </summary>
    Public Class cCalculoFormularioResultado_Item
        Inherits cCalculoResultado

        Private ReadOnly pNombreCampo As String

        ''' <summary>
        ''' One row that names its field in the column CAMPO.
        ''' </summary>
        Public Sub New(ByVal aFila As DataRow)
            pNombreCampo = aFila("campo").ToString.Trim.ToLower
            LeerFila(aFila, ColumnasReservadas)
        End Sub

        ''' <summary>
        ''' The value of one column, named after its field.
        ''' </summary>
        Public Sub New(ByVal aNombreCampo As String, ByVal aValor As Object)
            pNombreCampo = aNombreCampo.Trim.ToLower
            pModificarCampo = True
            pResultado = ValorDe(aValor)
        End Sub

        Public ReadOnly Property NombreCampo As String
            Get
                Return pNombreCampo
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return pNombreCampo & ": " & MyBase.ToString
        End Function

    End Class

End Namespace
