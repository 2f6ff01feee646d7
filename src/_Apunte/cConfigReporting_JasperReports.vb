Imports System.Globalization

Namespace _Apunte

    ''' <summary>
    ''' Where reports are made and how the program signs in there, from the options
    ''' (CONFIG_REPORTING_*, read when the object is made). URL is the report server
    ''' (CONFIG_REPORTING_URL: the server of ReportViewer, or the address of JasperReports'
    ''' visualize.js). With a user and password the report is asked for with them; otherwise,
    ''' on Jasper, a pre-authentication token is made from FormatoToken, whose [USER], [ROLE],
    ''' [ORGANIZATION] and [DATE] are replaced (the date is the expiry, HorasValidez hours on, in
    ''' FormatoFecha) and sent under TokenName.
    ''' </summary>
    Public Class cConfigReporting_JasperReports

        Public Const TOKEN_FORMATO_X_DEFECTO As String = "u=[USER]|r=[ROLE]|o=[ORGANIZATION]|exp=[DATE]"
        Public Const TOKEN_NOMBRE_X_DEFECTO As String = "pp"
        Public Const TOKEN_FORMATOFECHA_X_DEFECTO As String = "yyyyMMddHHmmss"

        Private ReadOnly pURL As String
        Private ReadOnly pUsuario As String
        Private ReadOnly pPassword As String
        Private ReadOnly pDominio As String
        Private ReadOnly pRoles As String
        Private ReadOnly pPreAuth As Boolean
        Private ReadOnly pTokenName As String
        Private ReadOnly pFormatoToken As String
        Private ReadOnly pHorasValidez As Double
        Private ReadOnly pFormatoFecha As String

        Public Sub New(ByVal aCom As cComunArea)
            pURL = aCom.Get_ConfigValue2String("CONFIG_REPORTING_URL", String.Empty).Trim()
            pUsuario = aCom.Get_ConfigValue2String("CONFIG_REPORTING_USUARIO", String.Empty).Trim()
            pPassword = aCom.Get_ConfigValue2String("CONFIG_REPORTING_PASSWORD", String.Empty)
            pDominio = aCom.Get_ConfigValue2String("CONFIG_REPORTING_DOMINIO", String.Empty).Trim()
            pRoles = aCom.Get_ConfigValue2String("CONFIG_REPORTING_ROLES", String.Empty).Trim()
            pPreAuth = aCom.Habilitado("CONFIG_REPORTING_TOKEN_PREAUTH")
            pTokenName = aCom.Get_ConfigValue2String("CONFIG_REPORTING_TOKEN_NOMBRE", TOKEN_NOMBRE_X_DEFECTO).Trim()
            pFormatoToken = aCom.Get_ConfigValue2String("CONFIG_REPORTING_TOKEN_FORMATO", TOKEN_FORMATO_X_DEFECTO).Trim()
            pHorasValidez = aCom.Get_ConfigValue2DoubleValue("CONFIG_REPORTING_TOKEN_HORASVALIDEZ", 1)
            pFormatoFecha = aCom.Get_ConfigValue2String("CONFIG_REPORTING_TOKEN_FORMATOFECHA", TOKEN_FORMATOFECHA_X_DEFECTO).Trim()
            If pTokenName = String.Empty Then pTokenName = TOKEN_NOMBRE_X_DEFECTO
            If pFormatoToken = String.Empty Then pFormatoToken = TOKEN_FORMATO_X_DEFECTO
            If pFormatoFecha = String.Empty Then pFormatoFecha = TOKEN_FORMATOFECHA_X_DEFECTO
        End Sub

        Public ReadOnly Property URL As String
            Get
                Return pURL
            End Get
        End Property

        Public ReadOnly Property Usuario As String
            Get
                Return pUsuario
            End Get
        End Property

        Public ReadOnly Property Password As String
            Get
                Return pPassword
            End Get
        End Property

        ''' <summary>
        ''' The domain of the user (ReportViewer) or the organization (Jasper).
        ''' </summary>
        Public ReadOnly Property Dominio As String
            Get
                Return pDominio
            End Get
        End Property

        Public ReadOnly Property Roles As String
            Get
                Return pRoles
            End Get
        End Property

        Public ReadOnly Property PreAuth As Boolean
            Get
                Return pPreAuth
            End Get
        End Property

        Public ReadOnly Property TokenName As String
            Get
                Return pTokenName
            End Get
        End Property

        Public ReadOnly Property FormatoToken As String
            Get
                Return pFormatoToken
            End Get
        End Property

        Public ReadOnly Property HorasValidez As Double
            Get
                Return pHorasValidez
            End Get
        End Property

        Public ReadOnly Property FormatoFecha As String
            Get
                Return pFormatoFecha
            End Get
        End Property

    End Class

End Namespace
