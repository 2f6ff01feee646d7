Namespace _Apunte

    ''' <summary>
    ''' A database connection as read from the configuration: the connection string, the kind of
    ''' connection (an _Comunes.enumtipoconexion name), the kind of database and the style.
    ''' </summary>
    Public Class cCadenaConexInfo

        Public Property cadenaconex As String = String.Empty
        Public Property tipoConex As String = String.Empty
        Public Property tipoBD_ As String = String.Empty
        Public Property estilo As String = String.Empty

    End Class

End Namespace
