' Starts the application by reading the database connection from the given app settings, opening
' the database and building the shared cComunArea with its options loaded. It then picks the
' authenticator, records both and moves Estado to _2_Inicializado. Any failure returns Nothing and
' leaves the state unchanged.
Imports _Apunte
Imports _UtilWS
Imports _Comunes
Imports _UtilPactiv
Imports _UtilPactiv.cUtilPactiv

Public Class cMotorDeArranque
    Inherits cClaseBase
    ''' <summary>
    ''' States in startup order. Nothing shown here sets _3_Autenticado.
    ''' </summary>
    Public Enum eEstadoMotorDeArranque
        _1_NoInicilizado
        _2_Inicializado
        _3_Autenticado
    End Enum
    Protected pEstado As eEstadoMotorDeArranque = eEstadoMotorDeArranque._1_NoInicilizado
    Protected pAutenticador As cAutenticador = Nothing
    Protected pCom As cComunArea = Nothing


    Public ReadOnly Property Estado() As eEstadoMotorDeArranque
        Get
            Return pEstado

        End Get

    End Property
    Public ReadOnly Property Autenticador() As cAutenticador
        Get
            Return pAutenticador
        End Get
    End Property
    Public ReadOnly Property MiCom() As cComunArea
        Get
            Return pCom
        End Get

    End Property

    Public Function ArrancarDesdeWebConfig(aAppSettings As Collections.Specialized.NameValueCollection, ByRef Mensaje As String) As cComunArea

        Dim CadenaConInfo As cCadenaConexInfo = ConexionInicialALaBaseDeDatos_plusInfo(aAppSettings, "", "", False, Mensaje)

        ' An empty connection string stops startup with Nothing; Mensaje carries whatever the
        ' connection lookup wrote into it.
        If cUtilCadena.IsNull(CadenaConInfo.cadenaconex) Then
            Return Nothing
        End If
        'abrimos la base de datos
        Dim miConexionString As New cConexionString(CadenaConInfo.cadenaconex, CadenaConInfo.estilo, CadenaConInfo.tipoConex, CadenaConInfo.tipoBD_)
        Dim baseDatos As _Comunes.cbasedatos = _Comunes.cbasedatos.GetApropiateBDObject(miConexionString)

        baseDatos.Abrir()


        ' A database that failed to open also returns Nothing, before any shared state is set.
        If Not baseDatos.Estado = System.Data.ConnectionState.Open Then

            Return Nothing
        End If
        Dim com As New _Apunte.cComunArea(baseDatos)
        ' The connection IP is taken from the connection string's "Data Source" parameter.
        com.IPConexion = baseDatos.ConnectionString.GetParametro("Data Source")
        com.LeerOpciones()
        pCom = com
        ' The authenticator reads ConfigurationManager.AppSettings directly, not the aAppSettings
        ' argument.
        pAutenticador = _UtilWS.cAutenticador.GetApropiateAutenticador("ASPX_DISABLED", Configuration.ConfigurationManager.AppSettings, Mensaje)
        ' The state advances only after the comun area and authenticator are both stored.
        Me.pEstado = eEstadoMotorDeArranque._2_Inicializado
        Return com
    End Function
End Class
