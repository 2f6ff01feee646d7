' Serves AJAX calls from tree-style result pages, and defines small result classes that serialize
' themselves to JSON for those calls. The two web methods read a page object kept in session and
' find the in-memory node that mirrors the clicked tree item. They record whether that node is
' expanded, reopen the shared database connection and return an HTML fragment for the node's
' children. Both return Nothing for an error or a lost session, an empty string when there is
' nothing new to draw, and markup otherwise. Private helpers resolve the common area, page and
' form held in session, and the Cerrar overloads chain from a common area down to its database
' connection.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Xml

Imports _Comunes
Imports _Comunes.cPagPluginMisc
Imports _comunes.cPaginasUtilidades
Imports _comunes.cWebUtiles
Imports _comunes.cTraductor

Imports _Apunte
Imports _Apunte.cControles
Imports _Apunte.cUtilMisc
Imports _Apunte.cDatosRapidos



Imports _UtilWS
Imports _UtilWS.cUtilesWS

Imports System.Xml.XPath

Imports System.Web.Script.Services

Imports _PWResources
Imports System.Web.Script.Serialization


Partial Public Class ajxtool
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Result of an HTML image upload; ToJson serializes the public fields by name, so renaming
    ''' UrlImage or esError changes the JSON keys the client receives.
    ''' </summary>
    Public Class cResultadoUploadHtmlImage

        Public UrlImage As String = String.Empty
        Public esError As String = String.Empty

        Public Sub New()
        End Sub

        Public Function ToJson() As String

            Dim oJsonS As New JavaScriptSerializer
            Dim StrJSon As String

            StrJSon = oJsonS.Serialize(Me)

            Return StrJSon
        End Function

    End Class

    ''' <summary>
    ''' Generic asynchronous result whose message and result fields start as empty strings rather
    ''' than null, so a fresh instance serializes both as "".
    ''' </summary>
    Public Class cResultadoAsincrono

        Public mensajeError As String = String.Empty
        Public resultado As String = String.Empty

        Public Sub New()
        End Sub

        Public Function ToJson() As String

            Dim oJsonS As New JavaScriptSerializer
            Dim StrJSon As String

            StrJSon = oJsonS.Serialize(Me)

            Return StrJSon
        End Function

    End Class

    ''' <summary>
    ''' Result of an asynchronous calculation; resultado is an ArrayList serialized as a JSON array
    ''' next to mensajeError and Refresh.
    ''' </summary>
    Public Class cResultadoCalculoAsincrono
        Public mensajeError As String = String.Empty
        Public resultado As New System.Collections.ArrayList
        Public Refresh As Boolean = False

        Public Function ToJson() As String

            Dim oJsonS As New JavaScriptSerializer
            Dim StrJSon As String
            ' An error message discards any partial results and leaves a single item built by
            ' getJavascript_MensajeInfo; e.g. three results plus a message serialize as one item.
            If IsNotNull(mensajeError) Then
                resultado.Clear()
                resultado.Add(getJavascript_MensajeInfo(mensajeError, String.Empty, 3))
            End If
            StrJSon = oJsonS.Serialize(Me)

            Return StrJSon
        End Function

        ''' <summary>
        ''' Builds a result that carries only an error message and the refresh flag; ToJson later
        ''' turns the message into the sole result item.
        ''' </summary>
        Public Sub New(ByVal aMensaje As String, ByVal aRefresh As Boolean)
            mensajeError = aMensaje
            Refresh = aRefresh
        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

    End Class

    ''' <summary>
    ''' Value, title and icon URL held as public fields, so a serializer picks them up directly.
    ''' </summary>
    Public Class Citem
        Public value As String = String.Empty
        Public titulo As String = String.Empty
        Public urlicono As String = String.Empty
    End Class


#Region "TEMPLATE: Mi forma Particular de hacer los WS"

    ''' <summary>
    ''' Expands or collapses a node of the first-glance tree, whose page object is stored in session
    ''' under "PrimerVistazoForm2" plus the repository id. The expanded flag is stored on the memory
    ''' node first, so a collapse returns an empty string right after. Grouping children are loaded
    ''' only while PendienteAgrupaciones is set, and markup is returned only on that load; later
    ''' expansions rebuild the fragment but return an empty string.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function DesplegarPrimerVistazoItem(ByVal IdRepositorio As String, ByVal IdItem As String, _
                                                ByVal Expandir As Boolean, ByVal CONFIG_ARBOL_MAXCHAR_LINEA As Integer) As String
        Try
            Dim pPlugin As cWFPrimerVistazoFormAux_ = Context.Session("PrimerVistazoForm2" & IdRepositorio)

            If pPlugin Is Nothing Then
                Return Nothing
            End If

            Dim pb_Com As cComunArea = pPlugin.pb_Com


            Dim oMemoriaNodo As cMemoriaNodoPrimervistazo = pPlugin.FalsoArbol.BuscarNodo(IdItem)


            If oMemoriaNodo Is Nothing Then
                Return String.Empty
            End If

            oMemoriaNodo.Expandido = Expandir

            If Expandir = False Then
                Return String.Empty
            End If

            ' conexion con bd        
            Dim bd As cbasedatos = pb_Com.BaseDatos
            ' A missing connection is reported as an error (Nothing), unlike an unknown node,
            ' which yields an empty string.
            If bd Is Nothing Then Return Nothing

            ' Reopens the common area's connection before the grouping load and the tree build
            ' that follow.
            pb_Com.Reabrir()

            Dim constructorArbol As New cContructorDeArbolParaPrimerVistazo
            Dim pintado As Boolean = False
            If oMemoriaNodo.PendienteAgrupaciones Then
                Dim pAtributo As cPrimerVistazoItem = pPlugin.pArbolPrimerVistazo.FindItem(oMemoriaNodo.Clave)
                ' Only attribute items own groupings; for any other item type the pending flag is
                ' still cleared below, so the load is not attempted again.
                If pAtributo IsNot Nothing AndAlso TypeOf pAtributo Is cPrimerVistazoAtributo Then

                    DirectCast(pAtributo, cPrimerVistazoAtributo).CargarAgrupacionesSegunNodo()

                    ' Each loaded grouping becomes a child memory node, and groupings with lower
                    ' levels are handed to CargarAgrupacionesSegunNodo to load those levels under
                    ' the new node.
                    For Each oAgrupacion As cPrimerVistazoAtributo In pAtributo.Inferiores
                        Dim IdNodoAgrupacion As String = oAgrupacion.NombreTraducido
                        Dim NuevoNodoHoja As cMemoriaNodoPrimervistazo = cPrimervistazo2Tool.CargarAtributo(oAgrupacion, oMemoriaNodo, True, CONFIG_ARBOL_MAXCHAR_LINEA, pPlugin.ArbolCollection)
                        If oAgrupacion.Inferiores.Count > 0 Then
                            cPrimervistazo2Tool.CargarAgrupacionesSegunNodo(NuevoNodoHoja, CONFIG_ARBOL_MAXCHAR_LINEA, pPlugin.ArbolCollection, pPlugin.pArbolPrimerVistazo, oAgrupacion)
                        End If
                    Next


                End If
                oMemoriaNodo.PendienteAgrupaciones = False
                pintado = True
            End If

            ' The fragment is the parent node, then its subtree, then a closing </li> that pairs
            ' with the parent item.
            constructorArbol.ConstruirNodoPadre(oMemoriaNodo)
            constructorArbol.ContruirArbol_(pPlugin.pArbolPrimerVistazo, oMemoriaNodo)
            constructorArbol.Appen("</li>")

            If pintado Then
                Return constructorArbol.ToString
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Carga un ITEM de un repositorio de documentos
    ''' </summary>
    ''' <param name="IdRepositorio">Identificador del repositorio</param>
    ''' <param name="NBPagSession">Nombre del identificador de session</param>
    ''' <param name="IdItem">Identificador del item</param>
    ''' <param name="Expandir">true para expandir</param>
    ''' <returns>resultado javascript para construir arbol
    ''' <br/> Nothing : ERROR
    ''' <br/> string.Empty sin resultado
    ''' </returns>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function DesplegarRepositorioItem(ByVal IdRepositorio As String, ByVal NBPagSession As String, ByVal IdItem As String, ByVal Expandir As Boolean) As String
        Try
            Dim WF_ As cWFEstructuraFormAux2_ = Context.Session(NBPagSession)

            If WF_ Is Nothing Then
                Return Nothing
            End If

            Dim pb_Com As cComunArea = WF_.pb_Com

            ' IdItem is a colon-separated key whose last three parts are element id, node id and
            ' node type; e.g. "R:E7:N3:T1" gives E7, N3 and T1. A key with fewer than three parts
            ' throws, and the catch returns Nothing.
            Dim Elementos() As String = IdItem.Split(":")
            Dim strIdElemento As String = Elementos(Elementos.Length - 3)
            Dim strIdNodo As String = Elementos(Elementos.Length - 2)
            Dim strIdTipoNodo As String = Elementos(Elementos.Length - 1)

            ' Without a repository or its element list the session page cannot be used, so this
            ' counts as an error.
            If WF_.Rep Is Nothing Then Return Nothing
            If WF_.Rep.get_Elementos(False) Is Nothing Then Return Nothing

            Dim oElementoPadre As _Apunte.cRepositorioElemento = WF_.Rep.EncontrarElemento(strIdElemento)


            ' An element that is no longer in the repository is not an error; the client just gets
            ' nothing to draw.
            If oElementoPadre Is Nothing Then
                Return String.Empty
            End If
            Dim oMemoriaNodo As cMemoriaNodoRepositorio = WF_.pFalsoArbol.BuscarNodo(IdItem)
            ' The expanded state is recorded even when collapsing, and a collapse then returns
            ' immediately.
            If Not oMemoriaNodo Is Nothing Then
                oMemoriaNodo.Expandido = Expandir
            End If

            If Expandir = False Then
                Return String.Empty
            End If

            ' conexion con bd        
            Dim bd As cbasedatos = pb_Com.BaseDatos
            If bd Is Nothing Then Return Nothing

            pb_Com.Reabrir()

            ' The pipe-separated id list for this node is split once and handed to each child
            ' element's CargarNodosDelRepositorio.
            Dim Tados_Hijos() As String = oMemoriaNodo.Get_ListaIDsDeLosNodosPadre(True).Split("|")

            Dim Pintado As Boolean = False
            Dim inumnodos As Integer = 0
            Dim constructorArbol As New cContructorDeArbolParaRepositorio
            ' The parent element's own child nodes are built first, one level below the memory
            ' node; inumnodos is shared by every ConstruirArbol_ call in this method.
            constructorArbol.ConstruirNodoPadre(oElementoPadre, oMemoriaNodo)
            constructorArbol.ConstruirArbol_(oElementoPadre, oMemoriaNodo, oMemoriaNodo.MiRepositorioNodo.NodosHijo, oMemoriaNodo.MiRepositorioNodo, oMemoriaNodo.Nivel + 1, oMemoriaNodo.MiRepositorioNodo.NivelDeRepositorio + 1, inumnodos, WF_.Rep.Nivel2Expand, False, Nothing, Nothing, False)

            For Each subElemento As _Apunte.cRepositorioElemento In oElementoPadre.ElementosHijos.InnerCollection

                ' The key is turned into pipe form before IdNodoXClave; e.g. "E7:N3:T1" becomes
                ' "E7|N3|T1".
                Dim coleccion As Collection = subElemento.CargarNodosDelRepositorio(Tados_Hijos, _Apunte.cRespositorioNodo.IdNodoXClave(IdItem.Replace(":", "|")), oMemoriaNodo.MiRepositorioNodo)

                ' Only child elements that yield nodes mark the result as drawn; if none do, the
                ' markup already built for the parent element is dropped and an empty string is
                ' returned.
                If coleccion.Count > 0 Then

                    Pintado = True

                    constructorArbol.ConstruirArbol_(subElemento, oMemoriaNodo, coleccion, oMemoriaNodo.MiRepositorioNodo, _
                                                            oMemoriaNodo.Nivel + 1, _
                                                            oMemoriaNodo.MiRepositorioNodo.NivelDeRepositorio + 1, _
                                                            inumnodos, WF_.Rep.Nivel2Expand, False, Nothing, Nothing, False)

                    ' The page object is written back to session after each addition, so the tree
                    ' state changed here is kept for later calls.
                    Context.Session(NBPagSession) = WF_

                End If

            Next

            If Pintado Then
                Return constructorArbol.ToString
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Loads the session-wide common area into pCom and reopens its connection. Returns False with
    ''' "end session" in Mensaje when the common area is missing, or with the exception text when
    ''' reopening fails.
    ''' </summary>
    Protected Function getCComun(ByRef Mensaje As String) As Boolean
        Try
            pCom = Session("VariablesGlobales")
            If pCom Is Nothing Then
                Mensaje = "end session"
                getCComun = False
            Else
                pCom.Reabrir()
                getCComun = True
            End If
        Catch ex As Exception
            Mensaje = ex.Message
            getCComun = False
        End Try
    End Function

    ''' <summary>
    ''' Checks an async call by reading idvsesion, nombrecontrol, nombreform and idregistro from the
    ''' posted form, in that order, then resolving the page and form from session. Returns an empty
    ''' string on success, or else the first error text translated through GetWord. AuxCom, AxP and
    ''' F are filled in as each check passes, so after a failure they can be partly set.
    ''' </summary>
    Private Function ComprobarDatosLLamada(ByRef AuxCom As cComunArea, ByRef AxP As cAuxPage_, ByRef BD As cbasedatos, ByRef F As cCatalogFormulario) As String

        AuxCom = CType(Context.Session("VariablesGlobales"), cComunArea)

        If AuxCom Is Nothing Then

            Return cUtilCadena.AddError("¬No fue posible realizar la conexión")

        End If

        Dim idvsesionaux As String = Context.Request.Form("idvsesion")

        If IsNull(idvsesionaux) Then
            Return AuxCom.GetWord("¬Error: Variable de sesión no válida")
        End If
        Dim nbcontrol As String = Context.Request.Form("nombrecontrol")

        If IsNull(nbcontrol) Then ' Nombre campo no válido
            Return AuxCom.GetWord("¬Error: Control no válido")
        End If

        Dim nbform As String = Context.Request.Form("nombreform")

        If IsNull(nbform) Then ' Nombre del formulario no encontrado
            Return AuxCom.GetWord("¬Error: Formulario no encontrado")
        End If


        Dim idvalueform As String = Context.Request.Form("idregistro")
        If IsNull(idvalueform) Then ' Identificador de registro no válido
            Return AuxCom.GetWord("¬Error: Identificador no válido")
        End If


        AxP = CType(Context.Session(idvsesionaux), cAuxPage_)
        If AxP Is Nothing Then Return AuxCom.GetWord("¬Error: Variable de sesión no válida")

        F = AxP.Formulario
        If F Is Nothing Then Return AuxCom.GetWord("¬Error: No se encuentra el formulario base")

        ' F is replaced by the sub-form that matches the posted name and record id, so the caller
        ' receives that specific form instead of the page's base form.
        F = F.BuscarFormulario(nbform, idvalueform)
        If F Is Nothing Then Return AuxCom.GetWord("¬Error: Formulario no encontrado")

        Return String.Empty

    End Function

    'Recoge los valores del formulario que le llegan
    'ListaCamposXML
    Private Function ActualizarDatosProcesoForm(ByRef F As cCatalogFormulario, ByVal ListaCamposXML As System.Xml.XmlNode) As Boolean

        Dim Todo_bien As Boolean = True


        Dim nodo_campoform As System.Xml.XmlNode
        Dim StrIDatributo As String
        Dim StrValor As String
        Dim cp As cCatalogProcesoCampo

        ' Each child node carries an id and a valor attribute; ids missing from the form's fields
        ' are skipped, and matching fields get the raw string as their process value.
        For Each nodo_campoform In ListaCamposXML
            StrIDatributo = strAttribute(nodo_campoform, "id", "")
            StrValor = strAttribute(nodo_campoform, "valor")

            If F.CamposFormulario.Contains(StrIDatributo) Then
                cp = F.CamposFormulario.Item(StrIDatributo)
                cp.MiDatoProceso.ObjValor = StrValor
            End If
        Next nodo_campoform

        Return True
    End Function


    ''' <summary>
    ''' Resolves the page and form from the given identifiers and then loads the posted form XML
    ''' into the resolved form. The database comes from the base form's own common area, not the
    ''' session's, and takes the session connection's debug flag before it is reopened.
    ''' </summary>
    Private Function RecuperarInfoEjecucionAsincrona(ByRef AuxCom As cComunArea, ByRef F As cCatalogFormulario, ByRef BD As cbasedatos, ByVal aXmlForm As System.Xml.XmlNode, ByVal idvsesion As String, ByVal nbform As String, ByVal idvalueform As String) As String


        If AuxCom Is Nothing Then

            Return cUtilCadena.AddError("end session")

        End If


        Dim perDaux As cAuxPage_
        perDaux = CType(Context.Session(idvsesion), cAuxPage_)
        If perDaux Is Nothing Then Return cUtilCadena.AddError("end session")

        F = perDaux.Formulario
        If F Is Nothing Then Return AuxCom.GetWord("¬Error: No se encuentra el formulario base")


        Dim AuxCom2 As cComunArea
        AuxCom2 = CType(F, cClaseBaseConCCom).MiCom
        BD = AuxCom2.BaseDatos
        BD.debug = AuxCom.BaseDatos.debug
        BD.ReAbrir()

        F = F.BuscarFormulario(nbform, idvalueform, , True)
        ' Error texts from here on append the requested form name in brackets, so the message
        ' identifies which form failed.
        If F Is Nothing Then Return AuxCom2.GetWord("¬Error: Formulario no encontrado") & " [" & nbform & "]"

        If Not F.CargarDatosDelformularioXXML__(aXmlForm, Nothing) Then
            Return AuxCom2.GetWord("¬Error: No se pudo cargar la información del formulario") & " [" & nbform & "]"
        End If

        Return String.Empty


    End Function

    ''' <summary>
    ''' Closing ignores a null connection; the parameterless and common-area overloads both end here
    ''' and close only the database connection.
    ''' </summary>
    Public Sub Cerrar(ByVal ABD As cbasedatos)

        If ABD Is Nothing Then Return

        ABD.Cerrar()

    End Sub

    Public Sub Cerrar()


        ' Passes cCom to the common-area overload, which closes that area's database connection.
        Cerrar(cCom)

    End Sub

    Public Sub Cerrar(ByVal ACOM As cComunArea)


        If ACOM Is Nothing Then Return


        Cerrar(ACOM.BaseDatos)

    End Sub

    Public Function AjxTrataError(ByVal ccom As _Apunte.cComunArea, ByVal mensaje As String, ByVal omitirexception As Boolean) As String
        Dim res As String = String.Empty

        Return res
    End Function

    Public Function AjxTrataError(ByVal ccom As _Apunte.cComunArea, ByVal ex As Exception, ByVal omitirexception As Boolean) As String

        Dim res As String = String.Empty

        Return res

    End Function

#End Region


End Class

Public Class cAuxOpciones

End Class
