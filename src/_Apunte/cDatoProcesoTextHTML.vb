Namespace _Apunte

    ''' <summary>
    ''' The value of an HTML text field: the HTML the editor wrote.
    ''' </summary>
    Public Class cDatoProcesoTextHTML
        Inherits cDatoProceso

        Public Sub New()
        End Sub

        Public Sub New(ByVal aCom As cComunArea, ByVal aCampo As cCatalogProcesoCampo)
            MyBase.New(aCom, aCampo)
        End Sub

        ''' <summary>Whether the field has no value.</summary>
        Public ReadOnly Property IsNull As Boolean
            Get
                Return SinValor()
            End Get
        End Property

        ''' <summary>
        ''' The HTML the editor shows: the value, or the field's default value while it has none.
        ''' </summary>
        Public Function HTMLParaMostrar(ByVal aCampo As cCatalogProcesoCampo) As String
            If Not IsNull Then Return ObjValor.ToString
            If aCampo Is Nothing Then Return String.Empty
            Return If(aCampo.ValorXdefecto, String.Empty)
        End Function

        ''' <summary>
        ''' The value to keep for the editor's text aHTML: Nothing when it is empty (an editor
        ''' leaves an empty paragraph).
        ''' </summary>
        Public Function RestituirHTMLParaGuardar(ByVal aHTML As String) As String
            If aHTML Is Nothing Then Return Nothing
            Dim Limpio As String = aHTML.Trim
            If Limpio = String.Empty OrElse Limpio = "<p></p>" OrElse Limpio = "<p>&nbsp;</p>" Then Return Nothing
            Return aHTML
        End Function

    End Class

End Namespace
