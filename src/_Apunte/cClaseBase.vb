Imports System.Collections.Specialized

Namespace _Apunte

    ''' <summary>
    ''' Base of the program's classes: the first connection read from web.config and the shared
    ''' handling of errors (log and message for the user).
    ''' </summary>
    Public Class cClaseBase

        ''' <summary>
        ''' The database connection of the configuration (see _UtilPactiv.cUtilPactiv).
        ''' </summary>
        Public Function ConexionInicialALaBaseDeDatos_plusInfo(ByVal AppSettings As NameValueCollection, ByVal App As String, ByVal ClaveConexion As String, ByVal ComprobarConexion As Boolean, ByRef Mensaje As String) As cCadenaConexInfo
            Return _UtilPactiv.cUtilPactiv.ConexionInicialALaBaseDeDatos_plusInfo(AppSettings, App, ClaveConexion, ComprobarConexion, Mensaje)
        End Function

        ''' <summary>
        ''' Handles an exception: it is logged through aCom (type ERROR, origin Procedimiento) and
        ''' answered as a cCIBException whose MensajeDeErrorAlUsuario gives the user's text.
        ''' ParaElUsuario marks the text as fit to be shown to the user as it is.
        ''' </summary>
        Public Shared Function TrataErrorSTATIC(ByVal Excepcion As Exception, ByVal aCom As cComunArea, ByVal Procedimiento As String, Optional ByVal ParaElUsuario As Boolean = False) As cCIBException
            Dim CIBEx As cCIBException = TryCast(Excepcion, cCIBException)
            If CIBEx Is Nothing Then CIBEx = New cCIBException(Excepcion)
            Return pTrataError(CIBEx, aCom, Procedimiento, ParaElUsuario)
        End Function

        ''' <summary>
        ''' The same for an error given as text (translated with GetWord).
        ''' </summary>
        Public Shared Function TrataErrorSTATIC(ByVal Mensaje As String, ByVal aCom As cComunArea, ByVal Procedimiento As String, Optional ByVal ParaElUsuario As Boolean = False) As cCIBException
            Return pTrataError(New cCIBException(If(aCom Is Nothing, Mensaje, aCom.GetWord(Mensaje))), aCom, Procedimiento, ParaElUsuario)
        End Function

        ''' <summary>
        ''' An error met where there is no common area (for example after the session expired): it
        ''' goes to the trace of the process instead of the database log.
        ''' </summary>
        Public Shared Function TrataErrorSTATIC(ByVal Mensaje As String, ByVal Procedimiento As String, Optional ByVal ParaElUsuario As Boolean = False) As cCIBException
            Return pTrataError(New cCIBException(Mensaje), Nothing, Procedimiento, ParaElUsuario)
        End Function

        Private Shared Function pTrataError(ByVal CIBEx As cCIBException, ByVal aCom As cComunArea, ByVal Procedimiento As String, ByVal ParaElUsuario As Boolean) As cCIBException
            CIBEx.Procedimiento = If(Procedimiento, String.Empty)
            CIBEx.ParaElUsuario = CIBEx.ParaElUsuario OrElse ParaElUsuario
            If aCom Is Nothing Then
                System.Diagnostics.Trace.TraceError(CIBEx.MensajeCompleto(True))
            Else
                CIBEx.MensajeGenerico = aCom.GetWord(CIBEx.MensajeGenerico)
                ' The log gets the whole detail: the additional information and the inner exception
                ' with its stack.
                Dim Info As String = CIBEx.AdicionalInfo
                If CIBEx.InnerException IsNot Nothing Then Info = (Info & " " & CIBEx.InnerException.ToString()).Trim()
                aCom.TrataError(CIBEx.Message, CIBEx.Procedimiento, Info, CIBEx.ParaElUsuario)
            End If
            Return CIBEx
        End Function

    End Class

End Namespace
