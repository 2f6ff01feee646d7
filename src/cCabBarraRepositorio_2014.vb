' Builds the server-side HTML control tree for a tabbed header menu: nested ul/li/anchor elements
' styled for Bootstrap-style dropdowns and, for flagged top-level entries, a multi-column panel.
' generarHtmlMenu_ renders one level of entries into the parent control it is given and calls
' itself with Nivel + 1 for each entry's children, or hands a top-level entry to
' generarHtmlMenuExposicion. That method lays the entry's child groups out in grid columns and
' passes each item to generarHtmlMenuExposicion_Recursivo. All three methods read the inherited
' MiCom, pPag and pIdInfoTocado. Each one reports exceptions through TrataErrorSTATIC instead of
' rethrowing, so a failure keeps the controls added up to that point.
Imports _Apunte.cAppIco
Imports _Comunes.cUtilCadena
Imports _Apunte.cClaseBase
Imports _Apunte.cComunArea

''' <summary>
''' Reuses the inherited header bar, overriding only the menu rendering and adding the exposition
''' panel builders.
''' </summary>
Public Class cCabBarraRepositorio_2014
    Inherits cCabBarraRepositorio_clasica

    ''' <summary>
    ''' Passes all four arguments unchanged to the base constructor and sets no state of its own.
    ''' </summary>
    Sub New(ByVal aCom As _Apunte.cComunArea, ByVal aPag As System.Web.UI.Page, ByVal aIdInfoTocado As String, ByVal IdDeLaCabecera As String)
        MyBase.New(aCom, aPag, aIdInfoTocado, IdDeLaCabecera)


    End Sub

    ''' <summary>
    ''' At level 0 the entries are split into several ul rows of numEntradasPorFilaMenu each; at
    ''' deeper levels they all go into one dropdown-menu ul. The incoming numEntradasPorFilaMenu is
    ''' overwritten at level 0 and is not read at any other level.
    ''' </summary>
    Public Overrides Sub generarHtmlMenu_(ByVal Id As String, ByVal TabSeleccionado As String, ByVal entradasMenu As List(Of WUCBarraPrincipal3_Tab), ByRef controlPadre As System.Web.UI.HtmlControls.HtmlGenericControl, ByVal Nivel As Integer, ByVal numEntradasPorFilaMenu As Integer)

        Try
            ' An empty list adds nothing, so a parent with no children never gets an empty ul.
            If entradasMenu.Count = 0 Then Exit Sub
            Dim ulMenu As System.Web.UI.HtmlControls.HtmlGenericControl = Nothing
            Dim liHijoMenu As System.Web.UI.HtmlControls.HtmlGenericControl = Nothing
            Dim EsMenuPrincipal As Boolean = Nivel = 0
            Dim LongistudNombreCaracteresMaxima As Integer = 0

            If (EsMenuPrincipal) Then
                If MiCom.Habilitado("CONFIG_CABECERATAB_DIVIDIR") Then
                    ' The configured value, defaulting to 10, sets the row size. For example, 23
                    ' entries with a value of 10 give the rows menuPrincipal1, 2 and 3, holding
                    ' 10, 10 and 3 entries.
                    numEntradasPorFilaMenu = CInt(MiCom.Get_ConfigValue2DoubleValue("CONFIG_CABECERATAB_DIVIDIR", 10))
                Else
                    ' Without division, n Mod Count is zero only at n = 0, so every entry shares a
                    ' single row.
                    numEntradasPorFilaMenu = entradasMenu.Count
                End If
            Else
                ' Submenus create their ul before the loop, and it is attached only when a parent
                ' control exists.
                ulMenu = New System.Web.UI.HtmlControls.HtmlGenericControl("ul")
                ulMenu.Attributes("class") = "dropdown-menu "
                ulMenu.Attributes("role") = "menu"
                If Not controlPadre Is Nothing Then
                    controlPadre.Controls.Add(ulMenu)

                End If
                ' The longest text length drives the min-width that is set later on both the
                ' anchor and the li.
                For i As Integer = 0 To entradasMenu.Count - 1
                    If entradasMenu(i).Texto.Length > LongistudNombreCaracteresMaxima Then
                        LongistudNombreCaracteresMaxima = entradasMenu(i).Texto.Length
                    End If
                Next
            End If


            For n As Integer = 0 To entradasMenu.Count - 1

                ' A new row starts at n = 0, k, 2k and so on. At level 0 ulMenu is still Nothing
                ' until this point, so the n = 0 case must create it before an li is added to it.
                If EsMenuPrincipal AndAlso n Mod numEntradasPorFilaMenu = 0 Then
                    ulMenu = New System.Web.UI.HtmlControls.HtmlGenericControl("ul")
                    ' Row IDs are 1-based: n \ k + 1.
                    ulMenu.ID = "menuPrincipal" & (n \ numEntradasPorFilaMenu + 1).ToString
                    ulMenu.Attributes.Add("class", " NO_nav NO_navbar-nav PWCabeceraPrincipal_GrupoDeRepositorios ")
                    If controlPadre Is Nothing Then

                    End If
                    controlPadre.Controls.Add(ulMenu)
                End If

                'li
                liHijoMenu = New System.Web.UI.HtmlControls.HtmlGenericControl("li")
                ' The li ID is derived from the entry Key, and SCREXPOSITOR finds the matching
                ' panel by swapping '_cB_' for '_DDMn_' in it.
                liHijoMenu.ID = "cB_" & entradasMenu(n).Key
                ulMenu.Controls.Add(liHijoMenu)

                'Anchor
                Dim anc As New System.Web.UI.HtmlControls.HtmlAnchor
                anc.HRef = "#"
                anc.Attributes("role") = "menuitem"
                liHijoMenu.Controls.Add(anc)

                'Imagen
                Dim img As New System.Web.UI.HtmlControls.HtmlImage

                'Texto
                Dim lit As New System.Web.UI.WebControls.Literal

                'tocado
                If entradasMenu(n).Key = TabSeleccionado Then
                    ' The selected tab gets the active class and no onclick handler.
                    liHijoMenu.Attributes("class") = "btn-menu-active "
                ElseIf entradasMenu(n).EsAccion Then
                    ' Action entries run their OnClick unchanged.
                    anc.Attributes("onclick") = entradasMenu(n).OnClick
                Else
                    ' The Or evaluates both operands. When either the tracked id or OnClick is
                    ' empty, the handler is simply wrapped between the wait-screen show and hide
                    ' calls; the "javascript:" prefix is stripped so the code can be embedded.
                    ' Otherwise the handler is passed as a quoted string to
                    ' ConfirmarCambiosAntesDeEjecutarXEval, together with the translated
                    ' lost-changes message and the Accept and Cancel labels.
                    If _Comunes.cUtilCadena.IsNull(pIdInfoTocado) Or _Comunes.cUtilCadena.IsNull(entradasMenu(n).OnClick) Then
                        anc.Attributes("onclick") = "javascript:ShowPantallaEnEspera(); " & _
                                               entradasMenu(n).OnClick.Replace("javascript:", "") & "; HidePantallaEnEspera();"

                    Else
                        anc.Attributes("onclick") = "javascript:ConfirmarCambiosAntesDeEjecutarXEval(" & _Comunes.cUtilCadena.Str2JavascriptParametro(pIdInfoTocado, "'") & "," _
                                                     & _Comunes.cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Si sale sin grabar los cambios se perderán"), "'") & "," & "null" & "," _
                                                     & _Comunes.cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Aceptar"), "'") & "," _
                                                     & _Comunes.cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Cancelar"), "'") & "," & "'confirm'" & "," _
                                                     & _Comunes.cUtilCadena.Str2JavascriptParametro((entradasMenu(n).OnClick.Replace("javascript:", "")), "'") & "," _
                                                     & "null" & ",true ); "
                    End If
                End If

                'class CSS
                liHijoMenu.Attributes("class") += " " & entradasMenu(n).cssClass

                If Not EsMenuPrincipal Then
                    ' The width is the longest text length divided by 1.8, rounded to 2 decimals.
                    ' The comma is replaced by a dot so that cultures using a decimal comma still
                    ' produce valid CSS. For example, 18 characters give 10em and 20 give 11.11em.
                    anc.Style("min-width") = System.Math.Round(LongistudNombreCaracteresMaxima / 1.8D, 2).ToString.Replace(","c, "."c) & "em"
                End If

                Dim icoId As String = String.Empty
                Dim txtFinal As String = String.Empty
                ' Splits the entry text into an icon id and a display text through its ByRef
                ' arguments.
                _Apunte.cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, entradasMenu(n).Texto, icoId, txtFinal)
                'Sustituimos todos los caracteres especiales de iconos por cadena vacía en el caso de tooltip y de este modo se 
                '    pinta el icono en vez de el caracter especial.
                Dim txtFinalTooltip As String = _Apunte.cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, entradasMenu(n).Tooltip)

                ' There are three layouts: icon only, icon plus text, and text only. The btn-menu
                ' classes are appended only at level 0.
                If IsNull(txtFinal) And Not IsNull(icoId) Then
                    liHijoMenu.Attributes("class") &= IIf(Nivel = 0, " btn-menu btn-menu-ico", "")
                    anc.Controls.Add(img)
                    img.Src = _Apunte.cAppIco.urlIcoXId_html(icoId, MiCom)
                    If IsNull(txtFinalTooltip) Then
                        ' txtFinal is empty in this branch, so without a tooltip the title ends up
                        ' empty.
                        liHijoMenu.Attributes("title") = txtFinal
                    Else
                        liHijoMenu.Attributes("title") = txtFinalTooltip
                    End If


                ElseIf Not IsNull(txtFinal) And Not IsNull(icoId) Then
                    liHijoMenu.Attributes("class") &= IIf(Nivel = 0, " btn-menu btn-menu-icotexto", "")

                    anc.Controls.Add(img)
                    anc.Controls.Add(lit)
                    img.Src = _Apunte.cAppIco.urlIcoXId_html(icoId, MiCom)
                    If Not IsNull(txtFinalTooltip) Then
                        liHijoMenu.Attributes("title") = txtFinalTooltip
                    End If

                Else
                    anc.Controls.Add(lit)
                    If Nivel <= 0 Then
                        liHijoMenu.Attributes("class") &= IIf(Nivel = 0, " btn-menu", "")
                    Else
                        ' At deeper levels, text-only items are indented by 30px in place of
                        ' receiving a button class.
                        anc.Style("padding-left") = "30px"
                    End If
                    If Not IsNull(txtFinalTooltip) Then
                        liHijoMenu.Attributes("title") = txtFinalTooltip
                    End If
                End If
                ' Entries with children get their tooltip above the item; all others get it below.
                cUtilMisc.faux_Format_tooltip(pPag, liHijoMenu, IIf(entradasMenu(n).HijosCount > 0, cUtilMisc.TooltipPosition.top, cUtilMisc.TooltipPosition.bottom), Id)

                If Not EsMenuPrincipal Then
                    liHijoMenu.Style("min-width") = System.Math.Round(LongistudNombreCaracteresMaxima / 1.8D, 2).ToString.Replace(","c, "."c) & "em"
                End If


                ' The literal was already added to the anchor; its text is set here and is still
                ' rendered, because rendering happens later.
                lit.Text = txtFinal

                'subelemento del menu => dentor.
                If entradasMenu(n).HijosCount > 0 Then
                    ' Entries with children become dropdown toggles.
                    anc.Attributes("class") += " dropdown-toggle"
                    anc.Attributes("data-toggle") = "dropdown"
                    anc.Attributes("data-display") = "static"

                    ' An icon-only toggle gets a non-breaking-space span after its image.
                    If IsNull(lit.Text) Then
                        Dim lsp As New System.Web.UI.HtmlControls.HtmlGenericControl("span")
                        lsp.InnerHtml = "&nbsp;"
                        anc.Controls.Add(lsp)
                    End If
                    ' An empty trailing span is added to each toggle and hidden at level 0.
                    Dim spn As New System.Web.UI.HtmlControls.HtmlGenericControl("span")
                    If Nivel = 0 Then
                        spn.Style("display") = "none"
                    End If
                    ' Level 1 marks its ul as multi-level. Deeper levels add dropdown-menu to
                    ' their ul again, and every li below level 0 becomes a dropdown-submenu.
                    If Nivel = 1 Then
                        ulMenu.Attributes("class") += " multi-level"
                        liHijoMenu.Attributes("class") += " dropdown-submenu"
                    End If
                    If Nivel > 1 Then
                        ulMenu.Attributes("class") += " dropdown-menu"
                        liHijoMenu.Attributes("class") += " dropdown-submenu"
                    End If
                    anc.Controls.Add(spn)

                    ' CInt(Exposicion) And a Boolean is a bitwise And, because True converts to
                    ' -1. It is therefore non-zero, and the branch is taken, exactly when
                    ' Exposicion is non-zero at level 0. Every other case recurses; the 10 passed
                    ' there is ignored below level 0.
                    If CInt(entradasMenu(n).Exposicion) And (EsMenuPrincipal) Then
                        generarHtmlMenuExposicion(Id, TabSeleccionado, entradasMenu(n), liHijoMenu)
                    Else
                        generarHtmlMenu_(Id, TabSeleccionado, entradasMenu(n).HijosEnTodosLosGrupos, liHijoMenu, Nivel + 1, 10)
                    End If

                End If
            Next
        Catch ex As Exception
            ' The error is logged and the menu keeps whatever controls were built before it.
            TrataErrorSTATIC(ex, MiCom, "generarHtmlMenu_")
        End Try
    End Sub
    ''' <summary>
    ''' This jQuery handler runs when the li's dropdown is shown. It clears any float class on the
    ''' panel, then chooses floatCenter when half the panel fits on both sides of the li's centre,
    ''' floatLeft when the li's right edge is at least the panel width, and floatRight otherwise.
    ''' For example, an li with offsetLeft 100 and width 80 gives limit 140; a panel 400 wide gives
    ''' expoW 200, which fails the centre test, and 180 &lt; 400 gives floatRight.
    ''' </summary>
    Private Const SCREXPOSITOR As String = "$('#[SUSTITUIRXID]').on('shown.bs.dropdown', function () {  var x= document.getElementById(this.id.replace('_cB_','_DDMn_'));  var limit = (this.offsetLeft + (this.offsetWidth/2)) ;  var expoW = x.offsetWidth/2;  var ScrW = $(window).width();  x.className=x.className.replace('floatLeft','').replace('floatRight','').replace('floatCenter',''); " & _
                                                                   " if ((ScrW-limit) > expoW && limit > expoW ) { x.className=x.className + ' floatCenter ' ;  }" & _
                                                                   " else if ((this.offsetLeft + this.offsetWidth) >= x.offsetWidth ) { x.className=x.className + ' floatLeft ' ;  }" & _
                                                                   " else { x.className=x.className + ' floatRight ' ;  } " & _
                                                             "})"

    ''' <summary>
    ''' Builds the panel for one entry's grouped children, with one grid column per group.
    ''' </summary>
    Public Sub generarHtmlMenuExposicion(ByVal Id As String, ByVal TabSeleccionado As String, ByVal entradaMenu As WUCBarraPrincipal3_Tab, ByRef controlPadre As System.Web.UI.HtmlControls.HtmlGenericControl)

        Try
            Dim gruposHijos As SortedList(Of Integer, List(Of WUCBarraPrincipal3_Tab)) = entradaMenu.GrupoSDeHijos
            Dim numColumnas As Integer = gruposHijos.Count
            ' An entry with no groups gets no panel.
            If numColumnas <= 0 Then Exit Sub

            ' The cap of 6 applies only to the CSS class and the column widths; more groups still
            ' get a column each.
            If numColumnas > 6 Then numColumnas = 6
            Dim divcontenedor As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            Dim divcontenedorRow As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            controlPadre.Controls.Add(divcontenedor)
            divcontenedor.Controls.Add(divcontenedorRow)

            divcontenedor.Attributes("class") = " dropdown-menu PWMenuExposicion col" & numColumnas.ToString & " floatCenter "
            divcontenedor.ID = "DDMn_" & entradaMenu.Key
            divcontenedorRow.Attributes("class") = " row "
            ' The selector combines Id and the li's server ID, expecting the rendered li id to
            ' have that form.
            controlPadre.Controls.Add(cUtilMisc.fAux_Script(SCREXPOSITOR.Replace("[SUSTITUIRXID]", Id & "_" & controlPadre.ID)))
            ' "/" divides as floating point, and the result is rounded when assigned to an
            ' Integer: 1 to 12, 2 to 6, 3 to 4, 4 to 3, 5 gives 2.4 and so 2, and 6 gives 2. This
            ' means case 2 below covers both 5 and 6 columns.
            Dim numColsGrande As Integer = 12 / numColumnas
            Dim numColsMediano As Integer = 0
            Dim numColsPequeno As Integer = 0
            Dim numColsXS As Integer = 12                       'siempre 12.
            Select Case numColsGrande
                Case 12 : numColsMediano = 12 : numColsPequeno = 12
                Case 6 : numColsMediano = 6 : numColsPequeno = 6
                Case 4 : numColsMediano = 4 : numColsPequeno = 12
                Case 3 : numColsMediano = 3 : numColsPequeno = 6
                Case 2 : numColsMediano = 4 : numColsPequeno = 6
            End Select

            ' SortedList keys come out in ascending order, so the groups appear in key order.
            For Each itemkey As Integer In gruposHijos.Keys

                Dim divColumna As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                divcontenedorRow.Controls.Add(divColumna)
                divColumna.Attributes("class") = " col-lg-" & numColsGrande & " col-md-" & numColsMediano & " col-sm-" & numColsPequeno & " col-xs-" & numColsXS & " "

                For Each item As WUCBarraPrincipal3_Tab In gruposHijos.Item(itemkey)

                    ' Each item's own Key is used as the Id for its tooltip.
                    generarHtmlMenuExposicion_Recursivo(item.Key, TabSeleccionado, item, divColumna)

                Next
            Next
        Catch ex As Exception
            TrataErrorSTATIC(ex, MiCom, "generarHtmlMenuExposicion")
        End Try
    End Sub

    ''' <summary>
    ''' A leaf becomes a clickable item. An entry with children becomes a group header, and all its
    ''' descendants are then added to the same column, flattened in group-key order.
    ''' </summary>
    Public Sub generarHtmlMenuExposicion_Recursivo(ByVal Id As String, ByVal TabSeleccionado As String, ByVal entradaMenu As WUCBarraPrincipal3_Tab, ByRef controlPadre As System.Web.UI.HtmlControls.HtmlGenericControl)
        Try


            If entradaMenu.HijosEnTodosLosGrupos.Count = 0 Then

                ' Despite its name, this element is a div.
                Dim liMenuItem As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                Dim divTitulo As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                Dim divDescripcion As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                Dim txtIcoId As String = String.Empty
                Dim txtFinal As String = String.Empty
                _Apunte.cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, entradaMenu.Texto, txtIcoId, txtFinal)

                liMenuItem.Controls.Add(divTitulo)
                liMenuItem.Attributes("class") = " PWExpoItem " & entradaMenu.cssClass

                divTitulo.InnerText = txtFinal
                divTitulo.Attributes("class") = " PWExpoItemTitulo "

                ' The image is shown as a CSS background, using urlIcoXId in place of the _html
                ' variant used for menu icons.
                If Not IsNull(entradaMenu.Imagen) Then
                    liMenuItem.Attributes("class") += " conImagen "
                    liMenuItem.Style.Add("background-image", "url('" & _Apunte.cAppIco.urlIcoXId(entradaMenu.Imagen, MiCom) & "')")
                End If
                ' A tooltip is shown only when there is no description; otherwise the description
                ' appears as a text line.
                If IsNull(entradaMenu.Descripcion) Then
                    If Not IsNull(entradaMenu.Tooltip) Then
                        cUtilMisc.faux_set_tooltip(pPag, liMenuItem, MiCom.GetWord(entradaMenu.Tooltip), cUtilMisc.TooltipPosition.top, Id)
                    End If
                Else
                    liMenuItem.Controls.Add(divDescripcion)
                    divDescripcion.Attributes("class") = " PWExpoItemDescripcion "
                    divDescripcion.InnerText = MiCom.GetWord(entradaMenu.Descripcion)
                End If
                controlPadre.Controls.Add(liMenuItem)

                ' The selected item gets no handler; any other item with an OnClick becomes
                ' clickable and is wrapped in the wait-screen calls.
                If entradaMenu.Key = TabSeleccionado Then
                    liMenuItem.Attributes("class") += " selected "
                ElseIf Not IsNull(entradaMenu.OnClick) Then
                    liMenuItem.Attributes("class") += " active "
                    liMenuItem.Attributes("onclick") = "javascript:ShowPantallaEnEspera(); " & entradaMenu.OnClick.Replace("javascript:", "") & "; HidePantallaEnEspera();"
                End If

            Else
                ' The group header gets its selected, active and tooltip treatment the same way as
                ' a leaf.
                Dim divtitulo As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                divtitulo.Attributes("class") = " PWExpoGrupo "
                controlPadre.Controls.Add(divtitulo)
                Dim lit As New System.Web.UI.WebControls.Literal
                lit.Text = _Apunte.cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, entradaMenu.Texto)
                divtitulo.Controls.Add(lit)
                'tocado
                If entradaMenu.Key = TabSeleccionado Then
                    divtitulo.Attributes("class") += " selected "
                ElseIf Not IsNull(entradaMenu.OnClick) Then
                    divtitulo.Attributes("class") += " active "
                    divtitulo.Attributes("onclick") = "javascript:ShowPantallaEnEspera(); " & entradaMenu.OnClick.Replace("javascript:", "") & "; HidePantallaEnEspera();"
                End If
                If Not IsNull(entradaMenu.Tooltip) Then
                    cUtilMisc.faux_set_tooltip(pPag, divtitulo, MiCom.GetWord(entradaMenu.Tooltip), cUtilMisc.TooltipPosition.top, Id)
                End If
                For Each itemkey As Integer In entradaMenu.GrupoSDeHijos.Keys
                    For Each item As WUCBarraPrincipal3_Tab In entradaMenu.GrupoSDeHijos.Item(itemkey)
                        ' Children are added to controlPadre, not to the header, so nested groups
                        ' render as one flat list under their headers.
                        generarHtmlMenuExposicion_Recursivo(item.Key, TabSeleccionado, item, controlPadre)
                    Next
                Next
            End If


        Catch ex As Exception
            ' The error is logged, and the items added to the column so far remain.
            TrataErrorSTATIC(ex, MiCom, "generarHtmlMenuExposicion_Recursivo")
        End Try
    End Sub

End Class
