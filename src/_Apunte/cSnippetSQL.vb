Imports System.Text

Namespace _Apunte

    ''' <summary>
    ''' The snippets of the code editor (Ace's snippet format) for calculations written in SQL:
    ''' the constants ([@PGSCte!NOMBRE]), the constants of the form, and the result functions
    ''' ([@PGSFunc!Nombre(...)], with a placeholder per parameter), each under a name
    ''' PLAN.CTE.*, PLAN.FORM.* or PLAN.FUNC.* that the editor completes.
    ''' </summary>
    Public Class cSnippetSQL

        ''' <summary>
        ''' The result functions the editor offers, with their parameters, in the order shown.
        ''' </summary>
        Public Shared ReadOnly Funciones As String()() = {
            New String() {"OpenForm", "Formulario", "IdRegistro", "Modo", "Ventana"},
            New String() {"OpenUrl", "Url"},
            New String() {"Url", "Url", "Destino", "Modal", "Propiedades"},
            New String() {"Info", "Mensaje"},
            New String() {"OpenAgenda", "IdAgenda", "NuevaVentana"},
            New String() {"ExeMacro", "IdMacro", "NuevaVentana"},
            New String() {"OpenReport", "Titulo", "Informe", "Parametros", "Atributos"},
            New String() {"ExportarExcel", "Formulario", "CampoFormulario", "IdRegistro", "IdPadre"},
            New String() {"OpenRepositorio", "IdRepositorio", "Campo", "Valor"},
            New String() {"UploadOpenPreview", "IdDato", "Imprimir"},
            New String() {"Accion_DownloadFileFromURL", "Url"},
            New String() {"Accion_DownloadDBFile", "Tabla", "CampoArchivo", "Condicion", "NombreFichero"},
            New String() {"Accion_Download_File", "Tabla", "Campo", "Valor"},
            New String() {"ExecUrl", "Url"},
            New String() {"ExecButton", "Elemento", "IdRegistro", "IdPadre"},
            New String() {"SetValor", "Formulario", "IdRegistro", "Campo", "Valor"},
            New String() {"UpdateForm", "Validar"},
            New String() {"RefreshForm", "EnPadre"},
            New String() {"RebuildForm", "EnPadre"},
            New String() {"ReCalculaFormulario", "EnPadre"},
            New String() {"ChangeTab", "Tab"},
            New String() {"CloseForm", "EnPadre"},
            New String() {"MensajeAlUsuario", "Mensaje"},
            New String() {"DoNothing"},
            New String() {"Accion_continue"}}

        ''' <summary>
        ''' The constants of the form (with CargarForms).
        ''' </summary>
        Public Shared ReadOnly ConstantesFormulario As String() = {"IDREGISTRO", "IDPADRE", "FORMULARIO"}

        ''' <param name="CargarCte">Adds the constants of the session and the activity.</param>
        ''' <param name="CargarForms">Adds the constants of the form.</param>
        ''' <param name="CargarFunc">Adds the result functions.</param>
        Public Shared Function GetSnippetScope(ByVal CargarCte As Boolean, ByVal CargarForms As Boolean, ByVal CargarFunc As Boolean) As String
            Dim sb As New StringBuilder
            For Each c As String In cUtilSustituirVariables.Constantes
                Dim deFormulario As Boolean = Array.IndexOf(ConstantesFormulario, c) >= 0
                If (deFormulario AndAlso CargarForms) OrElse (Not deFormulario AndAlso CargarCte) Then
                    sb.Append(Snippet(If(deFormulario, "PLAN.FORM.", "PLAN.CTE.") & c, "# CONSTANTE " & c, cUtilSustituirVariables.MARCA_CONSTANTE & c & "]"))
                End If
            Next
            If CargarFunc Then
                For Each f As String() In Funciones
                    sb.Append(Snippet("PLAN.FUNC." & f(0), "# FUNCION " & f(0), "'" & LlamadaFuncion(f) & "'"))
                Next
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' [@PGSFunc!Nombre(${1:Param1}, ${2:Param2})]: the call with a placeholder per
        ''' parameter.
        ''' </summary>
        Public Shared Function LlamadaFuncion(ByVal aFuncion As String()) As String
            Dim parametros As New List(Of String)
            For i As Integer = 1 To aFuncion.Length - 1
                parametros.Add("${" & i & ":" & aFuncion(i) & "}")
            Next
            Return cCalculoAccionResultados.MARCA_FUNCION & aFuncion(0) & "(" & String.Join(", ", parametros) & ")]"
        End Function

        ''' <summary>
        ''' One snippet: its comment, its name and its text (indented by a tab).
        ''' </summary>
        Public Shared Function Snippet(ByVal aNombre As String, ByVal aComentario As String, ByVal aTexto As String) As String
            Return aComentario & vbCrLf & "snippet " & aNombre & vbCrLf & vbTab & aTexto & vbCrLf
        End Function

    End Class

End Namespace
