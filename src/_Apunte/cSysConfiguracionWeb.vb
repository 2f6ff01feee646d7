Namespace _Apunte

    ''' <summary>
    ''' Values of the web settings that take one of a fixed set of words.
    ''' </summary>
    Public Class cSysConfiguracionWeb

        ''' <summary>
        ''' CONFIG_AGENDA_VOLVER_AL_CERRAR: where the page goes when an activity is closed.
        ''' </summary>
        Public Class MododoDeVolverAlCerrarAgenda

            Public Enum eMododoDeVolverAlCerrarAgenda
                PaginaDeInicio = 0
                MantenerVentana = 1
                UltimaPaginaPrincipal = 2
            End Enum

            ''' <summary>
            ''' The mode a setting's value names ("mantenerventana", "ultimapaginaprincipal", or
            ''' their numbers); the start page otherwise.
            ''' </summary>
            Public Shared Function Str2eMododoDeVolverAlCerrarAgenda(ByVal aValor As String) As eMododoDeVolverAlCerrarAgenda
                Select Case If(aValor, String.Empty).Trim.ToLowerInvariant
                    Case "mantenerventana", "1"
                        Return eMododoDeVolverAlCerrarAgenda.MantenerVentana
                    Case "ultimapaginaprincipal", "2"
                        Return eMododoDeVolverAlCerrarAgenda.UltimaPaginaPrincipal
                    Case Else
                        Return eMododoDeVolverAlCerrarAgenda.PaginaDeInicio
                End Select
            End Function

        End Class

        ''' <summary>
        ''' CONFIG_EXPORT_CAMPOFORM_NEWLINE_MODO: what the export of a form field to Excel does with
        ''' line breaks.
        ''' </summary>
        Public Class cCONFIG_EXPORT_CAMPOFORM_NEWLINE_MODO

            ''' <summary>
            ''' "eliminar", "concatenar" or "pre" when the setting names one, else "default".
            ''' </summary>
            Public Shared Function Clave2Value(ByVal aValor As Object) As String
                Dim V As String = If(aValor, String.Empty).ToString.Trim.ToLowerInvariant
                Select Case V
                    Case "eliminar", "concatenar", "pre"
                        Return V
                    Case Else
                        Return "default"
                End Select
            End Function

        End Class

    End Class

End Namespace
