' Exposes script-callable JSON web methods that list, fetch, create, update and remove report
' definitions for an app and identity. Each method first runs Inicializar_MiCom, which builds the
' common area and database from the application path and app settings, then validates the identity
' into Ri. Only after that does it call the matching Ri method. Problems are sent back in the
' response body or as False rather than as faults, and every Finally block closes the database
' through Cerrar.
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.Script.Services
Imports System.Configuration
Imports _Apunte
Imports _Comunes

<System.Web.Script.Services.ScriptService()> _
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class JasperVisualize4Plan
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Stays Nothing when initialization fails, which turns Cerrar and LogError into no-ops.
    ''' </summary>
    Dim MiCom As cComunArea = Nothing
    Dim MensajeError As String = String.Empty

    Dim Ri As cReportIdentity = Nothing

    Public Sub Cerrar(ByVal ABD As cbasedatos)
        If Not ABD Is Nothing Then ABD.Cerrar()
    End Sub
    ''' <summary>
    ''' Does nothing when no common area was built, so every Finally block can call it.
    ''' </summary>
    Public Sub Cerrar()
        If Not MiCom Is Nothing Then Cerrar(MiCom.BaseDatos)
    End Sub
    Public Sub LogException(ByVal Ex As Exception)
        MensajeError = "Exception:" & Ex.Message
        LogError()
    End Sub
    ''' <summary>
    ''' Logging needs the common area, so errors raised before initialization succeeds are not
    ''' logged. An empty message is replaced by a generic one.
    ''' </summary>
    Public Sub LogError()
        If MiCom Is Nothing Then Exit Sub
        If cUtilCadena.IsNull(MensajeError) Then MensajeError = "¬Se ha producido un error no determinado"
        MiCom.Log(MensajeError, "ERROR", "", "")
    End Sub
    Public Function ToJson(ByVal Obj As Object) As String
        Dim jss As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim Str As String = jss.Serialize(Obj)
        Return Str
    End Function
    ''' <summary>
    ''' Returns True only when the common area was built and the identity check passes; on False,
    ''' callers return MensajeError. An empty app is passed on as Nothing. The database is reopened
    ''' before the identity object is created from it.
    ''' </summary>
    Protected Function Inicializar_MiCom(ByVal app As String, ByVal Identity As String) As Boolean
        MiCom = Nothing
        MensajeError = String.Empty
        MiCom = cUtilMisc.Inicializar_ComunAreaYBD_(HostingEnvironment.ApplicationPhysicalPath, ConfigurationManager.AppSettings, MensajeError, CStr(IIf(cUtilCadena.IsNull(app), Nothing, app)), Nothing, False, False)
        If MiCom Is Nothing Then 'Hubo un error en la inicialización o la clave no es real
            If Session IsNot Nothing Then Session.Clear()
            Return False
        End If
        MiCom.Reabrir()
        Ri = New cReportIdentity(MiCom, Identity)

        Return Ri.IdentidadValida(MensajeError)
    End Function


    <WebMethod(EnableSession:=False)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function reports(ByVal app As String, ByVal identity As String) As String
        Try
            If Not Inicializar_MiCom(app, identity) Then
                Return MensajeError
            End If


            ' The list is serialized only when no error text was set; otherwise the text is
            ' returned in place of the JSON.
            Dim Res As List(Of _Apunte.JasperVisualize4Plan_ReportInfo) = Ri.JasperVisualize4Plan_reports(MensajeError)
            If cUtilCadena.IsNotNull(MensajeError) Then Return MensajeError
            Return ToJson(Res)

        Catch ex As Exception
            LogException(ex)
            Return ex.Message
        Finally
            Cerrar()
        End Try

    End Function
    <WebMethod(EnableSession:=False)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function report(ByVal app As String, ByVal identity As String, ByVal id As String) As String
        Try
            If Not Inicializar_MiCom(app, identity) Then
                Return MensajeError
            End If


            ' A non-numeric id makes CInt throw, and the handler below logs it and returns the
            ' exception message.
            Dim Res As _Apunte.JasperVisualize4Plan_ReportInfo = _
                Ri.JasperVisualize4Plan_report(CInt(id), MensajeError)
            If cUtilCadena.IsNotNull(MensajeError) Then Return MensajeError
            Return ToJson(Res)

        Catch ex As Exception
            LogException(ex)
            Return ex.Message
        Finally
            Cerrar()
        End Try
    End Function
    <WebMethod(EnableSession:=False)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function newreport(ByVal app As String, ByVal identity As String, ByVal name As String, ByVal content As String) As String
        Try
            ' Unlike reports and report, a failed initialization here returns an empty string
            ' instead of the error text.
            If Not Inicializar_MiCom(app, identity) Then
                Return String.Empty
            End If
            Return Ri.JasperVisualize4Plan_newreport(name, content, MensajeError)
        Catch ex As Exception
            LogException(ex)
            Return ex.Message
        Finally
            Cerrar()
        End Try

    End Function

    <WebMethod(EnableSession:=False)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function updreport(ByVal app As String, ByVal identity As String, ByVal id As String, ByVal name As String, ByVal content As String) As String
        Try
            If Not Inicializar_MiCom(app, identity) Then
                Return String.Empty
            End If
            ' The Boolean outcome is converted to the String return value, giving the text True or
            ' False.
            If Ri.JasperVisualize4Plan_updreport(CInt(id), name, content, MensajeError) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            LogException(ex)
            Return ex.Message
        Finally
            Cerrar()
        End Try

    End Function

    <WebMethod(EnableSession:=False)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function remreport(ByVal app As String, ByVal identity As String, ByVal id As String) As Boolean
        Try
            If Not Inicializar_MiCom(app, identity) Then
                Return False
            End If
            ' Any failure, including a thrown exception, reaches the client only as False; the
            ' details go only to the log.
            If Ri.JasperVisualize4Plan_remreport(CInt(id), MensajeError) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            LogException(ex)
            Return False
        Finally
            Cerrar()
        End Try
    End Function

End Class
