''' <summary>
''' Returns a message stating how many characters the given string has.
''' </summary>
Public Class cMELVEMEXPrueba
    Public Shared Function UnaPrueba(ByVal cadena As String) As String
        Dim mensaje As String = "La cadena tiene " & cadena.Length & " caracteres"

        Return mensaje
    End Function
    Public Sub New()

    End Sub
End Class
