Namespace _Apunte

    ''' <summary>
    ''' An option of a combo: its key (the value stored), its text (which may carry an icon,
    ''' ¤id¤, and words, ¬), the key of its parent option (dependent combos and trees) and whether
    ''' a tree shows it open.
    ''' </summary>
    <Serializable()>
    Public Class cCatalogItem

        Private pNombreFinal As String = Nothing

        Public Sub New()
        End Sub

        Public Property Clave As String = String.Empty

        ''' <summary>
        ''' The text as the catalog keeps it.
        ''' </summary>
        Public Property Nombre As String = String.Empty

        ''' <summary>
        ''' The text shown (the catalog's text unless set).
        ''' </summary>
        Public Property NombreFinal As String
            Get
                If pNombreFinal Is Nothing Then Return Nombre
                Return pNombreFinal
            End Get
            Set(ByVal value As String)
                pNombreFinal = value
            End Set
        End Property

        ''' <summary>
        ''' The key of the parent option, or empty.
        ''' </summary>
        Public Property ClavePadre As String = String.Empty

        ''' <summary>
        ''' The id of the option's own icon (cAppIco.UrlIcoXId), or empty.
        ''' </summary>
        Public Property IdIcon As String = String.Empty

        ''' <summary>
        ''' Whether a tree shows the option's children.
        ''' </summary>
        Public Property Open As Boolean = False

    End Class

End Namespace
