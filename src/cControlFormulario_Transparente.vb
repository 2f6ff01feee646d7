' Lays out one tab of a web form panel by adding a control for each field and each design element
' of the tab at absolute positions, growing the panel's recorded height and width and the tab's
' height to fit each one. Field controls are registered by field name in ControlesPararaCampos,
' and Form2Web_Aniadir_funcionalidad_calculos_ later links them to each other and to the design
' elements found in pTabsElemDiseno through the calculation dependency collections. The OnLoad
' calculation results of tabs and blocks decide visibility, read-only state and which tab is the
' default. Client script is emitted for expandable fields, and hidden buttons are added so that a
' postback can run a calculation result kept in session or rebuild the control on a timer.
Imports _Apunte
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.HttpContext
Imports System.Drawing
Imports _Comunes


Partial Public Class cControlFormulario
    Inherits System.Web.UI.WebControls.Panel

#Region "Form2Web_AddCampos_Al_Tab"

    ''' <summary>
    ''' Adds a control for every field of TAB that has data, and tracks fields that appear more than
    ''' once. ContCamposRepetidos maps a field name to how many extra copies already exist. For
    ''' example, the first time a field appears it is not in pControlesPararaCampos, so its count
    ''' stays 0 and its control is registered; the second time the count becomes 1 and the copy is
    ''' read-only with NumeralRepeticion 1; the third time it becomes 2. AltoTab is passed ByRef and
    ''' comes back as the lowest bottom edge found in this tab.
    ''' </summary>
    Public Sub Form2Web_AddCampo_Al_Tab(ByVal TAB As _Apunte.cCatalogFormularioTab, ByRef ContCamposRepetidos As Collection, ByRef CamposFormularioExpandibles As Collection, ByRef ControlesCamposformularioExpandibles As Collection, ByRef avControl As Control, ByVal ind_TabSoloLectura As Boolean, ByVal AltoformIni As Integer, ByVal AnchoformIni As Integer, ByRef AltoTab As Integer)

        Dim elcontrol As cControlCampo
        Dim ElCampo As _Apunte.cCatalogProcesoCampo
        Dim VecesCampoRepetido As Integer

        For Each ElCampo In TAB.Campos

            ' The count is reset for each field, so a value of 0 means this field has no earlier
            ' copy.
            VecesCampoRepetido = 0
            ' The factory may return Nothing, and such a field is then skipped. The repeat count
            ' below is still updated for it.
            elcontrol = cControlCampo.ObtenerControlCampoApropiado(ElCampo, pPag, Me.CampoContenedor, TAB.Id, MiCom)

            If pControlesPararaCampos.Contains(ElCampo.Nombre) Then
                'Se ha ya utilizado
                If ContCamposRepetidos.Contains(ElCampo.Nombre) Then
                    '20110930
                    VecesCampoRepetido = ContCamposRepetidos.Item(ElCampo.Nombre)
                    ' A Collection item cannot be replaced by key, so the old count is removed
                    ' before the new one is added under the same name; adding a key that is
                    ' already present would throw.
                    ContCamposRepetidos.Remove(ElCampo.Nombre)
                End If
                VecesCampoRepetido += 1
                ContCamposRepetidos.Add(VecesCampoRepetido, ElCampo.Nombre)
            End If

            If Not elcontrol Is Nothing Then
                Try
                    ' A field with no entry in DatosFormulario gets no control at all. It is
                    ' neither registered nor used to size the form.
                    If pFormulario.DatosFormulario.Contains(ElCampo.Nombre) Then
                        elcontrol.DatoProceso = pFormulario.DatosFormulario(ElCampo.Nombre)
                    Else
                        Continue For
                    End If

                    elcontrol.MiControlFormularioContenedor = Me

                    ' Read-only is applied in layers: first the form-wide flag, then the tab flag,
                    ' then repetition. Each layer can only turn read-only on, never off.
                    elcontrol.ForzarSiempreSoloLectura = pSoloLectura

                    If Not elcontrol.ForzarSiempreSoloLectura And ind_TabSoloLectura Then
                        elcontrol.ForzarSiempreSoloLectura = True
                    End If

                    ' A repeated copy is never editable, whatever the form or tab flags say.
                    If VecesCampoRepetido > 0 Then
                        elcontrol.ForzarSiempreSoloLectura = True
                        elcontrol.NumeralRepeticion = VecesCampoRepetido
                    End If

                    ' IIf evaluates both of its arguments. It passes True when the tab is
                    ' read-only, and otherwise the field's own Sololectura_ value.
                    elcontrol.AddControls_ParaProporcionesAbsolutas(avControl, IIf(ind_TabSoloLectura, True, ElCampo.Sololectura_), True, True, AltoformIni, AnchoformIni, ElCampo.Visible_)

                    ' Only the first copy of a field is registered under its name. Registering a
                    ' copy as well would throw on the duplicate key.
                    If VecesCampoRepetido = 0 Then ControlesPararaCampos.Add(elcontrol, ElCampo.Nombre, Nothing, Nothing)

                    ' Expandable fields are kept once by name, for the resize script built in
                    ' form2Web_Aniadir_al_Tab_Funcionalidad_para_CamposFormularioExpandibles.
                    If CamposFormularioExpandibles.Contains(ElCampo.Nombre) Then
                        If Not ControlesCamposformularioExpandibles.Contains(ElCampo.Nombre) Then
                            ControlesCamposformularioExpandibles.Add(elcontrol, ElCampo.Nombre, Nothing, Nothing)
                        End If
                    End If


                    ' And binds tighter than Or here, so the condition reads (the field has a tab
                    ' and IdTab is not "-1") or the form has exactly one tab. Only those controls
                    ' make the form larger.
                    If Not elcontrol.CampoFormulario.MiTab Is Nothing And elcontrol.IdTab <> "-1" Or pFormulario.Tabs.Count = 1 Then

                        ' For example, with MaxTop 400, AltoformIni 20 and
                        ' EspacioReservadoParaTabs 30, the needed height is 450. If Altoform is
                        ' 420, it becomes 450 and the CSS height becomes 465px.
                        If elcontrol.MaxTop + AltoformIni + EspacioReservadoParaTabs > Me.Altoform Then
                            Me.Altoform = elcontrol.MaxTop + AltoformIni + EspacioReservadoParaTabs
                            '20120122
                            'Por los tooltips de help. Arrastra el parámetro el alto de letra
                            Me.Style("height") = CStr(Me.Altoform + 15) & "px"
                        End If

                        ' The width also reserves room for the tree and a margin, and unlike the
                        ' height it gets no extra 15px in the style.
                        If elcontrol.MaxLeft + AnchoformIni + EspacioReservadoParaArbol + ESPACIO_RESERVADO_MARGEN_RAZONABLE > Me.Anchoform Then
                            Me.Anchoform = elcontrol.MaxLeft + AnchoformIni + EspacioReservadoParaArbol + ESPACIO_RESERVADO_MARGEN_RAZONABLE
                            Me.Style("width") = Me.Anchoform & "px"
                        End If

                        ' AltoTab is measured the same way as the form height, but it only tracks
                        ' this tab.
                        If elcontrol.MaxTop + AltoformIni + EspacioReservadoParaTabs > AltoTab Then
                            AltoTab = elcontrol.MaxTop + AltoformIni + EspacioReservadoParaTabs
                        End If

                    End If

                Catch ex As Exception
                    ' A failure on one field is logged and shown, and the loop goes on with the
                    ' next field.
                    cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "Form2Web[" & NombreFormulario & "][" & elcontrol.NombreControl & "]", pPag, "Mybody")
                End Try
            End If


        Next

    End Sub

