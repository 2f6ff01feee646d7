' Builds the HTML and client script for a collapsible repository tree in one StringBuilder. The
' parameterized constructor seeds the buffer with two script blocks. DesplegarItem toggles the
' PWArbolOculto class on a list item and posts the change to the DesplegarRepositorioItem service.
' The selection functions route clicks through a hidden field and button, and ask for confirmation
' first while the save button is visible. ConstruirNodoPadre and the recursive ConstruirArbol_
' then append nested ul/li markup and record per-node text, icon and expansion in the aArbol node
' memory. ToString returns the accumulated text.
Imports Microsoft.VisualBasic
Imports System.Web.HttpUtility


Public Class cContructorDeArbolParaRepositorio

    ''' <summary>
    ''' Every Appen and Construir call appends here, so the order of the calls is the order of the
    ''' output.
    ''' </summary>
    Private Str As New System.Text.StringBuilder

    ''' <summary>
    ''' The AJAX snippet is spliced into both branches, so the server is told about both expanding
    ''' and collapsing, with expand set to true or false. After an expand, a truthy Result replaces
    ''' the item's inner HTML. The search for ' PWArbolOculto ' includes the surrounding spaces,
    ''' which is why ConstruirArbol_ pads that class with spaces.
    ''' </summary>
    Const FuncionDesplegar As String = "<script> function DesplegarItem(rep) {  " & vbCrLf & _
                                        " if(rep.parentNode) {  " & vbCrLf & _
                                        "    if(rep.parentNode.className.indexOf(' PWArbolOculto ') >=0) { " & vbCrLf & _
                                        "       rep.parentNode.className=rep.parentNode.className.replace(' PWArbolOculto ',''); " & vbCrLf & _
                                        "       rep.parentNode.className=rep.parentNode.className.replace('  ',' '); " & vbCrLf & _
                                        "       var Result; var expand = true;" & vbCrLf & "      " & ajxFuncionDesplegar & vbCrLf & _
                                        "       if (Result) { rep.parentNode.innerHTML=Result; } " & vbCrLf & _
                                        "    }      else {  rep.parentNode.className = rep.parentNode.className +'  PWArbolOculto '; " & vbCrLf & _
                                        "           var expand = false; " & vbCrLf & ajxFuncionDesplegar & vbCrLf & _
                                        "    } " & vbCrLf & _
                                        " } } </script>" & vbCrLf

    ''' <summary>
    ''' With async:false the success callback sets Result before DesplegarItem tests it. The JSON
    ''' body carries the repository, the page-session name, the li id and the expand flag.
    ''' </summary>
    Const ajxFuncionDesplegar As String = "var ParamAux = {IdRepositorio:'[SUSTITUIRXREPOSITORIO]',NBPagSession:'[SUSTITUIRXNBPAGESESSION]',IdItem:rep.parentNode.id,Expandir:expand};" & vbCrLf & _
                                          "var ParamJson = JSON.stringify(ParamAux);" & vbCrLf & _
                                          "$.ajax({ " & vbCrLf & _
                                          "      type:""POST"", " & vbCrLf & _
                                          "      url:cUtilUrlPathName + ""/ws/ajxtool.asmx/DesplegarRepositorioItem""," & vbCrLf & _
                                          "      contentType:""application/json; charset=utf-8"", " & vbCrLf & _
                                          "      data:ParamJson," & vbCrLf & _
                                          "      async:false," & vbCrLf & _
                                          "      //timeout:15000," & vbCrLf & _
                                          "      dataType:""json""," & vbCrLf & _
                                          "      success:function(res) { Result=Resd(res); }," & vbCrLf & _
                                          "      error:function(xhr) { TrataErrAjax('AJ400',xhr); /*alert('Error en ajax [DesplegarRepositorioItem]:' + xhr.status + ' ' + xhr.responseText);*/ } " & vbCrLf & _
                                          " });" & vbCrLf

    ''' <summary>
    ''' If the clicked item's id differs from HiddenSelected, the item is selected through
    ''' HiddenSelectorCheckNdClick; clicking the already-selected item toggles it instead. While
    ''' BarraPrincipal_guardar is displayed and the confirm function exists, the hidden click runs
    ''' only through the confirmation's eval string.
    ''' </summary>
    Const FuncionSeleccionar As String = "<script>  function SeleccionarItemXPN(PN) {      currentSelecteD=document.getElementById('HiddenSelected');      if (PN.id != currentSelecteD.value) { HiddenSelectorCheckNdClick(PN.id); }      else { DesplegarItem(PN.firstChild); }   } " & vbCrLf & _
                                         " function SeleccionarItem(rep){ if(rep.parentNode) { SeleccionarItemXPN(rep.parentNode); } } " & vbCrLf & _
                                         " function SeleccionarItemXMgP(IdElem){ var aPN=document.getElementById(IdElem); if(aPN) {SeleccionarItemXPN(aPN);} }" & vbCrLf & _
                                         " function HiddenSelectorClick(PNid){ document.getElementById('HiddenSelected').value=PNid; document.getElementById('HiddenSelector').click(); }" & vbCrLf & _
                                         " function HiddenSelectorCheckNdClick(PNid){ " & vbCrLf & _
                                             "       var BtnG=document.getElementById('BarraPrincipal_guardar'); " & vbCrLf & _
                                             "       if(BtnG) if(BtnG.style.display != 'none') { " & vbCrLf & _
                                             "           if(ConfirmarCambiosAntesDeEjecutarXEval) {" & vbCrLf & _
                                             "              ConfirmarCambiosAntesDeEjecutarXEval('INFO_Tocado', [SUSTITUIRXMENSAJE] , null, [SUSTITUIRXOK] , [SUSTITUIRXCANCEL], 'confirm' , 'HiddenSelectorClick(""' + PNid +'"")', null, false ); " & vbCrLf & _
                                             "              return;" & vbCrLf & _
                                             "           }" & vbCrLf & _
                                             "       }" & vbCrLf & _
                                             "       HiddenSelectorClick(PNid);" & vbCrLf & _
                                             "}" & vbCrLf & _
                                         " </script>"

    ''' <summary>
    ''' DesplegarItem acts on this span's parentNode, which is the li that contains it.
    ''' </summary>
    Const ContraerExpandir As String = "<span class='PWArbolIconoExpandir' onclick='javascript:DesplegarItem(this);'>&nbsp;</span>"

    ''' <summary>
    ''' The repository and session values are JavaScript-escaped but not quoted, because the
    ''' template already wraps them in single quotes. The selection template has no quotes around
    ''' the message, OK and Cancel placeholders.
    ''' </summary>
    Sub New(ByVal IdRepositorio As String, ByVal NbPagSession As String, ByVal aCom As _Apunte.cComunArea)
        Dim FuncExp As String = FuncionDesplegar.Replace("[SUSTITUIRXREPOSITORIO]", JavaScriptStringEncode(IdRepositorio))
        FuncExp = FuncExp.Replace("[SUSTITUIRXNBPAGESESSION]", JavaScriptStringEncode(NbPagSession))
        Dim FuncSel As String = FuncionSeleccionar.Replace("[SUSTITUIRXMENSAJE]", _Comunes.cUtilCadena.Str2JavascriptParametro(aCom.GetWord("¬Si sale sin grabar los cambios se perderán", Nothing), "'"))
        FuncSel = FuncSel.Replace("[SUSTITUIRXOK]", _Comunes.cUtilCadena.Str2JavascriptParametro(aCom.GetWord("¬Aceptar", Nothing), "'"))
        FuncSel = FuncSel.Replace("[SUSTITUIRXCANCEL]", _Comunes.cUtilCadena.Str2JavascriptParametro(aCom.GetWord("¬Cancelar", Nothing), "'"))
        ' Replaces the buffer from the field initializer, so the expand script comes first and the
        ' selection script follows it.
        Str = New System.Text.StringBuilder(FuncExp)
        Str.AppendLine(FuncSel)
    End Sub

    ''' <summary>
    ''' Starts an empty buffer that holds neither script block.
    ''' </summary>
    Sub New()
        Str = New System.Text.StringBuilder
    End Sub

    ''' <summary>
    ''' Appends the text verbatim as one line, with no encoding.
    ''' </summary>
    Sub Appen(ByVal cadena As String)
        Str.AppendLine(cadena)
    End Sub

    ''' <summary>
    ''' Emits the toggle span and title link for the root from aArbol's text and icon, then marks
    ''' aArbol as expanded. When the escaped icon URL is empty, both the PWTxtConIcono class and the
    ''' background style are left out.
    ''' </summary>
    Sub ConstruirNodoPadre(ByRef aRE As _Apunte.cRepositorioElemento, ByRef aArbol As cMemoriaNodoRepositorio)

        Dim Nivel2Expand As Integer
        Dim Nivel As Integer
        Dim NivelDeRepositorio As Integer
        Dim NR As _Apunte.cRespositorioNodo = aArbol.MiRepositorioNodo
        Nivel = aArbol.Nivel
        NivelDeRepositorio = NR.NivelDeRepositorio
        Dim mURLIcono As String = System.Uri.EscapeUriString(aArbol.URLIcono)
        Dim Texto As String = aArbol.Texto
        Dim Selected As Boolean = aArbol.Selectedted_

        Nivel2Expand = aRE.MiRepositorio.Nivel2Expand

        Dim sinSubelementos As Boolean = False
        If Not aRE Is Nothing And NR.NodosHijo.Count = 0 AndAlso aRE.ElementosHijos.CountEL > 0 Then sinSubelementos = True

        Str.Append("<span class='PWArbolIconoExpandir' onclick='javascript:DesplegarItem(this);'>&nbsp;</span>" &
                   "<a class=' PWArbolTitulo " & IIf(_Comunes.cUtilCadena.IsNull(mURLIcono), String.Empty, " PWTxtConIcono ") & "' " &
                   " onclick='javascript:SeleccionarItem(this);' " & IIf(_Comunes.cUtilCadena.IsNull(mURLIcono), String.Empty, " Style='background-image:url(" & mURLIcono & "); background-repeat:no-repeat; '") & ">")

        Str.AppendLine(Texto & "</a>")
        If Not (aArbol Is Nothing) Then
            aArbol.Expandido = True
        End If
    End Sub

    ''' <summary>
    ''' Appends one ul with one li per cRespositorioNodo in ContenidoEstructura. After its title,
    ''' each li can hold a div NPrOp plus key, which contains the node's own children at the same
    ''' repository level. It can also hold a div NOth plus key, which contains nodes loaded from the
    ''' child repository elements at NivelDeRepositorio + 1. Both go one Nivel deeper.
    ''' </summary>
    Sub ConstruirArbol_(ByRef aRE As _Apunte.cRepositorioElemento, ByRef aArbol As cMemoriaNodoRepositorio, _
                       ByRef ContenidoEstructura As Collection, ByRef NodoPadre As _Apunte.cRespositorioNodo, _
                       ByVal Nivel As Integer, ByVal NivelDeRepositorio As Integer, ByRef ContadorNodosAnteriores As Integer, ByVal Nivel2ExpandXDefecto As Integer, _
                       ByVal ForzarSeleccion As Boolean, ByVal ForzarSeleccionelemento As String, ByVal ForzarSeleccionValor As String, ByVal LlamadaRecursiva As Boolean)
        Str.Append("<ul>")

        Dim i, cont As Integer
        cont = ContadorNodosAnteriores
        i = 0

        ' The maximum characters per line is read from configuration, with a default of 100, and
        ' passed to the text preparer.
        Dim MAXRepositorioARBOL_MAXCHAR As Integer = aRE.MiCom.Get_ConfigValue2DoubleValue("CONFIG_REPOSITORIO_ARBOL_MAXCHAR_LINEA", 100)

        If ContenidoEstructura Is Nothing Then Exit Sub

        For Each Tnc As _Apunte.cRespositorioNodo In ContenidoEstructura
            Dim Expanded As Boolean = False
            ' By default, levels below Nivel2ExpandXDefecto start open. With a value of 2, levels
            ' 0 and 1 are shown and level 2 gets PWArbolOculto. A remembered Expandido value
            ' overrides this default below.
            If Nivel2ExpandXDefecto > Nivel Then Expanded = True


            ' Solo se añade si no existe, sino se machacaria el ExpandirNodo  
            Dim mViewElementoArbol As cMemoriaNodoRepositorio
            Dim Selected As Boolean


            Dim Texto As String = cUtilMisc.pAuxPreparaTextoArbol(Tnc.Descripcion, MAXRepositorioARBOL_MAXCHAR, IIf(aArbol.Expandido.HasValue, aArbol.Expandido, False))
            Dim URLIcono As String = String.Empty
            If Not String.IsNullOrEmpty(Tnc.IdIcono) Then URLIcono = _Apunte.cAppIco.UrlIcoXId_html(Tnc.IdIcono, aRE.MiCom)
            URLIcono = System.Uri.EscapeUriString(URLIcono)

            Dim sinSubelementos As Boolean = False
            ' A node with no children of its own still counts as expandable when the repository
            ' element has child elements, so it does not get PWArbolFinal.
            If Not aRE Is Nothing And Tnc.NodosHijo.Count = 0 AndAlso aRE.ElementosHijos.CountEL > 0 Then sinSubelementos = True

            mViewElementoArbol = Nothing
            ' Memory nodes are keyed by claveParaId and reused across renders, so their expansion
            ' and selection state survive while text and icon are refreshed. The Contains check
            ' keeps Collection.Add from receiving a duplicate key.
            If aArbol.chilNodes.Contains(Tnc.claveParaId) Then
                mViewElementoArbol = aArbol.chilNodes(Tnc.claveParaId)


                If mViewElementoArbol.Expandido.HasValue Then
                    Expanded = mViewElementoArbol.Expandido.Value
                End If

                mViewElementoArbol.Texto = Texto
                mViewElementoArbol.URLIcono = URLIcono
            Else
                mViewElementoArbol = New cMemoriaNodoRepositorio(Tnc, NodoPadre Is Nothing)
                mViewElementoArbol.Clave = Tnc.claveParaId
                mViewElementoArbol.Texto = Texto
                mViewElementoArbol.URLIcono = URLIcono
                mViewElementoArbol.ParentNode = aArbol
                aArbol.chilNodes.Add(mViewElementoArbol, mViewElementoArbol.Clave)
            End If
            Selected = mViewElementoArbol.Selectedted_

            ' A forced selection replaces the remembered one. The key is matched against the Like
            ' pattern element:*:value. For element "E1" and value "7", the key "E1:x:7" matches
            ' but "E1:x:70" does not.
            If ForzarSeleccion Then
                Selected = mViewElementoArbol.Clave Like ForzarSeleccionelemento & ":*:" & ForzarSeleccionValor
            End If

            ' The space padding around PWArbolOculto is what lets the client's indexOf('
            ' PWArbolOculto ') find it. Each li gets exactly one of PWArbolSeleccionado or
            ' PWArbolNoSeleccionado.
            Str.Append("<li id='" & Tnc.claveParaId & "' class='" _
                       & " PWArbolNivel" & Nivel.ToString & " " _
                       & IIf(Expanded, "", " PWArbolOculto  ") _
                       & " " & IIf(Tnc.NodosHijo.Count > 0 Or sinSubelementos, "", " PWArbolFinal ") _
                       & " " & " " _
                       & IIf(Selected, " PWArbolSeleccionado ", " PWArbolNoSeleccionado ") & " '>")

            Str.AppendLine(ContraerExpandir)

            ' The title text is inserted as HTML without encoding.
            Str.AppendLine("<a class=' PWArbolTitulo " & IIf(_Comunes.cUtilCadena.IsNull(URLIcono), String.Empty, " PWTxtConIcono ") & "' " _
                           & " onclick='javascript:SeleccionarItem(this);' " & IIf(_Comunes.cUtilCadena.IsNull(URLIcono), String.Empty, " Style='background-image:url(" & URLIcono & "); background-repeat:no-repeat; '") & ">")

            Str.AppendLine(Texto & "</a>")



            If Tnc.NodosHijo.Count > 0 Then
                Str.Append("<div id='NPrOp" & Tnc.claveParaId & "'>")
                ' The counter is passed as a literal 0, so the count the nested call writes back
                ' is discarded.
                ConstruirArbol_(aRE, mViewElementoArbol, Tnc.NodosHijo, Tnc, Nivel + 1, NivelDeRepositorio, 0, Nivel2ExpandXDefecto, ForzarSeleccion, ForzarSeleccionelemento, ForzarSeleccionValor, True)
                Str.Append("</div>")
            End If

            ' When Expandido is True, nodes are loaded under Tnc.Id. When Expandido was never set,
            ' they load only within the default expansion depth and use NodoPadre's Id, which is
            ' empty at the top level. When Expandido is False, the div is left empty.
            If Not aRE Is Nothing AndAlso aRE.ElementosHijos.CountEL > 0 Then

                Str.Append("<div id='NOth" & Tnc.claveParaId & "'>")

                If mViewElementoArbol.Expandido IsNot Nothing Then
                    If mViewElementoArbol.Expandido Then


                        ' The parent ids are split on '|' and passed to CargarNodosDelRepositorio
                        ' together with the current node.
                        Dim SubEstrucs2 As String() = mViewElementoArbol.Get_ListaIDsDeLosNodosPadre(True).Split("|"c)

                        Dim coll As Collection
                        Dim ContadorX As Integer = 0
                        For Each Tnc2 As _Apunte.cRepositorioElemento In aRE.ElementosHijos.InnerCollection

                            coll = Tnc2.CargarNodosDelRepositorio(SubEstrucs2, Tnc.Id, Tnc)

                            ConstruirArbol_(Tnc2, mViewElementoArbol, coll, Tnc, Nivel + 1, NivelDeRepositorio + 1, _
                                                 ContadorX, Nivel2ExpandXDefecto, ForzarSeleccion, ForzarSeleccionelemento, ForzarSeleccionValor, True)
                        Next

                    End If
                Else
                    If Nivel2ExpandXDefecto > Nivel Then
                        Dim SubEstrucs2 As String() = mViewElementoArbol.Get_ListaIDsDeLosNodosPadre(True).Split("|"c)

                        Dim coll As Collection
                        Dim NodoID As String
                        Dim ContadorX As Integer = 0
                        For Each Tnc2 As _Apunte.cRepositorioElemento In aRE.ElementosHijos.InnerCollection
                            NodoID = String.Empty
                            If Not NodoPadre Is Nothing Then NodoID = NodoPadre.Id

                            coll = Tnc2.CargarNodosDelRepositorio(SubEstrucs2, NodoID, Tnc)

                            ConstruirArbol_(Tnc2, mViewElementoArbol, coll, Tnc, Nivel + 1, NivelDeRepositorio + 1, _
                                                 ContadorX, Nivel2ExpandXDefecto, ForzarSeleccion, ForzarSeleccionelemento, ForzarSeleccionValor, True)
                        Next

                    End If
                End If
                Str.Append("</div>")
            End If


            Str.AppendLine("</li>")
            cont = cont + 1

        Next
        ' Returns through the ByRef argument the incoming count plus the number of li elements
        ' emitted here.
        ContadorNodosAnteriores = cont

        Str.AppendLine("</ul>")
    End Sub



    ''' <summary>
    ''' Does not clear the buffer, so a later call also includes anything appended since the earlier
    ''' one.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim aux As String = Str.ToString()

        Return aux

    End Function

End Class
