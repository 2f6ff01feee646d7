Imports System.Data.Common

Namespace _Comunes

    ''' <summary>
    ''' A connection string with the kind of server it reaches.
    ''' </summary>
    Public Class cConexionString

        Private ReadOnly pCadena As String
        Private ReadOnly pTipoConexion As enumtipoconexion

        Public Sub New(ByVal aCadena As String, ByVal aEstilo As String, ByVal aTipoConex As String, ByVal aTipoBD As String)
            pCadena = If(aCadena, String.Empty)
            If Not [Enum].TryParse(If(aTipoConex, String.Empty), True, pTipoConexion) Then pTipoConexion = enumtipoconexion.SQLServer
        End Sub

        Public ReadOnly Property TipoConexion As enumtipoconexion
            Get
                Return pTipoConexion
            End Get
        End Property

        ''' <summary>
        ''' The value of one key of the connection string, or "" when it has none.
        ''' </summary>
        Public Function GetParametro(ByVal aNombre As String) As String
            Dim b As New DbConnectionStringBuilder()
            b.ConnectionString = pCadena
            Dim v As Object = Nothing
            If b.TryGetValue(aNombre, v) Then Return CStr(v)
            Return String.Empty
        End Function

        Public Overrides Function ToString() As String
            Return pCadena
        End Function

    End Class

End Namespace