#End Region


#Region "Form2Web_AddElementosdisenio_Al_Tab"

    ''' <summary>
    ''' Adds the design elements of TAB, either only the cControlElementoHtml ones or only the
    ''' others, depending on Ind_SolocontrolesHTML. Calling it once with each value therefore covers
    ''' both kinds. Subform elements are kept per tab in EDSubformulariosXTab, and all added
    ''' elements are kept by Id in ElemDisXTab. The form and the tab grow to fit each element, as
    ''' they do for fields.
    ''' </summary>
    Public Sub Form2Web_AddElementosdisenio_Al_Tab(ByVal TAB As _Apunte.cCatalogFormularioTab, ByRef EDSubformulariosXTab As Collection, ByRef ElemDisXTab As Collection, ByRef avControl As Control, ByVal ind_TabSoloLectura As Boolean, ByVal AltoformIni As Integer, ByVal AnchoformIni As Integer, ByRef AltoTab As Integer, ByVal Ind_SolocontrolesHTML As Boolean)

        Dim ElElementoDeDiseno As _Apunte.cCatalogFormularioElementoDiseno
        Dim Eldiseno As cControlElementoDiseno

        For Each ElElementoDeDiseno In TAB.ElementosDiseno

            ' Any exception for an element is caught and logged below, and that element is
            ' simply left out.
            Try

                Eldiseno = cControlElementoDiseno.ObtenerElementodisenoApropiado(ElElementoDeDiseno, pPag, Me.CampoContenedor, TAB.Id)

                If Ind_SolocontrolesHTML Then
                    If Not TypeOf (Eldiseno) Is cControlElementoHtml Then Continue For
                Else
                    If TypeOf (Eldiseno) Is cControlElementoHtml Then Continue For
                End If

                Eldiseno.IdTab = TAB.Id
                If Not Eldiseno Is Nothing Then
                    'No podremos mover el elemento de diseño a otro formulario. Es el único problema de añadirdenuevo el elemento de Diseño al formulario. '
                    'Por si un elemento de diseño aparece varias veces?
                    If TypeOf (Eldiseno) Is cControlElementoSubformulario Then
                        ' Subform elements are keyed by element Id, so a second subform with the
                        ' same Id is skipped before it is added anywhere.
                        If EDSubformulariosXTab.Contains(ElElementoDeDiseno.Id) Then
                            'NO puede haber dos subformularios en el mismo formulario
                            Continue For
                        Else
                            EDSubformulariosXTab.Add(Eldiseno, ElElementoDeDiseno.Id, Nothing, Nothing)
                        End If
                    ElseIf TypeOf (Eldiseno) Is cControlElementoEmbedApp Then
                        pControlesEDEmbebApp.Add(Eldiseno, Nothing, Nothing, Nothing)
                    End If

                    Eldiseno.MiControlFormularioContenedor = Me
                    Eldiseno.ElementoDiseno = ElElementoDeDiseno
                    ' The last argument is always True, so design elements are added as visible.
                    ' Read-only comes only from the tab flag.
                    Eldiseno.AddControls_ParaProporcionesAbsolutas(avControl, ind_TabSoloLectura, True, False, AltoformIni, AnchoformIni, True)

                    ' ElemDisXTab is keyed by element Id, and the first control for an Id is kept.
                    ' Form2Web_Aniadir_funcionalidad_calculos_ looks elements up by this same Id
                    ' in each collection of pTabsElemDiseno.
                    If Not ElemDisXTab.Contains(ElElementoDeDiseno.Id) Then
                        ElemDisXTab.Add(Eldiseno, ElElementoDeDiseno.Id, Nothing, Nothing)
                    End If

                    ' The sizing rules are the same as for fields. There is no tab condition here,
                    ' though, so every element that is added can make the form larger.
                    If Eldiseno.MaxTop + AltoformIni + EspacioReservadoParaTabs > Me.Altoform Then
                        Me.Altoform = Eldiseno.MaxTop + AltoformIni + EspacioReservadoParaTabs
                        'Por los tooltips de help. Arrastra el parámetro el alto de letra
                        Me.Style("height") = CStr(Me.Altoform + 15) & "px"
                    End If

                    If Eldiseno.MaxLeft + AnchoformIni + EspacioReservadoParaArbol + ESPACIO_RESERVADO_MARGEN_RAZONABLE > Me.Anchoform Then
                        Me.Anchoform = Eldiseno.MaxLeft + AnchoformIni + EspacioReservadoParaArbol + ESPACIO_RESERVADO_MARGEN_RAZONABLE
                        Me.Style("width") = Me.Anchoform & "px"
                    End If


                    If Eldiseno.MaxTop + AltoformIni + EspacioReservadoParaTabs > AltoTab Then
                        AltoTab = Eldiseno.MaxTop + AltoformIni + EspacioReservadoParaTabs
                    End If

                    Me.ControlesPararaElementosDisenio_ADD(Eldiseno)

                End If


            Catch ex As Exception
                ' The element Id goes into the logged context, so a failing element can be traced.
                cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "Form2Web_AddElementosdisenio[" & NombreFormulario & "][" & ElElementoDeDiseno.Id & "]", pPag, "Mybody")
            End Try

        Next

    End Sub

#End Region

#Region "form2Web_Aniadir_Al_Tab_Funcionalidad_para_CamposFormularioExpandibles"

    ''' <summary>
    ''' Builds one client-side function, named after the tab Id and NombreControl so that several
    ''' tabs or forms on one page do not clash, and calls it right after its definition. For each
    ''' expandable field, the script measures how far the field's data table has grown past the
    ''' height stored in its hidden field. It then enlarges the tab div and the panel's surrounding
    ''' divs by the largest growth found. Nothing is emitted when there are no expandable fields.
    ''' </summary>
    Protected Sub form2Web_Aniadir_Al_Tab_Funcionalidad_para_CamposFormularioExpandibles(ByVal TAB As _Apunte.cCatalogFormularioTab, ByVal ControlesCamposformularioExpandibles As Collection, ByVal aVControl As Control, ByVal DivParaTabExt As Control, ByVal AltoTab As Integer)

        Dim ElControlParaCampo As cControlCampoformulario
        Dim Funciontoexecute As String
        Dim IBorderNeeded As Int32
        Dim EsLaMierda As Boolean

        If ControlesCamposformularioExpandibles.Count <= 0 Then
            Exit Sub
        End If

        Funciontoexecute = "function fAjustarTabExpandible_" &
                            "TB" & TAB.Id & "_" & NombreControl & "() {  " & vbNewLine & _
                            " var ELEMENT2Expand=document.getElementById('" & DivParaTabExt.ID & "');" & vbNewLine & _
                            " var DiFMax=0;" & vbNewLine


        ' This counter gives each field its own numbered JavaScript variables, for example
        ' ELEMENT2Check1 and ELEMENT2Ref1, ELEMENT2Check2 and ELEMENT2Ref2.
        IBorderNeeded = 0

        EsLaMierda = cUtilMisc.EsLaMierdaDelExplorer7(pPag)

        For Each ElControlParaCampo In ControlesCamposformularioExpandibles

            ' When aVControl has no ID, no field adds any code, and the emitted function only
            ' declares its variables.
            If Not cUtilCadena.IsNull(aVControl.ID) Then
                'Tenemos que tener en cuenta que el div puede estar a cero alto aunque el tab esté en modo slide-Box

                IBorderNeeded += 1

                'Validando que existe el control de datos del contador de filas
                If EsLaMierda Then
                    ' Worked example: with AltoTab 300, a data table offsetHeight of 520 and a
                    ' stored height of 400, Diferencia is 120, so the tab div becomes 435px and
                    ' each enclosing div grows by 120px. This branch finds the outer div by Me.ID,
                    ' and it empties the inner div's HTML and puts it back around the resize.
                    Funciontoexecute &= "var ELEMENT2Check" & IBorderNeeded & "=document.getElementById('" & ElControlParaCampo.DivTablaDatos.ID & "');" & vbNewLine & _
                                        "var ELEMENT2Ref" & IBorderNeeded & "=document.getElementById('" & ElControlParaCampo.HdDefinnedHeight.ID & "');" & vbNewLine & _
                                        " if (ELEMENT2Check" & IBorderNeeded & " && ELEMENT2Ref" & IBorderNeeded & ") {" & vbNewLine & _
                                        "     var Diferencia= ELEMENT2Check" & IBorderNeeded & ".offsetHeight - parseInt(ELEMENT2Ref" & IBorderNeeded & ".value); " & vbNewLine & _
                                        "     if (Diferencia >= 0 && Diferencia >= DiFMax) { " & vbNewLine & _
                                        "         DiFMax=Diferencia;  " & vbNewLine & _
                                        "         var SuperForIn=document.getElementById('" & Me.InnerDiv.ID & "'); " & vbNewLine & _
                                        "         var SuperForEx=document.getElementById('" & Me.ID & "'); " & vbNewLine & _
                                        "         var SuperForPN=SuperForEx.parentNode; " & vbNewLine & _
                                        "         var HHPN=SuperForPN.offsetHeight; " & vbNewLine & _
                                        "         var HHIn=SuperForIn.offsetHeight; " & vbNewLine & _
                                        "         /*AQUI ES DONDE FALLA EN EXPLORER7 */" & vbNewLine & _
                                        "         ELEMENT2Expand.style.height = (" & (AltoTab + 15).ToString & " + Diferencia)+'px'; " & vbNewLine & _
                                        "         var H=SuperForIn.innerHTML; " & vbNewLine & _
                                        "         SuperForIn.innerHTML=''; " & vbNewLine & _
                                        "         SuperForPN.style.height=(HHPN+Diferencia)+'px'; " & vbNewLine & _
                                        "         SuperForEx.style.height=(HHIn+Diferencia)+'px'; " & vbNewLine & _
                                        "         SuperForIn.style.height=(HHIn+Diferencia)+'px'; " & vbNewLine & _
                                        "         SuperForPN.style.overflow='visible'; " & vbNewLine & _
                                        "         SuperForEx.style.overflow='visible'; " & vbNewLine & _
                                        "         SuperForIn.style.overflow='visible'; " & vbNewLine & _
                                        "         SuperForIn.innerHTML=H; " & vbNewLine & _
                                        "     } " & vbNewLine & _
                                        " } " & vbNewLine
                Else
                    ' In this branch the outer div is taken as the inner div's parent node instead
                    ' of being looked up by ID, and the HTML is left in place. A field only
                    ' changes sizes when its growth is zero or more and at least DiFMax.
                    Funciontoexecute &= "var ELEMENT2Check" & IBorderNeeded & "=document.getElementById('" & ElControlParaCampo.DivTablaDatos.ID & "');" & vbNewLine & _
                                        "var ELEMENT2Ref" & IBorderNeeded & "=document.getElementById('" & ElControlParaCampo.HdDefinnedHeight.ID & "');" & vbNewLine & _
                                        " if (ELEMENT2Check" & IBorderNeeded & " && ELEMENT2Ref" & IBorderNeeded & ") {" & vbNewLine & _
                                        "     var Diferencia= ELEMENT2Check" & IBorderNeeded & ".offsetHeight - parseInt(ELEMENT2Ref" & IBorderNeeded & ".value); " & vbNewLine & _
                                        "     if (Diferencia >= 0 && Diferencia >= DiFMax) {  " & vbNewLine & _
                                        "         var SuperForIn=document.getElementById('" & Me.InnerDiv.ID & "'); " & vbNewLine & _
                                        "         var SuperForEx=SuperForIn.parentNode; " & vbNewLine & _
                                        "         var SuperForPN=SuperForEx.parentNode; " & vbNewLine & _
                                        "         var HHPN=SuperForPN.offsetHeight; " & vbNewLine & _
                                        "         var HHIn=SuperForIn.offsetHeight; " & vbNewLine & _
                                        "         DiFMax=Diferencia;  " & vbNewLine & _
                                        "         ELEMENT2Expand.style.height = (" & (AltoTab + 15).ToString & " + Diferencia)+'px'; " & vbNewLine & _
                                        "         SuperForPN.style.height=(HHPN+Diferencia)+'px'; " & vbNewLine & _
                                        "         SuperForEx.style.height=(HHIn+Diferencia)+'px'; " & vbNewLine & _
                                        "         SuperForIn.style.height=(HHIn+Diferencia)+'px'; " & vbNewLine & _
                                        "         SuperForPN.style.overflow='visible'; " & vbNewLine & _
                                        "         SuperForEx.style.overflow='visible'; " & vbNewLine & _
                                        "         SuperForIn.style.overflow='visible'; " & vbNewLine & _
                                        "     } " & vbNewLine & _
                                        " } " & vbNewLine
                End If

            End If

        Next

        ' The closing brace ends the function, and the call that follows runs it as soon as the
        ' browser parses the script.
        Funciontoexecute &= "} " & vbNewLine & _
                            "fAjustarTabExpandible_" & "TB" & TAB.Id & "_" & NombreControl & "(); "

        Me.Controls.Add(cUtilMisc.fAux_Script(Funciontoexecute))


    End Sub

