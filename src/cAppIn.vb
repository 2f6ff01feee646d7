''' <summary>
''' Holds string constants that serve as setting names and default values for pre-authentication,
''' encryption mode and configuration info. The nested classes list the accepted values for the
''' pre-authentication and encryption modes. No logic runs here; other code reads these names to
''' look settings up.
''' </summary>
Public Class cAppIn
    Public Const ModoPreautentificacion = "ModoPreautentificacion"
    Public Const Preautentificationcss = "Preautentificationcss"
    Public Const PreautentificationCadenaConex = "PreautentificationCadenaConex"
    Public Const PreautentificationConfig = "PreautentificationConfig"
    Public Const ModoEncriptacion = "ModoEncriptacion"

    Public Const MEInfoPs = "<encryption-passphrase>"

    Public Const config_info_rootkey = "config_info_rootkey"
    Public Const xxxxxDEF_VALUE_config_info_rootkey = "SOFTWARE\Solsaro\Bases De Datos"
    Public Const config_info_name = "config_info_name"
    Public Const config_info_type = "config_info_type"

    ''' <summary>
    ''' These are the defaults for config_info_name and config_info_type, and the type has two
    ''' accepted values, PLAN and .NET.
    ''' </summary>
    Public Const DEF_VALUE_config_info_name = "PACTIV"
    Public Const DEF_VALUE_config_info_type_Plan = "PLAN"
    Public Const DEF_VALUE_config_info_type_NET = ".NET"
    Public Class cModoPreautentificacion
        Public Const RegKey = "RegKey"
        Public Const WebConfig = "WebConfig"
    End Class
    Public Class cModoEncriptacion
        Public Const Ninguno = ""
        Public Const DefKey = "defkey"
    End Class

End Class
