''' <summary>
''' The client functions of the field controls (cControlCampo*, the subform grids).
''' </summary>
Partial Public Class cScriptCliente

    Private Const SCRIPT_CAMPOS As String = ""

    Private Const ESTILO_CAMPOS As String = ""

End Class
