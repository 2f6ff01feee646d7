Namespace _Apunte

    ''' <summary>
    ''' A datum a rule works with: a field of the rule's form (its name, its title and, once the
    ''' form's definition is loaded, the field itself), and a value (the field's value during an
    ''' execution, or the value a condition compares with or assigns).
    ''' </summary>
    Public Class cReglaDato

        Private pNombre As String = String.Empty
        Private pTitulo As String = String.Empty
        Private pCampo As cCatalogProcesoCampo
        Private pValor As String = String.Empty

        Public Sub New()
        End Sub

        Public Sub New(ByVal aNombre As String, ByVal aTitulo As String, ByVal aCampo As cCatalogProcesoCampo)
            pNombre = If(aNombre, String.Empty)
            pTitulo = If(String.IsNullOrEmpty(aTitulo), pNombre, aTitulo)
            pCampo = aCampo
        End Sub

        ''' <summary>
        ''' The field's name in the form.
        ''' </summary>
        Public ReadOnly Property Nombre As String
            Get
                Return pNombre
            End Get
        End Property

        ''' <summary>
        ''' The field's title (a word key).
        ''' </summary>
        Public ReadOnly Property Titulo As String
            Get
                Return pTitulo
            End Get
        End Property

        ''' <summary>
        ''' The field of the form, when the form's definition is loaded; Nothing otherwise.
        ''' </summary>
        Public ReadOnly Property MiCampo As cCatalogProcesoCampo
            Get
                Return pCampo
            End Get
        End Property

        Public Sub SetValue(ByVal aValor As Object)
            pValor = _Comunes.cUtilCadena.aPantalla(aValor)
        End Sub

        ''' <summary>
        ''' The value as text ("" for none).
        ''' </summary>
        Public ReadOnly Property StrValor As String
            Get
                Return pValor
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return pNombre & "=" & pValor
        End Function

    End Class

End Namespace
