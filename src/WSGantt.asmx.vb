' Exposes two web methods that read and save a project's data by repository id, delegating the
' work to a separate Gantt web service object. Each call creates a new service instance and
' obtains a database connection string from the application settings through the Get_CadCon
' helpers. The result string from the service is written directly into the HTTP response rather
' than returned as a typed SOAP value.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.UI
Imports _WebservicesIntegradoPlan.WSExecutesp
Imports System.Configuration


<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class WSGantt
    Inherits System.Web.Services.WebService

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Builds the connection string from the application settings and passes Mensaje by reference
    ''' so the caller can read any message the connection helper reports.
    ''' </summary>
    Private Function Get_CadCon(ByRef Mensaje As String) As String
        Return _UtilPactiv.cUtilPactiv.ConexionInicialALaBaseDeDatos(ConfigurationManager.AppSettings, , , , Mensaje)
    End Function
    Private Function Get_CadCon() As String
        Return _UtilPactiv.cUtilPactiv.ConexionInicialALaBaseDeDatos(ConfigurationManager.AppSettings, , , , )
    End Function

    Private Function Get_CadCon(ByRef Mensaje As String, App As String) As String
        ' A null or empty App is passed as an empty string, so the helper never receives Nothing
        ' for the application name.
        Return _UtilPactiv.cUtilPactiv.ConexionInicialALaBaseDeDatos(ConfigurationManager.AppSettings, IIf(_Comunes.cUtilCadena.IsNull(App), "", App), , , Mensaje)
    End Function

    <WebMethod()> _
    Public Sub LeerMiProject(ByVal idRespositorio As String)

        Dim weSGantt As _WebservicesGANTT.WebServiceGANTT = New _WebservicesGANTT.WebServiceGANTT()
        Dim ret As String

        ' The service returns a string, which is written raw to the response; the connection
        ' string comes first here, while GuardarMiProject passes it last.
        ret = weSGantt.LeerMiProject(Get_CadCon(), idRespositorio)
        Context.Response.Write(ret)
    End Sub

    <WebMethod()> _
    Public Sub GuardarMiProject(ByVal json As String, ByVal idRespositorio As String)

        Dim weSGantt As _WebservicesGANTT.WebServiceGANTT = New _WebservicesGANTT.WebServiceGANTT()
        Dim ret As String
        ' The JSON payload and repository id are forwarded unchanged, and the connection string is
        ' resolved on each call.
        ret = weSGantt.guardarMiProject(json, idRespositorio, Get_CadCon())
        Context.Response.Write(ret)
    End Sub
End Class
