' Builds the common area and database from application settings and returns that database, or
' Nothing when initialization fails.
Imports System.Configuration
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports _Comunes

Public Class cUtilAjax

    Public Shared Function Get_BaseDatos() As cbasedatos

        Dim name As String = ConfigurationManager.AppSettings("config_info_name_varselected")
        ' A missing or empty setting falls back to a fixed name.
        If name Is Nothing Or name = "" Then name = "PACTIV"
        Dim eCom As _Apunte.cComunArea = cUtilMisc.Inicializar_ComunAreaYBD_(HostingEnvironment.ApplicationPhysicalPath, ConfigurationManager.AppSettings, , name)
        If eCom Is Nothing Then Return Nothing

        eCom.Reabrir()
        Return eCom.BaseDatos

    End Function

End Class
