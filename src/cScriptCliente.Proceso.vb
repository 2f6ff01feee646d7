''' <summary>
''' The client functions of the process page, the agenda view, the Kanban board, the diagrams and
''' the repository menu.
''' </summary>
Partial Public Class cScriptCliente

    Private Const SCRIPT_PROCESO As String = ""

    Private Const ESTILO_PROCESO As String = ""

End Class
