' Renders the parent combo of a cascading dropdown pair, a dropdown list whose chosen value
' decides which items its child combo offers. An instance is built with its child, borrows the
' child's common area and derives its HTML name from the child's. When its own field also has a
' parent field, CreateControls creates another instance above it and renders that one first, so a
' chain of combos renders from the top down. On the client, changing the hidden value field calls
' a JavaScript function generated for this control, which posts a synchronous request to the
' CargaListaComboHijoDD web method and rebuilds the child's list and selection from the reply.
Imports _Apunte
Imports _PWResources
Imports System.Web.UI

Public Class cControlCampoComboPadre_DropDownList : Inherits cControlCampoCombo_DropDownList

    ''' <summary>
    ''' Returns a JavaScript fragment, not a whole function. It uses nbf, CmHj, idValue, idVS,
    ''' ctrlHP and ctrlHH without declaring them, so it only works when pasted inside the body of
    ''' the function in pJScriptActualizarListaHijoDD, which declares them.
    ''' </summary>
    Protected Overridable ReadOnly Property AjaxCargaListaComboHijoDD() As String
        Get
            Dim Funcion As String = String.Empty

            ' Sends the parent's newly chosen value and the child's current value, so the server
            ' can build the child's new list and decide which entry stays selected.
            Dim FuncionParam As String = " var Lista; " & vbCrLf & _
                                         " var ParamAux = {nbform:nbf,nbcampoHijo:CmHj,IdValue:idValue,idvsesion:idVS,ValueNuevoDelPadre:ctrlHP.value,ValueActualDelHijo:ctrlHH.value};" & vbCrLf & _
                                         " var ParamJson = JSON.stringify(ParamAux);" & vbCrLf


            ' async:false makes the request block, so Lista is already set when the code after the
            ' call reads it. If the request fails, TrataErrAjax handles it, Lista stays undefined
            ' and the child list is left as it was.
            Funcion &= "  $.ajax({ " & vbCrLf & _
                                   "      type:""POST"", " & vbCrLf & _
                                   "      url:cUtilUrlPathName + ""/ws/ajxtool.asmx/CargaListaComboHijoDD""," & vbCrLf & _
                                   "      contentType:""application/json; charset=utf-8"", " & vbCrLf & _
                                   "      data:ParamJson," & vbCrLf & _
                                   "      async:false," & vbCrLf & _
                                   "      //timeout:15000," & vbCrLf & _
                                   "      dataType:""json""," & vbCrLf & _
                                   "      success:function(res) { Lista=Resd(res); }," & vbCrLf & _
                                   "      error:function(xhr) { TrataErrAjax('AJ124', xhr) /*alert('Error en ajax [AjaxCargaListaComboHijoDD]:' + xhr.status + ' ' + xhr.responseText); */} " & vbCrLf & _
                                   " });"


            AjaxCargaListaComboHijoDD = FuncionParam & Funcion
        End Get
    End Property

    ''' <summary>
    ''' Template for the client function. *SUSTITUIRID* is replaced in CreateControls so that each
    ''' parent combo gets its own function name. It finds the elements through the same DROPDHID_
    ''' and DROPD_ prefixes that CreateControls and CargarCombo give as IDs. Lista[0] is the new
    ''' list HTML, which is skipped when empty. Lista[1] and Lista[2] are passed to
    ''' combo_dropdown_Select, and Lista[2] is also used as an element ID whose first anchor is
    ''' selected.
    ''' </summary>
    Private pJScriptActualizarListaHijoDD As String = vbCrLf & _
                                                    "function ActualizarListaHijoDD*SUSTITUIRID*(ctrlid,ctrlHid,nbf,CmHj,idValue){ " & vbCrLf & _
                                                    " var ctrlHP=document.getElementById('DROPDHID_' + ctrlid); " & vbCrLf & _
                                                    " var ctrlHH=document.getElementById('DROPDHID_' + ctrlHid); " & vbCrLf & _
                                                    " var ctrldh=document.getElementById('DROPD_' + ctrlHid); " & vbCrLf & _
                                                    " var idVS=document.getElementById('HiddenCurrentValueFormXPage').value;" & vbCrLf & _
                                                    " if(!ctrlHP || !ctrlHH || !ctrldh) return;" & vbCrLf & _
                                                    AjaxCargaListaComboHijoDD & vbCrLf & _
                                                    " if (Lista) { " & vbCrLf & _
                                                    "  if (Lista[0]!='') ctrldh.innerHTML=Lista[0]; " & vbCrLf & _
                                                    "  var Lianch = $('#'+ Lista[2]+ ' a').get(0);" & vbCrLf & _
                                                    "  combo_dropdown_Select(ctrlHid,Lista[1],Lista[2],Lianch,false); } " & vbCrLf & _
                                                    " } "

    ''' <summary>Combo hijo</summary>
    Public ComboHijo As cControlCampoCombo_DropDownList = Nothing

    ''' <summary>
    ''' The selected value is stored in the hidden field (DROPDHID_), not in the process data, so it
    ''' survives a postback and is what the client script reads.
    ''' </summary>
    Public Property MiValor() As String
        Get
            MiValor = Me.ValueControl.Value
        End Get
        Set(ByVal value As String)
            Me.ValueControl.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the child's common area, so ComboHijo must be set before anything reads this property,
    ''' including the error handler in CreateControls.
    ''' </summary>
    Public Overrides ReadOnly Property MiCom() As _Apunte.cComunArea
        Get
            MiCom = Me.ComboHijo.MiCom
        End Get
    End Property


