Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports _Apunte
Imports _Comunes

''' <summary>
''' WFPrimerVistazoForm.aspx?Id=: the first glance of a repository. At the left the tree of its
''' folders and attributes, each attribute with the number of its activities; an attribute with
''' groupings opens them when expanded (ajxtool.DesplegarPrimerVistazoItem, which finds this page's
''' cWFPrimerVistazoFormAux_ in the session under "PrimerVistazoForm2" plus the repository). At the
''' right the list of the activities of the chosen attribute (or grouping), by pages, sorted by the
''' column whose header is clicked; a row opens its activity (ajxtool.primerVistazoSelecionar).
''' The tab buttons refresh the tree and export the chosen attribute's activities to Excel
''' (cTablaListaActividades_Xls). ?attribute= chooses an attribute (and finds its repository when
''' Id is not given); without Id the first repository of first glance is shown.
''' The page is built in code: register it in web.config system.web/httpHandlers.
''' </summary>
Public Class WFPrimerVistazoForm
    Inherits cPaginaRepositorioBase_

    Private pAux As cWFPrimerVistazoFormAux_
    Private pIdRep As String = String.Empty
    Private pLista As cTablaListaActividades
    Private pTitulo As HtmlGenericControl
    Private pArbolHtml As Literal
    Private pContenedorLista As HtmlGenericControl
    Private pPaginador As CMenuDePaginacionPrimervistazo
    Private pHdOrden As HiddenField

    Private ReadOnly Property ClaveSesionLista As String
        Get
            Return "WFPrimerVistazoForm_Lista_" & pIdRep
        End Get
    End Property

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        If Not AbrirComunArea() Then Exit Sub

        pIdRep = If(Request.QueryString("Id"), String.Empty).Trim()
        Dim IdAtributo As String = If(Request.QueryString("attribute"), String.Empty).Trim()
        If pIdRep = String.Empty AndAlso IdAtributo <> String.Empty Then pIdRep = cPrimerVistazoAtributo.RepositorioXPrimervistazoAtributo(pCom.BaseDatos, IdAtributo)
        If pIdRep = String.Empty Then
            For Each Rep As cRepositorio In cRepositorio.Repositorios(pCom, False)
                If Rep.Tipo = cRepositorio.eTipo.PRIMERVISTAZO Then pIdRep = Rep.Id : Exit For
            Next
        End If

        Dim Repositorio As cRepositorio = cRepositorio.Cargar(pCom, pIdRep)
        ConstruirEsqueleto(pCom.GetWord(If(Repositorio Is Nothing, "¬Primer vistazo", Repositorio.Nombre), Nothing), pIdRep)
        ConstruirContenido()

        If IsPostBack Then
            pAux = TryCast(Session(cWFPrimerVistazoFormAux_.CLAVE_SESION & pIdRep), cWFPrimerVistazoFormAux_)
            pLista = TryCast(Session(ClaveSesionLista), cTablaListaActividades)
        End If
        If pAux Is Nothing Then
            pAux = New cWFPrimerVistazoFormAux_(pCom, pIdRep)
            pAux.ConstruirArbol()
            Seleccionar(If(IdAtributo <> String.Empty, cPrimerVistazoItem.PREFIJO_ATRIBUTO & IdAtributo, PrimerAtributo(pAux.FalsoArbol)))
        End If
        pAux.pb_Com = pCom
        Session(pAux.vSesionName) = pAux
        cLimpiarVariablesDeSesionEnDesuso.Registrar(pAux.vSesionName, Me, pCom)
        If pLista IsNot Nothing Then pLista.pPag = Me
    End Sub

    Private Sub ConstruirContenido()
        AniadirBoton("BtnRefrescar", "¬Refrescar", AddressOf BtnRefrescar_Click)
        AniadirBoton("BtnExportarExcel", "¬Exportar a Excel", AddressOf BtnExcel_Click)

        pArbolHtml = New Literal
        pArbolHtml.EnableViewState = False
        pColumnaArbol.Controls.Add(pArbolHtml)

        pTitulo = New HtmlGenericControl("h3")
        pTitulo.Attributes("class") = " PWTitulo "
        pColumnaContenido.Controls.Add(pTitulo)
        pContenedorLista = New HtmlGenericControl("div")
        pContenedorLista.ID = "DivListaPrimerVistazo"
        pContenedorLista.EnableViewState = False
        pColumnaContenido.Controls.Add(pContenedorLista)
        pPaginador = New CMenuDePaginacionPrimervistazo(pCom, "PRIMERVISTAZO")
        pPaginador.MetodoParaIrAUnaPagina = AddressOf IrAPagina
        pColumnaContenido.Controls.Add(pPaginador)

        pHdOrden = New HiddenField
        pHdOrden.ID = "HdOrdenListaActividades"
        pHdOrden.ClientIDMode = ClientIDMode.Static
        pColumnaContenido.Controls.Add(pHdOrden)
        Dim BtnOrden As New Button
        BtnOrden.ID = "BtnOrdenListaActividades"
        BtnOrden.ClientIDMode = ClientIDMode.Static
        BtnOrden.Style("display") = "none"
        AddHandler BtnOrden.Click, AddressOf BtnOrden_Click
        pColumnaContenido.Controls.Add(BtnOrden)
        pColumnaContenido.Controls.Add(New LiteralControl("<script type='text/javascript'>" & WFListaActividades.SCRIPT & "</script>"))
    End Sub

    ''' <summary>
    ''' The key of the first attribute of the tree (depth first); "" when there is none.
    ''' </summary>
    Private Shared Function PrimerAtributo(ByVal aNodo As cMemoriaNodoPrimervistazo) As String
        For Each Hijo As cMemoriaNodoPrimervistazo In aNodo.chilNodes
            If TypeOf Hijo.MiPrimerVistazoItem Is cPrimerVistazoAtributo Then Return Hijo.Clave
            Dim R As String = PrimerAtributo(Hijo)
            If R <> String.Empty Then Return R
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Chooses the node aClave of the tree (its parents expanded); an attribute's list starts
    ''' again from page 1, a folder has none.
    ''' </summary>
    Private Sub Seleccionar(ByVal aClave As String)
        If String.IsNullOrEmpty(aClave) Then Exit Sub
        Dim Nodo As cMemoriaNodo = pAux.FalsoArbol.BuscarNodo(aClave)
        If Nodo Is Nothing Then Exit Sub
        Nodo.Selectedted_ = True
        Nodo.ExpandirTodosLosPadres()
        pHdSeleccionado.Value = aClave
        Dim Atributo As cPrimerVistazoAtributo = pAux.AtributoXClave(aClave)
        pLista = If(Atributo Is Nothing, Nothing, NuevaLista(Atributo))
    End Sub

    Private Function NuevaLista(ByVal aAtributo As cPrimerVistazoAtributo) As cTablaListaActividades
        Dim L As New cTablaListaActividades(pCom, Me)
        L.Id = "PRIMERVISTAZO"
        L.pNodeElement = aAtributo
        L.SqlSelect = cUtilSustituirVariables.SustituirVariables(pCom, aAtributo.SqL4Select)
        L.SqlWhere = cUtilSustituirVariables.SustituirVariables(pCom, aAtributo.SqlCond)
        L.SqlOrder = cUtilSustituirVariables.SustituirVariables(pCom, aAtributo.SqlOrden)
        L.SqlGroup = aAtributo.SqlGroup
        L.SqlFromGroup = aAtributo.SqlFromGroup
        L.NombreForm = aAtributo.CatalogFormularioDesigner
        L.pPaginaActual = 1
        Return L
    End Function

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        If pCom Is Nothing Then Exit Sub
        If Not IsPostBack Then cUtilcomportamientoAlCerrarAgenda.COMPORTAMIENTO_ALCERRAR_ANTERIOR_RegistrarPaginaenHistorico(pCom, Me)
        ' The pager's buttons must exist, as the user saw them, before their click is raised.
        If pLista IsNot Nothing AndAlso ActualizarLista() Then ConstruirPaginador()
    End Sub

    Protected Overrides Sub NodoSeleccionado_Click(ByVal sender As Object, ByVal e As EventArgs)
        Seleccionar(pHdSeleccionado.Value)
    End Sub

    ''' <summary>
    ''' Reads the first glance again: its items, their numbers and their groupings.
    ''' </summary>
    Private Sub BtnRefrescar_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim Seleccionado As String = pHdSeleccionado.Value
        pAux.ConstruirArbol()
        pLista = Nothing
        Seleccionar(Seleccionado)
    End Sub

    ''' <summary>
    ''' Sends the activities of the chosen attribute as an Excel workbook.
    ''' </summary>
    Private Sub BtnExcel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim Atributo As cPrimerVistazoAtributo = pAux.AtributoXClave(pHdSeleccionado.Value)
        If Atributo Is Nothing Then
            pMensaje.InnerText = pCom.GetWord("¬Seleccione un atributo", Nothing)
            Exit Sub
        End If
        Dim Xls As New cTablaListaActividades_Xls(pCom, Atributo)
        Xls.pPag = Me
        Dim Fichero As String = pCom.CrearRutaTmpFile
        If Xls.CrearWorkBook() AndAlso Xls.WriteToFile(Fichero) Then
            pCom.BaseDatos.Cerrar()
            cUtilMisc.OpenFile(Me, Fichero, cUtilCadena.NormalizarCadenaParaNombreDeFichero(Atributo.NombreTraducido) & ".xlsx")
        Else
            pMensaje.InnerText = pCom.GetWord("¬No se pudo exportar la lista a Excel", Nothing)
        End If
    End Sub

    Private Function ActualizarLista() As Boolean
        If Not pLista.ActualizarDatos() Then
            pMensaje.InnerText = pCom.GetWord("¬Error al cargar la lista de actividades", Nothing)
            Return False
        End If
        pLista.CargarColumnas(False)
        Return True
    End Function

    Private Sub ConstruirPaginador()
        pPaginador.ConstruirMenuDePaginacion(TryCast(pLista.pSel, cSelectPaginacionManual_), pLista.pPaginaActual, True, Me)
    End Sub

    Private Sub IrAPagina(ByVal aPagina As Integer)
        If pLista IsNot Nothing Then pLista.pPaginaActual = aPagina
    End Sub

    Private Sub BtnOrden_Click(ByVal sender As Object, ByVal e As EventArgs)
        If pLista IsNot Nothing AndAlso pHdOrden.Value <> String.Empty Then pLista.OrdenaPorColumna(pHdOrden.Value)
        pHdOrden.Value = String.Empty
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        If pCom Is Nothing Then Exit Sub
        Try
            Dim Constructor As New cContructorDeArbolParaPrimerVistazo(pIdRep)
            Constructor.ContruirArbol_(pAux.pArbolPrimerVistazo, pAux.FalsoArbol)
            pArbolHtml.Text = Constructor.ToString()

            Dim Nodo As cMemoriaNodo = pAux.FalsoArbol.BuscarNodo(pHdSeleccionado.Value)
            pTitulo.InnerText = If(Nodo Is Nothing, pCom.GetWord("¬Primer vistazo", Nothing), Nodo.TituloCompleto())
            pContenedorLista.Controls.Clear()
            pPaginador.Controls.Clear()
            If pLista IsNot Nothing AndAlso ActualizarLista() Then
                pLista.InsertarTabla(pContenedorLista, False, False)
                WFListaActividades.PrepararOrdenacion(pContenedorLista, pLista)
                ConstruirPaginador()
                pTitulo.InnerText &= " (" & pLista.Sel.Count.ToString(CultureInfo.InvariantCulture) & ")"
            End If
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, pCom, "WFPrimerVistazoForm.OnPreRender")
            pMensaje.InnerText = ex.Message
        End Try
        Session(pAux.vSesionName) = pAux
        Session(ClaveSesionLista) = pLista
    End Sub

End Class
