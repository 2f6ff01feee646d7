' Builds the HTML markup and client script for a collapsible "primer vistazo" tree in one shared
' StringBuilder. The constructor that takes an id first writes the toggle and selection script
' blocks, which carry placeholders that are filled in later. ContruirArbol_ then adds nested ul/li
' elements for a node's children, recursing through chilNodes, and ConstruirNodoPadre writes a
' node's own title row. ToString returns everything accumulated so far. The browser-side
' DesplegarItem hides or shows a branch by toggling the ' PWArbolOculto ' class, and it reports
' the new state to the DesplegarPrimerVistazoItem web method.
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class cContructorDeArbolParaPrimerVistazo

    ''' <summary>
    ''' Output buffer shared by all methods; each call appends to it, so the order of calls fixes
    ''' the order of the markup.
    ''' </summary>
    Dim Str As System.Text.StringBuilder

    ''' <summary>
    ''' The branch toggle works on the li that contains the clicked span. When ' PWArbolOculto ' is
    ''' present it removes it, asks the server with expand=true, and replaces the li content with
    ''' the returned HTML. Otherwise it adds the class and notifies the server with expand=false,
    ''' and no result is used.
    ''' </summary>
    Private Const FuncionDesplegar As String = "<script> function DesplegarItem(rep) { " & vbCrLf & _
    " if(rep.parentNode) {  " & vbCrLf & _
    "    if(rep.parentNode.className.indexOf(' PWArbolOculto ') >=0) { " & vbCrLf & _
    "       rep.parentNode.className=rep.parentNode.className.replace(' PWArbolOculto ',''); " & vbCrLf & _
    "       rep.parentNode.className=rep.parentNode.className.replace('  ',' '); " & vbCrLf & _
    "       var expand = true; var Result;" & vbCrLf & _
    "      " & ajxFuncionDesplegar & vbCrLf & _
    "       if (Result) { rep.parentNode.innerHTML=Result; } " & vbCrLf & _
    "    }  " & vbCrLf & _
    "    else { rep.parentNode.className = rep.parentNode.className +'  PWArbolOculto ';" & vbCrLf & _
    "           var expand = false;" & vbCrLf & _
    ajxFuncionDesplegar & vbCrLf & _
    "    }" & vbCrLf & _
    "  } } </script>"

    ''' <summary>
    ''' The AJAX request runs with async:false, so Result is already set when DesplegarItem checks
    ''' it. Both placeholders in the JSON payload must be replaced on the server before the page is
    ''' sent.
    ''' </summary>
    Private Const ajxFuncionDesplegar As String = "var ParamAux = {IdRepositorio:'[SUSTITUIRXPRIMERVISTAZO]',IdItem:rep.parentNode.id,Expandir:expand,CONFIG_ARBOL_MAXCHAR_LINEA:[SUSTITUIRXMAXCHARLINEA]};" & vbCrLf & _
    "var ParamJson = JSON.stringify(ParamAux);" & vbCrLf & _
    "$.ajax({ " & vbCrLf & _
    "      type:""POST"", " & vbCrLf & _
    "      url:cUtilUrlPathName + ""/ws/ajxtool.asmx/DesplegarPrimerVistazoItem""," & vbCrLf & _
    "      contentType:""application/json; charset=utf-8"", " & vbCrLf & _
    "      data:ParamJson," & vbCrLf & _
    "      async:false," & vbCrLf & _
    "      //timeout:15000," & vbCrLf & _
    "      dataType:""json""," & vbCrLf & _
    "      success:function(res) { Result=Resd(res); }," & vbCrLf & _
    "      error:function(xhr) { TrataErrAjax('AJ004', xhr)/*alert('Error en ajax [DesplegarPrimerVistazoItem]:' + xhr.status + ' ' + xhr.responseText); */} " & vbCrLf & _
    " });" & vbCrLf

    ''' <summary>
    ''' When the clicked node's id differs from the value in HiddenSelected, the id is stored and
    ''' HiddenSelector is clicked. When the node is already selected, the click toggles the branch
    ''' instead. Ids starting with 'C' also call MostrarArbolSiempre.
    ''' </summary>
    Private Const FuncionSeleccionar As String = "<script>  function SeleccionarItemXPN(PN) { " & _
       "     if(PN){if(PN.id.substr(0,1)=='C'){ MostrarArbolSiempre();}}" & _
       "     currentSelecteD=document.getElementById('HiddenSelected'); " & _
       "     if (PN.id != currentSelecteD.value) { currentSelecteD.value=PN.id; document.getElementById('HiddenSelector').click();}  " & _
       "      else { DesplegarItem(PN.firstChild); }  " & _
       " } " & vbCrLf & _
       " function SeleccionarItem(rep){ if(rep.parentNode) { SeleccionarItemXPN(rep.parentNode); } } " & vbCrLf & _
       " function SeleccionarItemXMgP(IdElem){ var aPN=document.getElementById(IdElem); if(aPN) {SeleccionarItemXPN(aPN);} }" & vbCrLf & _
       " </script>"

    Private Const ContraerExpandir As String = "<span class='PWArbolIconoExpandir' onclick='javascript:DesplegarItem(this);'>&nbsp;</span>"

    ''' <summary>
    ''' Writes the script blocks with the repository id filled in; the max-chars placeholder is
    ''' still there until ContruirArbol_ runs.
    ''' </summary>
    Public Sub New(ByVal IdPrimervistazo As String)
        Str = New System.Text.StringBuilder
        Str = New System.Text.StringBuilder(FuncionDesplegar.Replace("[SUSTITUIRXPRIMERVISTAZO]", IdPrimervistazo))
        Str.AppendLine(FuncionSeleccionar)
    End Sub

    ''' <summary>
    ''' With no id, the builder starts empty: no scripts are written and there are no placeholders
    ''' to replace.
    ''' </summary>
    Sub New()
        Str = New System.Text.StringBuilder
        Str = New System.Text.StringBuilder
    End Sub

    Public Sub Appen(cadena As String)
        Str.AppendLine(cadena)
    End Sub

    Public Sub ContruirArbol_(ByRef aPV As _Apunte.cPrimerVistazo, ByRef aArbolNodo As cMemoriaNodoPrimervistazo)
        Dim aChilColl As Collection
        Dim i As Integer
        Dim OcultarExtensibles As Boolean
        Dim Expandido As Boolean
        Dim Texto As String
        Dim URLIcono As String

        Dim MaxCar As Integer

        ' The setting is read as a double and converted with CInt; it defaults to 100 when the
        ' setting is not found.
        MaxCar = CInt(aPV.MiCom.Get_ConfigValue2DoubleValue("CONFIG_REPOSITORIO_ARBOL_MAXCHAR_LINEA", 100))
        OcultarExtensibles = True

        ' Acts on the whole builder, so only the first call after the id constructor finds the
        ' placeholder; recursive calls leave the content unchanged.
        Str.Replace("[SUSTITUIRXMAXCHARLINEA]", MaxCar.ToString())

        aChilColl = aArbolNodo.chilNodes

        i = 0
        Str.Append("<ul>")
        For Each aChilNodo As cMemoriaNodoPrimervistazo In aChilColl
            Expandido = False
            If aChilNodo.Expandido.HasValue Then Expandido = aChilNodo.Expandido

            ' A folder item with no child nodes is skipped entirely, so a branch made only of
            ' empty folders renders as an empty ul.
            If OcultarExtensibles AndAlso aChilNodo.MiPrimerVistazoItem IsNot Nothing _
                AndAlso TypeOf aChilNodo.MiPrimerVistazoItem Is _Apunte.cPrimerVistazoCarpeta AndAlso aChilNodo.chilNodes.Count <= 0 Then
                'No visualizar porque es un árbol de sólo carpetas y vacio
            Else
                Texto = aChilNodo.Texto
                URLIcono = aChilNodo.URLIcono
                URLIcono = System.Uri.EscapeUriString(URLIcono)
                With aChilNodo
                    ' The class keeps padding spaces because the script searches for '
                    ' PWArbolOculto ' with a space on each side. Example: a collapsed, unselected
                    ' level-2 leaf gets " PWArbolNivel2 PWArbolOculto  PWArbolFinal
                    ' PWArbolNoSeleccionado ".
                    Str.Append("<li id='" & System.Web.HttpUtility.HtmlEncode(.Clave) & "' class='" _
                        & " PWArbolNivel" & .Nivel.ToString & IIf(Expandido, String.Empty, " PWArbolOculto ") _
                        & IIf(.chilNodes.Count > 0 Or .PendienteAgrupaciones, "", " PWArbolFinal ") _
                        & IIf(.Selectedted_, " PWArbolSeleccionado ", " PWArbolNoSeleccionado ") & "'>" _
                        & ContraerExpandir & "<span class='" & " PWArbolTitulo " & IIf(_Comunes.cUtilCadena.IsNull(URLIcono), String.Empty, " PWTxtConIcono ") _
                         & "' " & " onclick='javascript:SeleccionarItem(this);' " & IIf(_Comunes.cUtilCadena.IsNull(URLIcono), String.Empty, " Style='background-image:url(" & System.Web.HttpUtility.HtmlEncode(URLIcono) & "); background-repeat:no-repeat;'") & _
                        ">")
                    If _Comunes.cUtilCadena.IsNull(.Numero) Then
                        Str.AppendLine(System.Web.HttpUtility.HtmlEncode(Texto) & "</span>")
                    Else
                        ' Moves the number to the end of the label. Example: Texto "Informe [12]
                        ' anual" with Numero "12" becomes "Informe  anual", then "Informe anual",
                        ' then "Informe anual [12]".
                        Str.AppendLine(System.Web.HttpUtility.HtmlEncode(Texto.Replace("[" & .Numero.Trim() & "]", String.Empty).Replace("  ", " ") & " [" & .Numero.Trim() & "]") & "</span>")
                    End If

                    If .chilNodes.Count > 0 Then
                        ' The children are wrapped in a div whose id is the node key prefixed with
                        ' "NPrOp", and they are rendered by recursing into the same builder.
                        Str.Append("<div id='" & "NPrOp" & System.Web.HttpUtility.HtmlEncode(.Clave) & "'>")
                        ContruirArbol_(aPV, aChilNodo)
                        Str.Append("</div>")
                    End If
                    Str.AppendLine("</li>")
                End With
            End If
        Next
        Str.AppendLine("</ul>")
    End Sub

    ''' <summary>
    ''' Renders only a node's own toggle and title, with no li wrapper. Unlike ContruirArbol_, it
    ''' appends the number as written, right after the text with no space, and does not remove it
    ''' from the text.
    ''' </summary>
    Public Sub ConstruirNodoPadre(ByRef aArbolNodo As cMemoriaNodoPrimervistazo)
        If aArbolNodo Is Nothing Then Exit Sub

        Dim Selected As Boolean
        Dim Texto As String
        Dim URLIcono As String
        URLIcono = aArbolNodo.URLIcono
        URLIcono = System.Uri.EscapeUriString(URLIcono)
        Texto = aArbolNodo.Texto
        Selected = aArbolNodo.Selectedted_

        Str.Append("<span class='" & "PWArbolIconoExpandir' onclick='javascript:DesplegarItem(this);'>&nbsp;</span>" & _
            "<span class='" & " PWArbolTitulo " & IIf(_Comunes.cUtilCadena.IsNull(URLIcono), String.Empty, " PWTxtConIcono ") & _
            "' " & " onclick='javascript:SeleccionarItem(this);' " & IIf(_Comunes.cUtilCadena.IsNull(URLIcono), String.Empty, " Style='background-image:url(" & System.Web.HttpUtility.HtmlEncode(URLIcono) & "); background-repeat:no-repeat;'") & _
            ">")

        Str.AppendLine(System.Web.HttpUtility.HtmlEncode(Texto & IIf(_Comunes.cUtilCadena.IsNull(aArbolNodo.Numero), String.Empty, "[" & aArbolNodo.Numero.Trim() & "]")) & "</span>")
        ' The node is marked as expanded after its row is written.
        aArbolNodo.Expandido = True

    End Sub

    ''' <summary>
    ''' Returns the accumulated markup; it can be called at any point without resetting the builder.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim Resultado As String
        Resultado = Str.ToString
        Return Resultado
    End Function
End Class
