Namespace _Apunte

    ''' <summary>
    ''' General definitions shared by the libraries of the program.
    ''' </summary>
    Public Class cApunteGen

        ''' <summary>
        ''' The kind of a message shown to the user in an alert; it decides how the alert looks.
        ''' Several names stand for the same kind (INFO, Informacion, Information).
        ''' </summary>
        Public Enum eTiposDeAlert
            Normal
            Inicio
            INFO
            Informacion
            Information
            Pregunta
            Advertencia
            Warning
            Bad
            Danger
            Forbidden
            [Error]
            tError
            Errores
            ErrorAlGuardar_y_Alert
            Excepcion
            grave
        End Enum

    End Class

End Namespace
