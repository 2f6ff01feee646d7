' Holds client script for the form designer and registers it on a page once. Clicking a design
' button stores the element's data-nbform and opens the designer in a window named WFdisForm.
' Clicking an xml button posts the form name, form id and the session value from a hidden field to
' the ActualizarFormulario web service, reloading the page when the reply is 'ok'.
Imports _Apunte

Public Class cUtilDiseno
    Public Const script_OpenDisenador As String = "window.open('./WFdisForm.aspx','WFdisForm');"
    Public Const Script_DiseniarEsteFormulario As String = "$('.PWDiseniar.form,.PWDiseniar.cform ').click(function(){SetFormToLoad($('#'+this.id).data('nbform')); window.open('./WFdisForm.aspx','WFdisForm');});"
    Public Const Script_ActualizrEsteFormulario As String = "$('.PWDiseniar.xml').click(function(){ActualizarXMLform_Aux($('#'+this.id).data('nbform'),$('#'+this.id).data('idform'));});"

    Public Const jsAct As String = _
    "
 function ActualizarXMLform_Aux(aNbform,aIdform){  var idvsesion=document.getElementById('HiddenCurrentValueFormXPage').value;
  var ParamAux={vsesion:idvsesion,nbform:aNbform,idform:aIdform};
  var ParamJson=JSON.stringify(ParamAux);
  $.ajax({
    type: 'POST', 
    url: cUtilUrlPathName + '/ws/ajxtoolDesigner.asmx/ActualizarFormulario',
    contentType: 'application/json; charset=utf-8',
    data: ParamJson,
    dataType: 'json',
    async: false,
    success:function(r){r=Resd(r);if(r=='ok'){location.reload();}else{alert(r,'','error');}},
    error:function(xhr){alert('Error Ajax: ' + xhr.status + ' ' + xhr.responseText);
    } });
 return;}"

    Public Shared Sub AniadeScript_DiseniarEsteFormulario(ByVal p As System.Web.UI.Page)
        ' The first script's id acts as the marker, so both scripts are added together and only on
        ' the first call per page.
        If p.FindControl("DiseniarEsteFormulario") Is Nothing Then
            p.Controls.Add(cUtilMisc.fAux_Script(Script_DiseniarEsteFormulario, "DiseniarEsteFormulario"))
            p.Controls.Add(cUtilMisc.fAux_Script(Script_ActualizrEsteFormulario & jsAct, "ActualizrEsteFormulario"))
        End If
    End Sub

End Class


<Serializable()> _
Public Class cGCAux
    ''' <summary>
    ''' D is set when the type's shared fields are first initialised, not on each access.
    ''' </summary>
    Public Shared D As DateTime = DateTime.Now
    Public Shared Tsp As Integer = 0
End Class
