' Builds a pager of link buttons inside a span and turns a click back into a page number for a
' caller-supplied delegate. ConstruirMenuDePaginacion rebuilds the control from the paging query's
' PageCount and the current page, writing each button's target page or action into its ID.
' Buttonclick later parses that ID and hands the number to MetodoParaIrAUnaPagina. Page 0 stands
' for the unpaged view, so the switch button yields 0 to show everything and 1 to return to
' paging. TotalPaginas is shared state: the last-page click reads it, so the menu must be built on
' the instance before its click is handled.
Imports _Apunte
Imports _Comunes
Imports _Utlxls
Imports NPOI.SS.UserModel
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

''' <summary>
''' Renders as a span whose ID is the fixed prefix plus the caller's id. Every button ID starts with
''' that ID, and Buttonclick strips it again to read the target page.
''' </summary>
Public Class CMenuDePaginacion_Base
    Inherits HtmlGenericControl

    Protected MiCom As cComunArea

    ''' <summary>
    ''' Replaced by a new ul on each build that gets past the early exits, and added to the span
    ''' only when it holds at least one item.
    ''' </summary>
    Public ListaPaginador As New HtmlGenericControl("ul")
    ''' <summary>
    ''' Set from the query's Count on builds that get past the single-page exit; nothing in this
    ''' class reads it.
    ''' </summary>
    Public TotalRegistros As Integer = 0
    ''' <summary>
    ''' Kept from the last build so that Buttonclick can answer the last-page button with it.
    ''' </summary>
    Public TotalPaginas As Integer = 0
    'cantidad de paginas mostradas antes y despues de la actual
    Public Margen As Integer = 2
    'evento para cuando les da a mostrar una página cualquiera (incluida siguiente y anterior y demás)
    Public Delegate Sub DelIrAUnaPagina(Pagina As Integer)
    ''' <summary>
    ''' Receives the page chosen in Buttonclick; while it is Nothing, clicks change nothing.
    ''' </summary>
    Public MetodoParaIrAUnaPagina As DelIrAUnaPagina = Nothing

    ''' <summary>
    ''' These prefixes are both written into button IDs and searched for with Contains in
    ''' Buttonclick, so they must stay distinct and none may contain another.
    ''' </summary>
    Protected Const LINKBUTTON_PAGINACION_ESPECIFICA = "LINKBUTTON_PAGINACION_ESPECIFICA"
    Protected Const LINKBUTTON_PAGINACION_PRIMERO = "LINKBUTTON_PAGINACION_PRIMERO"
    Protected Const LINKBUTTON_PAGINACION_ULTIMO = "LINKBUTTON_PAGINACION_ULTIMO"
    Protected Const LINKBUTTON_PAGINACION_ANTERIOR = "LINKBUTTON_PAGINACION_ANTERIOR"
    Protected Const LINKBUTTON_PAGINACION_POSTERIOR = "LINKBUTTON_PAGINACION_POSTERIOR"
    Protected Const LINKBUTTON_PAGINACION_SWITCH = "LINKBUTTON_PAGINACION_SWITCH" 'solo es el de ver todos y quitar y paginar

    Protected Const PARTIDCONTROLPAGINACION = "CONTROLDEPAGINACION_"

    Public Sub New(ByVal aCom As cComunArea, aId As String)
        MyBase.New("span")
        MiCom = aCom
        Me.ID = PARTIDCONTROLPAGINACION & aId
    End Sub

    Public Overridable Sub ConstruirMenuDePaginacion(aSel As cSelectPaginacionManual_, PaginaActual As Integer, VerVerTodos As Boolean, ObjPage As Page)
        Try
            ' Clearing first lets the method run again on the same instance without duplicating
            ' items; on the early exits the span stays empty.
            Me.Controls.Clear()
            If aSel Is Nothing Then
                Exit Sub
            End If
            TotalPaginas = aSel.PageCount
            ' A single page needs no pager, so the control stays empty even when the see-all
            ' switch was requested.
            If TotalPaginas = 1 Then
                Exit Sub
            End If
            TotalRegistros = aSel.Count
            ListaPaginador = New HtmlGenericControl("ul")
            ListaPaginador.Attributes("class") = " pagination pagination-sm "
            Dim CajaDePaginacion As HtmlGenericControl = Nothing

            ' PaginaActual 0 is the unpaged view: every navigation item is skipped and only the
            ' switch below can appear.
            If PaginaActual > 0 Then
                'paginación normal, con lo que está ya primero, ultimo, especificas, etc

                If PaginaActual > 2 Then
                    '<<Si la página actual es más de la 2 pongo el botón del primero
                    CajaDePaginacion = New HtmlGenericControl("li")
                    ' The first-page ID carries no number; Buttonclick maps it to page 1.
                    Dim BotonPrimero As LinkButton = New LinkButton()
                    BotonPrimero.ID = Me.ID & "_" & LINKBUTTON_PAGINACION_PRIMERO
                    BotonPrimero.Text = "<|"
                    BotonPrimero.ToolTip = MiCom.GetWord("¬Inicio", Nothing)
                    cUtilMisc.faux_Format_tooltip(ObjPage, BotonPrimero, cUtilMisc.TooltipPosition.bottom, "")
                    ' Each button calls the client script ShowPantallaEnEspera before its
                    ' postback.
                    BotonPrimero.OnClientClick = "javascript:ShowPantallaEnEspera();"
                    ' Handlers are attached at build time, so for a click to reach Buttonclick on
                    ' postback the menu has to be rebuilt with the same IDs before ASP.NET raises
                    ' control events.
                    AddHandler BotonPrimero.Click, AddressOf Buttonclick
                    CajaDePaginacion.Attributes("class") = " active "
                    CajaDePaginacion.Controls.Add(BotonPrimero)
                    ListaPaginador.Controls.Add(CajaDePaginacion)
                End If

                If PaginaActual > 1 Then
                    Dim BotonAnterior As LinkButton = New LinkButton()
                    ' The ID ends in the target page, PaginaActual - 1, which Buttonclick reads
                    ' back with Val.
                    BotonAnterior.ID = Me.ID & "_" & LINKBUTTON_PAGINACION_ANTERIOR & (PaginaActual - 1).ToString()
                    BotonAnterior.Text = "<"
                    BotonAnterior.ToolTip = MiCom.GetWord("¬Anterior", Nothing)
                    cUtilMisc.faux_Format_tooltip(ObjPage, BotonAnterior, cUtilMisc.TooltipPosition.bottom, "")
                    BotonAnterior.OnClientClick = "javascript:ShowPantallaEnEspera();"
                    AddHandler BotonAnterior.Click, AddressOf Buttonclick
                    CajaDePaginacion = New HtmlGenericControl("li")
                    CajaDePaginacion.Attributes("class") = " active "
                    CajaDePaginacion.Controls.Add(BotonAnterior)
                    ListaPaginador.Controls.Add(CajaDePaginacion)
                End If

                If PaginaActual > 1 Then
                    ' Lists up to Margen earlier pages and skips any index of 0 or less. With
                    ' PaginaActual 2 and Margen 2, index runs from 0 to 1, so only page 1 appears,
                    ' labelled "1,".
                    For index As Integer = PaginaActual - Margen To PaginaActual - 1
                        If index > 0 Then
                            CajaDePaginacion = New HtmlGenericControl("li")
                            Dim BotonIrAUnaPagina As LinkButton = New LinkButton()
                            BotonIrAUnaPagina.ID = Me.ID & "_" & LINKBUTTON_PAGINACION_ESPECIFICA & index.ToString()
                            BotonIrAUnaPagina.Text = index.ToString() & ","
                            BotonIrAUnaPagina.OnClientClick = "javascript:ShowPantallaEnEspera();"
                            AddHandler BotonIrAUnaPagina.Click, AddressOf Buttonclick
                            CajaDePaginacion.Attributes("class") = " active "
                            CajaDePaginacion.Controls.Add(BotonIrAUnaPagina)
                            ListaPaginador.Controls.Add(CajaDePaginacion)
                        End If
                    Next
                End If

                If TotalPaginas > 1 Then
                    CajaDePaginacion = New HtmlGenericControl("li")
                    Dim CajaDePaginacionActual As HtmlAnchor = New HtmlAnchor()
                    ' A non-clickable label made of the HTML-encoded word followed by, for
                    ' example, " 5/9"; the numbers are appended without encoding.
                    CajaDePaginacionActual.InnerHtml = cUtilCadena.Str2InnerHtmlEncode(MiCom.GetWord("¬Página", Nothing)) & " " & PaginaActual & "/" & TotalPaginas
                    CajaDePaginacionActual.HRef = "#"
                    CajaDePaginacion.Attributes("class") = " disabled "
                    CajaDePaginacion.Controls.Add(CajaDePaginacionActual)
                    ListaPaginador.Controls.Add(CajaDePaginacion)
                End If

                If PaginaActual < TotalPaginas Then
                    ' Mirrors the earlier loop: up to Margen later pages, stopping at
                    ' TotalPaginas. With page 8 of 9 and Margen 2, only ",9" is added.
                    For index As Integer = PaginaActual + 1 To PaginaActual + Margen
                        If index <= TotalPaginas Then
                            CajaDePaginacion = New HtmlGenericControl("li")
                            Dim BotonIrAUnaPagina As LinkButton = New LinkButton()
                            BotonIrAUnaPagina.ID = Me.ID & "_" & LINKBUTTON_PAGINACION_ESPECIFICA & index.ToString()
                            BotonIrAUnaPagina.Text = "," & index.ToString()
                            BotonIrAUnaPagina.OnClientClick = "javascript:ShowPantallaEnEspera();"
                            AddHandler BotonIrAUnaPagina.Click, AddressOf Buttonclick
                            CajaDePaginacion.Attributes("class") = " active "
                            CajaDePaginacion.Controls.Add(BotonIrAUnaPagina)
                            ListaPaginador.Controls.Add(CajaDePaginacion)
                        End If
                    Next
                End If

                If PaginaActual < TotalPaginas Then
                    CajaDePaginacion = New HtmlGenericControl("li")
                    Dim BotonSiguiente As LinkButton = New LinkButton()
                    ' The ID ends in PaginaActual + 1, the page Buttonclick returns.
                    BotonSiguiente.ID = Me.ID & "_" & LINKBUTTON_PAGINACION_POSTERIOR & (PaginaActual + 1).ToString()
                    BotonSiguiente.Text = ">"
                    BotonSiguiente.ToolTip = MiCom.GetWord("¬Siguiente", Nothing)
                    cUtilMisc.faux_Format_tooltip(ObjPage, BotonSiguiente, cUtilMisc.TooltipPosition.bottom, "")
                    BotonSiguiente.OnClientClick = "javascript:ShowPantallaEnEspera();"
                    AddHandler BotonSiguiente.Click, AddressOf Buttonclick
                    CajaDePaginacion.Attributes("class") = " active "
                    CajaDePaginacion.Controls.Add(BotonSiguiente)
                    ListaPaginador.Controls.Add(CajaDePaginacion)
                End If

                'si el siguiente a la actual no es la última, pongo el botón del último
                If (PaginaActual + 1) < TotalPaginas Then
                    ' Reached only when at least two pages follow. With page 8 of 9, the next
                    ' button already reaches 9, so this one is skipped.
                    CajaDePaginacion = New HtmlGenericControl("li")
                    Dim BotonUltimo As LinkButton = New LinkButton()
                    ' Its ID ends in TotalPaginas, but Buttonclick answers with the field instead
                    ' of this suffix.
                    BotonUltimo.ID = Me.ID & "_" & LINKBUTTON_PAGINACION_ULTIMO & TotalPaginas.ToString()
                    BotonUltimo.Text = "|>"
                    BotonUltimo.ToolTip = MiCom.GetWord("¬Fin", Nothing)
                    cUtilMisc.faux_Format_tooltip(ObjPage, BotonUltimo, cUtilMisc.TooltipPosition.bottom, "")
                    BotonUltimo.OnClientClick = "javascript:ShowPantallaEnEspera();"
                    AddHandler BotonUltimo.Click, AddressOf Buttonclick
                    CajaDePaginacion.Attributes("class") = " active "
                    CajaDePaginacion.Controls.Add(BotonUltimo)
                    ListaPaginador.Controls.Add(CajaDePaginacion)
                End If
            End If

            If VerVerTodos Then
                CajaDePaginacion = New HtmlGenericControl("li")
                Dim BotonSwitch As LinkButton = New LinkButton()
                BotonSwitch.ID = Me.ID & "_" & LINKBUTTON_PAGINACION_SWITCH
                BotonSwitch.OnClientClick = "javascript:ShowPantallaEnEspera();"
                AddHandler BotonSwitch.Click, AddressOf Buttonclick
                If PaginaActual = 0 Then
                    'si es 0 es que tiene "quitar paginación", y pongo el ver todos
                    BotonSwitch.Text = " " & MiCom.GetWord("¬Paginar", Nothing)
                    ' The ID ends with the digit 1, which Buttonclick returns to go back to
                    ' paging.
                    BotonSwitch.ID &= BotonSwitch.ID & "1"
                    BotonSwitch.ToolTip = " " & MiCom.GetWord("¬Paginar resultados", Nothing)
                    cUtilMisc.faux_Format_tooltip(ObjPage, BotonSwitch, cUtilMisc.TooltipPosition.bottom, "")
                Else
                    BotonSwitch.Text = " " & MiCom.GetWord("¬Ver todos", Nothing)
                    ' Ending in 0 makes Buttonclick return 0, the unpaged view.
                    BotonSwitch.ID &= BotonSwitch.ID & "0"
                    BotonSwitch.ToolTip = " " & MiCom.GetWord("¬Ver todos los resultados", Nothing)
                    cUtilMisc.faux_Format_tooltip(ObjPage, BotonSwitch, cUtilMisc.TooltipPosition.bottom, "")
                End If
                CajaDePaginacion.Attributes("class") = " active "
                CajaDePaginacion.Controls.Add(BotonSwitch)
                ListaPaginador.Controls.Add(CajaDePaginacion)
            End If

            ' An empty list is not attached, for example on page 0 without the switch.
            If ListaPaginador.Controls.Count > 0 Then
                Me.Controls.Add(ListaPaginador)
            End If

        Catch ex As Exception
            Dim aux As String
            aux = ex.Message
        End Try

    End Sub

    Public Sub Buttonclick(sender As Object, e As EventArgs)
        ' The handler is attached to the LinkButtons built above, whose IDs follow the prefix
        ' scheme parsed below.
        Dim link As LinkButton = CType(sender, LinkButton)
        ' Defaults to 1, which is also the answer for the first-page button. Later checks override
        ' earlier ones, but the distinct prefixes keep more than one from matching.
        Dim valor As Integer = 1
        If link.ID.Contains(Me.ID & "_" & LINKBUTTON_PAGINACION_PRIMERO) Then
            valor = 1
        End If
        If link.ID.Contains(Me.ID & "_" & LINKBUTTON_PAGINACION_ANTERIOR) Then
            ' Replace strips the ID prefix and Val reads the leading digits of what remains. For
            ' example, an ID ending in ANTERIOR4 gives 4, while an empty remainder would give 0.
            valor = CInt(Val(link.ID.Replace(Me.ID & "_" & LINKBUTTON_PAGINACION_ANTERIOR, "")))
        End If
        If link.ID.Contains(Me.ID & "_" & LINKBUTTON_PAGINACION_ESPECIFICA) Then
            valor = CInt(Val(link.ID.Replace(Me.ID & "_" & LINKBUTTON_PAGINACION_ESPECIFICA, "")))
        End If
        If link.ID.Contains(Me.ID & "_" & LINKBUTTON_PAGINACION_POSTERIOR) Then
            valor = CInt(Val(link.ID.Replace(Me.ID & "_" & LINKBUTTON_PAGINACION_POSTERIOR, "")))
        End If
        If link.ID.Contains(Me.ID & "_" & LINKBUTTON_PAGINACION_ULTIMO) Then
            valor = TotalPaginas
        End If
        ' Replace removes every occurrence of the prefix, so only the trailing 0 or 1 added at
        ' build time remains.
        If link.ID.Contains(Me.ID & "_" & LINKBUTTON_PAGINACION_SWITCH) Then
            'esto solo da 0 y 1; 0 cuando cliclo en el ver todos. y 1 porque estoy en 0 y le doy a quitar paginacion
            valor = CInt(Val(link.ID.Replace(Me.ID & "_" & LINKBUTTON_PAGINACION_SWITCH, "")))
        End If

        If MetodoParaIrAUnaPagina IsNot Nothing Then
            MetodoParaIrAUnaPagina.Invoke(valor)
        End If

    End Sub

End Class

''' <summary>
''' Uses the form field's own cComunArea and its NombreControlUnico as the id suffix, so the pager's
''' ID follows the field's name.
''' </summary>
Public Class CMenuDePaginacionCampoform
    Inherits CMenuDePaginacion_Base
    Public Sub New(ByVal aCform As cControlCampoformulario)
        MyBase.New(aCform.MiCom, aCform.NombreControlUnico)
    End Sub
End Class

''' <summary>
''' Adds nothing to the base; it passes the cComunArea and id through unchanged.
''' </summary>
Public Class CMenuDePaginacionPrimervistazo
    Inherits CMenuDePaginacion_Base
    Public Sub New(ByVal aCom As cComunArea, aId As String)
        MyBase.New(aCom, aId)
    End Sub
End Class