#End Region

#Region "Form2Web_Aniadir_funcionalidad_calculos_"

    ''' <summary>
    ''' Wires the calculation dependencies between controls. For each form field that has a
    ''' registered control, it rebuilds the list of field controls that modify it and the list of
    ''' field controls it modifies, both keyed by NombreControl. It also links the field to the
    ''' design elements its calculation affects on click and on load, in both directions. Each list
    ''' is cleared before it is filled, so running this again does not hit duplicate keys.
    ''' </summary>
    Protected Sub Form2Web_Aniadir_funcionalidad_calculos_(ByVal EjecutarCalculos As Boolean)

        Dim ControlDestino As cControlCampo
        Dim ControlCampoFuente As cControlCampo
        Dim Proceso_campo As _Apunte.cCatalogProcesoCampo
        Dim Proceso_CampoDestino As _Apunte.cCatalogProcesoCampo
        Dim ControlElemDis As cControlElementoDiseno
        Dim TabElemDiseno As Collection
        Dim ElemDis As _Apunte.cCatalogFormularioElementoDiseno
        Dim ControlDestinoElemDis As cControlElementoDiseno
        Dim TabElemDiseno2 As Collection


        ' If the form data is not loaded, no links are built and no calculations run.
        If Not pFormulario.DatosFormulario Is Nothing Then ' Validar que los datos los ha cargado

            For Each Proceso_campo In pFormulario.CamposFormulario

                Try

                    ' Fields without a registered control are skipped; for example, fields that
                    ' had no data in Form2Web_AddCampo_Al_Tab.
                    If ControlesPararaCampos.Contains(Proceso_campo.Nombre) Then

                        ControlDestino = CType(ControlesPararaCampos.Item(Proceso_campo.Nombre), cControlCampo)
                        ControlDestino.ControlCalculo_SoyModificadoPor.Clear()


                        For Each Proceso_CampoDestino In Proceso_campo.Calculo_SoyModificadoPor


                            If ControlesPararaCampos.Contains(Proceso_CampoDestino.Nombre) Then

                                ControlCampoFuente = CType(ControlesPararaCampos.Item(Proceso_CampoDestino.Nombre), cControlCampo)


                                ' If two source controls shared a NombreControl, Add would throw,
                                ' and the empty Catch below would quietly drop the rest of this
                                ' field's links.
                                ControlDestino.ControlCalculo_SoyModificadoPor.Add(ControlCampoFuente, ControlCampoFuente.NombreControl, Nothing, Nothing)

                            End If

                        Next

                        ControlDestino.ControlCalculo_ModificoA.Clear()
                        For Each Proceso_CampoDestino In Proceso_campo.Calculo_ModificoA

                            If ControlesPararaCampos.Contains(Proceso_CampoDestino.Nombre) Then

                                ControlCampoFuente = CType(ControlesPararaCampos.Item(Proceso_CampoDestino.Nombre), cControlCampo)

                                ControlDestino.ControlCalculo_ModificoA.Add(ControlCampoFuente, ControlCampoFuente.NombreControl, Nothing, Nothing)

                            End If

                        Next

                        ControlDestino.ControlCalculo_ModificoAElemDisOnclick.Clear()

                        '20110901
                        For Each ElemDis In Proceso_campo.Calculo_CondicionoAElemDisOnClick

                            ' Every tab's element collection is searched, so an element is linked
                            ' once for each tab collection that holds its Id.
                            For Each TabElemDiseno In pTabsElemDiseno

                                If TabElemDiseno.Contains(ElemDis.Id) Then

                                    ControlElemDis = CType(TabElemDiseno.Item(ElemDis.Id), cControlElementoDiseno)

                                    ControlDestino.ControlCalculo_ModificoAElemDisOnclick.Add(ControlElemDis, Nothing, Nothing, Nothing)

                                    ' The reverse link is keyed by field name and is added only
                                    ' when missing, because this element list is not cleared here.
                                    If Not ControlElemDis.ControlCalculo_SoyModificadoOnClickPor.Contains(Proceso_campo.Nombre) Then
                                        ControlElemDis.ControlCalculo_SoyModificadoOnClickPor.Add(ControlDestino, Proceso_campo.Nombre, Nothing, Nothing)
                                    End If

                                End If

                            Next

                        Next


                        ControlDestino.ControlCalculo_ModificoAElemDisOnLoad.Clear()
                        '20110901
                        For Each ElemDis In Proceso_campo.Calculo_ModificoAElemDisOnload

                            For Each TabElemDiseno2 In pTabsElemDiseno

                                ' This works the same as the on-click linking above, but uses the
                                ' on-load lists of both sides.
                                If TabElemDiseno2.Contains(ElemDis.Id) Then

                                    ControlDestinoElemDis = CType(TabElemDiseno2.Item(ElemDis.Id), cControlElementoDiseno)

                                    ControlDestino.ControlCalculo_ModificoAElemDisOnLoad.Add(ControlDestinoElemDis, Nothing, Nothing, Nothing)

                                    If Not ControlDestinoElemDis.ControlCalculo_SoyModificadoOnLoadPor.Contains(Proceso_campo.Nombre) Then

                                        ControlDestinoElemDis.ControlCalculo_SoyModificadoOnLoadPor.Add(ControlDestino, Proceso_campo.Nombre, Nothing, Nothing)
                                    End If
                                End If

                            Next

                        Next

                    End If

                Catch ex As Exception
                End Try

            Next

            ' Calculations run only after every field has been linked.
            If EjecutarCalculos Then
                'Solo es ciero si:
                ' El control formulario l haya cargado por ajax SIN HISTORIA
                EjecutarCalculosDelFormulario()
            End If

        End If

    End Sub

#End Region


#Region "Evaluar_Calculo_del_tab"

    ''' <summary>
    ''' Applies the OnLoad calculation result of one tab. conTab is 1-based, while the DefaultSTabs
    ''' indexes are 0-based, so tab 2 is index 1. Through its ByRef outputs it reports whether the
    ''' tab is static, whether it becomes read-only, whether the count of really visible tabs goes
    ''' down, and whether the caller should skip the tab. Nothing changes except the skip flag when
    ''' the tab has no calculation or no result.
    ''' </summary>
    Protected Sub Evaluar_Calculo_del_tab(ByVal TAB As _Apunte.cCatalogFormularioTab, ByVal conTab As Integer, ByVal DefaultSTabs As cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item, ByRef EsUnTabEstatico As Boolean, ByRef ind_TabSoloLectura As Boolean, ByRef cont_FormulariosRelamenteVisibles As Integer, ByRef EsUnTabNovisible_NoContinuar As Boolean)

        EsUnTabNovisible_NoContinuar = False

        If Not TAB.Calculo_OnLoad Is Nothing Then
            If Not CType(TAB.Calculo_OnLoad, _Apunte.cCalculo).Resultado Is Nothing Then
                Dim Resultado As _Apunte.cCalculoResultado_ParaTabOnload
                Resultado = CType(TAB.Calculo_OnLoad, _Apunte.cCalculo).Resultado
                EsUnTabEstatico = Resultado.EsUnTabEstatico

                ' A default tab that is hidden or static hands the default to the next tab. For
                ' example, with 3 tabs, if tab 1 is hidden, index 0 is removed and index 1 is
                ' added. The last tab keeps the default, since no tab follows it.
                If DefaultSTabs(conTab - 1) And (Resultado.Visible = False Or EsUnTabEstatico) Then
                    'Si el TAb el el tab template y el tab es estático, entonces el tab default pasa al siguiente. Expepto que el siguiente sea el template.
                    'Si se cumplen las dos condiciones entonces sólo no pasa al si guiente, si el tab siguiente exuste, en cualquier otro caso se queda el mismo.
                    If pFormulario.Tabs.Count > conTab Then
                        DefaultSTabs.Remove(conTab - 1)
                        DefaultSTabs.Add(conTab)
                    End If
                End If

                '20120906
                'Si el tab no está oculto ni estático, si es el Tab por defecto, ahora no lo es
                If Resultado.Visible And Resultado.PonerFoco = 1 AndAlso DefaultSTabs.ModificadoXElUsuario = False Then
                    If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.Tab_Slide_box Then

                        DefaultSTabs.Add(conTab - 1)
                    Else

                        DefaultSTabs.Ntab = conTab - 1

                    End If
                End If

                If Resultado.Visible = False Then
                    'Luego este Tab no sirve
                    '.OJO que la propoeidad Visible puede venir en elresulatdo del calculo OnLoad del formulario. Es decir, un calculo escalar
                    If conTab = DefaultSTabs.Ntab + 1 Then
                        Dim iCon As Integer = 0
                        For Each ElTab As _Apunte.cCatalogFormularioTab In pFormulario.Tabs
                            If ElTab.Visible Then
                                DefaultSTabs.Ntab = iCon
                                Exit For
                            End If
                            iCon += 1
                        Next
                    End If
                    EsUnTabNovisible_NoContinuar = True
                Else

                    ' Read-only is only ever set here, never cleared, so a True value coming in
                    ' from the caller is kept.
                    If Resultado.Escritura = False Then
                        ind_TabSoloLectura = True
                    End If

                    ' A static tab still renders, but it does not count as really visible.
                    If Resultado.Visible = False Or Resultado.Estatico > 0 Then
                        cont_FormulariosRelamenteVisibles -= 1
                    End If

                End If

            End If
        End If

    End Sub

