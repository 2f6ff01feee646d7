Namespace _Comunes

    ''' <summary>
    ''' Resultado de una validación contra el directorio. Modo_Contingencia: el directorio no
    ''' responde (se reintenta o se piden las credenciales de contingencia); el resto de valores
    ''' distintos de OK son un rechazo, y su nombre va al log.
    ''' </summary>
    Public Enum eLoginResult
        OK = 0
        Modo_Contingencia = 1
        Credenciales_No_Validas = 2
        Error_Validacion = 3
    End Enum

End Namespace
