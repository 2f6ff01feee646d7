Namespace _PWResources

    ''' <summary>
    ''' The CSS classes of the application's controls, and adding and removing a class from a
    ''' control's list of classes.
    ''' </summary>
    Public Class cAppCSS

        Public Const CSS_TEXTBOX As String = " form-control PWTextBox "
        Public Const CSS_OBLIGATORIO As String = " PWTextBoxObligatorio "
        Public Const CSS_SOLOLECTURA As String = " PWTextBoxDisabled "
        Public Const CSS_CAMBIADO As String = " PWTextBoxCambiado "

        ''' <summary>
        ''' The class a value in error takes, by level: 1 error (the default), 2 warning, 3 notice.
        ''' </summary>
        Public Shared Function PWResourseCss(ByVal aNivelDeError As Integer) As String
            Select Case aNivelDeError
                Case 2
                    Return " PWTextBoxWarning "
                Case 3
                    Return " PWTextBoxInfo "
                Case Else
                    Return " PWTextBoxError "
            End Select
        End Function

        Private Shared Function Clases(ByVal aClases As String) As List(Of String)
            Return If(aClases, String.Empty).Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries).ToList()
        End Function

        Private Shared Function Unir(ByVal aClases As List(Of String)) As String
            If aClases.Count = 0 Then Return String.Empty
            Return " " & String.Join(" ", aClases) & " "
        End Function

        ''' <summary>
        ''' aClases with the classes of aClase added (each once).
        ''' </summary>
        Public Shared Function AddClass(ByVal aClases As String, ByVal aClase As String) As String
            Dim L As List(Of String) = Clases(aClases)
            For Each C As String In Clases(aClase)
                If Not L.Contains(C) Then L.Add(C)
            Next
            Return Unir(L)
        End Function

        ''' <summary>
        ''' aClases without the classes of aClase.
        ''' </summary>
        Public Shared Function RemoveClass(ByVal aClases As String, ByVal aClase As String) As String
            Dim Quitar As List(Of String) = Clases(aClase)
            Return Unir(Clases(aClases).Where(Function(C) Not Quitar.Contains(C)).ToList())
        End Function

        ''' <summary>
        ''' The classes of a text box: required, in error (of level aNivelDeError), read-only and
        ''' changed since loaded.
        ''' </summary>
        Public Shared Function UtilTextbox(ByVal aObligatorio As Boolean, ByVal aConError As Object, ByVal aSoloLectura As Boolean, Optional ByVal aCambiado As Boolean = False, Optional ByVal aNivelDeError As Object = Nothing) As String
            Dim S As String = CSS_TEXTBOX
            If aObligatorio Then S = AddClass(S, CSS_OBLIGATORIO)
            If aConError IsNot Nothing AndAlso Not IsDBNull(aConError) AndAlso CBool(aConError) Then
                S = AddClass(S, PWResourseCss(If(aNivelDeError Is Nothing OrElse IsDBNull(aNivelDeError), 1, CInt(aNivelDeError))))
            End If
            If aSoloLectura Then S = AddClass(S, CSS_SOLOLECTURA)
            If aCambiado Then S = AddClass(S, CSS_CAMBIADO)
            Return S
        End Function

    End Class

End Namespace
