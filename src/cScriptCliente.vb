''' <summary>
''' The program's own client script and style sheet, plain JavaScript on jQuery and CSS, written
''' into every page. Its parts: the pages' common functions (here), the field controls'
''' (cScriptCliente.Campos.vb) and those of the process page, agenda, Kanban, diagrams and
''' repository (cScriptCliente.Proceso.vb).
''' </summary>
Partial Public Class cScriptCliente

    Friend Shared Function Script() As String
        Return SCRIPT_BASE & SCRIPT_CAMPOS & SCRIPT_PROCESO
    End Function

    Friend Shared Function Estilo() As String
        Return ESTILO_BASE & ESTILO_CAMPOS & ESTILO_PROCESO
    End Function

    Private Const SCRIPT_BASE As String = ""

    Private Const ESTILO_BASE As String = ""

End Class
