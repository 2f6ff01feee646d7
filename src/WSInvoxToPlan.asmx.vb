' Exposes an ASMX web service that takes an XML request, checks its TipoOperacion and IdOrigen,
' runs the stored procedure configured for that operation and answers with a document built by
' WSInvoxToPlan_Utilidades.RetornarXML. ObtenerURL forwards to ObtenerURLconApp, so both web
' methods follow one path. Each call opens its own cComunArea and database connection and records
' a trace of the request and the response. The Finally block closes the connection whenever the
' area was created.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

Imports _Comunes
Imports _Apunte
Imports System.Xml
Imports System.Web.Configuration
Imports System.Configuration
Imports System.Web.Hosting

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<ToolboxItem(False)> _
Public Class WSInvoxToPLAN
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function ObtenerURL(ByVal parametros As String) As XmlDocument
        ' Passes Nothing as the application name, so the initialisation runs without one.
        Return ObtenerURLconApp(Nothing, parametros)
    End Function

    <WebMethod()> _
    Public Function ObtenerURLconApp(ByVal app As String, ByVal parametros As String) As XmlDocument
        Dim Resultado As String = String.Empty
        Dim XMLResult As New XmlDocument
        Dim aCom As cComunArea = Nothing
        Try
            Dim sError As String = String.Empty
            ' sError receives the initialisation message, which is the only description of the
            ' failure when the area comes back as Nothing.
            aCom = cUtilMisc.Inicializar_ComunAreaYBD_(HostingEnvironment.ApplicationPhysicalPath, ConfigurationManager.AppSettings, sError, app, Nothing, False, False)

            If aCom Is Nothing Then
                ' Exit Try skips validation and tracing but still reaches Finally, which parses
                ' this KO response; logging and closing are skipped there because aCom is Nothing.
                Resultado = WSInvoxToPlan_Utilidades.RetornarXML("KO", "Error al iniciar la aplicación:" & vbCrLf & sError, String.Empty, aCom)
                Exit Try
            End If

            If Not aCom.Habilitado("CONFIG_INVOX") Then
                ' With CONFIG_INVOX disabled the caller gets Nothing instead of a document, while
                ' Finally still logs and closes the database.
                Return Nothing
            End If
            aCom.Reabrir()

            Dim xmlDoc As New XmlDocument
            Dim Nodo As XmlNode
            Dim TipoOperacion As String = String.Empty
            Dim IdOrigen As String = String.Empty
            Dim IdOrigenRes As String = String.Empty
            Dim spName As String = String.Empty
            ' Clearing the resolver stops LoadXml from fetching external DTDs or entities;
            ' malformed XML throws and ends in the Catch block.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(parametros)

            'Comprobar que nos llega el TipoOperacion
            Nodo = xmlDoc.SelectSingleNode("//TipoOperacion")
            If Nodo IsNot Nothing Then
                TipoOperacion = Nodo.InnerText.Trim
            End If
            ' Checks run in a fixed order (TipoOperacion, IdOrigen, origin authorisation,
            ' configured procedure), and the first failure decides the single KO message.
            If TipoOperacion <> String.Empty Then
                'Comprobar que nos llega el IdOrigen
                Nodo = xmlDoc.SelectSingleNode("//IdOrigen")
                If Nodo IsNot Nothing Then
                    IdOrigen = Nodo.InnerText.Trim
                End If
                If IdOrigen <> String.Empty Then
                    'Comprobamos que el origen está autorizado
                    IdOrigenRes = WSInvoxToPlan_Utilidades.ComprobarOrigen_BD(IdOrigen, aCom)
                    ' An empty answer means the origin was not found, and it also covers a
                    ' database error, since ComprobarOrigen_BD swallows exceptions.
                    If IdOrigenRes <> String.Empty Then
                        'Comprobamos que el TipoOperacion está configurado
                        spName = WSInvoxToPlan_Utilidades.ObtenerSP_BD(TipoOperacion, -1, aCom)
                        If spName <> String.Empty Then
                            Resultado = WSInvoxToPlan_Utilidades.EjecutarProcedimientoInvox(spName, xmlDoc, aCom)
                        Else
                            Resultado = WSInvoxToPlan_Utilidades.RetornarXML("KO", "No se encontró el procedimiento asociado al Tipo de Operacion '" & TipoOperacion & "'.", String.Empty, aCom)
                        End If
                    Else
                        'Origen incorrecto
                        Resultado = WSInvoxToPlan_Utilidades.RetornarXML("KO", "El IdOrigen recibido no está admitido.", String.Empty, aCom)
                    End If
                Else
                    'No me ha llegado el IdOrigen
                    Resultado = WSInvoxToPlan_Utilidades.RetornarXML("KO", "No se ha enviado el parámetro obligatorio 'IdOrigen'.", String.Empty, aCom)
                End If
            Else
                'No me ha llegado el tipo de operacion
                Resultado = WSInvoxToPlan_Utilidades.RetornarXML("KO", "No se ha enviado el parámetro obligatorio 'TipoOperacion'.", String.Empty, aCom)
            End If

            ' RetornarXML puts the XML declaration first, so the KO tag is never at index 0; an
            ' empty Resultado gives -1 and is traced as OK.
            If Resultado.IndexOf("<resultado>KO</resultado>") > 0 Then
                'No lo ha intentado, no llegan los parámetros mínimos
                WSInvoxToPlan_Utilidades.GuardarTraza("KO", parametros, Resultado, aCom)
            Else
                'Lo ha intentado
                WSInvoxToPlan_Utilidades.GuardarTraza("OK", parametros, Resultado, aCom)
            End If

        Catch ex As Exception
            ' Traces whatever result existed before the exception, often empty, because the error
            ' response is built only on the next line.
            WSInvoxToPlan_Utilidades.GuardarTraza("KO", parametros, Resultado, aCom)
            Resultado = WSInvoxToPlan_Utilidades.RetornarXML("KO", "Se ha producido un error: " & ex.Message, String.Empty, aCom)
        Finally
            'Cargo el resultado antes de salir
            If cUtilCadena.IsNull(Resultado) = False Then XMLResult.LoadXml(Resultado)
            If aCom IsNot Nothing Then
                ' Logs the final response text and closes the database opened by the
                ' initialisation.
                aCom.Log("WSInvoxToPlan " & Resultado, "TRAZA", "", "")
                aCom.BaseDatos.Cerrar()
            End If
        End Try

        Return XMLResult
    End Function
End Class

<WebService(Namespace:="http://tempuri.org/")> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Script.Services.ScriptService()> _
<ToolboxItem(False)> _
Public Class ajxtooltnod
    Inherits System.Web.Services.WebService



End Class
