Imports _Apunte

Namespace _UtilWS

    ''' <summary>
    ''' The utilities of the web services under the library's name: the class of src/cUtilWS.vb
    ''' (token checks, connection, sessions of the services), which this one extends with what the
    ''' form and workflow services (WSagenda) use from the library.
    ''' </summary>
    Public Class cUtilWS
        Inherits Global.cUtilWS

        ''' <summary>
        ''' How far a form has been loaded (compared with cCatalogFormulario.EstadoDecarga): below
        ''' Estructura_ok its structure must still be read.
        ''' </summary>
        Public Enum EstadosDeCarga
            noinicializado = 0
            Estructura_ok = 1
            Datos_Cargados = 2
        End Enum

        ''' <summary>
        ''' Moves the process of activity aIdAgenda on through branch aIdBifurcacion (with answer
        ''' aRespuesta), checking the form of the phase, the branch and the answer and running the
        ''' phase's action as asked. The workflow itself is the process's (cProceso.AvanzarProceso);
        ''' aPagina is the page the actions run on (Nothing from a web service). Answers the new
        ''' phase, or Nothing with MensajeError.
        ''' </summary>
        Public Shared Function pAvanzarProceso(ByVal aCom As cComunArea, ByVal aIdAgenda As String, ByVal aIdBifurcacion As String, ByVal aRespuesta As String, ByVal aValidarFormulario As Boolean, ByVal aValidarBifurcacion As Boolean, ByVal aValidarRespuesta As Boolean, ByVal aEjecutarAccion As Boolean, ByVal aDesdeWebService As Boolean, ByVal aPagina As System.Web.UI.Page, ByRef MensajeError As String) As cCatalogProcesoFase
            Dim Actividad As New cAgenda(aCom)
            If Not Actividad.LoadXId(aIdAgenda) Then
                MensajeError &= aCom.GetWord("¬No existe la actividad") & " " & aIdAgenda & " " & Actividad.UltimoError
                Return Nothing
            End If
            If Actividad.Proceso Is Nothing Then
                MensajeError &= aCom.GetWord("¬La actividad no pertenece a un proceso") & " " & aIdAgenda
                Return Nothing
            End If
            Return Actividad.Proceso.AvanzarProceso(aIdBifurcacion, aRespuesta, aValidarFormulario, aValidarBifurcacion, aValidarRespuesta, aEjecutarAccion, aDesdeWebService, aPagina, MensajeError)
        End Function

    End Class

End Namespace
