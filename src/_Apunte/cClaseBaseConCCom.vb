Namespace _Apunte

    ''' <summary>
    ''' Base of the classes that work on a common area (MiCom): its database, options, words and
    ''' log.
    ''' </summary>
    Public Class cClaseBaseConCCom
        Inherits cClaseBase

        Public Property MiCom As cComunArea

        ''' <summary>
        ''' For objects that get their common area later, through MiCom.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal aCom As cComunArea)
            MiCom = aCom
        End Sub

        ''' <summary>
        ''' The text that names a query of this class in the debug buffer: "Class.Procedimiento".
        ''' </summary>
        Public Function DbgInfo(ByVal Procedimiento As String) As String
            Return Me.GetType().Name & "." & Procedimiento
        End Function

        ''' <summary>
        ''' A new query on the database of the common area.
        ''' </summary>
        Public Function NewQueryGen() As _Comunes.cQueryGen
            Return MiCom.BaseDatos.NewQueryGenerator()
        End Function

        ''' <summary>
        ''' Logs an error of this class through the common area (origin "Class.Procedimiento").
        ''' ParaElUsuario keeps the text as the common area's message for the user.
        ''' </summary>
        Public Sub TrataError(ByVal Mensaje As String, ByVal Procedimiento As String, Optional ByVal InfoAdicional As String = "", Optional ByVal ParaElUsuario As Boolean = False)
            If MiCom Is Nothing Then
                System.Diagnostics.Trace.TraceError(DbgInfo(Procedimiento) & ": " & Mensaje)
            Else
                MiCom.TrataError(Mensaje, DbgInfo(Procedimiento), InfoAdicional, ParaElUsuario)
            End If
        End Sub

        Public Sub TrataError(ByVal Excepcion As Exception, ByVal Procedimiento As String, Optional ByVal InfoAdicional As String = "", Optional ByVal ParaElUsuario As Boolean = False)
            TrataError(Excepcion.Message, Procedimiento, InfoAdicional, ParaElUsuario)
        End Sub

    End Class

End Namespace