#Region "ToolbarEventos"
    ''' <summary>Boton accion del tool bar para cambiar las opciones del combo</summary>
    Protected BtnCambiaComboPadre As New System.Web.UI.WebControls.Button
#End Region

    ''' <summary>Sentencia sql para obtener s elemnetos del hijo para el valor del padre</summary>
    Public ReadOnly Property SQLInitHijo() As String
        Get
            ' With no child there is nothing to initialise, so an empty string is returned rather
            ' than an error.
            If Me.ComboHijo Is Nothing Then
                SQLInitHijo = String.Empty
            Else
                SQLInitHijo = Me.ComboHijo.CampoFormulario.Tipo.SqlInitHijo
            End If
        End Get
    End Property


    Public Sub New(ByRef P As System.Web.UI.Page, ByVal aComboHijo As cControlCampoCombo_DropDownList)
        MyBase.New(P)
        Me.ComboHijo = aComboHijo
    End Sub


#Region "Creacion de Controles"

    ''' <summary>
    ''' Crea los controles (si no estan creados previamente) y los destruye (del 1º a la izq, sobre el contenedor)
    ''' </summary>
    ''' <param name="Ctrl">Contenedor</param>
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, _
                                         Optional ByVal Posicionar As Boolean = True, _
                                         Optional ByVal IncluirLabel As Boolean = True, _
                                         Optional ByVal TopBase As Integer = 0, _
                                         Optional ByVal LeftBase As Integer = 0, _
                                         Optional ByVal EsVisible As Boolean = True)


        ' The toolbar button is only added once something has given it an ID; a button without an
        ' ID is never placed in the container.
        If Me.BtnCambiaComboPadre IsNot Nothing Then
            If Me.BtnCambiaComboPadre.ID IsNot Nothing Then
                Me.pAuxAddControl(Ctrl, Me.BtnCambiaComboPadre)
            End If
        End If

        MyBase.AddControls_Generico(Ctrl, SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

    End Sub

    ''' <summary> Crea el control en pantalla</summary>
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, _
                                            Optional ByVal Posicionar As Boolean = True, _
                                            Optional ByVal IncluirLabel As Boolean = True, _
                                            Optional ByVal TopBase As Integer = 0, _
                                            Optional ByVal LeftBase As Integer = 0, _
                                            Optional ByVal EsVisible As Boolean = True)

        ' Exit Sub inside this Try still runs the Finally block, so TabularconEnter runs on every
        ' path: an early exit, success or an error.
        Try


            If Me.pCampoFormulario Is Nothing Then Exit Sub

            ' Only combo-type fields are rendered; for any other field type nothing is built.
            If (Me.pCampoFormulario.Tipo.TipoCampo <> _Apunte.cCatalogCampo.eCatalogCampoTipo.tcampo_combo) Then Exit Sub

            'Guardo las opciones para poder restablecerlas cuando se haga un postback
            Me.GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)


            'inicializo el object para poder sobreescribirlo.
            Me.pItems = New Collection

            'Si tiene Padre, lo busco:
            If Me.CampoFormulario.CampoPadre IsNot Nothing Then

                'si no existe el padre lo creo
                If Me.pComboPadre Is Nothing Then
                    ' Recursion: the grandparent is built with this instance as its child, so its
                    ' unique name becomes this control's unique name plus "_PadreDe_" plus this
                    ' control's name.
                    Me.pComboPadre = New cControlCampoComboPadre_DropDownList(Me.pPag, Me)
                    Me.pComboPadre.MiControlFormularioContenedor = Me.MiControlFormularioContenedor
                    Me.pComboPadre.ForzarSiempreSoloLectura = Me.ForzarSiempreSoloLectura
                    Me.pComboPadre.CampoFormulario = Me.CampoFormulario.CampoPadre
                    Me.pComboPadre.NombreControl = Me.CampoFormulario.CampoPadre.Nombre
                    Me.pComboPadre.DatoProceso = Nothing
                    DirectCast(Me.pComboPadre, cControlCampoCombo_DropDownList).CampoContenedor = DirectCast(Me, cControlCampoCombo_DropDownList).CampoContenedor
                End If

                'si tiene valor en la actualización lo busco.
                If Not _Comunes.cUtilCadena.IsNull(Me.MiValor) Then
                    ' The parent's value is worked out from this control's current value, so when
                    ' an existing record is shown, every level above it already holds a consistent
                    ' selection before it is rendered.
                    Me.pComboPadre.MiValor = Me.pCampoFormulario.Tipo.ObtenerIdPadre(Me.MiValor)
                End If

                'creo el control en pantalla, que actualizará mis items
                Me.pComboPadre.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

                'si valor es nulo, me quedo con los items que defina el tipo de campo
                If _Comunes.cUtilCadena.IsNull(Me.MiValor) Then
                    If Me.CampoFormulario.CampoPadre IsNot Nothing Then
                        'Campo con padre y el valor del padre vacio, solo se muestra la opcion por defecto.
                        'y se resetea el valor
                        Me.pItems = New Collection()
                    Else : Me.pItems = Me.pCampoFormulario.Tipo.ComboItems
                    End If
                Else : Me.pItems = Me.pCampoFormulario.Tipo.ObtenerComboItemsXValor(Me.MiValor)
                End If

            Else : Me.pItems = Me.pCampoFormulario.Tipo.ComboItems
            End If


            ' The field type's item lookups may give back Nothing; an empty collection keeps
            ' CargarCombo and AsignarValor working.
            If Me.pItems Is Nothing Then Me.pItems = New Collection

            'carga los items en el control
            Me.CargarCombo()

#Region "Creacion visual del control"

            ' The controls are cleared before they are rebuilt, so calling CreateControls again on
            ' a postback does not duplicate the script or caret elements.
            Me.DivScripts.Controls.Clear()
            'Asigno id al div de scripts
            Me.DivScripts.ID = "DROPDDIVSCRIPT_" & Me.NombreControlUnico


            Me.TextControlContainer.Controls.Clear()
            Me.TextControlContainer.ID = "DROPDTXTDDTGL_" & Me.NombreControlUnico
            Me.TextControlContainer.Attributes("class") = " dropdown-toggle " & cAppCSS.UtilTextbox(Me.CampoFormulario.Obligatorio_, _
                                                                       Me.CampoFormulario.ConError.EsError, _
                                                                       Not Me.Editable, False)

            Me.TextControl.ID = "DROPDTXT_" & Me.NombreControlUnico
            Me.TextControl.Attributes("readonly") = "true"
            Me.TextControl.EnableViewState = False 'la solución a que el enumerado se visualice como titulo y no recarge el combo por el viewState
            Me.TextControl.Attributes("class") = " PWDDtextbox "
            Me.TextControlContainer.Controls.Add(Me.TextControl)


            ' The DROPDHID_ prefix must match the lookups in the client script; changing it breaks
            ' the cascade without any error appearing.
            Me.ValueControl.ID = "DROPDHID_" & Me.NombreControlUnico
            ' The handler is removed first because the code below appends to it with &=. Without
            ' this, each new render would add one more call to the update function.
            Me.ValueControl.Attributes.Remove("onchange")
            Me.ValueControl.ID = "DROPDHID_" & Me.NombreControlUnico

            Me.TextControlContainer.Controls.Add(cUtilMisc.Util_CrearCaret())

            ' Only an editable control gets the dropdown toggle, so a read-only combo shows its
            ' text but cannot be opened.
            If Me.Editable Then
                Me.TextControlContainer.Attributes("data-toggle") = "dropdown"
            Else
                Me.TextControlContainer.Attributes("data-toggle") = String.Empty
            End If

            ' Must run after CargarCombo, because it looks for the selected value among the list
            ' items that call has just built.
            Me.AsignarValor()

            ' Example: ControlLeft 100 and pLeftBase 20 give left "120px".
            If Me.pPosicionar Then
                Me.Contenedor.Style("position") = "absolute"
                Me.Contenedor.Style("left") = (Me.ControlLeft + Me.pLeftBase).ToString & "px"
                Me.Contenedor.Style("top") = (Me.ControlTop + Me.pTopBase).ToString & "px"
            End If

            'Funcion para cargar la lista hija del Combo cuando se cambia el valor del padre
            Dim JScriptActualizarListaHijoDD As String = Me.pJScriptActualizarListaHijoDD.Replace("*SUSTITUIRID*", Me.NombreControlUnico)

            Me.DivScripts.Controls.Add(cUtilMisc.fAux_Script(JScriptActualizarListaHijoDD))

            With Me.ValueControl.Attributes
                ' The arguments are passed in the order the function declares them (ctrlid,
                ' ctrlHid, nbf, CmHj, idValue): this control's unique name, the child's unique
                ' name, the form name, the child's field name and the form's record ID.
                .Item("onchange") &= "javascript:ActualizarListaHijoDD" & Me.NombreControlUnico & "(" & _
                                                                                    _Comunes.cUtilCadena.Str2JavascriptParametro(Me.NombreControlUnico, "'") & "," & _
                                                                                _Comunes.cUtilCadena.Str2JavascriptParametro(Me.ComboHijo.NombreControlUnico, "'") & "," & _
                                                                                _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiFormulario.Nombre, "'") & "," & _
                                                                                _Comunes.cUtilCadena.Str2JavascriptParametro(Me.ComboHijo.CampoFormulario.Nombre, "'") & "," & _
                                                                                _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiFormulario.IdRegistroDatos, "'") & ");"
            End With

            If Me.ComprobarCambiosAntesDeSalir Then
                DirectCast(Me, cControlCampoCombo_DropDownList).AniadirControlDeCambios()
            End If

            Me.AddPlaceHolder(Me.TextControl)

            DirectCast(Me, cControlCampoCombo_DropDownList).CambiarModoVisible(EsVisible)

#End Region

        Catch ex As Exception

            '9842: Error al renderizar el control
            Dim aCritic As Integer = 0
            ' The error is logged but not rethrown, so the page still renders even though this
            ' control is incomplete.
            Me.MiCom.TrataError(ex.Message, "cControlCampoComboPadre_DropDownList.CreateControls: " & NombreControl, "", False)
        Finally
            Me.TabularconEnter()
        End Try
    End Sub
#End Region


    ''' <summary> carga el objeto al control visual. </summary>
    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean


        ' Returns False only when no items have been loaded; every other path returns True, even
        ' when the value is not found.
        If Me.pItems Is Nothing Then Return False

        Dim SelectedValor As Boolean = False

        Dim mCampoKey As String = pCampoFormulario.ColumnName


        ' The list item is searched for by MiValor, so the hidden field's value decides which
        ' entry is marked as selected.
        Dim mListItem As System.Web.UI.HtmlControls.HtmlGenericControl = Me.FindListItemXValue(Me.MiValor)
        If mListItem IsNot Nothing Then
            With mListItem.Attributes
                .Item("class") = _PWResources.cAppCSS.AddClass(mListItem.Attributes("class"), " selected ")
            End With


            ' Expands the ancestors of the selected item so that it can be seen in the list.
            Me.pDesplegarPadres(mListItem)
            SelectedValor = True
        End If

        ' A value that has no matching list item is erased from the hidden field, so a stale value
        ' is not posted back.
        If Not SelectedValor Then
            Dim mNombre As String = Me.NombreCampoDatos
            Me.MiValor = String.Empty

        End If


        ' The items collection is keyed by value; only a value that is present gets a caption.
        ' Otherwise the text box is emptied.
        If Me.pItems.Contains(Me.MiValor) Then
            Dim Desc As String = String.Empty
            Dim IdIcono As String = String.Empty
            ' The item's name may hold an icon reference as well as text; this call splits it into
            ' the text shown and an icon ID.
            Call cUtilCaracteresEspeciales.Grupo_Icono_Idioma(Me.MiCom, CType(Me.pItems.Item(Me.MiValor), cCatalogItem).Nombre, IdIcono, Desc)
            Me.TextControl.Value = Desc
            If Not _Comunes.cUtilCadena.IsNull(IdIcono) Then
                With Me.TextControl.Attributes
                    .Item("class") &= " icon "
                End With

                ' The icon is drawn as the text box's background image, together with the extra
                ' icon CSS class.
                Me.TextControl.Style("background-image") = "url(" & cAppIco.UrlIcoXId(IdIcono, Me.MiCom) & ")"
            End If

        Else : Me.TextControl.Value = String.Empty
        End If

        Return True

    End Function

    ''' <summary>Carga el contenido del combo, posicionando el objeto en Value</summary>
    Public Overrides Sub CargarCombo()

        ' The list ID must match the 'DROPD_' lookup in the client script, which replaces this
        ' list's innerHTML.
        Me.UlList.ID = "DROPD_" & Me.NombreControlUnico

        Me.CargarCombo(Me.pItems, False, True)

    End Sub

    ''' <summary>
    ''' Always reports success and changes nothing, so a save never fails because of this control.
    ''' </summary>
    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean

        'En este caso no asignamos directamente el valor al Objeto de proceso, porque se le hace en PreAccionSalvar del formulario

        Return True
    End Function


    ''' <summary>
    ''' Always True, whatever value is selected.
    ''' </summary>
    Public Overrides ReadOnly Property Vacio() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary> Dice el nombre inequivoco del control, que se usará en html </summary>
    ''' <remarks>Se usa para poder usar el mismo formulario varias veces en el mismo html </remarks>
    Public Overrides ReadOnly Property NombreControlUnico() As String
        Get
            ' Example: a child with unique name A1 and name B gives A1_PadreDe_B. A grandparent
            ' appends again to this result, so the names grow with the depth of the chain.
            NombreControlUnico = Me.ComboHijo.NombreControlUnico
            If Me.ComboHijo IsNot Nothing Then
                NombreControlUnico &= "_PadreDe_" & Me.ComboHijo.NombreControl
                If Me.CampoFormulario IsNot Nothing Then
                    ' Reading the name also records it on the form field, so every read of this
                    ' property updates AjaxJSInfoNombreControl.
                    Me.CampoFormulario.AjaxJSInfoNombreControl = NombreControlUnico
                End If
            End If
            Exit Property
        End Get
    End Property


#Region "Eventos del control visual"
    ''' <summary>
    ''' Only calls the base behaviour; it is the call made in the Finally block of CreateControls.
    ''' </summary>
    Protected Overrides Sub TabularconEnter()
        MyBase.TabularconEnter()
    End Sub


#End Region

End Class
