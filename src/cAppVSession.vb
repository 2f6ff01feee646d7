Imports System.Web.UI
Imports _Apunte

Public Class cAppVSession

    '=======================================================================================
    'Conjunto de constantes sesión: hay una asociada con la variable comunarea,
    ' las démás se dedican a contener todo tipo de estructuras activas:
    ' Desde ProcessNodeCollection (La activa en sesión), hasta caches
    ' de elementos que por velocidad resuene guardar en sesión.

    Public Const ColeccionDeProcesosAbiertos As String = "COLECCION_DE_PROCESOS_ABIERTOS"
    Public Const ColeccionDeRepositoriosAbiertos As String = "COLECCION_DE_REPOSITORIOS_ABIERTOS"
    Public Const MemoriaDeOrigenDeProcesosAbiertos As String = "MEMORIA_DE_ORIGEN_DE_PROCESOS_ABIERTOS"
    Public Const MemoriaDeOrigenDeRepositoriosAbiertos As String = "MEMORIA_DE_ORIGEN_DE_REPOSITORIOS_ABIERTOS"

    Public Const HistorialDeUltimasPaginasVisitadas As String = "HISTORIAL_ULTIMAS_PAGINAS_VISITADAS"
    '=======================================================================================
    Public Const InformacionDeTabsVisibles As String = "INFORMACION_DE_TABS_VISIBLES_EN_FORMULARIOS"
    '=======================================================================================

    ''' <summary>
    ''' Dado un código si hemos autenticado según los datos de logon
    ''' El valor ID_USUARIO está en la variable de contexto Current.User.Identity.Name
    ''' </summary>
    Public Const Default_Login As String = "Default_Login"
    ''' <summary>
    ''' Dado un código si hemos autenticado según el identificador de WS
    ''' </summary>
    Public Const Default_TokenInfo As String = "Default_TokenInfo"
    ''' <summary>
    ''' En la sesión hace una copia de la variable All en formato texto para pasarla
    ''' a sesion
    ''' </summary>
    Public Const Info2Session2String As String = "Info2Session2String"
    Public Const UltimoMensaje As String = "UltimoMensaje"
    ''' <summary>
    ''' Contendrá la última excepción si la hubiese
    ''' </summary>
    Public Const UltimaExcepcion As String = "UltimaExcepcion"
    Public Const VariablesGlobales As String = "VariablesGlobales"
    Public Const PreferenciasDeUsuario As String = "PreferenciasDeUsuario"

    ''' <summary>
    ''' Con la información de este Web Service deberemos saber si estamos o no
    ''' conectados y en qué modo.Este WebService será un WS con un modelo de encriptado que requiere verificar
    ''' que los datos están sin modificar entre el que los envía y el que los recibe.
    ''' También que sólo sea posible asociar un código a una persona conocida.
    ''' </summary>
    Public Const TokenWebservice As String = "tokenWebservice"
    ''' <summary>
    ''' Con la información de este Contrato podremos saber si estamos o no conectados en modo contrato
    ''' </summary>
    Public Const ContratoWebservice As String = "ContratoWebservice"
    ''' <summary>
    ''' Dato para encriptar la cookie en el caso de session abandonada o lost
    ''' </summary>
    Public Const CustomCookie As String = "CustomCookie"
    ''' <summary>
    ''' The cookie names actually written are this prefix followed by a random 17-digit suffix (see
    ''' cUtilAdCookie.Create), so the full name is not fixed.
    ''' </summary>
    Public Const CustomCookieName As String = "SolsaroPlanSId"
    ''' <summary>
    ''' indica si la aplicación está en modo contingencia
    ''' </summary>
    Public Const ModoContingencia As String = "Modo_contingencia"
    ''' <summary>
    ''' Avisos de alerta que deben salir en la cabecera
    ''' </summary>
    Public Const AvisosEnCabecera As String = "AvisosEnCabecera"
    Public Const Cleaner As String = "LimpiarVariablesDeSesionEnDesuso"
    Public Const WFCampoform2Excel As String = "WFCampoform2Excel"
    Public Const WFReportInfo As String = "WFReportInfo"
    Public Const CRYPTOKEY As String = "CRYPTOKEY_PLACEHOLDER"

    ''' <summary>
    ''' Keeps only the five keys listed below and removes every other session entry. Keys are
    ''' collected first and removed afterwards, because removing while enumerating the session keys
    ''' would invalidate the enumeration.
    ''' </summary>
    Public Shared Sub LimpiarTodasLasVariablesDeSesion(ByRef p As System.Web.UI.Page)
        Dim aKeysEnDesuso As New ArrayList
        Dim aKey As String
        For Each aKey In p.Session.Keys
            Select Case aKey
                Case cAppVSession.VariablesGlobales, _
                     cAppVSession.TimerUltimaRevision, _
                     cAppVSession.CustomCookie, _
                     cAppVSession.Info2Session2String, _
                     cAppVSession.Default_Login

                Case Else
                    aKeysEnDesuso.Add(aKey)
            End Select
        Next
        For Each aKey In aKeysEnDesuso
            p.Session.Remove(aKey)
        Next
    End Sub

''' <summary>
''' Kept by LimpiarTodasLasVariablesDeSesion along with the other keys in its list.
''' </summary>
Public Const TimerUltimaRevision As String = "TimerUltimaRevision"
Public Const TmpVSession As String = "TmpVSession"
Public Const PrimerVistazo As String = "PrimerVistazoForm2"
Public Const PrimerVistazo_ArbolCollection As String = "paux.ArbolCollection"
Public Const ParametroDeUnUso As String = "ParametroDeUnUso"
Public Const ReloadFormDesigner As String = "ReloadformDesigner"
Public Const ParametroResultado As String = "ParametroResultado"

    ''' <summary>
    ''' The signed-in common area of the session of page p, or Nothing (the page sends the person
    ''' to Default.aspx) when there is none or, with option SEGURIDAD_CUSTOMICSESSIONID, when the
    ''' browser does not bring the cookie that the sign-in made for this session (cUtilAdCookie).
    ''' </summary>
    Public Shared Function ComunAreaDeLaSesion(ByVal p As System.Web.UI.Page) As cComunArea
        Dim Com As cComunArea = TryCast(p.Session(VariablesGlobales), cComunArea)
        If Com Is Nothing OrElse Not Com.Habilitado("SEGURIDAD_CUSTOMICSESSIONID") Then Return Com
        Dim Mensaje As String = String.Empty
        If cUtilAdCookie.Valida(Com, p, _UtilWS.cAutenticador.AccesComesFrom.UserWeb, Mensaje) Then Return Com
        Return Nothing
    End Function

#Region "Refrescar contenedores ComunArea en variables de sesion"

    ''' <summary>
    ''' Stores the new area under VariablesGlobales first. Then each enumerated item of either known
    ''' type gets its area reference replaced, so none keeps pointing at the old instance.
    ''' </summary>
    Public Shared Sub RefrescarTodosLosCcomEnLasVariablesDeSesion(ByRef p As System.Web.UI.Page, _
                                                                  ByVal aCom As cComunArea)
        Dim N As Object
        p.Session(cAppVSession.VariablesGlobales) = aCom
        For Each Clave As String In p.Session.Keys
            N = p.Session(Clave)
            If TypeOf N Is cClaseBaseConCCom Then
                DirectCast(N, cClaseBaseConCCom).MiCom = aCom
            ElseIf TypeOf N Is cAuxPage_ Then
                DirectCast(N, cAuxPage_).pb_Com = aCom
            End If
        Next
    End Sub

    ''' <summary>
    ''' Refreshes the form named aNBForm wherever a cAuxPage_ in session contains it. Errors are
    ''' collected rather than thrown, so one failing form does not stop the others. Returns True
    ''' only when no error text was gathered; the text is returned in MensajeError.
    ''' </summary>
    Public Shared Function RefrescarFormularioEnLasVariablesDeSesion(ByRef p As System.Web.UI.Page, _
                                                                     ByVal aCom As cComunArea, _
                                                                     ByVal aNBForm As String, _
                                                                     ByRef MensajeError As String) As Boolean
        MensajeError = String.Empty
        p.Session(cAppVSession.VariablesGlobales) = aCom


        Dim Sb As New System.Text.StringBuilder
        Dim N As Object
        Dim F As cCatalogFormulario
        Dim F2 As cCatalogFormulario
        Dim CIBEx As cCIBException

        For Each Clave As String In p.Session.Keys
            N = p.Session(Clave)
            If TypeOf N Is cAuxPage_ Then
                F = DirectCast(N, cAuxPage_).Formulario
                If F Is Nothing Then Continue For
                F2 = F.BuscarFormulario(aNBForm)
                If F2 Is Nothing Then Continue For
                ' Forms that have a data container are skipped and left unrefreshed.
                If F2.DatoContenedor_ IsNot Nothing Then Continue For
                Try
                    F2.RefrescarEstructuraYDatosDelFormulario()
                Catch ex As Exception
                    CIBEx = New cCIBException(ex)
                    CIBEx.AdicionalInfo = "cAppVSession.RefrescarFormularioEnLasVariablesDeSesion (" & _
                                          F2.Nombre & ")"
                    ' Each failure is both appended to the returned message and logged.
                    ' ModoMensajeErrorAvanzado decides how much detail goes into the message.
                    Sb.AppendLine(CIBEx.MensajeCompleto(aCom.ModoMensajeErrorAvanzado))
                    aCom.Log(CIBEx)
                End Try
            End If
        Next
        MensajeError = Sb.ToString()
        Return _Comunes.cUtilCadena.IsNull(MensajeError)
    End Function

#End Region

End Class
