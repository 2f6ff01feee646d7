' Builds the start-up script for the jQuery realperson captcha plugin and checks a typed answer
' against the plugin's hash through _UtilCaptcha.cUtilCatpcha.ValidateCaptcha. The constructors
' chain into one another, each adding one setting: salt, length, character set, then dot. The same
' salt and length must reach both the script and the check. Before ValidarCaptcha is called,
' HashValue must be set to the hash posted back by the page.
Option Strict Off
Imports System.Web.UI

Public Class cCaptcha

    Enum eCaracteres
        alphabetic = 1
        alphanumeric = 2
    End Enum

    Private Hash As String = String.Empty
    ''' <summary>
    ''' Option Strict Off lets the numeric literal 123456 be stored in this String field.
    ''' </summary>
    Private salt As String = 123456
    Private Length As Integer = 5
    ''' <summary>
    ''' Holds a JavaScript expression, not a quoted string, such as $.realperson.alphanumeric, which
    ''' names one of the plugin's character sets.
    ''' </summary>
    Private TipoCaptcha As String = realPersonChars & eCaracteres.alphanumeric.ToString
    Private dot As Char = "*"
    Private Const realPersonChars As String = "$.realperson."

    Public Sub New()
        salt = 123456
        Length = 5
        TipoCaptcha = realPersonChars & eCaracteres.alphanumeric.ToString
    End Sub
    Sub New(ByVal S As String)
        ' A non-numeric S leaves the default salt from the field initializer.
        If IsNumeric(S) Then
            salt = S
        End If
    End Sub
    Sub New(ByVal S As String, ByVal L As String)
        Me.New(S)
        If IsNumeric(L) Then
            Length = CType(L, Integer)
        End If
    End Sub
    Sub New(ByVal S As String, ByVal L As Integer, ByVal T As String)
        ' The integer L goes through the two-string constructor, so it is turned into text and
        ' parsed back.
        Me.New(S, L)
        ' T must not be Nothing. Only "alphabetic", in any case and with spaces trimmed, picks
        ' letters; any other text falls back to alphanumeric.
        Select Case T.ToLower.Trim
            Case eCaracteres.alphabetic.ToString.ToLower
                TipoCaptcha = realPersonChars & T.ToLower.Trim
            Case Else
                TipoCaptcha = realPersonChars & eCaracteres.alphanumeric.ToString.ToLower
        End Select
    End Sub
    Sub New(ByVal S As String, ByVal L As Integer, ByVal T As String, ByVal D As Char)
        Me.New(S, L, T)
        dot = D
    End Sub

    Public ReadOnly Property pSalt() As String
        Get
            Return salt
        End Get
    End Property
    ReadOnly Property pLen() As Integer
        Get
            Return Length
        End Get
    End Property
    ReadOnly Property pTipo() As String
        Get
            Return TipoCaptcha
        End Get
    End Property
    ''' <summary>
    ''' As the default property, captcha(txt, id) returns the script; the plugin is only set up
    ''' while #PWDefault_Captcha is visible.
    ''' </summary>
    Default ReadOnly Property GetScript(ByVal txt As String, ByVal id As String) As String
        Get
            Return " $(document).ready(function () { " &
                      "  if ($('#PWDefault_Captcha:visible').length > 0) {" & vbCrLf & _
                      "       $('#" & id & "').realperson({ " & vbCrLf & _
                      "           length: " & Length.ToString & ", " & vbCrLf & _
                      "           hashName: '{n}Cap', " & vbCrLf & _
                      "           regenerate: '" & txt & "'," & vbCrLf & _
                      "           chars: " & pTipo & vbCrLf & _
                      "       }); " & vbCrLf & _
                      "   }" & vbCrLf & _
                      "});"
        End Get
    End Property
    WriteOnly Property HashValue() As String
        Set(ByVal value As String)
            Hash = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the Hash stored through HashValue; if that was never set, the check runs against an
    ''' empty string.
    ''' </summary>
    Function ValidarCaptcha(ByVal Value As String) As Boolean
        Return _UtilCaptcha.cUtilCatpcha.ValidateCaptcha(Value, salt, Hash)
    End Function
    Public Shared Function ValidarCaptchaAjax(ByVal value As String, salt As String, ByVal Hash As String) As Boolean
        Return _UtilCaptcha.cUtilCatpcha.ValidateCaptcha(value, salt, Hash)
    End Function

End Class
