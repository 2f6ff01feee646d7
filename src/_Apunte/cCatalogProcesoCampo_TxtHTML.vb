Namespace _Apunte

    ''' <summary>
    ''' An HTML text field, edited with the TinyMCE editor.
    ''' </summary>
    Public Class cCatalogProcesoCampo_TxtHTML
        Inherits cCatalogProcesoCampo

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' The script that turns text area aIdTextArea into an HTML editor (aMinimo: a short
        ''' toolbar; aSoloLectura: no editing), as tall as the field. The toolbar and plugins may
        ''' come from properties toolbar and plugins.
        ''' </summary>
        Public Function GetScript(ByVal aIdTextArea As String, ByVal aMinimo As Boolean, ByVal aSoloLectura As Boolean) As String
            Dim Toolbar As String = pPropiedadesAvanzadas.ItemValueSTR("toolbar", If(aMinimo, "bold italic underline | bullist numlist", "undo redo | styleselect | bold italic underline | alignleft aligncenter alignright | bullist numlist outdent indent | link image | forecolor backcolor"))
            Dim Plugins As String = pPropiedadesAvanzadas.ItemValueSTR("plugins", "lists link image textcolor")
            Return "if (typeof tinymce !== 'undefined') { tinymce.init({selector:" & cUtilCadena.Str2JavascriptParametro("#" & aIdTextArea, "'") &
                   ",menubar:false,statusbar:false,plugins:" & cUtilCadena.Str2JavascriptParametro(Plugins, "'") &
                   ",toolbar:" & cUtilCadena.Str2JavascriptParametro(Toolbar, "'") &
                   ",readonly:" & If(aSoloLectura, "1", "0") &
                   If(CInt(Val(Height)) > 0, ",height:" & ConvertDim.Alto2Px(Height, MiCom), String.Empty) &
                   ",setup:function(ed){ ed.on('change', function(){ ed.save(); $('#" & aIdTextArea & "').change(); }); }}); }"
        End Function

    End Class

End Namespace
