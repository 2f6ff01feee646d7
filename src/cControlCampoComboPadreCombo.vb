' A server-side combo box that renders a drop-down list, a read-only text box that mirrors it, and
' hidden value and list fields, and links itself into a chain of dependent parent and child
' combos. When its field has a parent field, CreateControls builds a parent combo of this same
' class, derives the parent's value from its own, and renders that parent before loading its own
' items, so a chain renders from the top down. A selection change refreshes the child combo in one
' of two ways. Either injected JavaScript fetches the child's options by AJAX, or a hidden button
' posts back and the server reloads the child and cascades downward. AsignarValor then copies the
' current value into the hidden field, the text box and the selected item.
Option Strict Off

Imports _Apunte
Imports _Comunes
Imports _PWResources

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class cControlCampoComboPadreCombo
    Inherits cControlCampoComboPadre


    ''' <summary>
    ''' Only hands the page to the base control; everything else is built in CreateControls.
    ''' </summary>
    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub

    ''' <summary>
    ''' Template for two client functions, filled in by CreateControls through its star-delimited
    ''' placeholders. The first reads the parent select and posts the session id, form, record,
    ''' field and selected value to CargaListaComboHijo. The post is synchronous with a 10 second
    ''' timeout. The second rebuilds the child select and its hidden list from the returned array of
    ''' value and titulo pairs. It keeps the old value if that value is still offered, auto-selects
    ''' the only item when exactly one comes back, and otherwise clears the selection. Finally, if
    ''' the child value changed, it fires the child's onchange, which cascades further.
    ''' </summary>
    Private pJScriptActualizarListaHijo As String = vbCrLf & _
        "function ActualizarListaHijo*SUSTITUIRID*(aNBForm, aIDValueForm, aC){ " & vbCrLf & _
        " cmbctrlP=document.getElementById('*SUSTITUIRIDCONTROLID*'); " & vbCrLf & _
        " if(!cmbctrlP) return;" & vbCrLf & _
        " var jsparams={IdVsesion:document.getElementById('HiddenCurrentValueFormXPage').value,NbForm:aNBForm,IdValueForm:aIDValueForm,PCampo:aC,Value:cmbctrlP.value};" & vbCrLf & _
        " $.ajax({type:'POST',url:cUtilUrlPathName+'/ws/ajxtool.asmx/CargaListaComboHijo',contentType:'application/json; charset=utf-8',dataType:'json', data:JSON.stringify(jsparams), success: ActualizarListaHijoOk*SUSTITUIRID*, " & vbCrLf & _
        " //error:function(r,s,m){alert('onError.ActualizarListaHijo*SUSTITUIRID*.'+s+'\n'+m)}," & vbCrLf & _
        " error:function(xhr) {TrataErrAjax('AJ125', xhr)}, timeout:10000,async:false}); " & vbCrLf & _
        " }" & vbCrLf & _
        " function ActualizarListaHijoOk*SUSTITUIRID*(Res){Res=Resd(Res);" & vbCrLf & _
        "  if(!Res) return;" & vbCrLf & _
        "  var resObj=jQuery.parseJSON(Res);" & vbCrLf & _
        "  if (resObj.mensajeError){alert('onSuccess.ActualizarListaHijo*SUSTITUIRID*.resObj.Error='+resObj.mensajeError); return;}" & vbCrLf & _
        "  var myobj=eval('('+resObj.resultado+')'); " & vbCrLf & _
        "  cmbctrlH=document.getElementById('*SUSTITUIRIDCONTROLIDHIJO*') " & vbCrLf & _
        "  HidctrlH=document.getElementById('*SUSTITUIRIDCONTROLIDHIDHIJO*') " & vbCrLf & _
        "  HidListctrlH=document.getElementById('*SUSTITUIRIDCONTROLIDHIDLISTHIJO*') " & vbCrLf & _
        "  if((!cmbctrlH)||(!HidctrlH)||(!HidListctrlH)) return; " & vbCrLf & _
        "  Auxvalue=0; " & vbCrLf & _
        "  Oldvalue=cmbctrlH.value; " & vbCrLf & _
        "  cmbctrlH.options.length=0; " & vbCrLf & _
        "  var option = document.createElement('option'); " & vbCrLf & _
        "  option.setAttribute('value','');" & vbCrLf & _
        "  option.innerHTML = '';" & vbCrLf & _
        "  cmbctrlH.appendChild(option);" & vbCrLf & _
        "  HidListctrlH.value='|'" & vbCrLf & _
        "  if (myobj) { " & vbCrLf & _
        "  for (var i in myobj) { " & vbCrLf & _
        "      //alert(myobj[i].titulo); " & vbCrLf & _
        "      option = document.createElement('option');" & vbCrLf & _
        "      option.setAttribute('value',myobj[i].value);" & vbCrLf & _
        "      option.innerHTML = myobj[i].titulo;" & vbCrLf & _
        "      cmbctrlH.appendChild(option);" & vbCrLf & _
        "      if (Oldvalue==myobj[i].value) { Auxvalue=1; cmbctrlH.value=Oldvalue; HidctrlH.value=Oldvalue; }" & vbCrLf & _
        "      HidListctrlH.value = HidListctrlH.value + '~'+myobj[i].value+'|'+ myobj[i].titulo;" & vbCrLf & _
        "      }" & vbCrLf & _
        "  if (Auxvalue==0) { " & vbCrLf & _
        "     if (myobj.length==1) { " & vbCrLf & _
        "         cmbctrlH.value=myobj[0].value; " & vbCrLf & _
        "         HidctrlH.value=myobj[0].value;" & vbCrLf & _
        "         }" & vbCrLf & _
        "     else { " & vbCrLf & _
        "         cmbctrlH.value=''; " & vbCrLf & _
        "         HidctrlH.value=''; " & vbCrLf & _
        "         }" & vbCrLf & _
        "     }  " & vbCrLf & _
        "  } " & vbCrLf & _
        "  else { " & vbCrLf & _
        "   cmbctrlH.value=''; " & vbCrLf & _
        "   HidctrlH.value=''; " & vbCrLf & _
        "    } " & vbCrLf & _
        "   CoMboVsTextBox('*SUSTITUIRID*');" & vbCrLf & _
        "   if(Oldvalue==cmbctrlH.value) return; " & vbCrLf & _
        "   cmbctrlH.onchange();" & vbCrLf & _
        "   //Si es el ultimo de la cadena esta llamada va a fallar (por eso el try catch)" & vbCrLf & _
        "   //try { ActualizarListaHijo*SUSTITUIRIDHIJO*(); }" & vbCrLf & _
        "   //catch(err){} " & vbCrLf & _
        "}" & vbCrLf

    ''' <summary>
    ''' Delegates to the child combo, so it depends on ComboHijo being assigned, as CreateControls
    ''' does for every parent it creates.
    ''' </summary>
    Public Overrides ReadOnly Property MiCom As _Apunte.cComunArea
        Get
            Return ComboHijo.MiCom
        End Get
    End Property

    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try

            ' Fields that are missing or not of the Combo type return without building anything.
            If pCampoFormulario Is Nothing Then Exit Sub
            If pCampoFormulario.Tipo.TipoCampo <> _Apunte.cTipoCampoDef.eTipoCampo.Combo Then
                Exit Sub
            End If

            ' Called before anything is built; pPosicionar, pTopBase and pLeftBase, read further
            ' down, are not set anywhere else in this method.
            Call GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            Dim CreaCombosHijosEnCliente As Boolean = False
            Dim NewLi As ListItem

            ' The child list is refreshed in the browser only when its query does not depend on
            ' other fields; otherwise the server-side postback path is used.
            CreaCombosHijosEnCliente = Not CampoFormulario.Tipo.SQLInitHijos_DependienteDeCampos

            DivScripts.Controls.Clear()
            ' Element ids are derived from NombreControlUnico with fixed prefixes, and the client
            ' script in the template finds its controls through these same prefixes.
            DivScripts.ID = "DROPDDIVSCRIPT_" & NombreControlUnico


            DropD.Items.Clear()
            DropD.ID = "DROPD_" & NombreControlUnico

            pItems = New Collection

            If CampoFormulario.CampoPadre IsNot Nothing Then
                ' The parent is created once and reused on later calls; it shares the container
                ' and read-only forcing, and points back to this control as its child.
                If pComboPadre Is Nothing Then
                    pComboPadre = New cControlCampoComboPadreCombo(pPag)
                    pComboPadre.MiControlFormularioContenedor = MiControlFormularioContenedor
                    pComboPadre.ForzarSiempreSoloLectura = ForzarSiempreSoloLectura
                    pComboPadre.CampoFormulario = CampoFormulario.CampoPadre
                    pComboPadre.NombreControl = CampoFormulario.CampoPadre.Nombre
                    pComboPadre.DatoProceso = Nothing
                    pComboPadre.ComboHijo = Me
                    pComboPadre.CampoContenedor = CampoContenedor
                End If

                ' The parent's value is derived from this combo's value and written into its
                ' hidden field before it renders. If the parent's field has its own parent, the
                ' parent's CreateControls repeats the same step, walking up the chain.
                If cUtilCadena.IsNotNull(Valor) Then
                    pComboPadre.Valor = pCampoFormulario.Tipo.ObtenerIdPadre(Valor)
                    pComboPadre.DropD.HiddenD.Value = pComboPadre.Valor
                End If
                Call pComboPadre.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

                ' Inside this branch a parent field exists, so an empty value gives an empty item
                ' list until the parent has a selection.
                If cUtilCadena.IsNull(Valor) Then
                    If CampoFormulario.CampoPadre IsNot Nothing Then
                        pItems = New Collection
                    Else
                        pItems = pCampoFormulario.Tipo.ComboItems
                    End If

                Else
                    ' With a value present, the items come from the field type's lookup for that
                    ' value rather than from the full catalog.
                    pItems = pCampoFormulario.Tipo.ObtenerComboItemsXValor(Valor)
                End If

            Else
                pItems = pCampoFormulario.Tipo.ComboItems
            End If

            If pItems Is Nothing Then pItems = New Collection

            ' Reset on every build; it becomes true if any item carries an icon, and AsignarValor
            ' then pads both controls by 20px.
            pLasOpcionesTienenIconos = False

            DropD.Items.Clear()
            DropD.ID = "DROPD_" & NombreControlUnico
            DropD.Attributes("class") = cAppCSS.UtilTextbox(CampoFormulario.Obligatorio_, CampoFormulario.ConError.EsError, Not Editable, False)

            DropD.Style("width") = ControlWidth.ToString & "px"

            ' The leading blank option with value "" stands for no selection; the client rebuild
            ' also starts with such an option.
            NewLi = New ListItem("", "")
            DropD.Items.Add(NewLi)
            ' Each option shows NombreFinal and submits Clave; an option with an icon gets it as a
            ' background image with left padding.
            For Each oIt As cCatalogItem In pItems
                NewLi = New ListItem(oIt.NombreFinal, oIt.Clave)
                NewLi.Attributes.Add("class", " PWComboItem ")
                If Not cUtilCadena.IsNull(oIt.IdIcon) Then
                    Dim MyUrlIcon As String = _Apunte.cAppIco.UrlIcoXId(oIt.IdIcon, MiCom)
                    NewLi.Attributes.Add("style", "background-image:url(" & MyUrlIcon & "); padding-left:20px; min-height:16px;")
                    pLasOpcionesTienenIconos = True
                End If
                DropD.Items.Add(NewLi)
            Next

            TextBox.ID = "DROPDTXT_" & NombreControlUnico
            TextBox.CssClass = " form-control PWTextBox  PWTextBoxDisabled "
            TextBox.Style("width") = ControlWidth & "px"


            DropD.HiddenD.ID = "DROPDHID_" & NombreControlUnico
            DropD.HiddenDList.ID = "DROPDHIDLIST_" & NombreControlUnico

            ' Exactly one of the select and the text box is displayed, depending on Editable.
            If Editable Then
                DropD.Style("display") = "block"
                TextBox.Style("display") = "none"
                TextBox.ReadOnly = False
            Else
                DropD.Style("display") = "none"
                TextBox.Style("display") = "block"
                TextBox.ReadOnly = True
            End If

            ' Must follow the item loop, because it selects among DropD.Items.
            Call AsignarValor()

            If pPosicionar Then
                DropD.Style("position") = "absolute"
                DropD.Style("left") = (ControlLeft + pLeftBase).ToString & "px"
                DropD.Style("top") = (ControlTop + pTopBase).ToString & "px"

                TextBox.Style("position") = "absolute"
                TextBox.Style("left") = (ControlLeft + pLeftBase).ToString & "px"
                TextBox.Style("top") = (ControlTop + pTopBase).ToString & "px"
            End If

            If CreaCombosHijosEnCliente Then
                Dim ScriptActualizarListaHijo As String

                ' For example, with NombreControlUnico X and a child named Y, the script defines
                ' ActualizarListaHijoX and ActualizarListaHijoOkX. It reads DROPD_X and writes
                ' DROPD_Y, DROPDHID_Y and DROPDHIDLIST_Y. This path therefore needs ComboHijo to
                ' be set.
                ScriptActualizarListaHijo = pJScriptActualizarListaHijo.Replace("*SUSTITUIRID*", NombreControlUnico)
                ScriptActualizarListaHijo = ScriptActualizarListaHijo.Replace("*SUSTITUIRIDCONTROLID*", DropD.ID)
                ScriptActualizarListaHijo = ScriptActualizarListaHijo.Replace("*SUSTITUIRIDHIJO*", ComboHijo.NombreControlUnico)
                ScriptActualizarListaHijo = ScriptActualizarListaHijo.Replace("*SUSTITUIRIDCONTROLIDHIJO*", "DROPD_" & ComboHijo.NombreControlUnico)
                ScriptActualizarListaHijo = ScriptActualizarListaHijo.Replace("*SUSTITUIRIDCONTROLIDHIDHIJO*", "DROPDHID_" & ComboHijo.NombreControlUnico)
                ScriptActualizarListaHijo = ScriptActualizarListaHijo.Replace("*SUSTITUIRIDCONTROLIDHIDLISTHIJO*", "DROPDHIDLIST_" & ComboHijo.NombreControlUnico)

                DivScripts.Controls.Add(cUtilMisc.fAux_Script(ScriptActualizarListaHijo))

                ' Form name, record id and field name are embedded as single-quoted JavaScript
                ' arguments.
                DropD.Attributes("onchange") = "javascript:ActualizarListaHijo" & NombreControlUnico & "(" & cUtilCadena.Str2JavascriptParametro(MiFormulario.Nombre, "'") & "," & cUtilCadena.Str2JavascriptParametro(MiFormulario.IdRegistroDatos, "'") & "," & cUtilCadena.Str2JavascriptParametro(CampoCombo.Nombre, "'") & "); "
            Else
                ' Server path: the client function receives this combo's name and element, and the
                ' hidden COMBOBTNCAMBIA_ button is wired to CambiaComboPadre_Event.
                DropD.Attributes("onchange") = "javascript:CambiaComboPadre('" & NombreControlUnico & "',this);"

                BtnCambiaComboPadre = New Button
                BtnCambiaComboPadre.Style("display") = "none"
                BtnCambiaComboPadre.ID = "COMBOBTNCAMBIA_" & NombreControlUnico
                AddHandler BtnCambiaComboPadre.Click, AddressOf CambiaComboPadre_Event

            End If

            ' Appended after the refresh call. On the client path the AJAX call is synchronous, so
            ' the child list is already rebuilt when EjecutaCalculo runs.
            If CampoFormulario.ProvocaCalculo And Editable Then
                DropD.Attributes("onchange") &= " EjecutaCalculo('" & NombreControlUnico & "');"

                ButtonCalc = New Button
                ButtonCalc.Style("display") = "none"
                ButtonCalc.ID = "COMBOBTNCALC_" & NombreControlUnico
                AddHandler ButtonCalc.Click, AddressOf EjecutaCalculo_Event
            End If

            If ComprobarCambiosAntesDeSalir Then
                AniadirControlDeCambios()
            End If

            AddPlaceHolder(TextBox)
            Call CambiarModoVisible(EsVisible)
            TabularconEnter()
        Catch ex As Exception
            Dim optri As Integer = 0
        End Try

    End Sub

    ''' <summary>
    ''' Writes Valor to the hidden field, then looks for a pItems entry with that key. For a match,
    ''' Nombre is split into an icon id and a display name, and any icon is applied to both
    ''' controls. The matching list option is then selected, and its text, NombreFinal, replaces the
    ''' text box content. If no item has the key, only the hidden field changes. The method always
    ''' returns True and leaves Mensaje untouched.
    ''' </summary>
    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        DropD.HiddenD.Value = Valor

        If pLasOpcionesTienenIconos Then
            TextBox.Style("padding-left") = "20px"
            DropD.Style("padding-left") = "20px"
        End If

        For Each Ot As cCatalogItem In pItems
            If Ot.Clave = Valor Then
                Dim sAuxIdIcon As String = ""
                Dim sAuxNombre As String = ""
                Call cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, Ot.Nombre, sAuxIdIcon, sAuxNombre)
                TextBox.Text = sAuxNombre
                If Not cUtilCadena.IsNull(sAuxIdIcon) Then
                    Dim MyUrlIcon As String = _Apunte.cAppIco.UrlIcoXId(sAuxIdIcon, MiCom)
                    TextBox.Style("background-image") = "url(" & MyUrlIcon & ")"
                    TextBox.Style("background-repeat") = "no-repeat"
                    TextBox.Style("background-position") = "5px 5px"
                    TextBox.Style("padding-left") = "20px"
                    TextBox.Style("min-height") = "16px"

                    DropD.Style("background-image") = "url(" & MyUrlIcon & ")"
                    DropD.Style("background-repeat") = "no-repeat"
                    DropD.Style("background-position") = "5px 5px"
                    DropD.Style("padding-left") = "20px"
                    DropD.Style("min-height") = "16px"
                End If
                For Each li As ListItem In DropD.Items
                    If li.Value = Valor Then
                        DropD.SelectedIndex = DropD.Items.IndexOf(li)
                        TextBox.Text = li.Text
                    End If
                Next
            End If
        Next Ot

        Return True
    End Function

    ''' <summary>
    ''' Postback handler for a parent change. It stops at a combo without a child; otherwise it
    ''' clears the child's hidden value before reloading it.
    ''' </summary>
    Public Overrides Sub CambiaComboPadre_Event(ByVal Sender As Object, ByVal E As System.EventArgs)
        If ComboHijo Is Nothing Then Exit Sub
        If ComboHijo.DropD.HiddenD IsNot Nothing Then ComboHijo.DropD.HiddenD.Value = ""
        ' A combo that has its own parent and holds only the blank option has its list pre-render
        ' routine invoked directly before its value is read.
        If (pComboPadre IsNot Nothing) And DropD.Items.Count <= 1 Then
            DropD.cMiDropD_PreRender(BtnCambiaComboPadre, New EventArgs)
        End If

        Dim miid As String

        ' Uses the selected value and falls back to the hidden field when nothing is selected.
        miid = IIf(Not cUtilCadena.IsNull(SelectedValue), SelectedValue, DropD.HiddenD.Value)

        ' Reloads the child for this value, then calls the child's own handler with this list as
        ' sender, so the change cascades down the whole chain.
        ComboHijo.CargarcomboXValorCampoPadre(miid, True, False)
        ComboHijo.CambiaComboPadre_Event(DropD, E)
    End Sub

    ''' <summary>
    ''' Only delegates to the base behaviour; CreateControls calls it as its last step.
    ''' </summary>
    Protected Overrides Sub TabularconEnter()
        MyBase.TabularconEnter()
    End Sub

End Class
