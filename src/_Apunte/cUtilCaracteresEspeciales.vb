Namespace _Apunte

    ''' <summary>
    ''' The special characters that texts of the program carry (titles, names of items, values of
    ''' cells), and what they mean:
    ''' "¬" marks the text to translate (see cComunArea.GetWord);
    ''' "¤id¤" at the start gives the icon of the text ("¤12¤¬Datos" is icon 12 with "Datos");
    ''' "§" at the start is a text in HTML of .NET and "¶" a text in HTML of JPLAN, written as is;
    ''' "¦campo¦valor" is a value taken from a subform field (campo formulario), shown as valor.
    ''' </summary>
    Public Class cUtilCaracteresEspeciales

        Public Const INDICADOR_ICONO As String = "¤"
        Public Const INDICADOR_CAMPOFORMULARIO As String = "¦"

        Public Shared ReadOnly Property INDICADOR_CODIGOHTML_NET As String
            Get
                Return "§"
            End Get
        End Property

        Public Shared ReadOnly Property INDICADOR_CODIGOHTML_JPLAN As String
            Get
                Return "¶"
            End Get
        End Property

        ''' <summary>
        ''' Characters that a text field always accepts, whatever the list of forbidden characters
        ''' says: spaces, tabs and line breaks.
        ''' </summary>
        Public Shared ReadOnly Property CARACTERES_PERMITIDOS_SIEMPRE_EN_EL_CAMPO As String
            Get
                Return " " & vbTab & vbCr & vbLf
            End Get
        End Property

        ''' <summary>
        ''' The icon id of a text ("¤12¤Datos" gives "12"), or PorDefecto ("" when Nothing) when it
        ''' has none.
        ''' </summary>
        Public Shared Function IdDeIcono(ByVal Texto As String, Optional ByVal PorDefecto As Object = Nothing) As String
            Dim Id As String = Nothing
            If pPartirIcono(Texto, Id, Nothing) Then Return Id
            If PorDefecto Is Nothing Then Return String.Empty
            Return PorDefecto.ToString()
        End Function

        ''' <summary>
        ''' The text without its icon ("¤12¤Datos" gives "Datos").
        ''' </summary>
        Public Shared Function QuitarIndicadorDeIcono(ByVal Texto As String) As String
            Dim Resto As String = Nothing
            If pPartirIcono(Texto, Nothing, Resto) Then Return Resto
            Return If(Texto, String.Empty)
        End Function

        Private Shared Function pPartirIcono(ByVal Texto As String, ByRef Id As String, ByRef Resto As String) As Boolean
            If Texto Is Nothing Then Return False
            Dim T As String = Texto.TrimStart()
            If Not T.StartsWith(INDICADOR_ICONO) Then Return False
            Dim Fin As Integer = T.IndexOf(INDICADOR_ICONO, INDICADOR_ICONO.Length)
            If Fin < 0 Then Return False
            Id = T.Substring(INDICADOR_ICONO.Length, Fin - INDICADOR_ICONO.Length).Trim()
            Resto = T.Substring(Fin + INDICADOR_ICONO.Length)
            Return True
        End Function

        ''' <summary>
        ''' Splits a text into its icon (IdIcono) and its text, which is translated
        ''' (TextoTraducido, also the answer); TextoSinIcono keeps it untranslated, to be translated
        ''' later (for example inside "[%...%]").
        ''' </summary>
        Public Shared Function Grupo_Icono_Idioma(ByVal aCom As cComunArea, ByVal Texto As String, Optional ByRef IdIcono As String = "", Optional ByRef TextoTraducido As String = "", Optional ByRef TextoSinIcono As String = "") As String
            IdIcono = IdDeIcono(Texto)
            TextoSinIcono = QuitarIndicadorDeIcono(Texto)
            If aCom Is Nothing Then
                TextoTraducido = TextoSinIcono
            Else
                TextoTraducido = aCom.GetWord(TextoSinIcono)
            End If
            Return TextoTraducido
        End Function

        ''' <summary>
        ''' True for a value taken from a subform field ("¦campo¦valor"), which is not translated.
        ''' </summary>
        Public Shared Function CorrespondeAUncampoformulario(ByVal Texto As String) As Boolean
            If Texto Is Nothing Then Return False
            Dim T As String = Texto.TrimStart()
            Return T.StartsWith(INDICADOR_CAMPOFORMULARIO) AndAlso T.IndexOf(INDICADOR_CAMPOFORMULARIO, INDICADOR_CAMPOFORMULARIO.Length) > 0
        End Function

        ''' <summary>
        ''' The value to show of a value taken from a subform field ("¦campo¦valor" gives "valor");
        ''' any other text as it is.
        ''' </summary>
        Public Shared Function ExtraerValorParaTablaCamposFormularios(ByVal Texto As String) As String
            If Not CorrespondeAUncampoformulario(Texto) Then Return If(Texto, String.Empty)
            Dim T As String = Texto.TrimStart()
            Return T.Substring(T.IndexOf(INDICADOR_CAMPOFORMULARIO, INDICADOR_CAMPOFORMULARIO.Length) + INDICADOR_CAMPOFORMULARIO.Length)
        End Function

        ''' <summary>
        ''' The forbidden characters of a list, each once, without those always allowed.
        ''' </summary>
        Public Shared Function ListaFinalDeCaracteresProhibidos(ByVal Lista As String) As String
            If String.IsNullOrEmpty(Lista) Then Return String.Empty
            Dim Sb As New System.Text.StringBuilder()
            For Each C As Char In Lista
                If CARACTERES_PERMITIDOS_SIEMPRE_EN_EL_CAMPO.IndexOf(C) >= 0 Then Continue For
                If Sb.ToString().IndexOf(C) >= 0 Then Continue For
                Sb.Append(C)
            Next
            Return Sb.ToString()
        End Function

        ''' <summary>
        ''' The text without the special characters, the "|" that separates the fields of a log line,
        ''' and line breaks (which become spaces), so that it fits in one field of one line.
        ''' </summary>
        Public Shared Function QuitarCaracteresEspeciales(ByVal Texto As String) As String
            If Texto Is Nothing Then Return String.Empty
            Dim Sb As New System.Text.StringBuilder(Texto.Length)
            For Each C As Char In Texto
                Select Case C
                    Case "¬"c, "¤"c, "¦"c, "§"c, "¶"c, "|"c
                    Case ControlChars.Cr, ControlChars.Lf, ControlChars.Tab
                        Sb.Append(" "c)
                    Case Else
                        Sb.Append(C)
                End Select
            Next
            Return Sb.ToString()
        End Function

    End Class

End Namespace
