Namespace _Apunte

    ''' <summary>
    ''' A list field: a choice among the options of its data type, shown as a list.
    ''' </summary>
    Public Class cCatalogProceso_CampoLista
        Inherits cCatalogProcesoCampo

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' The options of the list: text by key, in the data type's order.
        ''' </summary>
        Public ReadOnly Property Lista As Dictionary(Of String, String)
            Get
                Dim L As New Dictionary(Of String, String)
                Dim T As cCatalogFormularioTipoDatos = Tipo(False)
                If T Is Nothing Then Return L
                For Each I As cCatalogItem In T.ComboItems()
                    If Not L.ContainsKey(I.Clave) Then L.Add(I.Clave, MiCom.GetWord(I.Nombre, Nothing))
                Next
                Return L
            End Get
        End Property

    End Class

End Namespace
