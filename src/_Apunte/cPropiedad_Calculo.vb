Namespace _Apunte

    ''' <summary>
    ''' A property whose value is a calculation (shown by the designer in the code editor): it
    ''' carries the help the editor shows, an example of the text such a calculation takes. When
    ''' none is given, the example follows the calculation the property holds, by its name:
    ''' an OnClick or OnHover returns result functions, a validation a message, an OnLoad what it
    ''' changes, a field's calculation its value.
    ''' </summary>
    Public Class cPropiedad_Calculo
        Inherits cPropiedad

        Private ReadOnly pMsjAyuda As String

        Public Sub New(ByVal aNombre As String, ByVal aTitulo As String, ByVal aGrupo As String, ByVal aDescripcion As String,
                       ByVal aValor As String, ByVal aModificableXDisenio As Boolean, ByVal aRefrescar As Boolean, ByVal aColumna As String,
                       Optional ByVal aMsjAyuda As String = Nothing)
            MyBase.New(aNombre, aTitulo, aGrupo, aDescripcion, eTipoValor.ScriptSimple, aValor, String.Empty, aModificableXDisenio, aRefrescar, aColumna)
            pMsjAyuda = aMsjAyuda
        End Sub

        ''' <summary>
        ''' The example for the editor's help (Oracle adds FROM DUAL to it).
        ''' </summary>
        Public ReadOnly Property MsjAyuda As String
            Get
                If pMsjAyuda IsNot Nothing Then Return pMsjAyuda
                Dim n As String = If(Nombre, String.Empty).ToLower
                If n.Contains("onclick") OrElse n.Contains("onhover") OrElse n.Contains("accion") Then Return "SELECT '[@PGSFunc!OpenForm(formulario, ' || [@PGS!ID] || ')]'"
                If n.Contains("valid") Then Return "SELECT CASE WHEN [@PGS!importe] > 1000 THEN '[Mensaje de Error]' END AS mensaje"
                If n.Contains("onload") Then Return "SELECT 1 AS visible, 1 AS escritura, '' AS cssclass, 'Titulo' AS resultado"
                Return "SELECT [@PGS!precio] * [@PGS!unidades] AS resultado"
            End Get
        End Property

    End Class

End Namespace
