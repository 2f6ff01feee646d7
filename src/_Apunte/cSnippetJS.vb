Imports System.Text

Namespace _Apunte

    ''' <summary>
    ''' The snippets of the code editor for calculations written in JScript: the constants (the
    ''' same [@PGSCte!NOMBRE], which take JavaScript values), the form's values through
    ''' $F.getValue('Campo'), and the result functions as the text the script returns.
    ''' </summary>
    Public Class cSnippetJS

        ''' <param name="CargarCte">Adds the constants of the session and the activity.</param>
        ''' <param name="CargarForms">Adds the constants of the form.</param>
        ''' <param name="CargarFunc">Adds the result functions.</param>
        Public Shared Function GetSnippetScope(ByVal CargarCte As Boolean, ByVal CargarForms As Boolean, ByVal CargarFunc As Boolean) As String
            Dim sb As New StringBuilder
            sb.Append(cSnippetSQL.Snippet("PLAN.JSCRIPT", "# CALCULO JSCRIPT", cCalculo.MARCA_JSCRIPT))
            For Each c As String In cUtilSustituirVariables.Constantes
                Dim deFormulario As Boolean = Array.IndexOf(cSnippetSQL.ConstantesFormulario, c) >= 0
                If (deFormulario AndAlso CargarForms) OrElse (Not deFormulario AndAlso CargarCte) Then
                    sb.Append(cSnippetSQL.Snippet(If(deFormulario, "PLAN.FORM.", "PLAN.CTE.") & c, "# CONSTANTE " & c, cUtilSustituirVariables.MARCA_CONSTANTE & c & "]"))
                End If
            Next
            If CargarForms Then sb.Append(cSnippetSQL.Snippet("PLAN.FORM.VALOR", "# VALOR DE UN CAMPO", "\$F.getValue('${1:Campo}')"))
            If CargarFunc Then
                For Each f As String() In cSnippetSQL.Funciones
                    sb.Append(cSnippetSQL.Snippet("PLAN.FUNC." & f(0), "# FUNCION " & f(0), """" & cSnippetSQL.LlamadaFuncion(f) & """"))
                Next
            End If
            Return sb.ToString
        End Function

    End Class

End Namespace
