' Serves a browser form designer through script-callable web methods that return HTML fragments,
' JavaScript text, JSON lists or status strings. Most methods take the designer object from the
' WFDisenoForm session entry, reopen its connection, and work on its loaded Formulario. In Finally
' they close the database and store the object back. The others read a caller-named session entry
' plus VariablesGlobales, often through InicializarOperacion. A form must be loaded by CargarForm
' or CargarFormDiseno first, and every property panel ends with a hidden marker whose type code
' and id are what changeProp dispatches on.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports _Comunes
Imports System.Web
Imports System.IO

<System.Web.Script.Services.ScriptService()> _
<WebService(Namespace:="http://tempuri.org/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class ajxtoolDesigner

    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Each value is a class name padded with one space on each side. The markup built in
    ''' CargarForm writes the same names as literals (PWDformLink, PWDedLink, PWDCampoLink,
    ''' PWDTabLink, PWDBloqueLink, PWDTipoDLink) inside class attributes.
    ''' </summary>
    Public Const PWDformLink As String = " PWDformLink "
    Public Const PWDedLink As String = " PWDedLink "
    Public Const PWDCampoLink As String = " PWDCampoLink "
    Public Const PWDTabLink As String = " PWDTabLink "
    Public Const PWDBloqueLink As String = " PWDBloqueLink "
    Public Const PWDTipoDLink As String = " PWDTipoDLink "

    ''' <summary>
    ''' Integer codes for the type argument of AddNewElem and DeleteElem; for example, 4 selects the
    ''' tab branch in both. They are separate from the string codes (F, ED, C, TD, TAB, BL) used by
    ''' changeProp and the property panels. A number outside 0..4 matches no branch, so AddNewElem
    ''' returns its ScriptError text and DeleteElem returns False.
    ''' </summary>
    Private Enum eTipoElemento
        FORM = 0
        CTRL = 1
        ED = 2
        BLOQUE = 3
        TAB = 4
    End Enum

    ''' <summary>
    ''' Creation modes read from the first '*'-separated part of nbelem in AddNewElem.
    ''' Enum.IsDefined accepts 0 (NULL), but the Select Case there only handles EXISTENTE, ALTER and
    ''' NOALTER. So a 0, or a non-numeric first part converted to 0, ends in the invalid-mode error
    ''' of the Case Else.
    ''' </summary>
    Private Enum eTipoNuevoCampo
        NULL = 0
        ALTER = 1
        NOALTER = 2
        EXISTENTE = 3
    End Enum

    ''' <summary>
    ''' Regenerates the stored XML schema of the form named nbform and returns a status text. The
    ''' session form is reused when its Nombre equals nbform; otherwise a new cCatalogFormulario is
    ''' loaded for design and replaces it, so calling this for another form also switches the
    ''' designer's current form. A failed load returns the not-found message plus the name on a new
    ''' line. An exception is logged and becomes an empty string.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
<System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function ActualizarXML(ByVal nbform As String) As String
        Dim AuxPage As cWFDisenoAux_ = Nothing
        ' With Nothing turned into an empty string, the Nombre comparison and the message
        ' concatenation below always work on a string; an empty name never equals a loaded
        ' non-empty name, so it forces a load attempt.
        If nbform Is Nothing Then nbform = String.Empty
        Try
            ' If the WFDisenoForm entry is missing, AuxPage stays Nothing and the next line
            ' throws. The Catch then skips logging and the Finally skips the write-back, so the
            ' caller only receives an empty string.
            AuxPage = HttpContext.Current.Session("WFDisenoForm")
            AuxPage.pb_Com.Reabrir()
            Dim Script As String = String.Empty
            ' Reload only when nothing is loaded or another form is loaded. For example, with
            ' 'ventas' loaded, a call for 'ventas' reuses it, while a call for 'compras' replaces
            ' AuxPage.Formulario before regenerating.
            If AuxPage.Formulario Is Nothing OrElse AuxPage.Formulario.Nombre <> nbform Then
                AuxPage.Formulario = New _Apunte.cCatalogFormulario(AuxPage.pb_Com)
                If Not AuxPage.Formulario.LoadXNombre_ParaDiseno(nbform) Then
                    _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El formulario no existe", Nothing), AuxPage.pb_Com, "DESIGNER_ActualizarXML", True)
                    Return AuxPage.pb_Com.GetWord("¬El formulario no existe", Nothing) & vbCrLf & nbform
                End If
            End If
            ' Runs with the connection reopened above; the Finally closes it again on every path
            ' once AuxPage and pb_Com exist, including the early not-found return.
            pRegenerarEsquemaXML(AuxPage.Formulario)
            Return "Esquema XML de [" & nbform & "] actualizado correctamente"
        Catch ex As Exception
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxPage.pb_Com, "DESIGNER_ActualizarXML", False)
            Return String.Empty
        Finally
            ' Shared cleanup of the WFDisenoForm methods: close the database and write the object
            ' back under the same key, so a form loaded during this call is still the current one
            ' on the next request.
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then
                AuxPage.pb_Com.BaseDatos.Cerrar()
                HttpContext.Current.Session("WFDisenoForm") = AuxPage
            End If
        End Try
    End Function

    ''' <summary>
    ''' Regenerates the schema of a form found through the page's loaded form, then refreshes that
    ''' form in place. The session key comes from the caller as vsesion and holds a cAuxPage_, not
    ''' the designer object. Any missing link (page, loaded form, match from BuscarFormulario, or
    ''' pb_Com) yields the literal 'no data'. Success yields 'ok' and an exception yields its
    ''' message. There is no Finally, so this method neither closes the connection reopened by
    ''' Reabrir nor writes the session entry back.
    ''' </summary>
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    <WebMethod(enableSession:=True)> _
    Public Function ActualizarFormulario(ByVal vsesion As String, ByVal nbform As String, ByVal idform As String) As String
        Dim AuxPage As cAuxPage_ = Nothing
        Dim AuxCom As _Apunte.cComunArea = Nothing

        Try
            AuxPage = HttpContext.Current.Session(vsesion)
            If AuxPage Is Nothing Then
                Return "no data"
            End If
            If AuxPage.Formulario Is Nothing Then
                Return "no data"
            End If

            Dim F As _Apunte.cCatalogFormulario
            ' BuscarFormulario receives the form name, its id, Nothing and True. F may be the
            ' loaded form itself or another form it returns, and the work below applies to F, not
            ' to AuxPage.Formulario.
            F = AuxPage.Formulario.BuscarFormulario(nbform, idform, Nothing, True)
            If F Is Nothing Then
                Return "no data"
            End If

            AuxCom = AuxPage.pb_Com
            If AuxCom Is Nothing Then
                Return "no data"
            End If
            AuxCom.Reabrir()

            ' Schema regeneration comes first; RefrescarEstructuraYDatosDelFormulario is called on
            ' the same object only after pRegenerarEsquemaXML has returned.
            pRegenerarEsquemaXML(F)

            F.RefrescarEstructuraYDatosDelFormulario()

            Return "ok"

        Catch ex As Exception
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxPage.pb_Com, "DESIGNER_ActualizarFormulario", False)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Chooses the generator by the form's schema version. V1 goes through the form's own
    ''' MiCom.GenerarEsquemaXMLV1, and any other version goes through cEsquemaXMLGenerador with that
    ''' version passed on. Both receive the form name, not the form object.
    ''' </summary>
    Private Sub pRegenerarEsquemaXML(ByVal F As _Apunte.cCatalogFormulario)
        If F.MiEsquemaXML.Version = _Apunte.cSys_EsquemaXMLBase.eVersionEsquemaXML.V1 Then
            F.MiCom.GenerarEsquemaXMLV1(F.Nombre)
        Else
            _Apunte.cEsquemaXMLGenerador.GenerarEsquemaXML_FormularioSimple(F.MiCom, F.Nombre, F.MiEsquemaXML.Version)
        End If
    End Sub

    ''' <summary>
    ''' Builds a tree of forms grouped by their TABLAANEXA value as nested ul/li HTML, filtered by
    ''' filtro through GetFormLists. Grouping only compares each row's table with the previous
    ''' row's, so rows must arrive ordered by table for each table to appear once. Forms also found
    ''' in the GetFormResponsive result get the PWDNodeTreeResponsive class on their span.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CargarTablasForm(ByVal filtro As String) As String

        Dim AuxPage As cWFDisenoAux_ = Nothing
        Try
            AuxPage = HttpContext.Current.Session("WFDisenoForm")
            AuxPage.pb_Com.Reabrir()
            Dim Script As String = String.Empty

            Dim LT As _Comunes.cSelect_
            Dim LTF As _Comunes.cSelect_
            LT = _Apunte.cSQLDesigner.GetFormLists(AuxPage.pb_Com, filtro)
            LTF = _Apunte.cSQLDesigner.GetFormResponsive(AuxPage.pb_Com, filtro)

            Dim StrB As New System.Text.StringBuilder("<div class=""tdDivDisForm""> <ul class=""ulNodoTabla"">")
            Dim tabledeploy As Boolean = False

            Dim TablaAct As String = String.Empty
            Dim CFD As String = String.Empty
            Dim Titulo_tabla As String = String.Empty

            ' Script holds the previous row's table name. With rows (CLIENTES, a), (CLIENTES, b),
            ' (PEDIDOS, c): row a opens the CLIENTES node and row b only adds an item. Row c
            ' closes the open node with '</ul> </li>' and opens PEDIDOS, and the tags appended
            ' after the loop close the last node.
            While Not LT.EOF
                TablaAct = LT.Campo("TABLAANEXA").toUpper
                CFD = LT.Campo("CATALOGFORMULARIODESIGNER")

                If TablaAct <> Script.ToUpper Then
                    If Script <> String.Empty Then
                        StrB.Append("</ul> </li>" & vbCrLf)
                    End If
                    StrB.Append("<li><span><img src='./images/default/ArbolSel.png' class=""icon-tree-plus"">" & TablaAct & "</span><ul class=""ulNodoTabla"">")
                    ' Tables named in the session's TablasDesplegadas are rendered expanded; items
                    ' of every other table carry display:none. The match is on the bracketed
                    ' upper-case name, so TablasDesplegadas must contain '[PEDIDOS]' for PEDIDOS
                    ' items to show. The flag keeps its value for all following rows of the same
                    ' table.
                    tabledeploy = AuxPage.TablasDesplegadas.Contains("[" & TablaAct & "]")
                End If

                ' ExisteDato looks for this form name in the CATALOGFORMULARIODESIGNER column of
                ' the responsive list; a match only changes the span class, not the item's
                ' visibility.
                If LTF.ExisteDato(CFD, "CATALOGFORMULARIODESIGNER") Then
                    StrB.Append("<li " & IIf(tabledeploy, String.Empty, "style='display:none'") & "> <span class=""PWDNodeTreeResponsive"">" & CFD & "</span></li>" & vbCrLf)
                Else
                    StrB.Append("<li " & IIf(tabledeploy, String.Empty, "style='display:none'") & "> <span>" & CFD & "</span></li>" & vbCrLf)
                End If

                Script = TablaAct
                LT.MoveNext()
            End While

            ' With no rows the loop is skipped, and the result is just the opening div and list
            ' followed by these closing tags.
            StrB.Append("</li></ul></div>")
            LT.Close()

            Return StrB.ToString
        Catch ex As Exception
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxPage.pb_Com, "DESIGNER_CargaTablaForms", False)
            Return String.Empty
        Finally
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then
                AuxPage.pb_Com.BaseDatos.Cerrar()
                HttpContext.Current.Session("WFDisenoForm") = AuxPage
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the side panel for nbForm: a header with the title, a link to the form's own
    ''' properties, then lists of fields, design elements, custom data types and tabs, plus blocks
    ''' for PA_Responsive forms. List items carry ids prefixed C, ED, TD, TAB or BL, the prefixes
    ''' the CargarProp methods strip or tolerate. The session form is reused when its Nombre equals
    ''' nbForm; otherwise a new one is loaded with DisenoDesdeWeb set before LoadXNombre_ParaDiseno.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CargarForm(ByVal nbForm As String) As String
        Dim AuxPage As cWFDisenoAux_ = Nothing
        If nbForm Is Nothing Then nbForm = String.Empty
        Try
            AuxPage = HttpContext.Current.Session("WFDisenoForm")
            AuxPage.pb_Com.Reabrir()
            Dim Script As String = String.Empty
            If AuxPage.Formulario Is Nothing OrElse AuxPage.Formulario.Nombre <> nbForm Then
                AuxPage.Formulario = New _Apunte.cCatalogFormulario(AuxPage.pb_Com)
                AuxPage.Formulario.DisenoDesdeWeb = True
                If Not AuxPage.Formulario.LoadXNombre_ParaDiseno(nbForm) Then
                    _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El formulario no existe", Nothing), AuxPage.pb_Com, "DESIGNER_CargarForm", True)
                    Return AuxPage.pb_Com.GetWord("¬El formulario no existe", Nothing) & vbCrLf & System.Web.HttpUtility.HtmlEncode(nbForm)
                End If
            End If
            Dim str As New System.Text.StringBuilder

            ' If the form's Titulo looks up to nothing, the encoded, lower-cased and trimmed
            ' nbForm is shown. Otherwise the upper-cased data table is prefixed, so table
            ' 'pedidos' with a looked-up title 'Ficha' gives '[PEDIDOS] Ficha'.
            Dim Tit As String = AuxPage.pb_Com.GetWord(AuxPage.Formulario.Titulo, Nothing)
            If cUtilCadena.IsNull(Tit) Then
                Tit = System.Web.HttpUtility.HtmlEncode(nbForm.ToLower.Trim)
            Else
                Tit = "[" & AuxPage.Formulario.TablaDatos.ToUpper & "] " & Tit
            End If
            Dim PAResponsiveStatus As String
            ' The responsivestatus advanced property, empty when absent, becomes an extra CSS
            ' class on the header, just as CargarFormDiseno appends it to the rendered control.
            PAResponsiveStatus = AuxPage.Formulario.PropiedadesAvanzadas.ItemValueSTR("responsivestatus", String.Empty)

            str.Append("<div class=' PWcabecera_toolbar  responsivestatus " & PAResponsiveStatus & "'>" & Tit & "</div>")

            str.AppendLine("<div class=' PWformularioProp_menu '>")
            str.AppendLine("<ul class=' group ' ><li>" & AuxPage.pb_Com.GetWord("¬Formulario", Nothing) & "</li></ul>")
            str.Append("<ul class=' item '><li id='FormProps' >")
            ' nbForm comes straight from the request, so it is HTML-encoded both in the data-objid
            ' attribute and in the visible text.
            str.Append("<span data-objid='" & System.Web.HttpUtility.HtmlEncode(nbForm.ToLower) & "' class='PWDformLink'>" & System.Web.HttpUtility.HtmlEncode(nbForm.ToLower) & "</span>")
            str.AppendLine("</li></ul>")

            str.AppendLine("<ul class=' group '><li>" & AuxPage.pb_Com.GetWord("¬Todos los campos", Nothing) & "</li></ul>")
            str.AppendLine("<ul class=' item '>")

            '3478: Realizo el control del tipo de dato porque dentro del combo si existe un control
            '      con el mismo id da error.
            Dim CatTiposD As New Generic.List(Of String)
            ' Field ids are 'C' plus the column name, so column IMPORTE gives 'CIMPORTE'.
            ' CargarPropCampo tries the whole id first and then drops the first character, which
            ' is how this prefix is removed. The same pass also collects the data types listed
            ' further down.
            For Each C As _Apunte.cCatalogProcesoCampo In AuxPage.Formulario.CamposFormulario
                str.Append("<li>")
                str.Append("<span id='C" & C.ColumnName & "' class='PWDCampoLink'>" & C.Titulo & " (" & C.ColumnName & ") " & C.Tipo(False).CatalogTipoControl & "</span>")
                str.AppendLine("</li>")
                ' A type is collected only when its Id is 101 or at least 1000, and only once,
                ' keyed on the text '[Id] Nombre'. For example, two fields of type 1005 named
                ' Moneda add '[1005] Moneda' once, and a field of type 50 adds nothing. CDbl
                ' requires the Id to be numeric text.
                If Not CatTiposD.Contains("[" & C.Tipo(False).Id & "] " & C.Tipo(False).Nombre) AndAlso ((CDbl(C.Tipo(False).Id) >= 1000) Or C.Tipo(False).Id = 101) Then CatTiposD.Add("[" & C.Tipo(False).Id & "] " & C.Tipo(False).Nombre)
            Next
            ' The sort compares entries as text, not as numbers. So '[1000] X' precedes '[101] Y',
            ' because at the fourth character 0 is lower than 1.
            CatTiposD.Sort()
            str.AppendLine("</ul>")

            str.AppendLine("<ul class=' group '><li >" & AuxPage.pb_Com.GetWord("¬Todos los elementos de diseño", Nothing) & "</li></ul>")
            str.AppendLine("<ul class=' item '>")
            ' Each design element is labelled '[Id] kind'. TEXT elements read as Button when
            ' Calculo_OnClick is set and as Label otherwise, IMG elements show their Titulo only
            ' when DLDatos is above zero, and unknown kinds show '?'. The span id 'ED' plus Id is
            ' what CargarPropED strips.
            For Each ED As _Apunte.cCatalogFormularioElementoDiseno In AuxPage.Formulario.ElementosDiseno
                str.Append("<li>")
                Dim Tit2 As String
                Tit2 = "[" & ED.Id & "] "
                Select Case ED.TipoElementoDiseno
                    Case _Apunte.cCatalogFormularioElementoDiseno.eTipoElementoDiseno.HTML
                        Tit2 &= "Html"
                    Case _Apunte.cCatalogFormularioElementoDiseno.eTipoElementoDiseno.IFRAME
                        Tit2 &= "Iframe"
                    Case _Apunte.cCatalogFormularioElementoDiseno.eTipoElementoDiseno.LINE
                        Tit2 &= "Line"
                    Case _Apunte.cCatalogFormularioElementoDiseno.eTipoElementoDiseno.CONITEM
                        Tit2 &= "Report"
                    Case _Apunte.cCatalogFormularioElementoDiseno.eTipoElementoDiseno.SUBFORM
                        Tit2 &= "SubForm"
                    Case _Apunte.cCatalogFormularioElementoDiseno.eTipoElementoDiseno.TEXT
                        If ED.Calculo_OnClick Is Nothing Then
                            Tit2 &= "Label: " & ED.Titulo
                        Else
                            Tit2 &= "Button: " & ED.Titulo
                        End If
                    Case _Apunte.cCatalogFormularioElementoDiseno.eTipoElementoDiseno.IMG
                        If ED.DLDatos <= 0 Then
                            Tit2 &= "Logo:"
                        Else
                            Tit2 &= "Logo: " & ED.Titulo
                        End If
                    Case Else
                        Tit2 &= "?"

                End Select

                str.Append("<span id='ED" & ED.Id & "' class='PWDedLink'>" & Tit2 & "</span>")
                str.AppendLine("</li>")
            Next
            str.AppendLine("</ul>")

            str.AppendLine("<ul class=' group '><li>" & AuxPage.pb_Com.GetWord("¬Tipos de datos", Nothing) & "</li></ul>")

            str.AppendLine("<ul class=' item '>")
            For Each TD As String In CatTiposD
                str.Append("<li>")
                ' The id takes the four characters after '['. So '[1005] Moneda' gives 'TD1005',
                ' while '[101] X' gives 'TD101]'. CargarPropTipoDato drops the first two
                ' characters and keeps only digits when the rest is not numeric, so 'TD101]' still
                ' resolves to 101.
                str.Append("<span id='TD" & TD.Substring(TD.IndexOf("[") + 1, 4) & "' class='PWDTipoDLink'>" & TD & "</span>")
                str.AppendLine("</li>")
            Next
            str.AppendLine("</ul>")

            str.AppendLine("<ul class=' group '><li>" & AuxPage.pb_Com.GetWord("¬Todos los tabs", Nothing) & "</li></ul>")
            str.AppendLine("<ul class=' item '>")
            For Each Tab As _Apunte.cCatalogFormularioTab In AuxPage.Formulario.Tabs
                ' A tab with Id '-1' is never listed. A tab with an empty Id gets the 'Bloques no
                ' definidos' caption instead of its own title, and the bare span id 'TAB'.
                If Tab.Id = "-1" Then Continue For
                str.Append(" <li class=''>")
                Dim Tit2 As String = "[" & Tab.Id & "] " & Tab.Titulo_
                If cUtilCadena.IsNull(Tab.Id) Then Tit2 = AuxPage.pb_Com.GetWord("¬Bloques no definidos", Nothing)
                str.Append("<span id='TAB" & Tab.Id & "' class='PWDTabLink'>" & Tit2 & "</span>")
                str.AppendLine("</li>")
            Next
            str.AppendLine("</ul>")
            ' Blocks are listed only for PA_Responsive forms. Blocks of type Tabs are skipped
            ' because tabs already have their own list, and the ids are 'BL' plus the block Id,
            ' which CargarPropBloque strips.
            If AuxPage.Formulario.PA_Responsive Then
                str.AppendLine("<ul class=' group '><li>" & AuxPage.pb_Com.GetWord("¬Todos los bloques", Nothing) & "</li></ul>")
                str.AppendLine("<ul class=' item '>")
                For Each B As _Apunte.cCatalogFormularioBloque In AuxPage.Formulario.Bloques
                    If B.Tipo = _Apunte.eTipoBloque.Tabs Then Continue For
                    str.Append(" <li class=''>")
                    Dim Tit2 As String = "[" & B.Id & "] " & B.Titulo_
                    If cUtilCadena.IsNull(B.Id) Then Tit2 = AuxPage.pb_Com.GetWord("¬Bloques no definidos", Nothing)
                    str.Append("<span id='BL" & B.Id & "' class='PWDBloqueLink'>" & Tit2 & "</span>")
                    str.AppendLine("</li>")
                Next
                str.AppendLine("</ul>")
            End If
            str.Append("</div>")

            Return str.ToString
        Catch ex As Exception
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxPage.pb_Com, "DESIGNER_CargarForm", False)
            Return String.Empty
        Finally
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then
                AuxPage.pb_Com.BaseDatos.Cerrar()
                HttpContext.Current.Session("WFDisenoForm") = AuxPage
            End If
        End Try
    End Function

    ''' <summary>
    ''' Opens a form in the designer canvas. It always loads nbForm afresh with no name check and
    ''' records the name in Session ReloadformDesigner. Forms with Responsive_Status or
    ''' PA_Responsive get the real design control rendered as HTML; the rest fall back to the
    ''' CargarForm side panel. In the fallback, CargarForm finds the same name loaded and skips
    ''' reloading, and its own Finally closes and stores the session before this method's Finally
    ''' does so again. An empty or null name returns an empty string without touching the session.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CargarFormDiseno(ByVal nbForm As String) As String
        Dim AuxPage As cWFDisenoAux_ = Nothing

        If cUtilCadena.IsNull(nbForm) Then
            Return String.Empty
        End If

        Try
            'Recuperamos el nombre del formulario para que se cargue en la recarga de la página
            Session("ReloadformDesigner") = nbForm

            ' ReloadformDesigner is set before the form is loaded, so it stays set even when the
            ' form turns out not to exist; only the Catch clears it.
            AuxPage = HttpContext.Current.Session("WFDisenoForm")
            AuxPage.pb_Com.Reabrir()
            Dim Script As String = String.Empty

            AuxPage.Formulario = New _Apunte.cCatalogFormulario(AuxPage.pb_Com)
            AuxPage.Formulario.DisenoDesdeWeb = True

            If Not AuxPage.Formulario.LoadXNombre_ParaDiseno(nbForm) Then
                ' A missing form is answered with an h3 element whose id is hnoform and whose
                ' data-name carries the encoded name, rather than with an empty string.
                Return "<h3 id='hnoform' data-name='" & System.Web.HttpUtility.HtmlEncode(nbForm) & "'>" & AuxPage.pb_Com.GetWord("¬El formulario no existe", Nothing) & ":" & System.Web.HttpUtility.HtmlEncode(nbForm) & "</h3>"
            End If

            If AuxPage.Formulario.Responsive_Status Or AuxPage.Formulario.PA_Responsive Then
                ' A fresh Page is created only to be passed as the host page that
                ' CrearControlFormulario needs to build the control.
                Dim pag As New System.Web.UI.Page
                Dim controlform As cControlFormularioRespDiseno = CrearControlFormulario(AuxPage.Formulario, Nothing, pag)
                Dim PAResponsiveStatus As String
                PAResponsiveStatus = AuxPage.Formulario.PropiedadesAvanzadas.ItemValueSTR("responsivestatus", String.Empty)
                ' If CrearControlFormulario returned Nothing after an exception, this line throws.
                ' The Catch then returns an empty string and clears ReloadformDesigner.
                controlform.CssClass &= " responsivestatus " & PAResponsiveStatus
                Return cUtilHTML.RenderControl(controlform)
            Else
                Return CargarForm(nbForm)
            End If


        Catch ex As Exception
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxPage.pb_Com, "DESIGNER_CargarFormDiseno", False)
            Session("ReloadformDesigner") = String.Empty
            Return String.Empty
        Finally
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then
                AuxPage.pb_Com.BaseDatos.Cerrar()
                HttpContext.Current.Session("WFDisenoForm") = AuxPage
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns the property table of the loaded form itself. An expired session returns a script
    ''' block with the timeout message and a redirect to WfDisform.aspx. A missing form logs the
    ''' not-found message and returns an empty string. The groups come in a fixed order, and the
    ''' hidden marker uses type F with the form name, which changeProp compares with
    ''' Formulario.Nombre before changing anything.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CargarPropForm(ByVal IdE As String) As String
        Dim AuxPage As cWFDisenoAux_ = Nothing

        Try
            AuxPage = HttpContext.Current.Session("WFDisenoForm")

            If AuxPage Is Nothing Then
                Return "<script>" & cUtilMisc.getJavascript_MensajeInfo("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad) & cUtilMisc.getJavascript_Redirect("./WfDisform.aspx", 2) & "</script>"
            End If

            Dim Script As String = String.Empty
            If AuxPage.Formulario Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El formulario no existe", Nothing), AuxPage.pb_Com, "DESIGNER_CargarPropForm", True)
                Return String.Empty
            End If
            ' Reabrir runs only after both checks pass, but the Finally calls Cerrar whenever
            ' pb_Com exists, including after the no-form return.
            AuxPage.pb_Com.Reabrir()
            Dim LP As _Apunte.cListaDePropiedades
            LP = AuxPage.Formulario.Todas_Las_Propiedades_Posibles

            Dim str As New System.Text.StringBuilder("<table class=' table table-condensed PWTable'><tbody>")
            ' Each LP.Grupo call yields one group's properties. An empty group adds nothing,
            ' because PPropGrupo2HtmlControl writes its header row only when it meets the first
            ' property.
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Definición")))
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬General")))
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Calculos")))
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬No soportada")))
            str.Append("</tbody></table>")
            str.Append(AddIdentificadorDeElemento("F", AuxPage.Formulario.Nombre))
            Return str.ToString
        Catch ex As Exception
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxPage.pb_Com, "DESIGNER_CargarPropForm", False)
            Return String.Empty
        Finally
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then
                AuxPage.pb_Com.BaseDatos.Cerrar()
                HttpContext.Current.Session("WFDisenoForm") = AuxPage
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns the property table of one design element, given the span id built by CargarForm. The
    ''' element must be a key of ElementosDiseno; otherwise the resource-not-found message is logged
    ''' and an empty string returned. The closing marker is type ED with the element's Id.
    ''' </summary>
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
<WebMethod(enableSession:=True)> _
    Public Function CargarPropED(ByVal IdED As String) As String
        Dim AuxPage As cWFDisenoAux_ = Nothing

        Try
            AuxPage = HttpContext.Current.Session("WFDisenoForm")

            If AuxPage Is Nothing Then
                Return "<script>" & cUtilMisc.getJavascript_MensajeInfo("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad) & cUtilMisc.getJavascript_Redirect("./WfDisform.aspx", 2) & "</script>"
            End If

            Dim Script As String = String.Empty
            If AuxPage.Formulario Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El formulario no existe", Nothing), AuxPage.pb_Com, "DESIGNER_CargarPropED", True)
                Return String.Empty
            End If
            AuxPage.pb_Com.Reabrir()
            ' Replace removes every 'ED' in the text, so 'ED12' becomes '12'; an id that itself
            ' contained those letters would lose them too.
            IdED = IdED.Replace("ED", String.Empty)
            If Not AuxPage.Formulario.ElementosDiseno.Contains(IdED) Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬Error el recurso al que intenta acceder no se encuentra", Nothing), AuxPage.pb_Com, "DESIGNER_CargarPropED", True)
                Return String.Empty
            End If
            Dim ED As _Apunte.cCatalogFormularioElementoDiseno
            ED = AuxPage.Formulario.ElementosDiseno.Item(IdED)

            Dim LP As _Apunte.cListaDePropiedades
            LP = ED.Todas_Las_Propiedades_Posibles

            Dim str As New System.Text.StringBuilder("<table class=' table table-condensed PWTable'><tbody>")
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Definición")))
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬General")))
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Calculos")))
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬No soportada")))
            str.Append("</tbody></table>")
            str.Append(AddIdentificadorDeElemento("ED", ED.Id))
            Return str.ToString
        Catch ex As Exception
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxPage.pb_Com, "DESIGNER_CargarPropED", False)
            Return String.Empty
        Finally
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then
                AuxPage.pb_Com.BaseDatos.Cerrar()
                HttpContext.Current.Session("WFDisenoForm") = AuxPage
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns the property table of one field. Besides the common groups, it adds groups chosen by
    ''' TipoCampoId, then No soportada and Calculos. It ends with a marker of type C carrying the
    ''' field's Nombre, which is its field name, not its column.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CargarPropCampo(ByVal IdCampo As String) As String
        Dim AuxPage As cWFDisenoAux_ = Nothing

        Try
            AuxPage = HttpContext.Current.Session("WFDisenoForm")

            If AuxPage Is Nothing Then
                Return "<script>" & cUtilMisc.getJavascript_MensajeInfo("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad) & cUtilMisc.getJavascript_Redirect("./WfDisform.aspx", 2) & "</script>"
            End If

            If AuxPage.Formulario Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El formulario no existe", Nothing), AuxPage.pb_Com, "DESIGNER_CargarPropCampo", True)
                Return String.Empty
            End If
            AuxPage.pb_Com.Reabrir()

            Dim IdColumn As String = IdCampo
            Dim IdCampoF As String

            ' The id is first treated as a column name. If that maps to no field, the first
            ' character is dropped and the lookup repeated, so both 'IMPORTE' and the span id
            ' 'CIMPORTE' resolve through column IMPORTE.
            IdCampoF = AuxPage.Formulario.NombreCampoXNombrecolumna(IdColumn)
            If cUtilCadena.IsNull(IdCampoF) Then IdCampoF = AuxPage.Formulario.NombreCampoXNombrecolumna(IdCampo.Substring(1))

            ' CamposFormulario is keyed by field name, which is why the column name is mapped
            ' first; an id that maps to nothing ends here with the not-in-form message.
            If Not AuxPage.Formulario.CamposFormulario.Contains(IdCampoF) Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El campo no pertenece al formulario", Nothing), AuxPage.pb_Com, "DESIGNER_CargarPropCampo", True)
                Return String.Empty
            End If

            Dim CP As _Apunte.cCatalogProcesoCampo
            CP = AuxPage.Formulario.CamposFormulario.Item(IdCampoF)

            Dim LP As _Apunte.cListaDePropiedades
            LP = CP.Todas_las_propiedades_posibles

            Dim str As New System.Text.StringBuilder("<table class=' table table-condensed PWTable'><tbody>")
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Definición")))
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬General")))
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Propiedades para formulario de columnas")))

            ' Form-type fields (TipoCampoForm) get the subform groups. Other fields get one or two
            ' groups chosen by control kind in the inner Select. Combo, ListaSemaforo, Semaforo
            ' and AnyadirEliminarRelac share a branch that adds nothing extra.
            Select Case CP.TipoCampoId
                Case _Apunte.cCatalogProcesoCampo.eTipoCampo.TipoCampoForm
                    Dim CP_F As _Apunte.cCatalogProcesoCampo_Formulario = CP
                    str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Campos formulario")))
                    str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Campos Formulario: Tabla")))
                    str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Campos Formulario: Personalización textos y tooltip")))
                    str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("Campos Formulario: Visualización F.Edición")))
                    str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("Campos Formulario: Agrupaciones")))
                    str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Campos Formulario: Agenda")))
                    str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Campos Formulario: Kanban")))
                Case Else
                    Select Case CP.TipoCampoId
                        Case _Apunte.cCatalogProcesoCampo.eTipoCampo.Combo, _Apunte.cCatalogProcesoCampo.eTipoCampo.ListaSemaforo, _Apunte.cCatalogProcesoCampo.eTipoCampo.Semaforo,
                             _Apunte.cCatalogProcesoCampo.eTipoCampo.AnyadirEliminarRelac

                        Case _Apunte.cCatalogProcesoCampo.eTipoCampo.DateBox, _Apunte.cCatalogProcesoCampo.eTipoCampo.TimeBox
                            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Campos fecha")))
                        Case _Apunte.cCatalogProcesoCampo.eTipoCampo.NumericBox, _Apunte.cCatalogProcesoCampo.eTipoCampo.TextBoxAmpliable
                            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Campos numéricos")))
                        Case _Apunte.cCatalogProcesoCampo.eTipoCampo.BlobFile, _Apunte.cCatalogProcesoCampo.eTipoCampo.BlobImage
                            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Selector de Archivos-Imágnes")))
                        Case _Apunte.cCatalogProcesoCampo.eTipoCampo.OwnerUser
                            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Selector de usuarios")))
                            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Campos autocomplete")))
                        Case _Apunte.cCatalogProcesoCampo.eTipoCampo.Imputacion, _Apunte.cCatalogProcesoCampo.eTipoCampo.TextBox
                            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Campos de texto")))
                            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Campos autocomplete")))
                        Case _Apunte.cCatalogProcesoCampo.eTipoCampo.EditorHTML
                            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Editor de HTML")))
                        Case _Apunte.cCatalogProcesoCampo.eTipoCampo.AutoComplete
                            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Campos autocomplete")))
                        Case _Apunte.cCatalogProcesoCampo.eTipoCampo.BlobImage
                            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Imagen")))
                        Case _Apunte.cCatalogProcesoCampo.eTipoCampo.DiagramEmbebido
                            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Diagrama")))
                        Case _Apunte.cCatalogProcesoCampo.eTipoCampo.diagramaProceso
                            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Diagrama del proceso")))
                        Case _Apunte.cCatalogProcesoCampo.eTipoCampo.Plan2PlanVinculos, _Apunte.cCatalogProcesoCampo.eTipoCampo.SemaforoPlan2PlanVinculos
                            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Plan2Plan")))
                    End Select
            End Select

            ' These two groups close every field panel, in the reverse order of the form and
            ' element panels, where Calculos comes before No soportada.
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬No soportada")))
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Calculos")))
            str.Append("</tbody></table>")
            str.Append(AddIdentificadorDeElemento("C", CP.Nombre))
            Return str.ToString

        Catch ex As Exception
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxPage.pb_Com, "DESIGNER_CargarPropCampo", True)
            Return String.Empty
        Finally
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then
                AuxPage.pb_Com.BaseDatos.Cerrar()
                HttpContext.Current.Session("WFDisenoForm") = AuxPage
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns the property table of a data type used by the loaded form, preceded by a banner
    ''' warning that changes reach every field sharing the type. The type must be in
    ''' GetTipoDatosFormulario. A missing key logs and returns an empty string, while a present key
    ''' whose value is Nothing returns the text 'False'.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CargarPropTipoDato(ByVal IdTipoDato As String) As String
        Dim AuxPage As cWFDisenoAux_ = Nothing
        ' The 'TD' prefix is dropped before the Try, so this step runs outside the method's error
        ' handling; 'TD1005' gives '1005'.
        Dim IdTD As String = IdTipoDato.Remove(0, 2)
        Try
            Dim nuevoIdTipoDato As String

            ' A non-numeric remainder is reduced to its digits, so '101]' becomes '101' and 'x1a2'
            ' becomes '12'. No digits at all leaves an empty string, which returns before the
            ' session is read.
            If Not IsNumeric(IdTD) Then
                nuevoIdTipoDato = String.Empty

                For i As Integer = 0 To IdTD.Length - 1
                    nuevoIdTipoDato &= IIf(IsNumeric(IdTD(i)), IdTD(i), "")
                Next

                IdTD = nuevoIdTipoDato
            End If

            If IdTD = String.Empty Then Return String.Empty
            AuxPage = HttpContext.Current.Session("WFDisenoForm")

            If AuxPage Is Nothing Then
                Return "<script>" & cUtilMisc.getJavascript_MensajeInfo("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad) & cUtilMisc.getJavascript_Redirect("./WfDisform.aspx", 2) & "</script>"
            End If

            If AuxPage.Formulario Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El formulario no existe", Nothing), AuxPage.pb_Com, "DESIGNER_CargarPropTipoDato", True)
                Return String.Empty
            End If
            AuxPage.pb_Com.Reabrir()

            Dim oColl As Collection = AuxPage.Formulario.GetTipoDatosFormulario
            ' GetTipoDatosFormulario is keyed by the type id, so Contains is checked before Item
            ' to report an unknown type instead of letting Item throw.
            If Not oColl.Contains(IdTD) Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El tipo de dato no está asociado al formulario", Nothing), AuxPage.pb_Com, "DESIGNER_CargarPropTipoDato", True)
                Return String.Empty
            End If

            Dim TD As _Apunte.cCatalogFormularioTipoDatos = oColl.Item(IdTD)

            If TD Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El tipo de dato no está asociado al formulario", Nothing), AuxPage.pb_Com, "DESIGNER_CargarPropTipoDato", True)
                Return CStr(False)
            End If


            Dim LP As _Apunte.cListaDePropiedades
            LP = TD.Todas_Las_Propiedades_posibles

            Dim str As New System.Text.StringBuilder("<center><img class='PWDWarningImg'></img><span class='PWDWarning'>Las modificaciones reallizadas en el tipo de dato, afectarán a otros campos que usen este tipo de dato </span></center>")
            str.Append("<table class=' table table-condensed PWTable'><tbody>")
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Definición")))

            'Excepción para el campo validador donde no deben de aparecer las propiedades de
            'cálculos. En el resto de tipos de datos deben de aparecer
            If CDbl(IdTD) <> 101 Then
                str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Calculos")))
            End If

            ' After Definición and, except for type 101, Calculos, every type panel shows the
            ' autocomplete, selector and No soportada groups in this order.
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Campos autocomplete")))
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Selectores")))
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬No soportada")))


            str.Append("</tbody></table>")
            ' The marker uses type TD with TD.Id. changeProp then accepts the type only if
            ' GetCampoXTipoDatos finds at least one field using it.
            str.Append(AddIdentificadorDeElemento("TD", TD.Id))
            Return str.ToString
        Catch ex As Exception
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxPage.pb_Com, "DESIGNER_CargarPropTipoDato", False)
            Return String.Empty
        Finally
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then
                AuxPage.pb_Com.BaseDatos.Cerrar()
                HttpContext.Current.Session("WFDisenoForm") = AuxPage
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns the Definición and Calculos groups of one tab, given 'TAB' plus the tab Id; Replace
    ''' removes every 'TAB', so 'TAB3' becomes '3'. The tab is fetched with Item directly. When that
    ''' yields Nothing, the not-in-form message is logged and the text 'False' returned.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CargarPropTAB(ByVal IdTipoDato As String) As String
        Dim AuxPage As cWFDisenoAux_ = Nothing
        Dim IdTD As String = IdTipoDato.Replace("TAB", "")
        Try


            AuxPage = HttpContext.Current.Session("WFDisenoForm")

            If AuxPage Is Nothing Then
                Return "<script>" & cUtilMisc.getJavascript_MensajeInfo("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad) & cUtilMisc.getJavascript_Redirect("./WfDisform.aspx", 2) & "</script>"
            End If

            If AuxPage.Formulario Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El tipo de dato no está asociado al formulario", Nothing), AuxPage.pb_Com, "DESIGNER_CargarProptab", True)
                Return String.Empty
            End If
            AuxPage.pb_Com.Reabrir()


            Dim TAB As _Apunte.cCatalogFormularioTab
            TAB = AuxPage.Formulario.Tabs.Item(IdTD)

            If TAB Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El tab no pertenece al formulario", Nothing), AuxPage.pb_Com, "DESIGNER_CargarProptab", True)
                Return CStr(False)
            End If


            Dim LP As _Apunte.cListaDePropiedades
            LP = TAB.Todas_Las_Propiedades_Posibles


            Dim str As New System.Text.StringBuilder("<table class=' table table-condensed PWTable'><tbody>")
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Definición")))
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Calculos")))
            str.Append("</tbody></table>")
            str.Append(AddIdentificadorDeElemento("TAB", TAB.Id))
            Return str.ToString

        Catch ex As Exception
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxPage.pb_Com, "DESIGNER_CargarProptab", False)
            Return String.Empty
        Finally
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then
                AuxPage.pb_Com.BaseDatos.Cerrar()
                HttpContext.Current.Session("WFDisenoForm") = AuxPage
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns the Definición, General and Calculos groups of one block, given 'BL' plus the block
    ''' Id, so 'BL7' becomes '7'. A block missing from Bloques returns the text 'False' after
    ''' logging, and the marker is type BL with the block Id.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CargarPropBloque(ByVal IdTipoDato As String) As String
        Dim AuxPage As cWFDisenoAux_ = Nothing
        Dim IdTD As String = IdTipoDato.Replace("BL", "")
        Try
            AuxPage = HttpContext.Current.Session("WFDisenoForm")

            If AuxPage Is Nothing Then
                Return "<script>" & cUtilMisc.getJavascript_MensajeInfo("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad) & cUtilMisc.getJavascript_Redirect("./WfDisform.aspx", 2) & "</script>"
            End If

            If AuxPage.Formulario Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El formulario no existe", Nothing), AuxPage.pb_Com, "DESIGNER_CargarPropBloque", True)
                Return String.Empty
            End If
            AuxPage.pb_Com.Reabrir()

            Dim BL As _Apunte.cCatalogFormularioBloque
            BL = AuxPage.Formulario.Bloques.Item(IdTD)

            If BL Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El bloque no pertenece al formulario", Nothing), AuxPage.pb_Com, "DESIGNER_CargarPropBloque", True)
                Return CStr(False)
            End If

            Dim LP As _Apunte.cListaDePropiedades
            LP = BL.Todas_Las_Propiedades_Posibles


            Dim str As New System.Text.StringBuilder("<table class=' table table-condensed PWTable'><tbody>")
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Definición")))
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬General")))
            str.Append(PPropGrupo2HtmlControl(AuxPage.pb_Com, LP.Grupo("¬Calculos")))
            str.Append("</tbody></table>")
            str.Append(AddIdentificadorDeElemento("BL", BL.Id))
            Return str.ToString

        Catch ex As Exception
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxPage.pb_Com, "DESIGNER_CargarPropBloque", False)
            Return String.Empty
        Finally
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then
                AuxPage.pb_Com.BaseDatos.Cerrar()
                HttpContext.Current.Session("WFDisenoForm") = AuxPage
            End If
        End Try

    End Function

    ''' <summary>
    ''' Applies one property change from a panel and returns JavaScript text: a message call,
    ''' 'Refresh();' when the property's Refrescar is set, or an empty string. TpElem and IdElem are
    ''' the marker's type code and id. IdProp is the property name that PProp2HtmlControl used as
    ''' the input id, and val is the new value. Each branch confirms the element belongs to the form
    ''' and the property is in its full list. It then sets ValorModificado and lets the element's
    ''' Modifica_propiedad apply it.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
        Public Function changeProp(ByVal TpElem As String, ByVal IdElem As String, ByVal IdProp As String, ByVal val As String) As String
        Dim AuxPage As cWFDisenoAux_ = Nothing
        Try
            AuxPage = HttpContext.Current.Session("WFDisenoForm")
            ' Unlike the CargarProp methods, the expired-session reply here is bare JavaScript
            ' with no script wrapper, and a missing pb_Com is answered exactly like a missing
            ' session.
            If AuxPage Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", "DESIGNER_changeProp", True)
                Return cUtilMisc.getJavascript_MensajeInfo("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad) & cUtilMisc.getJavascript_Redirect("./WfDisform.aspx", 2)
            End If
            If AuxPage.pb_Com Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", "DESIGNER_changeProp", True)
                Return cUtilMisc.getJavascript_MensajeInfo("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad) & cUtilMisc.getJavascript_Redirect("./WfDisform.aspx", 2)
            End If

            Dim Script As String = String.Empty
            If AuxPage.Formulario Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El formulario no existe", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", False)
                Return String.Empty
            End If
            AuxPage.pb_Com.Reabrir()

            Select Case TpElem
                Case "F" 'formulario
                    ' The F code carries the form name, so a change aimed at any form other than
                    ' the one loaded in this session is refused.
                    If AuxPage.Formulario.Nombre <> IdElem Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El formulario a modificar no coincide con el abierto", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬El formulario a modificar no coincide con el abierto", Nothing), String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If

                    Dim LProp As _Apunte.cListaDePropiedades
                    LProp = AuxPage.Formulario.Todas_Las_Propiedades_Posibles
                    If Not LProp.Contains(IdProp) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬La propiedad no existe", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬La propiedad no existe", Nothing) & ":" & IdProp, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If
                    Dim P As _Apunte.cPropiedad
                    P = LProp.Item(IdProp)
                    ' The description keeps the value read before the change for the error text.
                    ' For example, property Titulo going from 'A' to 'B' gives ' [F] Titulo [A] a
                    ' [B]', built before ValorModificado is assigned.
                    Dim Elem As String = " [F] " & P.Nombre & " [" & P.Valor & "] a [" & val & "]"
                    P.ValorModificado = val
                    Dim Err As String = String.Empty
                    ' Err is filled by Modifica_propiedad. On False, both the description and Err
                    ' are appended to the message returned to the client.
                    If Not AuxPage.Formulario.Modifica_propiedad(Err, P) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬Error al modificar la propiedad", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬Error al modificar la propiedad", Nothing) & Elem & vbCrLf & Err, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If
                    If P.Refrescar Then Return "Refresh();"
                    Return String.Empty

                Case "ED" 'elementos de diseño
                    If Not AuxPage.Formulario.ElementosDiseno.Contains(IdElem) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El elemento de diseño no pertenece al formulario", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬El elemento de diseño no pertenece al formulario", Nothing) & ":" & IdElem, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If
                    Dim ED As _Apunte.cCatalogFormularioElementoDiseno
                    ED = AuxPage.Formulario.ElementosDiseno.Item(IdElem)

                    Dim LProp As _Apunte.cListaDePropiedades
                    LProp = ED.Todas_Las_Propiedades_Posibles
                    If Not LProp.Contains(IdProp) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬La propiedad no existe", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬La propiedad no existe", Nothing) & ":" & IdProp, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If
                    Dim P As _Apunte.cPropiedad
                    P = LProp.Item(IdProp)
                    Dim Elem As String = " [ED] " & P.Nombre & " [" & P.Valor & "] a [" & val & "]"
                    P.ValorModificado = val
                    Dim Err As String = String.Empty
                    If Not ED.Modifica_propiedad(Err, P) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬Error al modificar la propiedad", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬Error al modificar la propiedad", Nothing) & Elem & vbCrLf & Err, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If
                    If P.Refrescar Then Return "Refresh();"
                    Return String.Empty


                ' Fields are accepted by field name or, failing that, by column name mapped
                ' through NombreCampoXNombrecolumna. For example, 'IMPORTE' that is not a key is
                ' replaced by its field name before the lookup.
                Case "C" ' campos
                    If Not AuxPage.Formulario.CamposFormulario.Contains(IdElem) Then
                        IdElem = AuxPage.Formulario.NombreCampoXNombrecolumna(IdElem)
                        If cUtilCadena.IsNull(IdElem) Then
                            _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El campo no pertenece al formulario", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                            Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬El campo no pertenece al formulario", Nothing) & ":" & IdElem, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                        End If
                    End If
                    Dim CP As _Apunte.cCatalogProcesoCampo
                    CP = AuxPage.Formulario.CamposFormulario.Item(IdElem)

                    Dim LProp As _Apunte.cListaDePropiedades
                    LProp = CP.Todas_las_propiedades_posibles
                    If Not LProp.Contains(IdProp) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬La propiedad no existe", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬La propiedad no existe", Nothing) & ":" & IdProp, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If

                    Dim P As _Apunte.cPropiedad
                    P = LProp.Item(IdProp)

                    Dim Elem As String = " [C] " & P.Nombre & " [" & P.Valor & "] a [" & val & "]"
                    P.ValorModificado = val
                    Dim Err As String = String.Empty
                    If Not CP.Modifica_propiedad(Err, P) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬Error al modificar la propiedad", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬Error al modificar la propiedad", Nothing) & Elem & vbCrLf & Err, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If
                    If P.Refrescar Then Return "Refresh();"
                    Return String.Empty
                Case "TD" ' Tipo de dato

                    ' A data type counts as part of the form when at least one field uses it, as
                    ' GetCampoXTipoDatos reports; the object itself then comes from the
                    ' GetTipoDatosFormulario collection under the same id.
                    If AuxPage.Formulario.GetCampoXTipoDatos(IdElem).Count = 0 Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El tipo de dato no está asociado al formulario", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬El tipo de dato no está asociado al formulario", Nothing) & ":" & IdElem, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If

                    Dim oColl As Collection = AuxPage.Formulario.GetTipoDatosFormulario
                    Dim TD As _Apunte.cCatalogFormularioTipoDatos = oColl.Item(IdElem)
                    Dim LProp As _Apunte.cListaDePropiedades
                    LProp = TD.Todas_Las_Propiedades_posibles
                    If Not LProp.Contains(IdProp) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬La propiedad no existe", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬La propiedad no existe", Nothing) & ":" & IdProp, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If

                    Dim P As _Apunte.cPropiedad
                    P = LProp.Item(IdProp)

                    Dim Elem As String = " [TD] " & P.Nombre & " [" & P.Valor & "] a [" & val & "]"
                    P.ValorModificado = val
                    Dim Err As String = String.Empty

                    If Not TD.Modifica_propiedad(Err, P) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬Error al modificar la propiedad", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬Error al modificar la propiedad", Nothing) & Elem & vbCrLf & Err, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If
                    If P.Refrescar Then Return "Refresh();"
                    Return String.Empty
                ' Tabs, and blocks below, follow the same steps, checking membership with Contains
                ' on their own collection before Item.
                Case "TAB"
                    If Not AuxPage.Formulario.Tabs.Contains(IdElem) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El tab no pertenece al formulario", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬El tab no pertenece al formulario", Nothing) & ":" & IdElem, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If
                    Dim TAB As _Apunte.cCatalogFormularioTab
                    TAB = AuxPage.Formulario.Tabs.Item(IdElem)

                    Dim LProp As _Apunte.cListaDePropiedades
                    LProp = TAB.Todas_Las_Propiedades_Posibles
                    If Not LProp.Contains(IdProp) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬La propiedad no existe", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬La propiedad no existe", Nothing) & ":" & IdProp, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If
                    Dim P As _Apunte.cPropiedad
                    P = LProp.Item(IdProp)

                    Dim Elem As String = " [TAB] " & P.Nombre & " [" & P.Valor & "] a [" & val & "]"
                    P.ValorModificado = val
                    Dim Err As String = String.Empty

                    If Not TAB.Modifica_propiedad(Err, P) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬Error al modificar la propiedad", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬Error al modificar la propiedad", Nothing) & Elem & vbCrLf & Err, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If
                    If P.Refrescar Then Return "Refresh();"
                    Return String.Empty
                Case "BL"
                    If Not AuxPage.Formulario.Bloques.Contains(IdElem) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El bloque no pertenece al formulario", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬El bloque no pertenece al formulario", Nothing) & ":" & IdElem, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If
                    Dim BL As _Apunte.cCatalogFormularioBloque
                    BL = AuxPage.Formulario.Bloques.Item(IdElem)
                    Dim LProp As _Apunte.cListaDePropiedades
                    LProp = BL.Todas_Las_Propiedades_Posibles
                    If Not LProp.Contains(IdProp) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬La propiedad no existe", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬La propiedad no existe", Nothing) & ":" & IdProp, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If
                    Dim P As _Apunte.cPropiedad
                    P = LProp.Item(IdProp)
                    Dim Elem As String = " [BL] " & P.Nombre & " [" & P.Valor & "] a [" & val & "]"
                    P.ValorModificado = val
                    Dim Err As String = String.Empty
                    If Not BL.Modifica_propiedad(Err, P) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬La propiedad no existe", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                        Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬Error al modificar la propiedad", Nothing) & Elem & vbCrLf & Err, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
                    End If
                    If P.Refrescar Then Return "Refresh();"
                    Return String.Empty
                ' Any code other than F, ED, C, TD, TAB and BL ends here with the undefined-type
                ' message.
                Case Else
                    _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬Tipo de elemento no definido", Nothing), AuxPage.pb_Com, "DESIGNER_changeProp", True)
                    Return cUtilMisc.getJavascript_MensajeInfo(AuxPage.pb_Com.GetWord("¬Tipo de elemento no definido", Nothing), String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Bad)
            End Select
        Catch ex As Exception
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxPage.pb_Com, "DESIGNER_ChangeProp", False)
            ' The exception message is returned quoted by Str2JavascriptParametro with a single
            ' quote, the helper the panels also use for attribute values.
            Return cUtilCadena.Str2JavascriptParametro(ex.Message, "'")
        Finally
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then
                AuxPage.pb_Com.BaseDatos.Cerrar()
                HttpContext.Current.Session("WFDisenoForm") = AuxPage
            End If
        End Try
    End Function

    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CargarListaCamposEditor(ByVal nbform As String) As System.Collections.Generic.List(Of String)
        Dim AuxPage As cWFDisenoAux_ = Nothing
        Dim Script = String.Empty
        Dim Campo As String = String.Empty
        Dim ScriptG As String = String.Empty
        Dim ScriptPN As String = String.Empty
        Dim ScriptP As String = String.Empty

        Try
            AuxPage = HttpContext.Current.Session("WFDisenoForm")
            If AuxPage.Formulario Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxPage.pb_Com.GetWord("¬El formulario no existe", Nothing), AuxPage.pb_Com, "DESIGNER_CargaListaCamposEditor", True)
                Return Nothing
            End If

            AuxPage.pb_Com.Reabrir()

            Dim LC As _Comunes.cSelect_
            LC = _Apunte.cSQLDesigner.GetListaCampos(AuxPage.pb_Com, nbform)
            If LC Is Nothing Then
                Return Nothing
            End If

            While Not LC.EOF
                Script = LC.CampoSiExiste("CAMPO", "").ToString
                Campo = LC.CampoSiExiste("TITULO", String.Empty).ToString

                ' A field without a TITULO gets the snippet label NOLABEL.
                If cUtilCadena.IsNull(Campo) Then
                    Campo = "NOLABEL"
                End If


                ' Example for CAMPO 'IMPORTE' and TITULO 'Importe': the field name is substituted
                ' first. The text becomes '# CAMPO IMPORTE ', then 'snippet PLAN.CAMPO.Importe
                ' [IMPORTE]', then a tab-indented '[@PGS!IMPORTE]', each line ending in CR LF.
                ScriptP = ("# CAMPO [%PLANCAMPO%] " & vbCrLf & _
                                   "snippet PLAN.CAMPO.[%PLANTITULO%] [[%PLANCAMPO%]]" & vbCrLf & _
                                   vbTab & "[@PGS![%PLANCAMPO%]]" & vbCrLf).Replace("[%PLANCAMPO%]", Script).Replace("[%PLANTITULO%]", Campo)
                ScriptPN &= ScriptP

                ' Same header and snippet name for the second text, with the body
                ' \$F.getValue('IMPORTE') in the same example. Both texts grow row by row in query
                ' order.
                ScriptP = ("# CAMPO [%PLANCAMPO%] " & vbCrLf & _
                                   "snippet PLAN.CAMPO.[%PLANTITULO%] [[%PLANCAMPO%]]" & vbCrLf & _
                                   vbTab & "\$F.getValue('[%PLANCAMPO%]')" & vbCrLf).Replace("[%PLANCAMPO%]", Script).Replace("[%PLANTITULO%]", Campo)
                ScriptG &= ScriptP

                LC.MoveNext()
            End While
            LC.Close()

            Dim LScripts As New Generic.List(Of String)

            ' The order of these two additions fixes which index holds each snippet style for the
            ' client.
            LScripts.Add(ScriptPN)
            LScripts.Add(ScriptG)

            Return LScripts

        Catch ex As Exception
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxPage.pb_Com, "DESIGNER_CargaListaCamposEditor", False)
            Return Nothing
        Finally
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then
                AuxPage.pb_Com.BaseDatos.Cerrar()
                HttpContext.Current.Session("WFDisenoForm") = AuxPage
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns one snippet per form from GetListaForms, concatenated in query order. For example,
    ''' form 'ventas' adds '# FORM ventas ', 'snippet PLAN.FORM.ventas' and a tab-indented 'ventas'
    ''' in single quotes. Unlike the field list, it needs no loaded form, only the session object
    ''' and its connection.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CargarListaFormulariosEditor() As String
        Dim AuxPage As cWFDisenoAux_ = Nothing
        Dim Campo As String = String.Empty
        Dim ScriptP As String = String.Empty
        Dim ScriptProd As String = String.Empty

        Try
            AuxPage = HttpContext.Current.Session("WFDisenoForm")
            AuxPage.pb_Com.Reabrir()
            Dim LC As _Comunes.cSelect_
            LC = _Apunte.cSQLDesigner.GetListaForms(AuxPage.pb_Com)
            If LC Is Nothing Then
                Return String.Empty
            End If

            While Not LC.EOF
                Campo = LC.CampoSiExiste("CATALOGFORMULARIODESIGNER", "").ToString

                ScriptP = ("# FORM [%PLANFORM%] " & vbCrLf & _
                "snippet PLAN.FORM.[%PLANFORM%]" & vbCrLf & _
                vbTab & "'[%PLANFORM%]'" & vbCrLf).Replace("[%PLANFORM%]", Campo)

                ScriptProd &= ScriptP

                LC.MoveNext()
            End While

            LC.Close()
            Return ScriptProd

        Catch ex As Exception
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxPage.pb_Com, "DESIGNER_CargaListaCampos", False)
            Return String.Empty
        Finally
            If AuxPage IsNot Nothing AndAlso AuxPage.pb_Com IsNot Nothing Then
                AuxPage.pb_Com.BaseDatos.Cerrar()
                HttpContext.Current.Session("WFDisenoForm") = AuxPage
            End If
        End Try
    End Function

    ''' <summary>
    ''' Copies the definition of nbformOrigen into the form currently loaded under the session key
    ''' idvsesion. InicializarOperacion supplies that target form with its own Com and BD, and the
    ''' origin is loaded fresh through the same Com. The result is the ScriptError text filled by
    ''' CopiarFormularioDesde, an AddError message when setup or loading fails, or the exception
    ''' message.
    ''' </summary>
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    <WebMethod(enableSession:=True)> _
    Public Function CopyForm(ByVal nbformOrigen As String, ByVal nbFormDestino As String, _
                             ByVal PACampo As Integer, ByVal CalcCampo As Integer, ByVal PAForm As Integer, _
                             ByVal CalcForm As Integer, ByVal idvsesion As String) As String

        Dim AuxCom As _Apunte.cComunArea = Nothing
        Dim AuxPage As cAuxPage_ = Nothing
        Dim BD As cbasedatos = Nothing
        Dim Formulario As _Apunte.cCatalogFormulario = Nothing
        Dim Formulario_B As _Apunte.cCatalogFormulario = Nothing
        Dim Com As _Apunte.cComunArea = Nothing
        Dim ScriptError As String = String.Empty

        Try
            If InicializarOperacion(AuxCom, AuxPage, idvsesion, Formulario, nbformOrigen, "", Com, BD, "CopyForm") = False Then
                Return cUtilCadena.AddError("end session")
            End If

            Formulario_B = New _Apunte.cCatalogFormulario(Com)
            If Not Formulario_B.LoadXNombre_ParaDiseno(nbformOrigen) Then
                _Apunte.cClaseBase.TrataErrorSTATIC(Com.GetWord("¬El formulario no existe", Nothing), Com, "DESIGNER_Copyform", True)
                Return cUtilCadena.AddError("¬El formulario no existe:" & nbformOrigen)
            End If


            ' Each integer flag becomes a Boolean by comparison with 1, so 1 means True and 0 or 2
            ' mean False. They are passed in the order PAForm, CalcForm, PACampo, CalcCampo, which
            ' differs from the parameter order.
            Formulario.CopiarFormularioDesde(Formulario_B, PAForm = 1, CalcForm = 1, PACampo = 1, CalcCampo = 1, ScriptError)

            Return ScriptError

        Catch ex As Exception
            If Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, Com, "CopyForm", False)
            Return ex.Message
        Finally
            ' Only BD is closed; this method neither reopens nor stores the session entries it
            ' read.
            If BD IsNot Nothing Then BD.Cerrar()
        End Try
    End Function

    ''' <summary>
    ''' Creates a tab, design element, block, field or whole form, chosen by type, and returns the
    ''' new id or form name, else the ScriptError text. idbloque names the block that receives a new
    ''' element, field or child block. nbelem packs the field or form parameters. Creating a form
    ''' needs no loaded form, which is why a failed setup is tolerated when the shared area exists.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function AddNewElem(ByVal nbelem As String, ByVal idvsesion As String, ByVal idbloque As String, ByVal type As Integer) As String
        Dim AuxCom As _Apunte.cComunArea = Nothing
        Dim AuxPage As cAuxPage_ = Nothing
        Dim BD As cbasedatos = Nothing
        Dim Formulario As _Apunte.cCatalogFormulario = Nothing
        Dim Com As _Apunte.cComunArea = Nothing
        Dim idelem As String = String.Empty
        Dim ScriptError As String = String.Empty

        Try
            If InicializarOperacion(AuxCom, AuxPage, idvsesion, Formulario, String.Empty, String.Empty, Com, BD, "AddNewElem") = False Then
                ' InicializarOperacion fills AuxCom before any other check, so after a failure
                ' caused by a missing page or form, AuxCom is still usable and stands in for the
                ' form's Com and BD. The call only stops here when AuxCom itself is missing and
                ' the type is not FORM.
                If AuxCom Is Nothing AndAlso type <> eTipoElemento.FORM Then
                    _Apunte.cClaseBase.TrataErrorSTATIC("No se pudo añadir el elemento", "DESIGNER_AddNewElem", True)
                    Return cUtilCadena.AddError("No se pudo añadir el elemento")
                End If
                Com = AuxCom
                BD = Com.BaseDatos
                If BD Is Nothing Then
                    _Apunte.cClaseBase.TrataErrorSTATIC(Com.GetWord("¬Se ha producido un error al conectar con la base de datos", Nothing), Com, "DESIGNER_AddNewElem", True)
                    Return cUtilCadena.AddError(Com.GetWord("¬Se ha producido un error al conectar con la base de datos", Nothing))
                End If
                BD.debug = Com.BaseDatos.debug
                Com.Reabrir()
            End If

            Select Case type

                ' The new tab is created by the loaded form, and its Id is what the client
                ' receives.
                Case eTipoElemento.TAB
                    Dim TAB As _Apunte.cCatalogFormularioTab
                    TAB = Formulario.AddNewTab
                    If TAB IsNot Nothing Then idelem = TAB.Id

                Case eTipoElemento.ED
                    Dim ED As _Apunte.cCatalogFormularioElementoDiseno
                    ' A new design element of kind TEXT is added to block idbloque; the kind is
                    ' fixed here and nbelem plays no part.
                    ED = CType(Formulario.Bloques.Item(idbloque), _Apunte.cCatalogFormularioBloque).AddNewED_Resp(Com, _Apunte.cCatalogFormularioElementoDiseno.eTipoElementoDiseno.TEXT)
                    If ED IsNot Nothing Then idelem = ED.Id
                Case eTipoElemento.BLOQUE
                    ' addnewBloque is called on the existing block idbloque, and the returned
                    ' block's Id is sent back.
                    Dim BL As _Apunte.cCatalogFormularioBloque = Formulario.Bloques.Item(idbloque).addnewBloque
                    If BL IsNot Nothing Then idelem = BL.Id
                Case eTipoElemento.CTRL
                    Dim nbcolumn As String
                    Dim arg() As String
                    ' Field parameters are '*'-separated in a fixed order: mode, column, type id,
                    ' visible, caption, tooltip, catalog, required, comentless. For example,
                    ' '2*importe*1005*true*precio total*Total*cat*false*false' asks for a NOALTER
                    ' field on column IMPORTE of type 1005. Fewer than nine parts are rejected,
                    ' and extra parts are ignored.
                    arg = nbelem.Split("*")
                    If arg.Length < 9 Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(Com.GetWord("¬Nº de parámetros insuficiente", Nothing), Com, "DESIGNER_AddNewElem", True)
                        Return cUtilCadena.AddError(Com.GetWord("¬Nº de parámetros insuficiente", Nothing))
                    End If
                    Dim TmpN As Integer = CInt(IIf(IsNumeric(arg(0)), arg(0), 0)) 'grupo nombre tipo
                    If Not [Enum].IsDefined(GetType(eTipoNuevoCampo), TmpN) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(Com.GetWord("¬Seleccione modo creación del campo válida", Nothing), Com, "DESIGNER_AddNewElem", True)
                        Return cUtilCadena.AddError(Com.GetWord("¬Seleccione modo creación del campo válida", Nothing))
                    End If

                    ' The column name is upper-cased before validation, so 'importe' is both
                    ' checked and used as 'IMPORTE'.
                    nbcolumn = arg(1).ToUpper
                    If Not BD.IsValidColumnName(nbcolumn) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(Com.GetWord("¬Nombre no válido", Nothing), Com, "DESIGNER_AddNewElem", True)
                        Return cUtilCadena.AddError(Com.GetWord("¬Nombre no válido", Nothing))
                    End If
                    If cUtilCadena.IsNull(arg(2)) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(Com.GetWord("¬Seleccione tipo de campo", Nothing), Com, "DESIGNER_AddNewElem", True)
                        Return cUtilCadena.AddError(Com.GetWord("¬Seleccione tipo de campo", Nothing))
                    End If
                    ' A non-numeric type id falls back to 0. The three flag parts go through
                    ' CBool, which accepts True/False text or numbers and throws on other text,
                    ' ending in the Catch.
                    Dim tipo As Integer = If(IsNumeric(arg(2)), CInt(arg(2)), 0)
                    Dim visible As Boolean = CBool(arg(3))
                    ' The caption passes through Capitalizar; tooltip and catalog are used exactly
                    ' as sent.
                    Dim caption As String = cUtilCadena.Capitalizar(arg(4))
                    Dim tooltip As String = arg(5)
                    Dim catalog As String = arg(6)
                    Dim required As Boolean = CBool(arg(7))
                    Dim comentless As Boolean = CBool(arg(8))

                    Dim CPF As _Apunte.cCatalogProcesoCampo = Nothing

                    ' EXISTENTE duplicates an existing control under the new caption through
                    ' DuplicarCtrl. ALTER and NOALTER both call AddNewCTRL and differ only in the
                    ' final Boolean, True for ALTER and False for NOALTER.
                    Select Case TmpN
                        Case eTipoNuevoCampo.EXISTENTE
                            CPF = CType(Formulario.Bloques(idbloque), _Apunte.cCatalogFormularioBloque).DuplicarCtrl(caption, nbcolumn, ScriptError)
                        Case eTipoNuevoCampo.ALTER
                            CPF = CType(Formulario.Bloques(idbloque), _Apunte.cCatalogFormularioBloque).AddNewCTRL(nbcolumn, tipo, tooltip, visible, caption, catalog, required, comentless, True, ScriptError)
                        Case eTipoNuevoCampo.NOALTER
                            CPF = CType(Formulario.Bloques(idbloque), _Apunte.cCatalogFormularioBloque).AddNewCTRL(nbcolumn, tipo, tooltip, visible, caption, catalog, required, comentless, False, ScriptError)
                        Case Else
                            _Apunte.cClaseBase.TrataErrorSTATIC(Com.GetWord("¬Seleccione modo creación del campo válida", Nothing), Com, "DESIGNER_AddNewElem", True)
                            Return cUtilCadena.AddError("Forma de agregar el campo no válida")
                    End Select

                    If CPF IsNot Nothing Then idelem = CPF.Id
                Case eTipoElemento.FORM
                    Dim nbtableanexa As String
                    Dim nbcolumnanexo As String
                    Dim nbnewForm As String
                    Dim nbdescform As String
                    Dim arg() As String
                    ' Form parameters are '|'-separated: table, id column, form name and an
                    ' optional description. For example, 'pedidos|idpedido|Ficha' yields form name
                    ' 'ficha', whose description defaults to that name; a fourth part replaces the
                    ' description.
                    arg = nbelem.Split("|")
                    If arg.Length < 3 Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(Com.GetWord("¬Nº de parámetros insuficiente", Nothing), Com, "DESIGNER_AddNewElem", True)
                        Return cUtilCadena.AddError(Com.GetWord("¬Nº de parámetros insuficiente", Nothing))
                    End If
                    ' The table name goes through Capitalizar and Trim, while the column and form
                    ' names are lower-cased and trimmed. Each is validated before use.
                    nbtableanexa = cUtilCadena.Capitalizar(arg(0)).Trim
                    If Not BD.IsValidTableName(nbtableanexa) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(Com.GetWord("¬Nombre no válido", Nothing) & "[Table]", Com, "DESIGNER_AddNewElem", True)
                        Return cUtilCadena.AddError(Com.GetWord("¬Nombre no válido", Nothing)) & "[Table]"
                    End If
                    nbcolumnanexo = arg(1).ToLower.Trim
                    If Not BD.IsValidColumnName(nbcolumnanexo) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(Com.GetWord("¬Nombre no válido", Nothing) & "[Id]", Com, "DESIGNER_AddNewElem", True)
                        Return cUtilCadena.AddError(Com.GetWord("¬Nombre no válido", Nothing)) & "[Id]"
                    End If
                    nbnewForm = arg(2).ToLower.Trim
                    If Not cUtilCadena.IsValidName(nbnewForm) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(Com.GetWord("¬Nombre no válido", Nothing) & "[Form Name]", Com, "DESIGNER_AddNewElem", True)
                        Return cUtilCadena.AddError(Com.GetWord("¬Nombre no válido", Nothing)) & "[Form Name]"
                    End If
                    nbnewForm = nbnewForm.ToLower
                    nbdescform = nbnewForm
                    If arg.Length > 3 Then nbdescform = arg(3)
                    ' Emptiness is checked after the name validators; the column must then exist
                    ' in that table.
                    If cUtilCadena.IsNull(nbtableanexa) OrElse cUtilCadena.IsNull(nbcolumnanexo) OrElse cUtilCadena.IsNull(nbnewForm) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(Com.GetWord("¬Faltan parámetros obligatorios", Nothing), Com, "DESIGNER_AddNewElem", True)
                        Return cUtilCadena.AddError(Com.GetWord("¬Faltan parámetros obligatorios", Nothing))
                    End If
                    If Not BD.ExisteColumna(nbcolumnanexo, nbtableanexa) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(Com.GetWord("¬No existe la tabla o columna", Nothing), Com, "DESIGNER_AddNewElem", True)
                        Return cUtilCadena.AddError(Com.GetWord("¬No existe la tabla o columna", Nothing))
                    End If

                    ' Duplicates are detected on the text 'table.form', built from the processed
                    ' table name and the lower-cased form name.
                    If _Apunte.cSQLDesigner.ExistsForm(Com, nbtableanexa & "." & nbnewForm) Then
                        _Apunte.cClaseBase.TrataErrorSTATIC(Com.GetWord("¬Ya existe un formulario con ese nombre", Nothing), Com, "DESIGNER_AddNewElem", True)
                        Return cUtilCadena.AddError(Com.GetWord("¬Ya existe un formulario con ese nombre", Nothing))
                    End If

                    Dim F As _Apunte.cCatalogFormulario
                    ' On success the new form becomes the loaded form of the page stored under
                    ' idvsesion, so later calls with that key work on it, and its Nombre is
                    ' returned.
                    F = _Apunte.cCatalogFormulario.CreateForm(Com, nbtableanexa, nbnewForm, nbcolumnanexo, nbdescform, ScriptError)
                    If F IsNot Nothing Then
                        idelem = F.Nombre
                        AuxPage.Formulario = F
                        HttpContext.Current.Session(idvsesion) = AuxPage
                    End If

            End Select
            ' A ScriptError that is set but does not start with 'ERROR:' is looked up through
            ' GetWord, wrapped by AddError and logged with TrataError. A value already carrying
            ' that prefix is left as is.
            If cUtilCadena.IsNotNull(ScriptError) And Not ScriptError.StartsWith("ERROR:") Then
                ScriptError = cUtilCadena.AddError(Com.GetWord(ScriptError, Nothing))
                Com.TrataError(ScriptError, "Designer_AddNewElem", "", False)
            End If

            ' A non-empty idelem wins even when ScriptError holds text. Otherwise the error text,
            ' possibly empty, is returned; for example, a tab whose creation gave Nothing yields
            ' ScriptError.
            Return IIf(cUtilCadena.IsNotNull(idelem), idelem, ScriptError)
        Catch ex As Exception
            If Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, Com, "Designer_AddNewElem", True)
            ' After an exception, ScriptError holds whatever was set before the failure, which may
            ' be an empty string.
            Return ScriptError
        Finally
            If BD IsNot Nothing Then BD.Cerrar()
        End Try
    End Function

    ''' <summary>
    ''' Removes an element of the loaded form by eTipoElemento code and returns True only when the
    ''' element's Delete reports success. In each case the element leaves the in-memory collection
    ''' before Delete(False) runs, so a False from Delete still leaves it removed from the loaded
    ''' form. Setup runs before the Try, relying on its own handler.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function DeleteElem(ByVal idvsesion As String, ByVal idelem As String, ByVal type As Integer) As Boolean
        Dim AuxCom As _Apunte.cComunArea = Nothing
        Dim AuxPage As cAuxPage_ = Nothing
        Dim BD As cbasedatos = Nothing
        Dim Formulario As _Apunte.cCatalogFormulario = Nothing
        Dim Com As _Apunte.cComunArea = Nothing
        Dim Delete As Boolean = False


        If InicializarOperacion(AuxCom, AuxPage, idvsesion, Formulario, String.Empty, String.Empty, Com, BD, "DeleteElem") = False Then
            Return False
        End If

        Try

            Select Case type

                Case eTipoElemento.TAB
                    ' A form always keeps at least one tab, and a tab is deleted only when none of
                    ' its child blocks holds controls. All blocks are checked before any is
                    ' deleted. For example, with two tabs, deleting an emptied second tab first
                    ' deletes its child blocks and then the tab.
                    If Formulario.Tabs.Count < 2 Then Return False
                    Dim TAB As _Apunte.cCatalogFormularioTab
                    TAB = CType(Formulario.Tabs.Item(idelem), _Apunte.cCatalogFormularioTab)
                    If TAB Is Nothing Then Return False

                    For Each bl As _Apunte.cCatalogFormularioBloque In TAB.BloquesHijos
                        If bl.ControlesOrdenados.Count > 0 Then Return False
                    Next

                    For Each bl As _Apunte.cCatalogFormularioBloque In TAB.BloquesHijos
                        bl.Delete(False)
                    Next


                    Formulario.Tabs.Remove(idelem)
                    Delete = TAB.Delete(False)

                Case eTipoElemento.ED
                    Dim ED As _Apunte.cCatalogFormularioElementoDiseno
                    ED = CType(Formulario.ElementosDiseno.Item(idelem), _Apunte.cCatalogFormularioElementoDiseno)
                    If ED Is Nothing Then Return False
                    Formulario.ElementosDiseno.Remove(idelem)
                    Delete = ED.Delete(False)

                Case eTipoElemento.BLOQUE
                    Dim BL As _Apunte.cCatalogFormularioBloque
                    BL = CType(Formulario.Bloques.Item(idelem), _Apunte.cCatalogFormularioBloque)

                    ' Order: ReasignarAlPadre, detach from the container block, save the
                    ' container, remove from Bloques, then Delete. There is no Nothing check here,
                    ' so an unknown id throws and the Catch returns False.
                    BL.ReasignarAlPadre()

                    Dim padre As _Apunte.cCatalogFormularioBloque
                    padre = BL.Bloquecontenedor
                    padre.RemoveBloqueHijo(BL)
                    padre.Save(True, False)
                    Formulario.Bloques.Remove(idelem)
                    Delete = BL.Delete(False)

                Case eTipoElemento.CTRL
                    Dim CPF As _Apunte.cCatalogProcesoCampo = Nothing
                    ' As in changeProp, the id may be a field name or a column name mapped through
                    ' NombreCampoXNombrecolumna.
                    If Formulario.CamposFormulario.Contains(idelem) Then
                        CPF = Formulario.CamposFormulario.Item(idelem)
                    Else
                        idelem = Formulario.NombreCampoXNombrecolumna(idelem)
                        If Formulario.CamposFormulario.Contains(idelem) Then
                            CPF = Formulario.CamposFormulario.Item(idelem)
                        End If
                    End If
                    If CPF Is Nothing Then Return False
                    Formulario.CamposFormulario.Remove(idelem)
                    Delete = CPF.Delete(False)

                Case eTipoElemento.FORM
                    ' The form is deleted only when NotExistValueAsForeignKey finds no
                    ' WF_CATALOGFASE row holding its name in CATALOGFORMULARIODESIGNER. After
                    ' deletion the page forgets the form, and the ReloadformDesigner value set by
                    ' CargarFormDiseno is cleared.
                    Delete = _Apunte.cSQLDesigner.NotExistValueAsForeignKey(Com, Com.DataModel.WF_CATALOGFASE, "CATALOGFORMULARIODESIGNER", Formulario.Nombre)
                    If Delete Then
                        Delete = Formulario.Delete(False)
                        AuxPage.Formulario = Nothing
                        HttpContext.Current.Session(idvsesion) = AuxPage
                        HttpContext.Current.Session("ReloadformDesigner") = String.Empty
                    End If
            End Select

            Return Delete
        Catch ex As Exception
            If Com IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, Com, "DeleteElem", False)
            Return False
        Finally
            If BD IsNot Nothing Then BD.Cerrar()
        End Try
    End Function

    ''' <summary>
    ''' Returns a JSON array of autocomplete items for forms matching value, with value and label
    ''' both the form name and active True. With same True, the search is limited to the loaded
    ''' form's TablaDatos; otherwise an empty table name is passed. It uses the connection of the
    ''' shared VariablesGlobales area, not the form's own.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CargarListaFormulariosMismaTabla(ByVal idvsesion As String, ByVal nbform As String, ByVal same As Boolean, ByVal value As String) As String
        Dim AuxCom As _Apunte.cComunArea = Nothing
        Dim AuxPage As cAuxPage_ = Nothing
        Dim BD As cbasedatos = Nothing
        Dim Formulario As _Apunte.cCatalogFormulario = Nothing

        Try
            AuxCom = HttpContext.Current.Session("VariablesGlobales")
            AuxPage = HttpContext.Current.Session(idvsesion)
            If AuxPage Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxCom.GetWord("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", Nothing), AuxCom, "DESIGNER_CargarListaFormulariosMismaTabla", True)
                Return Nothing
            End If
            Formulario = AuxPage.Formulario
            If Formulario Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxCom.GetWord("¬El formulario no existe", Nothing), AuxCom, "DESIGNER_CargarListaFormulariosMismaTabla", True)
                Return Nothing
            End If
            BD = AuxCom.BaseDatos
            BD.ReAbrir()
            Dim js As System.Web.Script.Serialization.JavaScriptSerializer
            Dim lista As List(Of cAutocomplete_Item)
            Dim LC As _Comunes.cSelect_
            If same Then
                LC = _Apunte.cSQLDesigner.GetFormsTable(AuxCom, Formulario.TablaDatos, value)
            Else
                LC = _Apunte.cSQLDesigner.GetFormsTable(AuxCom, String.Empty, value)
            End If
            lista = New Generic.List(Of cAutocomplete_Item)
            ' At most 100 items. The counter is checked after each addition, so the 100th item
            ' ends the loop: 250 matching rows give 100 items, and 40 rows give 40.
            Dim max As Integer = 100
            While Not LC.EOF
                Dim c As New cAutocomplete_Item
                c.value = LC.Campo(0).ToString
                c.label = LC.Campo(0).ToString
                c.active = True
                lista.Add(c)
                max -= 1
                If max <= 0 Then Exit While
                LC.MoveNext()
            End While
            LC.Close()
            If lista Is Nothing Then
                Return String.Empty
            End If
            js = New System.Web.Script.Serialization.JavaScriptSerializer
            Return js.Serialize(lista)
        Catch ex As Exception
            If AuxCom IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxCom, "CargarListaFormulariosMismaTabla", False)
            Return Nothing
        Finally
            If BD IsNot Nothing Then BD.Cerrar()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first three columns of each GetDataTypes(AuxCom, 0) row as a list of string
    ''' lists, which the ScriptMethod attribute sends as JSON arrays. Absent columns become empty
    ''' strings, and only the page object must exist in session.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CargarListaTipos(ByVal idvsesion As String) As List(Of List(Of String))
        Dim AuxCom As _Apunte.cComunArea = Nothing
        Dim AuxPage As cAuxPage_ = Nothing
        Dim BD As cbasedatos = Nothing
        Dim Campos As List(Of List(Of String)) = Nothing

        Try
            AuxCom = HttpContext.Current.Session("VariablesGlobales")
            AuxPage = HttpContext.Current.Session(idvsesion)
            If AuxPage Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxCom.GetWord("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", Nothing), AuxCom, "DESIGNER_CargarListaTipos", True)
                Return Nothing
            End If
            BD = AuxCom.BaseDatos
            BD.ReAbrir()
            Dim LC_Todos As _Comunes.cSelect_ = _Apunte.cSQLDesigner.GetDataTypes(AuxCom, 0)
            If LC_Todos Is Nothing Then Return Nothing
            Campos = New List(Of List(Of String))
            While Not LC_Todos.EOF
                Dim C As New List(Of String)
                C.Add(LC_Todos.CampoSiExiste(0, "").ToString)
                C.Add(LC_Todos.CampoSiExiste(1, "").ToString)
                C.Add(LC_Todos.CampoSiExiste(2, "").ToString)
                Campos.Add(C)
                LC_Todos.MoveNext()
            End While
            LC_Todos.Close()
            Return Campos
        Catch ex As Exception
            If AuxCom IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxCom, "CargarListaTipos", False)
            Return Nothing
        Finally
            If BD IsNot Nothing Then BD.Cerrar()
        End Try
    End Function

    ''' <summary>
    ''' Returns six columns per row of GetTableFields for nbform and the loaded form's TablaDatos,
    ''' as string lists with empty strings for absent columns. A form with no data table is rejected
    ''' with the invalid-name message and Nothing.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CargarCampoExistente(ByVal idvsesion As String, ByVal nbform As String) As List(Of List(Of String))
        Dim AuxCom As _Apunte.cComunArea = Nothing
        Dim AuxPage As cAuxPage_ = Nothing
        Dim BD As cbasedatos = Nothing
        Dim Campos As List(Of List(Of String)) = Nothing
        Dim Formulario As _Apunte.cCatalogFormulario = Nothing

        Try
            AuxCom = HttpContext.Current.Session("VariablesGlobales")
            AuxPage = HttpContext.Current.Session(idvsesion)
            If AuxPage Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxCom.GetWord("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", Nothing), AuxCom, "DESIGNER_CargarCampoExistente", True)
                Return Nothing
            End If
            Formulario = AuxPage.Formulario
            If Formulario Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxCom.GetWord("¬El formulario no existe", Nothing), AuxCom, "DESIGNER_CargarCampoExistente", True)
                Return Nothing
            End If
            BD = AuxCom.BaseDatos
            BD.ReAbrir()
            Dim nbtable As String = Formulario.TablaDatos
            If cUtilCadena.IsNull(nbtable) Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxCom.GetWord("¬Nombre no válido", Nothing) & " [table]", AuxCom, "DESIGNER_CargarCampoExistente", True)
                Return Nothing
            End If

            Dim LC As _Comunes.cSelect_ = _Apunte.cSQLDesigner.GetTableFields(AuxCom, nbform, nbtable)
            If LC Is Nothing Then Return Nothing
            Campos = New List(Of List(Of String))
            While Not LC.EOF
                Dim C As New List(Of String)
                C.Add(LC.CampoSiExiste(0, "").ToString)
                C.Add(LC.CampoSiExiste(1, "").ToString)
                C.Add(LC.CampoSiExiste(2, "").ToString)
                C.Add(LC.CampoSiExiste(3, "").ToString)
                C.Add(LC.CampoSiExiste(4, "").ToString)
                C.Add(LC.CampoSiExiste(5, "").ToString)
                Campos.Add(C)
                LC.MoveNext()
            End While
            LC.Close()
            Return Campos
        Catch ex As Exception
            If AuxCom IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxCom, "CargarCampoExistente", False)
            Return Nothing
        Finally
            If BD IsNot Nothing Then BD.Cerrar()
        End Try
    End Function

    ''' <summary>
    ''' Returns a JSON array of autocomplete items from GetNotExistsColumn for nbform and the loaded
    ''' form's table. The value is column 0, and the label appends column 1 in brackets and then
    ''' column 2, so 'PRECIO', 'NUMBER' and 'Precio' give 'PRECIO [NUMBER]  Precio'. Exceptions
    ''' return Nothing without logging.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CargarColumnaNoExistente(ByVal idvsesion As String, ByVal nbform As String) As String
        Dim AuxCom As _Apunte.cComunArea = Nothing
        Dim AuxPage As cAuxPage_ = Nothing
        Dim BD As cbasedatos = Nothing
        Dim Formulario As _Apunte.cCatalogFormulario = Nothing

        Try
            AuxCom = HttpContext.Current.Session("VariablesGlobales")
            AuxPage = HttpContext.Current.Session(idvsesion)
            If AuxPage Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxCom.GetWord("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", Nothing), AuxCom, "DESIGNER_CargarColumnaNoExistente", True)
                Return Nothing
            End If
            Formulario = AuxPage.Formulario
            If Formulario Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxCom.GetWord("¬El formulario no existe", Nothing), AuxCom, "DESIGNER_CargarColumnaNoExistente", True)
                Return Nothing
            End If
            BD = AuxCom.BaseDatos
            BD.ReAbrir()
            Dim nbtable As String = Formulario.TablaDatos
            Dim js As System.Web.Script.Serialization.JavaScriptSerializer
            Dim lista As List(Of cAutocomplete_Item)
            Dim LC As _Comunes.cSelect_
            LC = _Apunte.cSQLDesigner.GetNotExistsColumn(AuxCom, nbform, nbtable)
            lista = New Generic.List(Of cAutocomplete_Item)
            While Not LC.EOF
                Dim c As cAutocomplete_Item = New cAutocomplete_Item
                c.value = LC.Campo(0).ToString
                c.label = LC.Campo(0).ToString & " [" & LC.CampoSiExiste(1, "").ToString & "]  " & LC.CampoSiExiste(2, "").ToString
                c.active = True
                lista.Add(c)
                LC.MoveNext()
            End While
            LC.Close()
            If lista Is Nothing Then
                Return String.Empty
            End If
            js = New System.Web.Script.Serialization.JavaScriptSerializer
            Return js.Serialize(lista)
        Catch ex As Exception
            Return Nothing
        Finally
            If BD IsNot Nothing Then BD.Cerrar()
        End Try
    End Function

    ''' <summary>
    ''' Writes the loaded form's stored XML to a file and returns its web path. PA_Responsive forms
    ''' read the XML through XMLBBDDResponsive, others through XMLBBDDPA. An empty result returns
    ''' the not-found message instead of a path, and an exception returns the could-not-retrieve
    ''' message.
    ''' </summary>
    <WebMethod(enableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function LeerXML(ByVal idvsesion As String) As String
        Dim AuxCom As _Apunte.cComunArea = Nothing
        Dim AuxPage As cAuxPage_ = Nothing
        Dim BD As cbasedatos = Nothing
        Dim F As _Apunte.cCatalogFormulario = Nothing

        Try
            AuxCom = HttpContext.Current.Session("VariablesGlobales")
            AuxPage = HttpContext.Current.Session(idvsesion)
            If AuxPage Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxCom.GetWord("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", Nothing), AuxCom, "DESIGNER_LeerXML", True)
                Return Nothing
            End If
            F = AuxPage.Formulario
            If F Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxCom.GetWord("¬El formulario no existe", Nothing), AuxCom, "DESIGNER_LeerXML", True)
                Return Nothing
            End If
            BD = AuxCom.BaseDatos
            BD.ReAbrir()

            Dim XML As String = String.Empty
            Dim Query As cQueryGen
            Query = BD.NewQueryGenerator

            If F.PA_Responsive Then
                XML = _Apunte.cSQLDesigner.XMLBBDDResponsive(AuxCom, F.Nombre)
            Else
                XML = _Apunte.cSQLDesigner.XMLBBDDPA(AuxCom, F.Nombre)
            End If


            If cUtilCadena.IsNull(XML) Then
                _Apunte.cClaseBase.TrataErrorSTATIC(AuxCom.GetWord("¬No se encuentra o no existe el esquema XML", Nothing), AuxCom, "DESIGNER_LeerXML", True)
                Return AuxCom.GetWord("¬No se encuentra o no existe el esquema XML", Nothing)
            End If

            Dim content As Byte() = (New System.Text.UTF8Encoding(True).GetBytes(XML))
            ' Path example for form 'ventas': the relative path is '\TmpFiles\ventas.xml'. Its
            ' leading backslash is dropped before it is appended to SessionAppPath, so
            ' SessionAppPath must end with a separator. The caller receives
            ' '/TmpFiles/ventas.xml'.
            Dim RutaRelativa = "\TmpFiles\" & F.Nombre.Trim & ".xml"
            Dim ruta = AuxCom.SessionAppPath & RutaRelativa.Substring(1)
            ' A StreamWriter built from a path alone overwrites an existing file and writes UTF-8.
            ' The first line is an XML comment holding the form name, followed by the XML.
            Dim ArchivoSW As StreamWriter = New System.IO.StreamWriter(ruta)
            Dim l As String
            l = "-".PadRight(F.Nombre.Length, "-")
            ArchivoSW.WriteLine("<!---" & F.Nombre & "-->")
            ArchivoSW.WriteLine(XML)
            ArchivoSW.Flush()
            ArchivoSW.Close()
            Return (RutaRelativa.Replace("\", "/"))
        Catch ex As Exception
            Return AuxCom.GetWord("¬No se pudo recuperar el XML", Nothing)
        Finally
            If BD IsNot Nothing Then BD.Cerrar()
        End Try
    End Function


    ''' <summary>
    ''' Hidden marker appended to every property panel: data-tp holds the type code (F, ED, C, TD,
    ''' TAB, BL) and data-id the element id, the same pair changeProp receives. Neither value is
    ''' encoded here, and the element id is always WFDisFormTP.
    ''' </summary>
    Private Function AddIdentificadorDeElemento(ByVal Tipo As String, ByVal Id As String) As String

        Dim s As String = String.Format("<input type='hidden' id='WFDisFormTP' data-tp='{0}' data-id='{1}'/>", Tipo, Id)
        Return s
    End Function

    ''' <summary>
    ''' Turns one property group into table rows: a header row built from the first property's
    ''' Grupo, then one label/editor row per property. Definición rows stay open, while every other
    ''' group's rows get collapse and its header gets hiddenchilds. Clicking a header toggles
    ''' collapse on the rows up to the next header. An empty group yields an empty string with no
    ''' header.
    ''' </summary>
    Private Function PPropGrupo2HtmlControl(ByVal aCom As _Apunte.cComunArea, ByVal Grupo As Generic.List(Of _Apunte.cPropiedad)) As String

        Dim str As New System.Text.StringBuilder
        Dim primera As Boolean = True
        For Each p As _Apunte.cPropiedad In Grupo
            Dim collapse As String = IIf(p.Grupo = "¬Definición", String.Empty, " collapse ")

            If primera Then
                Dim hiddenchild As String = IIf(cUtilCadena.IsNull(collapse), String.Empty, " hiddenchilds ")
                str.Append("<tr class=' PWTableHeader " & hiddenchild & "' onclick="" $(this).nextUntil('.PWTableHeader').toggleClass('collapse');$(this).toggleClass('hiddenchilds');""><td = ' PWTableCellHeader ' colspan='2'><span class='caret'></span>" & vbTab & aCom.GetWord(p.Grupo, Nothing) & "</td></tr>")
                primera = False
            End If
            ' The property's description becomes a title tooltip on the label cell, quoted with a
            ' single quote by Str2JavascriptParametro.
            Dim title As String = " title=" & cUtilCadena.Str2JavascriptParametro(aCom.GetWord(p.Descripcion, Nothing), "'") & " "
            str.Append("<tr class=' PWTableRow " & collapse & "'>")
            str.Append("<td class= ' PWTableCell ' " & title & ">" & aCom.GetWord(p.Titulo, Nothing) & ": </td>")
            str.Append("<td class= ' PWTableCell '>")
            str.Append(PProp2HtmlControl(aCom, p))
            str.Append("</td></tr>")
        Next
        Return str.ToString
    End Function

    ''' <summary>
    ''' Returns the editor for one property, with Prop.Nombre as the element id that changeProp
    ''' later receives as IdProp. Properties not modifiable by design go to the read-only renderer.
    ''' Text, integer and decimal values become text inputs tagged text, int or dec; Booleans become
    ''' a select; combos a select of ValoresParaCombo; editable combos an input with a dropdown;
    ''' scripts a read-only textarea; dates a disabled-style input. Any other TipoValor yields an
    ''' empty cell.
    ''' </summary>
    Private Function PProp2HtmlControl(ByVal aCom As _Apunte.cComunArea, ByVal Prop As _Apunte.cPropiedad) As String
        If Not Prop.ModificableXDisenio Then Return PProp2HtmlControlReadOnly(aCom, Prop)
        Dim str As New System.Text.StringBuilder
        Dim Id As String = Prop.Nombre
        Dim PWClass As String = " form-control PWTextBox " & IIf(Prop.ModificableXDisenio, String.Empty, " PWTextBoxDisabled ") & " PWDprop "

        Select Case Prop.TipoValor
            Case _Apunte.cPropiedad.eTipoValor.STR
                ' Values are quoted with Str2JavascriptParametro, using a double quote for STR and
                ' a single quote for INT and DEC.
                str.Append("<input type ='textbox' id='" & Id & "' class='" & PWClass & " text' value=" & cUtilCadena.Str2JavascriptParametro(Prop.Valor, """") & "/>")

            Case _Apunte.cPropiedad.eTipoValor.BOOL
                str.Append("<select id='" & Id & "' class='" & PWClass & " sel' >")
                ' The blank option lets a Boolean show no value, while '1' or '0' in Prop.Valor
                ' selects the matching option.
                str.Append("<option value=''></option>" & _
                           "<option value='1' " & IIf(Prop.Valor = "1", "selected", String.Empty) & ">" & aCom.GetWord("¬Sí", Nothing) & "</option>" & _
                           "<option value='0'" & IIf(Prop.Valor = "0", "selected", String.Empty) & ">" & aCom.GetWord("¬No", Nothing) & "</option>")

            Case _Apunte.cPropiedad.eTipoValor.INT
                str.Append("<input type ='textbox' id='" & Id & "' class='" & PWClass & " int' value=" & cUtilCadena.Str2JavascriptParametro(Prop.Valor, "'") & "/>")

            Case _Apunte.cPropiedad.eTipoValor.DEC
                str.Append("<input type ='textbox' id='" & Id & "' class='" & PWClass & " dec' value=" & cUtilCadena.Str2JavascriptParametro(Prop.Valor, "'") & "/>")
            Case _Apunte.cPropiedad.eTipoValor.Combo
                str.Append("<select id='" & Id & "' class='" & PWClass & " sel' >")
                If Prop.ValoresParaCombo Is Nothing Then
                    str.Append("<option value=''></option>")
                Else
                    Dim sel As Boolean = False
                    ' Each key becomes an option value, with its dictionary entry as the visible
                    ' text, and the key equal to Prop.Valor is selected. With no match, the
                    ' browser shows the first option.
                    For Each k As String In Prop.ValoresParaCombo.Keys
                        str.Append("<option " & IIf(k = Prop.Valor, "selected", String.Empty) & "  value=" & cUtilCadena.Str2JavascriptParametro(k, "'") & ">" & Prop.ValoresParaCombo.Item(k) & "</option>")
                    Next
                End If
                str.Append("</select>")
            Case _Apunte.cPropiedad.eTipoValor.ComboEditable

                ' Editable combo: the text input holds the current value, and the dropdown lists
                ' each key as data-value with its text.
                str.Append("<div class='PWDSelectorEditable'>")
                str.Append("<input type='text' id= '" & Id & "' class='" & PWClass & " dropdown-toggle' value = " & cUtilCadena.Str2JavascriptParametro(Prop.Valor, "'") & "/>")
                str.Append("<ul class='dropdown-menu'>")

                If Prop.ValoresParaCombo IsNot Nothing Then
                    For Each k As String In Prop.ValoresParaCombo.Keys
                        str.Append("<li><a href='#' data-value=" & cUtilCadena.Str2JavascriptParametro(k, "'") & ">" & Prop.ValoresParaCombo(k) & "</a></li>")
                    Next
                End If
                str.Append("</ul>")

                str.Append("<span role='button' class='input-group-addon dropdown-toggle' data-toggle='dropdown' aria-haspopup='true' aria-expanded='false'></span>")

                str.Append("</div>")

            Case _Apunte.cPropiedad.eTipoValor.ScriptSimple
                Dim ScriptControl As New System.Web.Script.Serialization.JavaScriptSerializer
                Dim msjayuda As String = String.Empty
                ' Help text for script properties is serialized to JSON and placed in the msjayuda
                ' attribute, with ' FROM DUAL;' appended on an Oracle connection. For example,
                ' CFDT_VALIDADOR on Oracle stores the JSON string of SELECT '[Mensaje de Error]'
                ' FROM DUAL. Other properties use the MsjAyuda of cPropiedad_Calculo when present.
                Dim PLSQLFromDual As String = IIf(aCom.BaseDatos.TipoConexion = _Comunes.enumtipoconexion.Oracle, " FROM DUAL;", String.Empty)

                Select Case Prop.Nombre.ToUpper
                    Case "CFDT_VALIDADOR"
                        msjayuda = ScriptControl.Serialize("SELECT '[Mensaje de Error]'" & PLSQLFromDual)
                    Case "CFDT_CONDICIONAL"
                        msjayuda = ScriptControl.Serialize("SELECT 'Nombre Formulario'" & PLSQLFromDual)
                    Case Else
                        If TypeOf (Prop) Is _Apunte.cPropiedad_Calculo Then
                            msjayuda = CType(Prop, _Apunte.cPropiedad_Calculo).MsjAyuda
                            If cUtilCadena.IsNotNull(msjayuda) Then msjayuda = ScriptControl.Serialize(msjayuda & PLSQLFromDual)

                        End If
                End Select

                ' The script text is HTML-encoded inside a read-only textarea, so this panel shows
                ' it but does not edit it.
                str.Append("<textarea readonly id='" & Id & "' class='PWTextBox PWTextBoxDisabled PWDprop script' msjayuda='" & msjayuda & "'>")
                str.Append(System.Web.HttpUtility.HtmlEncode(Prop.Valor))
                str.Append("</textarea>")

            Case _Apunte.cPropiedad.eTipoValor.FechaConTime, _Apunte.cPropiedad.eTipoValor.FechaSinTime
                ' The input's value is the stored Prop.Valor text; strfecha holds the date
                ' formatted with aCom.FormatoFecha when dd/MM/yyyy parsing succeeds.
                Dim fecha As New cCIBFecha(Prop.Valor, "dd/MM/yyyy", Nothing)
                Dim strfecha As String = String.Empty
                If Not fecha.IsNothing Then strfecha = fecha.ToString(aCom.FormatoFecha)
                str.Append("<input type ='textbox' id='" & Id & "' " & " class='PWTextBox PWTextBoxDisabled PWDprop text' value=" & cUtilCadena.Str2JavascriptParametro(Prop.Valor, "'") & "/>")

        End Select

        Return str.ToString
    End Function

    ''' <summary>
    ''' Read-only display for properties not modifiable by design, with text HTML-encoded through
    ''' Server.HtmlEncode. Booleans show as a disabled checkbox, checked when Str2Bool reads true
    ''' (default false). Integers pass through Str2StrNum, and combos show the text of the key equal
    ''' to the value, nothing when none matches. Scripts appear in a read-only textarea, and dates
    ''' are reformatted with aCom.FormatoFecha.
    ''' </summary>
    Private Function PProp2HtmlControlReadOnly(ByVal aCom As _Apunte.cComunArea, ByVal Prop As _Apunte.cPropiedad) As String
        Dim Valor As String = String.Empty
        If Prop.Valor IsNot Nothing Then Valor = Prop.Valor
        Dim str As New System.Text.StringBuilder
        Select Case Prop.TipoValor
            Case _Apunte.cPropiedad.eTipoValor.BOOL
                str.Append("<input type ='checkbox' disabled" & IIf(cUtilCadena.Str2Bool(Prop.Valor, False), " checked", String.Empty) & "/>")
            Case _Apunte.cPropiedad.eTipoValor.INT
                str.Append(Server.HtmlEncode(cUtilCadena.Str2StrNum(Prop.Valor, String.Empty)))
            Case _Apunte.cPropiedad.eTipoValor.Combo
                For Each k As String In Prop.ValoresParaCombo.Keys
                    If k = Prop.Valor Then
                        str.Append(Server.HtmlEncode(Prop.ValoresParaCombo(k)))
                    End If
                Next
            Case _Apunte.cPropiedad.eTipoValor.ScriptSimple
                str.Append("<textarea readonly class='PWTextBox PWTextBoxDisabled PWDprop'>")
                str.Append(Server.HtmlEncode(Prop.Valor))
                str.Append("</textarea>")
            Case _Apunte.cPropiedad.eTipoValor.FechaConTime, _Apunte.cPropiedad.eTipoValor.FechaSinTime

                ' Dates are read as dd/MM/yyyy; when cCIBFecha reports IsNothing, the cell stays
                ' empty.
                Dim fecha As New cCIBFecha(Prop.Valor, "dd/MM/yyyy", Nothing)
                Dim strfecha As String = String.Empty
                If Not fecha.IsNothing Then strfecha = fecha.ToString(aCom.FormatoFecha)
                str.Append(Server.HtmlEncode(strfecha))
            Case _Apunte.cPropiedad.eTipoValor.STR
                str.Append(Server.HtmlEncode(Prop.Valor))
            Case Else
                str.Append(Server.HtmlEncode(Prop.Valor))
        End Select
        Return str.ToString
    End Function

    ''' <summary>
    ''' Builds the design-mode control of F inside DivDelFormulario, a new div when Nothing is
    ''' given, and returns the control with that div as its parent. With F Nothing, the container
    ''' goes to Formulario_Vacio and Nothing is returned. On an exception, an alert is registered on
    ''' page P and Nothing is returned.
    ''' </summary>
    Private Function CrearControlFormulario(ByVal F As _Apunte.cCatalogFormulario, ByVal DivDelFormulario As System.Web.UI.HtmlControls.HtmlControl, ByVal P As System.Web.UI.Page) As cControlFormulario
        Dim FormControl As cControlFormularioRespDiseno
        Try
            If F Is Nothing Then
                cUtilForm.Formulario_Vacio(DivDelFormulario)
                Return Nothing
            End If

            If DivDelFormulario Is Nothing Then DivDelFormulario = New System.Web.UI.HtmlControls.HtmlGenericControl("div")

            FormControl = New cControlFormularioRespDiseno(P, F, Nothing)


            ' ConstruirControl is called once, with fixed arguments, before the control is placed.
            ' The container is then cleared so it holds only this control, and both get width 100%
            ' with the control's ID set to DIVControlFormulario.
            FormControl.ConstruirControl(True, 0, 0, False, False)

            DivDelFormulario.Controls.Clear()
            DivDelFormulario.Controls.Add(FormControl)
            DivDelFormulario.Style("width") = "100%"
            FormControl.Style("width") = "100%"
            FormControl.ID = "DIVControlFormulario"
            Return FormControl

        Catch ex As Exception

            cUtilMisc.sMensajeAlert(ex.Message, "cUtilForm.CrearControlFormulario", _Apunte.cApunteGen.eTiposDeAlert.Bad, P, "MyBody")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shared setup for methods that take a session key. It fills AuxCom from VariablesGlobales,
    ''' Axp from the given key, Formulario from Axp, cCom from the form's MiCom and BD from cCom,
    ''' then copies the global connection's debug flag and reopens cCom. It returns True only when
    ''' all are present. Outputs assigned before a failing check stay assigned, which AddNewElem
    ''' relies on for AuxCom. Callers close BD in their Finally, and on an exception this method
    ''' closes BD itself.
    ''' </summary>
    Private Function InicializarOperacion(ByRef AuxCom As _Apunte.cComunArea, ByRef Axp As cAuxPage_, ByVal idvsesion As String, ByRef Formulario As _Apunte.cCatalogFormulario, _
                                          ByVal nbform As String, ByVal idvalue As String, ByRef cCom As _Apunte.cComunArea, ByRef BD As cbasedatos, ByVal Procedimiento As String) As Boolean

        Try
            AuxCom = HttpContext.Current.Session("VariablesGlobales")
            If AuxCom Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", "DESIGNER_InicializarOperacion_" & Procedimiento, True)
                Return False
            End If

            Axp = HttpContext.Current.Session(idvsesion)
            If Axp Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC("¬Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo", AuxCom, "DESIGNER_InicializarOperacion_" & Procedimiento, True)
                Return False
            End If
            Formulario = Axp.Formulario

            If Formulario Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC("¬El formulario no existe", AuxCom, "DESIGNER_InicializarOperacion_" & Procedimiento, True)
                Return False
            End If

            cCom = Formulario.MiCom
            If cCom Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC("¬Error al cargar la estructura del formulario", AuxCom, "DESIGNER_InicializarOperacion_" & Procedimiento, True)
                Return False
            End If


            BD = cCom.BaseDatos
            BD.debug = AuxCom.BaseDatos.debug

            If BD Is Nothing Then
                _Apunte.cClaseBase.TrataErrorSTATIC(cCom.GetWord("¬Se ha producido un error al conectar con la base de datos", Nothing), cCom, "DESIGNER_InicializarOperacion_" & Procedimiento, True)
                Return False
            End If

            cCom.Reabrir()
            Return True
        Catch ex As Exception
            If AuxCom IsNot Nothing Then _Apunte.cClaseBase.TrataErrorSTATIC(ex, AuxCom, Procedimiento, False)
            If BD IsNot Nothing Then BD.Cerrar()
            Return False
        End Try
    End Function

End Class
