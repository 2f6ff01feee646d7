''' <summary>
''' Holds a string and returns the text after its last occurrence of a one-character separator,
''' matched case-insensitively; with no match the whole string comes back.
''' </summary>
Public Class StringTuning
    Dim pString As String

    Public Sub New(ByVal s As String)
        pString = s
    End Sub

    Public Function CortarPorElFinal(ByVal Separador As String) As String
        Dim Pos As Integer

        Pos = Len(pString)
        If Pos = 0 Then Return pString
        Do While Not (LCase(Separador) = LCase(Mid(pString, Pos, 1)))
            Pos = Pos - 1
            If Pos = 0 Then Exit Do
        Loop
        CortarPorElFinal = IIf(Pos = 0, pString, Mid(pString, Pos + 1))
    End Function

End Class
