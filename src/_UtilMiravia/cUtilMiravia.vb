' Hands both connection readings on to _UtilPactiv.cUtilPactiv with the same arguments and keeps
' no state, so either name gives the same answer for the same appSettings.
Imports System.Collections.Specialized

Namespace _UtilMiravia

    ''' <summary>
    ''' The same connection reading as _UtilPactiv.cUtilPactiv, under the name some callers use.
    ''' </summary>
    Public Class cUtilMiravia

        ''' <summary>
        ''' Answers only the connection string: "" when no key is configured or, with
        ''' ComprobarConexion, when opening the connection fails.
        ''' </summary>
        Public Shared Function ConexionInicialALaBaseDeDatos(ByVal AppSettings As NameValueCollection,
                                                             Optional ByVal App As String = "",
                                                             Optional ByVal ClaveConexion As String = "",
                                                             Optional ByVal ComprobarConexion As Boolean = False,
                                                             Optional ByRef Mensaje As String = "") As String
            ' Mensaje is ByRef in both methods, so the reason cUtilPactiv writes reaches this
            ' method's caller.
            Return _UtilPactiv.cUtilPactiv.ConexionInicialALaBaseDeDatos(AppSettings, App, ClaveConexion, ComprobarConexion, Mensaje)
        End Function

        ''' <summary>
        ''' Answers the whole description, never Nothing; estilo stays ".net" unless the string
        ''' carries an Estilo entry.
        ''' </summary>
        Public Shared Function ConexionInicialALaBaseDeDatos_plusInfo(ByVal AppSettings As NameValueCollection,
                                                                      Optional ByVal App As String = "",
                                                                      Optional ByVal ClaveConexion As String = "",
                                                                      Optional ByVal ComprobarConexion As Boolean = False,
                                                                      Optional ByRef Mensaje As String = "") As _Apunte.cCadenaConexInfo
            Return _UtilPactiv.cUtilPactiv.ConexionInicialALaBaseDeDatos_plusInfo(AppSettings, App, ClaveConexion, ComprobarConexion, Mensaje)
        End Function

    End Class

End Namespace
