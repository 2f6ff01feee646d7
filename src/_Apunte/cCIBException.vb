Namespace _Apunte

    ''' <summary>
    ''' An error of the program as the user and the log see it: its message, where it happened
    ''' (Procedimiento), more information (AdicionalInfo) and whether its text is meant for the
    ''' user as it is (ParaElUsuario). Otherwise the user gets MensajeGenerico, and the detail only
    ''' in the advanced error mode.
    ''' </summary>
    Public Class cCIBException
        Inherits Exception

        Public Const MENSAJE_GENERICO As String = "¬Se ha producido un error. Si el problema persiste, contacte con el administrador"

        Public Property AdicionalInfo As String = String.Empty
        Public Property Procedimiento As String = String.Empty
        Public Property ParaElUsuario As Boolean = False
        Public Property MensajeGenerico As String = MENSAJE_GENERICO

        Public Sub New(ByVal Mensaje As String)
            MyBase.New(If(Mensaje, String.Empty))
        End Sub

        Public Sub New(ByVal Excepcion As Exception)
            MyBase.New(If(Excepcion Is Nothing, String.Empty, Excepcion.Message), Excepcion)
        End Sub

        ''' <summary>
        ''' The message with its procedure and additional information; in advanced mode also the
        ''' messages of the inner exceptions and the stack trace.
        ''' </summary>
        Public Function MensajeCompleto(ByVal Avanzado As Boolean) As String
            Dim Sb As New System.Text.StringBuilder(Me.Message)
            If Not String.IsNullOrEmpty(Procedimiento) Then Sb.Append(" [" & Procedimiento & "]")
            If Not String.IsNullOrEmpty(AdicionalInfo) Then Sb.Append(" " & AdicionalInfo)
            If Avanzado Then
                Dim Interna As Exception = Me.InnerException
                While Interna IsNot Nothing
                    Sb.AppendLine()
                    Sb.Append(Interna.GetType().Name & ": " & Interna.Message)
                    If Interna.InnerException Is Nothing AndAlso Interna.StackTrace IsNot Nothing Then
                        Sb.AppendLine()
                        Sb.Append(Interna.StackTrace)
                    End If
                    Interna = Interna.InnerException
                End While
            End If
            Return Sb.ToString()
        End Function

        ''' <summary>
        ''' What the user is shown: the complete message in advanced mode, the message itself when
        ''' it is meant for the user, and MensajeGenerico otherwise.
        ''' </summary>
        Public Overridable Function MensajeDeErrorAlUsuario(Optional ByVal Avanzado As Boolean = False) As String
            If Avanzado Then Return MensajeCompleto(True)
            If ParaElUsuario Then Return Me.Message
            Return MensajeGenerico
        End Function

    End Class

End Namespace
