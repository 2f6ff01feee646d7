' Builds nested HTML menu markup (ul, li and span elements) from a tree of tab entries, and
' defines that tab entry type and a small serializable form record. The renderer walks a list of
' WUCBarraPrincipal3_Tab entries. Top-level entries are split into rows of ul elements inside a
' div. Any entry with children recurses into a nested ul placed under its own li. Children are
' stored grouped by OrdenGrupo and flattened in ascending group order by HijosEnTodosLosGrupos,
' which drives the recursion.
Imports System.Web.UI
Imports _Apunte
Imports _Apunte.cFormatos

Public Class cCabBarraRepositorio_clasica
    Inherits cCabBarraRepositorio
    Public Sub New(ByVal aCom As cComunArea, ByVal aPag As System.Web.UI.Page, ByVal aIdInfoTocado As String, ByVal IdDeLaCabecera As String)
        MyBase.New(aCom, aPag, aIdInfoTocado, IdDeLaCabecera)
    End Sub
    ''' <summary>
    ''' Splits the raw text into a group and a display text via Grupo_Icono_Idioma. A non-empty
    ''' group becomes a background icon: submenu items place it at .5em .8em, other items centre it
    ''' 12px from the top. Only HtmlGenericControl and HtmlAnchor receive the text; other control
    ''' types get just the background.
    ''' </summary>
    Overridable Sub fAuxGrupoTexto_Icono(ByVal aCom As cComunArea, ByVal TextoSinTratar As String, ByVal sp As HtmlControls.HtmlControl, Optional ByVal aplicarEstiloSubmenu As Boolean = False)
        Dim Grupo As String = ""
        Dim Texto As String = ""
        cUtilCaracteresEspeciales.Grupo_Icono_Idioma(aCom, TextoSinTratar, Grupo, Texto)
        If Grupo <> "" Then
            If aplicarEstiloSubmenu Then
                sp.Style("background") = "url(" & cAppIco.UrlIcoXId_html(Grupo, aCom) & ") no-repeat .5em .8em"
            Else
                sp.Style("background") = "url(" & cAppIco.UrlIcoXId_html(Grupo, aCom) & ") no-repeat center 12px"
            End If
        End If
        If TypeOf sp Is System.Web.UI.HtmlControls.HtmlGenericControl Then CType(sp, System.Web.UI.HtmlControls.HtmlGenericControl).InnerText = Texto
        If TypeOf sp Is System.Web.UI.HtmlControls.HtmlAnchor Then CType(sp, System.Web.UI.HtmlControls.HtmlAnchor).InnerText = Texto
    End Sub
    ''' <summary>
    ''' Recursive: Nivel 0 is the top bar, and deeper levels call back with Nivel + 1. An empty list
    ''' returns before touching controlPadre. At the top level, controlPadre may arrive as Nothing
    ''' and is then created as a div and handed back ByRef.
    ''' </summary>
    Public Overrides Sub generarHtmlMenu_(ByVal Id As String, ByVal TabSeleccionado As String, ByVal entradasMenu As List(Of WUCBarraPrincipal3_Tab), ByRef controlPadre As HtmlControls.HtmlGenericControl, ByVal Nivel As Integer, ByVal numEntradasPorFilaMenu As Integer)
        If entradasMenu.Count <= 0 Then Exit Sub

        Dim li As HtmlControls.HtmlGenericControl
        Dim HijoSpan As HtmlControls.HtmlGenericControl
        Dim ulDelNivel As HtmlControls.HtmlGenericControl = Nothing

        Dim EsPrimerNivel As Boolean = (Nivel = 0)
        Dim longMaximaTextoMenu As Integer = 0
        'voy a generar el texto submenu a lo largo
        If EsPrimerNivel Then
            If MiCom.Habilitado("CONFIG_CABECERATAB_DIVIDIR") Then
                ' The passed numEntradasPorFilaMenu is ignored at the top level. For example, 23
                ' entries with a configured value of 10 give rows starting at indices 0, 10 and
                ' 20.
                numEntradasPorFilaMenu = CInt(MiCom.Get_ConfigValue2DoubleValue("CONFIG_CABECERATAB_DIVIDIR", 10))
            Else
                ' Without the setting, all top-level entries share a single row.
                numEntradasPorFilaMenu = entradasMenu.Count
            End If
        Else
            ' Lower levels get exactly one ul, attached to the parent li passed in by the
            ' recursive call.
            ulDelNivel = New HtmlControls.HtmlGenericControl("ul")
            ulDelNivel.Attributes.Add("class", "menu")
            controlPadre.Controls.Add(ulDelNivel)
            ' The longest label length at this level is used below to give every submenu span the
            ' same minimum width.
            For cont As Integer = 0 To entradasMenu.Count - 1
                If entradasMenu(cont).Texto.Length > longMaximaTextoMenu Then longMaximaTextoMenu = entradasMenu(cont).Texto.Length
            Next
            'El etiquetado para Javascript es el siguiente:
            'TablaTabsFormulario_Niv1_641D220C-DE99-4C26-9550-FB107D883983
            'DIV id = $("TablaTabsFormulario_Niv1_"+Id)[0], class menu_principal
            ' Dentro un UL con ese mismo ID ("TablaTabsFormulario_Niv1_" + Id ), este UL tine que tener como Clase también "menu_principal"
        End If
        For contadorEntrada As Integer = 0 To entradasMenu.Count - 1
            If EsPrimerNivel Then
                If contadorEntrada Mod numEntradasPorFilaMenu = 0 Then
                    ulDelNivel = New HtmlControls.HtmlGenericControl("ul")
                    ' The row number is integer division plus one. For example, index 10 with 10
                    ' per row gives 10 \ 10 + 1 = 2, so the id is "TablaTabsFormulario_Niv2_" &
                    ' Id.
                    ulDelNivel.ID = "TablaTabsFormulario_Niv" & (contadorEntrada \ numEntradasPorFilaMenu + 1).ToString() & "_" & Id
                    ulDelNivel.Attributes.Add("class", "menu")
                    If controlPadre Is Nothing Then
                        controlPadre = New HtmlControls.HtmlGenericControl("div")
                        controlPadre.Attributes("class") = " PWcabecera_menu_principal "
                    End If
                    controlPadre.Controls.Add(ulDelNivel)
                End If
            End If
            li = New HtmlControls.HtmlGenericControl("li")
            ulDelNivel.Controls.Add(li)

            HijoSpan = New HtmlControls.HtmlGenericControl("span")
            li.Controls.Add(HijoSpan)
            ' The selected tab gets the pulsado class and no onclick handler, so clicking it does
            ' nothing.
            If entradasMenu(contadorEntrada).Key = TabSeleccionado Then
                li.Attributes("class") = " pulsado "
            Else
                If entradasMenu(contadorEntrada).EsAccion Then
                    HijoSpan.Attributes("onclick") = entradasMenu(contadorEntrada).OnClick
                Else
                    ' Non-action entries have their script wrapped between ShowPantallaEnEspera
                    ' and HidePantallaEnEspera, with every "javascript:" prefix removed from the
                    ' entry's script. Action entries run their script unchanged.
                    HijoSpan.Attributes("onclick") = "javascript:ShowPantallaEnEspera(); " & entradasMenu(contadorEntrada).OnClick.Replace("javascript:", "")
                    HijoSpan.Attributes("onclick") = HijoSpan.Attributes("onclick") & "; HidePantallaEnEspera();"
                End If
            End If
            ' Width is the longest label length divided by 1.8, rounded to 2 decimals. For
            ' example, 10 characters gives 5.56em. The comma is swapped for a dot so cultures with
            ' a decimal comma still produce valid CSS.
            If Not EsPrimerNivel Then HijoSpan.Style("min-width") = Math.Round(CDec(longMaximaTextoMenu) / 1.8D, 2).ToString.Replace(","c, "."c) & "em"
            fAuxGrupoTexto_Icono(MiCom, entradasMenu(contadorEntrada).Texto, HijoSpan, Not EsPrimerNivel)

            ' The li becomes the parent of the nested ul. The 10 passed here is unused, because
            ' non-top levels never read numEntradasPorFilaMenu.
            If entradasMenu(contadorEntrada).HijosEnTodosLosGrupos.Count > 0 Then generarHtmlMenu_(Id, TabSeleccionado, entradasMenu(contadorEntrada).HijosEnTodosLosGrupos, li, Nivel + 1, 10)
        Next

    End Sub

    Protected Sub Btnborrame_Click(sender As Object, e As EventArgs)

    End Sub
End Class

Public Class WUCBarraPrincipal3_Tab
    Public Texto As String = String.Empty
    Public Tooltip As String = String.Empty
    Public Key As String = String.Empty
    Public OnClick As String = String.Empty
    ''' <summary>
    ''' Assigning Nothing to an enum field gives its zero value.
    ''' </summary>
    Public Exposicion As cRepositorio.eModoPresentacionHijos = Nothing 'Para saber si es de MenuAzul, o de Arbol ' en esta clase
    Public Imagen As String = String.Empty
    Public Descripcion As String = String.Empty
    Public cssClass As String = String.Empty
    Public Tipo As cRepositorio.eTipo = Nothing
    Public OrdenGrupo As Integer = 0
    Public EsAccion As Boolean = False
    Public EsDesarrollo As Boolean = False
    ''' <summary>
    ''' Keyed by each child's OrdenGrupo, and SortedList keeps the keys ascending.
    ''' </summary>
    Public GrupoSDeHijos As SortedList(Of Integer, List(Of WUCBarraPrincipal3_Tab))
    Public Sub New(ByVal aKey As String, ByVal aTexto As String, ByVal aOnclick As String, ByVal aTooltip As String)
        Key = aKey
        Texto = aTexto
        Tooltip = aTooltip
        OnClick = aOnclick
        GrupoSDeHijos = New SortedList(Of Integer, List(Of WUCBarraPrincipal3_Tab))
    End Sub
    ''' <summary>
    ''' Nothing is ignored, and duplicate children are accepted. Within a group, children keep
    ''' insertion order. For example, children in groups 2, 0 and 2 end up as two groups: 0 holding
    ''' one child and 2 holding two.
    ''' </summary>
    Public Sub AddHijo(ByVal Hijo As WUCBarraPrincipal3_Tab)
        If Hijo Is Nothing Then Exit Sub
        Dim lGrupo As Integer = Hijo.OrdenGrupo
        Dim GrupoAcumulado As List(Of WUCBarraPrincipal3_Tab) = Nothing
        If Not GrupoSDeHijos.ContainsKey(lGrupo) Then
            GrupoAcumulado = New List(Of WUCBarraPrincipal3_Tab)
            GrupoSDeHijos.Add(lGrupo, GrupoAcumulado)
        Else
            GrupoAcumulado = GrupoSDeHijos(lGrupo)
        End If
        GrupoAcumulado.Add(Hijo)
    End Sub
    Public ReadOnly Property HijosCount() As Integer
        Get
            Dim TotalHijos As Integer = 0
            For Each Grupo As Integer In GrupoSDeHijos.Keys
                TotalHijos += GrupoSDeHijos.Item(Grupo).Count
            Next
            Return TotalHijos
        End Get
    End Property
    ''' <summary>
    ''' Returns a new list on each call, ordered by ascending group and then by insertion order
    ''' within each group.
    ''' </summary>
    Public ReadOnly Property HijosEnTodosLosGrupos() As List(Of WUCBarraPrincipal3_Tab)
        Get
            Dim lRes As New List(Of WUCBarraPrincipal3_Tab)
            If GrupoSDeHijos Is Nothing Then Return lRes
            For Each Grupo As Integer In GrupoSDeHijos.Keys
                For Each Hijo As WUCBarraPrincipal3_Tab In GrupoSDeHijos.Item(Grupo)
                    lRes.Add(Hijo)
                Next
            Next
            Return lRes
        End Get
    End Property
    Public ReadOnly Property GruposCount() As Integer
        Get
            Dim TotalGrupos As Integer = GrupoSDeHijos.Count
            Return TotalGrupos
        End Get
    End Property
    Public Overrides Function ToString() As String
        ' Appends the Texto in brackets to the type name, for example
        ' "WUCBarraPrincipal3_Tab[Inicio]".
        Dim lres As String = MyBase.ToString() & "[" & Texto & "]"
        Return lres
    End Function
End Class

''' <summary>
''' Serializable allows instances to pass through .NET binary serialization. SoloLectura starts as
''' True unless it is set otherwise.
''' </summary>
<Serializable()>
Public Class cOpenFormInfo
    Public Nombre As String = String.Empty
    Public Id As String = String.Empty
    Public PadreId As String = String.Empty
    Public SoloLectura As Boolean = True
End Class
