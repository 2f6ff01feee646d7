Namespace _Apunte

    ''' <summary>
    ''' One item of a repository's first glance (PRIMERVISTAZO_ITEM): a folder
    ''' (cPrimerVistazoCarpeta) or an attribute, a search over the activities
    ''' (cPrimerVistazoAtributo). Its key (Key) is the id of its node in the page's tree: "C" plus
    ''' the id for a folder, "A" plus the id for an attribute, and the key of the attribute plus
    ''' "_" and a number for each of its groupings. Inferiores holds what hangs from it: the items
    ''' of a folder, the groupings of an attribute.
    ''' </summary>
    Public Class cPrimerVistazoItem
        Inherits cClaseBaseConCCom

        Public Const PREFIJO_CARPETA As String = "C"
        Public Const PREFIJO_ATRIBUTO As String = "A"

        Protected pId As Integer
        Protected pIdRepositorio As String = String.Empty
        Protected pKey As String = String.Empty
        Protected pNombre As String = String.Empty
        Protected pIdIcono As String = String.Empty
        Protected pInferiores As New Collection

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' The item of a row of PRIMERVISTAZO_ITEM (ID, IDREPOSITORIO, NOMBRE, ICONO).
        ''' </summary>
        Protected Sub New(ByVal aCom As cComunArea, ByVal aFila As System.Data.DataRow, ByVal aPrefijo As String)
            MyBase.New(aCom)
            pId = CInt(aFila("ID"))
            pIdRepositorio = Convert.ToString(aFila("IDREPOSITORIO"))
            pKey = aPrefijo & pId.ToString()
            pNombre = Convert.ToString(aFila("NOMBRE"))
            pIdIcono = Convert.ToString(aFila("ICONO")).Trim()
        End Sub

        Public ReadOnly Property Id As Integer
            Get
                Return pId
            End Get
        End Property

        Public ReadOnly Property IdRepositorio As String
            Get
                Return pIdRepositorio
            End Get
        End Property

        Public ReadOnly Property Key As String
            Get
                Return pKey
            End Get
        End Property

        ''' <summary>
        ''' The name as the catalog has it ("¬Pendientes": the word to translate).
        ''' </summary>
        Public ReadOnly Property NombreOriginal As String
            Get
                Return pNombre
            End Get
        End Property

        Public ReadOnly Property NombreTraducido As String
            Get
                Return MiCom.GetWord(pNombre, Nothing)
            End Get
        End Property

        ''' <summary>
        ''' The icon of the item (cAppIco.UrlIcoXId); "" for none.
        ''' </summary>
        Public ReadOnly Property IdIcono As String
            Get
                Return pIdIcono
            End Get
        End Property

        Public ReadOnly Property Inferiores As Collection
            Get
                Return pInferiores
            End Get
        End Property

        Friend Sub AniadirInferior(ByVal aItem As cPrimerVistazoItem)
            pInferiores.Add(aItem, aItem.Key)
        End Sub

        Protected Sub QuitarInferiores()
            pInferiores = New Collection
        End Sub

        ''' <summary>
        ''' This item or the first one below it (depth first) whose key is aKey.
        ''' </summary>
        Public Function FindItem(ByVal aKey As String) As cPrimerVistazoItem
            If pKey = aKey Then Return Me
            For Each I As cPrimerVistazoItem In pInferiores
                Dim R As cPrimerVistazoItem = I.FindItem(aKey)
                If R IsNot Nothing Then Return R
            Next
            Return Nothing
        End Function

    End Class

End Namespace
