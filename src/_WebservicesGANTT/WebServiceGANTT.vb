Namespace _WebservicesGANTT

    ''' <summary>
    ''' The plan (Gantt diagram) of each repository, kept in the database (GANTT_PROYECTO) as the
    ''' JSON text the diagram hands over, and given back as it was kept. Each call opens the
    ''' database of the connection string it is given (on the kind of server of the application's
    ''' TipoConexion, unless the string names its own) and closes it again.
    ''' </summary>
    Public Class WebServiceGANTT

        Public Const RESULTADO_OK As String = "OK"
        Public Const PREFIJO_ERROR As String = "ERROR: "

        Public Sub New()
        End Sub

        Private Shared Function AbrirBaseDatos(ByVal aCadenaConexion As String) As _Comunes.cbasedatos
            If String.IsNullOrEmpty(aCadenaConexion) Then Throw New ArgumentException("¬No se ha encontrado la cadena de conexión a la base de datos")
            Dim TipoConex As String = System.Configuration.ConfigurationManager.AppSettings(_UtilPactiv.cUtilPactiv.CLAVE_TIPOCONEXION)
            Dim TipoBD As String = TipoConex
            Dim Estilo As String = _UtilPactiv.cUtilPactiv.ESTILO_POR_DEFECTO
            Dim Cadena As String = _UtilPactiv.cUtilPactiv.Extraer_TipoConexYTipoBd(aCadenaConexion, TipoConex, TipoBD, Estilo)
            Dim BD As _Comunes.cbasedatos = _Comunes.cbasedatos.GetApropiateBDObject(New _Comunes.cConexionString(Cadena, Estilo, TipoConex, TipoBD))
            If Not BD.Abrir() Then Throw New ApplicationException(BD.ultimoerror)
            Return BD
        End Function

        ''' <summary>
        ''' The plan of the repository as it was kept; "" when it has none. An error is answered
        ''' as "ERROR: " and its text.
        ''' </summary>
        Public Function LeerMiProject(ByVal aCadenaConexion As String, ByVal aIdRepositorio As String) As String
            Dim BD As _Comunes.cbasedatos = Nothing
            Try
                BD = AbrirBaseDatos(aCadenaConexion)
                Dim Json As Object = BD.Escalar("SELECT JSON FROM GANTT_PROYECTO WHERE IDREPOSITORIO = @p0", If(aIdRepositorio, String.Empty).Trim())
                If Json Is Nothing Then Return String.Empty
                Return CStr(Json)
            Catch ex As Exception
                Return PREFIJO_ERROR & ex.Message
            Finally
                If BD IsNot Nothing Then BD.Cerrar()
            End Try
        End Function

        ''' <summary>
        ''' Keeps aJson as the plan of the repository (in place of the one it had) and answers
        ''' "OK"; an error is answered as "ERROR: " and its text.
        ''' </summary>
        Public Function guardarMiProject(ByVal aJson As String, ByVal aIdRepositorio As String, ByVal aCadenaConexion As String) As String
            Dim BD As _Comunes.cbasedatos = Nothing
            Try
                BD = AbrirBaseDatos(aCadenaConexion)
                BD.Ejecutar("INSERT INTO GANTT_PROYECTO (IDREPOSITORIO, JSON, FECHAMODIFICACION) VALUES (@p0, @p1, LOCALTIMESTAMP) " &
                            "ON CONFLICT (IDREPOSITORIO) DO UPDATE SET JSON = EXCLUDED.JSON, FECHAMODIFICACION = EXCLUDED.FECHAMODIFICACION",
                            If(aIdRepositorio, String.Empty).Trim(), If(aJson, String.Empty))
                Return RESULTADO_OK
            Catch ex As Exception
                Return PREFIJO_ERROR & ex.Message
            Finally
                If BD IsNot Nothing Then BD.Cerrar()
            End Try
        End Function

    End Class

End Namespace
