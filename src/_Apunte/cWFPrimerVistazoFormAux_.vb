Namespace _Apunte

    ''' <summary>
    ''' What the first-glance page (WFPrimerVistazoForm.aspx) keeps of a repository while the user
    ''' is on it, in the session under CLAVE_SESION plus the repository's id (the key ajxtool's
    ''' DesplegarPrimerVistazoItem reads): the common area (pb_Com), the first glance
    ''' (pArbolPrimerVistazo), the tree shown with its expanded and selected nodes (FalsoArbol) and
    ''' the attributes drawn in it by key (ArbolCollection).
    ''' </summary>
    Public Class cWFPrimerVistazoFormAux_
        Inherits Global.cAuxPage_

        Public Const CLAVE_SESION As String = "PrimerVistazoForm2"
        Public Const PREFIJO_RAIZ As String = "PV"

        Private ReadOnly pIdRepositorio As String
        Private pArbol As cPrimerVistazo
        Private pFalsoArbol As Global.cMemoriaNodoPrimervistazo
        Private pArbolCollection As New Collection
        Private pMaxCaracteresLinea As Integer = 100

        Public Sub New(ByVal aCom As cComunArea, ByVal aIdRepositorio As String)
            pb_Com = aCom
            pIdRepositorio = If(aIdRepositorio, String.Empty).Trim()
            vSesionName = CLAVE_SESION & pIdRepositorio
        End Sub

        Public ReadOnly Property IdRepositorio As String
            Get
                Return pIdRepositorio
            End Get
        End Property

        Public ReadOnly Property pArbolPrimerVistazo As cPrimerVistazo
            Get
                Return pArbol
            End Get
        End Property

        ''' <summary>
        ''' The root of the tree shown (it is not drawn itself).
        ''' </summary>
        Public ReadOnly Property FalsoArbol As Global.cMemoriaNodoPrimervistazo
            Get
                Return pFalsoArbol
            End Get
        End Property

        Public ReadOnly Property ArbolCollection As Collection
            Get
                Return pArbolCollection
            End Get
        End Property

        ''' <summary>
        ''' Reads the first glance again and builds its tree: a node per folder (a folder with
        ''' nothing inside is not drawn) and per attribute, with the number of its activities where
        ''' the attribute asks for it. An attribute with groupings starts collapsed, its groupings
        ''' loaded when first expanded.
        ''' </summary>
        Public Sub ConstruirArbol()
            pMaxCaracteresLinea = CInt(pb_Com.Get_ConfigValue2DoubleValue("CONFIG_REPOSITORIO_ARBOL_MAXCHAR_LINEA", 100))
            pArbol = New cPrimerVistazo(pb_Com, pIdRepositorio)
            pArbolCollection = New Collection
            pFalsoArbol = New Global.cMemoriaNodoPrimervistazo(Nothing, True)
            pFalsoArbol.Clave = PREFIJO_RAIZ & pIdRepositorio
            For Each Item As cPrimerVistazoItem In pArbol.Items
                AniadirNodo(Item, pFalsoArbol)
            Next
        End Sub

        Private Sub AniadirNodo(ByVal aItem As cPrimerVistazoItem, ByVal aPadre As Global.cMemoriaNodoPrimervistazo)
            If TypeOf aItem Is cPrimerVistazoAtributo Then
                Dim Atributo As cPrimerVistazoAtributo = DirectCast(aItem, cPrimerVistazoAtributo)
                Global.cPrimervistazo2Tool.CargarAtributo(Atributo, aPadre, False, pMaxCaracteresLinea.ToString(), pArbolCollection)
                Exit Sub
            End If

            Dim Nodo As New Global.cMemoriaNodoPrimervistazo(aItem, False)
            Nodo.Clave = aItem.Key
            Nodo.Texto = cUtilMisc.pAuxPreparaTextoArbol(pb_Com.GetWord(aItem.NombreOriginal, Nothing), pMaxCaracteresLinea, False)
            If aItem.IdIcono <> String.Empty Then
                Nodo.URLIcono = cAppIco.UrlIcoXId(aItem.IdIcono, pb_Com)
            Else
                Nodo.URLIcono = Global.cIconosArbol.Url(EnumTipoIcono.carpeta, pb_Com)
            End If
            Nodo.ParentNode = aPadre
            aPadre.chilNodes.Add(Nodo, Nodo.Clave)
            For Each Inferior As cPrimerVistazoItem In aItem.Inferiores
                AniadirNodo(Inferior, Nodo)
            Next
        End Sub

        ''' <summary>
        ''' The attribute of a node of the tree (a grouping included); Nothing for a folder.
        ''' </summary>
        Public Function AtributoXClave(ByVal aClave As String) As cPrimerVistazoAtributo
            If pArbol Is Nothing Then Return Nothing
            Return TryCast(pArbol.FindItem(aClave), cPrimerVistazoAtributo)
        End Function

    End Class

End Namespace
