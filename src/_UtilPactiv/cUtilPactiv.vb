Imports System.Collections.Specialized
Imports System.Data.Common

Namespace _UtilPactiv

    ''' <summary>
    ''' Reads the program's database connection from the appSettings of web.config: the key
    ''' ConexionBD holds the connection string and TipoConexion the kind of server
    ''' (SQLServer, Oracle, PostgreSQL). An application name App reads ConexionBD_App (and
    ''' TipoConexion_App, falling back to TipoConexion) instead.
    ''' </summary>
    Public Class cUtilPactiv

        Public Const CLAVE_CONEXION As String = "ConexionBD"
        Public Const CLAVE_TIPOCONEXION As String = "TipoConexion"
        Public Const ESTILO_POR_DEFECTO As String = ".net"

        ''' <summary>
        ''' Entries of a connection string that describe the connection rather than the server; they
        ''' are taken out by Extraer_TipoConexYTipoBd.
        ''' </summary>
        Private Const ENTRADA_TIPOCONEXION As String = "TipoConexion"
        Private Const ENTRADA_TIPOBD As String = "TipoBD"
        Private Const ENTRADA_ESTILO As String = "Estilo"

        ''' <summary>
        ''' The connection string alone. "" when it is not configured (Mensaje then says why).
        ''' </summary>
        Public Shared Function ConexionInicialALaBaseDeDatos(ByVal AppSettings As NameValueCollection,
                                                             Optional ByVal App As String = "",
                                                             Optional ByVal ClaveConexion As String = "",
                                                             Optional ByVal ComprobarConexion As Boolean = False,
                                                             Optional ByRef Mensaje As String = "") As String
            Return ConexionInicialALaBaseDeDatos_plusInfo(AppSettings, App, ClaveConexion, ComprobarConexion, Mensaje).cadenaconex
        End Function

        ''' <summary>
        ''' The connection string with its kind of server, database and style. ClaveConexion names
        ''' another appSettings key than ConexionBD. With ComprobarConexion the connection is opened
        ''' once: when that fails the answer has no connection string and Mensaje has the error.
        ''' The answer is never Nothing; its cadenaconex is "" when nothing is configured.
        ''' </summary>
        Public Shared Function ConexionInicialALaBaseDeDatos_plusInfo(ByVal AppSettings As NameValueCollection,
                                                                      Optional ByVal App As String = "",
                                                                      Optional ByVal ClaveConexion As String = "",
                                                                      Optional ByVal ComprobarConexion As Boolean = False,
                                                                      Optional ByRef Mensaje As String = "") As _Apunte.cCadenaConexInfo
            Dim Info As New _Apunte.cCadenaConexInfo()
            Info.cadenaconex = String.Empty
            Info.estilo = ESTILO_POR_DEFECTO

            If AppSettings Is Nothing Then
                Mensaje = "¬No se ha encontrado la configuración de la aplicación"
                Return Info
            End If

            Dim Clave As String = If(String.IsNullOrEmpty(ClaveConexion), CLAVE_CONEXION, ClaveConexion)
            Dim ClaveTipo As String = CLAVE_TIPOCONEXION
            If Not String.IsNullOrEmpty(App) Then
                Clave &= "_" & App
                If AppSettings(ClaveTipo & "_" & App) IsNot Nothing Then ClaveTipo &= "_" & App
            End If

            Dim Cadena As String = AppSettings(Clave)
            If String.IsNullOrEmpty(Cadena) Then
                Mensaje = "¬No se ha encontrado la cadena de conexión a la base de datos (" & Clave & ")"
                Return Info
            End If

            Dim TipoConex As String = If(AppSettings(ClaveTipo), String.Empty)
            Dim TipoBD As String = TipoConex
            Dim Estilo As String = ESTILO_POR_DEFECTO
            Cadena = Extraer_TipoConexYTipoBd(Cadena, TipoConex, TipoBD, Estilo)

            If ComprobarConexion Then
                Dim BD As _Comunes.cbasedatos = _Comunes.cbasedatos.GetApropiateBDObject(New _Comunes.cConexionString(Cadena, Estilo, TipoConex, TipoBD))
                If Not BD.Abrir() Then
                    Mensaje = "¬No se ha podido conectar con la base de datos: " & BD.ultimoerror
                    Return Info
                End If
                BD.Cerrar()
            End If

            Info.cadenaconex = Cadena
            Info.tipoConex = TipoConex
            Info.tipoBD_ = TipoBD
            Info.estilo = Estilo
            Return Info
        End Function

        ''' <summary>
        ''' Takes the entries TipoConexion, TipoBD and Estilo out of a connection string, puts their
        ''' values in the ByRef arguments (which keep what they held when the string has no such
        ''' entry) and answers the rest of the connection string. For example
        ''' "TipoConexion=Oracle;Data Source=x;User Id=u" gives "Data Source=x;User Id=u" and
        ''' tipoConex "Oracle".
        ''' </summary>
        Public Shared Function Extraer_TipoConexYTipoBd(ByVal CadenaConexion As String, ByRef tipoConex As String, ByRef tipoBD As String, ByRef estilo As String) As String
            If String.IsNullOrEmpty(CadenaConexion) Then Return String.Empty

            Dim Resto As New DbConnectionStringBuilder()
            Resto.ConnectionString = CadenaConexion

            Dim Valor As Object = Nothing
            If Not (Resto.ContainsKey(ENTRADA_TIPOCONEXION) OrElse Resto.ContainsKey(ENTRADA_TIPOBD) OrElse Resto.ContainsKey(ENTRADA_ESTILO)) Then
                Return CadenaConexion
            End If
            If Resto.TryGetValue(ENTRADA_TIPOCONEXION, Valor) Then
                tipoConex = CStr(Valor)
                Resto.Remove(ENTRADA_TIPOCONEXION)
            End If
            If Resto.TryGetValue(ENTRADA_TIPOBD, Valor) Then
                tipoBD = CStr(Valor)
                Resto.Remove(ENTRADA_TIPOBD)
            End If
            If Resto.TryGetValue(ENTRADA_ESTILO, Valor) Then
                estilo = CStr(Valor)
                Resto.Remove(ENTRADA_ESTILO)
            End If
            Return Resto.ConnectionString
        End Function

    End Class

End Namespace