#End Region

#Region "Evaluar_Calculo_del_bloque"

    ''' <summary>
    ''' Applies a block's OnLoad calculation result the same way as for a tab, but without changing
    ''' the default tab. The block is skipped when the result hides it, and it becomes read-only
    ''' when the result denies writing.
    ''' </summary>
    Protected Sub Evaluar_Calculo_del_bloque(ByVal Bloque As _Apunte.cCatalogFormularioBloque, ByRef ind_TabSoloLectura As Boolean, ByRef EsUnBloqueNovisible_NoContinuar As Boolean)

        EsUnBloqueNovisible_NoContinuar = False

        If Bloque.Calculo_OnLoad Is Nothing Then
            Exit Sub
        End If

        If Not CType(Bloque.Calculo_OnLoad, _Apunte.cCalculo).Resultado Is Nothing Then
            Dim Resultado As _Apunte.cCalculoResultado_ParaTabOnload
            Resultado = CType(Bloque.Calculo_OnLoad, _Apunte.cCalculo).Resultado
            If Resultado.Visible = False Then
                'Luego este Tab no sirve
                '.OJO que la propoeidad Visible puede venir en elresulatdo del calculo OnLoad del formulario. Es decir, un calculo escalar

                EsUnBloqueNovisible_NoContinuar = True
            Else

                If Resultado.Escritura = False Then
                    ind_TabSoloLectura = True
                End If

            End If

        End If

    End Sub

#End Region

#Region "add btn ejecutar resutlado calculo "

    ''' <summary>
    ''' Adds, at most once per control, a hidden button whose Click runs EjecutarResultadoCalculo on
    ''' postback. It is added only when the CONFIG_FORM_BOTONES_ASINCRONOS option is enabled.
    ''' </summary>
    Private Sub AddBtnEjecutarResultadoCalculo()


        Dim Boton As Button


        '20141128

        If Not MiCom.Habilitado("CONFIG_FORM_BOTONES_ASINCRONOS") Then Exit Sub

        Dim nombreBtn As String = "BTN_EjecutarResultado_" & NombreControl
        ' Looking the button up first avoids adding a second control with the same ID when this
        ' runs again.
        Dim ctrl As Object = Me.InnerFormularioADiv.FindControl(nombreBtn)
        If ctrl IsNot Nothing Then Exit Sub

        Boton = New Button() With {.ID = nombreBtn}
        Boton.Style("display") = "none"
        AddHandler Boton.Click, AddressOf EjecutarResultadoCalculo

        Me.InnerFormularioADiv.Controls.Add(Boton)

    End Sub

#End Region

#Region "add control del form "

    ''' <summary>
    ''' Returns a hidden span with class PWContTab. Its data-form attribute holds the tab's
    ''' cont_campoform advanced property in lowercase, or an empty string when the property is not
    ''' set.
    ''' </summary>
    Private Function pAddContadorCampoform(ByVal tab As cCatalogFormularioTab) As HtmlGenericControl

        Dim contCampo As New System.Web.UI.HtmlControls.HtmlGenericControl("span")

        contCampo.Attributes("class") = " PWContTab "
        contCampo.Style("display") = "none"
        contCampo.Attributes("data-form") = tab.PropiedadesAvanzadas.ItemValueSTR("cont_campoform", String.Empty).ToLower

        Return contCampo

    End Function

    ''' <summary>
    ''' Returns True when the session holds no value, or when it holds a cCalculoAccionResultados.
    ''' It logs an alert and returns False only when the value has another type.
    ''' </summary>
    Public Function ComprobarPArametroResultado() As Boolean
        If Current.Session("ParametroResultado") Is Nothing Then Return True

        If Not TypeOf (Current.Session("ParametroResultado")) Is cCalculoAccionResultados Then
            cUtilMisc.LogErrorYAlert(Me, cUtilCadena.AddError(MiCom.GetWord("¬No es posible procesar el resutlado", Nothing)), MiCom, "EjecutarResultadoCalculo[" & NombreControl & "][" & Me.Formulario.Nombre, pPag, "MyBody")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Continues a calculation whose parameters were left in the session key ParametroResultado,
    ''' and reports any error message or exception as an alert.
    ''' </summary>
    Public Sub EjecutarResultadoCalculo(sender As Object, e As System.EventArgs)
        Dim ex As Exception
        Try

            ' Los parametros que se utilizan en la ejecucion se almacenan en una variable de session.

            If Not Me.ComprobarPArametroResultado() Then Exit Sub

            Dim Err As String = String.Empty

            ' Err is passed ByRef and comes back non-empty when the continuation reports an error.
            cUtilForm.ContinuarTrasEjecutarCalculoPostback(Me, Me.pPag, Err)

            If cUtilCadena.IsNotNull(Err) Then
                cUtilMisc.LogErrorYAlert(Me, cUtilCadena.AddError(Err), MiCom, "EjecutarResultadoCalculo[" & Me.NombreControl & "][" & Me.Formulario.Nombre, Me.pPag, "MyBody")
            End If

        Catch ex
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "EjecutarResultadoCalculo[" & Me.NombreControl & "][" & Me.Formulario.Nombre, Me.pPag, "Mybody")
        End Try

        ' The session value is cleared after success or after a caught exception. The early Exit
        ' Sub above returns before this line.
        Current.Session("ParametroResultado") = Nothing

    End Sub

    ''' <summary>
    ''' Adds a hidden button and a script that uses it for a timed rebuild, when the timer_rebuild
    ''' advanced property is positive. The property is in minutes: for example, 5 becomes 300000 ms.
    ''' A missing value, zero or a negative value adds nothing.
    ''' </summary>
    Private Sub AddTimerRebuildControl()

        Try


            Dim TIMERDelform As Integer
            Dim btn As Button

            TIMERDelform = Formulario.PropiedadesAvanzadas.ItemValueInt("timer_rebuild", 0)

            If TIMERDelform <= 0 Then Exit Sub

            TIMERDelform *= 60000


            ' The button ID is derived from NombreControl, so a second call for the same control
            ' adds nothing.
            If Me.InnerFormularioADiv.FindControl("TiMeR_" & Me.NombreControl) IsNot Nothing Then Exit Sub

            btn = New Button() With {.ID = "TiMeR_" & Me.NombreControl}
            btn.Style("display") = "none"
            AddHandler btn.Click, AddressOf doNothing

            Me.InnerFormularioADiv.Controls.Add(btn)

            ' The button ID and the delay in milliseconds replace the [SUSTITUIRXID] and
            ' [SUSTITUIRXMS] placeholders in TIMERSCRIPT.
            Me.InnerFormularioADiv.Controls.Add(_Comunes.cUtilMisc.fAux_Script(TIMERSCRIPT.Replace("[SUSTITUIRXID]", btn.ID).Replace("[SUSTITUIRXMS]", TIMERDelform.ToString)))

        Catch ex As Exception

            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "AddTimerRebuildControl[" & Me.NombreFormulario & "]", pPag, "Mybody")

        End Try


    End Sub

    ''' <summary>
    ''' Empty click handler for the timer button. The click only causes the postback and does no
    ''' server-side work of its own here.
    ''' </summary>
    Protected Sub doNothing(sender As Object, e As System.EventArgs)


    End Sub

#End Region

End Class
