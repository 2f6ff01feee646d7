Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' The validation of a button (an element's or a process button's): run before its action,
    ''' its result is the message to show. No message (no row, NULL or empty) lets the action go on.
    ''' The message is the column MENSAJE (or RESULTADO, or the first column:
    ''' "SELECT '[Mensaje de Error]'"); ALERTLEVEL says how it is shown (0 error, 1 warning,
    ''' 2 information) and CONFIRM (1) turns it into a question whose acceptance runs the action.
    ''' </summary>
    Public Class cCalculo_ValidacionDeEtiqueta
        Inherits cCalculo_ConFuncionesComoResultados

        ''' <summary>
        ''' What a validation says.
        ''' </summary>
        Public Class cResultadoValidacion
            Private ReadOnly pMensajeValidador As String = String.Empty
            Private ReadOnly pAlertLevel As Integer = 0
            Private ReadOnly pConfirm As Boolean = False

            Public Sub New()
            End Sub

            Public Sub New(ByVal aDatos As DataTable)
                If aDatos Is Nothing OrElse aDatos.Rows.Count = 0 OrElse aDatos.Columns.Count = 0 Then Exit Sub
                Dim fila As DataRow = aDatos.Rows(0)
                Dim columnas As DataColumnCollection = aDatos.Columns
                Dim mensaje As Object = If(columnas.Contains("mensaje"), fila("mensaje"), If(columnas.Contains("resultado"), fila("resultado"), fila(0)))
                pMensajeValidador = _Comunes.cUtilCadena.aPantalla(mensaje).Trim
                If columnas.Contains("alertlevel") AndAlso Not IsDBNull(fila("alertlevel")) Then pAlertLevel = _Comunes.cUtilCadena.Str2Int(fila("alertlevel").ToString, 0)
                If columnas.Contains("confirm") AndAlso Not IsDBNull(fila("confirm")) Then pConfirm = _Comunes.cUtilCadena.Str2Bool(fila("confirm").ToString, False)
            End Sub

            ''' <summary>
            ''' The message; empty when the action may go on.
            ''' </summary>
            Public ReadOnly Property MensajeValidador As String
                Get
                    Return pMensajeValidador
                End Get
            End Property

            ''' <summary>
            ''' 0 error, 1 warning, 2 information.
            ''' </summary>
            Public ReadOnly Property AlertLevel As Integer
                Get
                    Return pAlertLevel
                End Get
            End Property

            ''' <summary>
            ''' The message is a question: accepting it runs the action.
            ''' </summary>
            Public ReadOnly Property Confirm As Boolean
                Get
                    Return pConfirm AndAlso pMensajeValidador <> String.Empty
                End Get
            End Property

            ''' <summary>
            ''' Whether the action may go on without asking.
            ''' </summary>
            Public ReadOnly Property Valido As Boolean
                Get
                    Return pMensajeValidador = String.Empty
                End Get
            End Property

            Public Overrides Function ToString() As String
                Return If(Valido, "(válido)", "MENSAJE=" & pMensajeValidador & " ALERTLEVEL=" & pAlertLevel & " CONFIRM=" & pConfirm)
            End Function
        End Class

        Private pResultadoValidacion As New cResultadoValidacion

        Public Sub New(ByVal aCom As cComunArea, ByVal aStrCalculo As String, Optional ByVal aCampo As cCatalogProcesoCampo = Nothing, Optional ByVal aAsincrono As Boolean = False)
            MyBase.New(aCom, aStrCalculo, aCampo, aAsincrono)
        End Sub

        ''' <summary>
        ''' What the last run said (a valid result before the first).
        ''' </summary>
        Public ReadOnly Property ResultadoValidacion As cResultadoValidacion
            Get
                Return pResultadoValidacion
            End Get
        End Property

        Protected Overrides Function ConstruirResultado(ByVal aDatos As DataTable, ByVal aTipoDebug As _Comunes.CDebugItem.eTipoCodigo) As Object
            pResultadoValidacion = New cResultadoValidacion(aDatos)
            Return pResultadoValidacion
        End Function

    End Class

End Namespace
