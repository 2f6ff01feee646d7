Namespace _Apunte

    ''' <summary>
    ''' What the repository page (WFRepositorioForm.aspx) keeps of a repository while the user is on
    ''' it, in the session under vSesionName (CLAVE_SESION plus the repository's id; the page hands
    ''' that key to ajxtool's DesplegarRepositorioItem): the common area (pb_Com), the repository
    ''' (Rep) and the tree shown with its expanded and selected nodes (pFalsoArbol).
    ''' </summary>
    Public Class cWFEstructuraFormAux2_
        Inherits Global.cAuxPage_

        Public Const CLAVE_SESION As String = "WFRepositorioForm_"

        Private ReadOnly pRep As cRepositorio
        Private pArbol As Global.cMemoriaNodoRepositorio

        Public Sub New(ByVal aCom As cComunArea, ByVal aRepositorio As cRepositorio)
            pb_Com = aCom
            pRep = aRepositorio
            vSesionName = CLAVE_SESION & aRepositorio.Id
            NuevoArbol()
        End Sub

        Public ReadOnly Property Rep As cRepositorio
            Get
                Return pRep
            End Get
        End Property

        ''' <summary>
        ''' The root of the tree shown (it is not drawn itself; its key is "").
        ''' </summary>
        Public ReadOnly Property pFalsoArbol As Global.cMemoriaNodoRepositorio
            Get
                Return pArbol
            End Get
        End Property

        ''' <summary>
        ''' Forgets the tree shown (expanded and selected nodes).
        ''' </summary>
        Public Sub NuevoArbol()
            pArbol = New Global.cMemoriaNodoRepositorio(Nothing, True)
            pArbol.Clave = String.Empty
        End Sub

    End Class

End Namespace
