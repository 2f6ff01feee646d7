' Edits a short numeric account code as a plain integer field. Punctuation is stripped from the
' text box before the value goes to the form field, and on failure the error is shown with the
' field's translated title. On the client side it supplies a script that reads the typed value and
' adds it to the data sent with an Ajax calculation.
Option Strict Off
Option Explicit On

Imports System.Web.UI
Imports _Apunte
Imports system.Text.RegularExpressions
Imports _Comunes.cUtilCadena

Public Class cControlCampoCCCCorto
    Inherits cControlCampoNumeroEntero

#Region " Constructor "

    Public Sub New(ByRef P As Page)
        MyBase.New(P)
    End Sub

#End Region

#Region " Propiedades heredadas "

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Call MyBase.AddControls_Generico(Ctrl, SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
        ' Caps typing at 10 characters after the base class has built the text box, so this must
        ' stay after the base call.
        T.MaxLength = 10
    End Sub

    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        ' Shows the value as this control formats it with ToString, not the integer formatting of
        ' the base class.
        T.Text = ToString()
        Return True
    End Function

#End Region

#Region " Métodos heredados "

    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        Call pAuxQuitarErrorDeFormato()
        Dim Valor As String
        ' Removes commas, dots and hyphens so a grouped entry reaches ModificarDato as digits
        ' only; for example " 12.345-6 " becomes "123456".
        Valor = T.Text.Trim.Replace(",", "").Replace(".", "").Replace("-", "")
        If Me.pCampoFormulario.ModificarDato(Valor, Mensaje) Then
            Return True
        Else
            ' Prefixes the failure text with "-" and the translated field title, for example
            ' "-Title: message", then flags the control as having a format error.
            Mensaje = "-" & Me.MiCom.GetWord(Me.CampoFormulario.Titulo, Nothing) & ": " & Mensaje
            Call pAuxErrorDeFormato(Mensaje)
            Return False
        End If
    End Function

    Public Overrides Function ControlCalculo_JsParaAjax() As String
        ' Quotes in the column name are doubled so they cannot end the JS string early; the pair
        ' is pushed only when the client getter returns a value that is not null.
        Return "CValue=get_cControlCampoCCCCorto('" & Me.NombreControlUnico & "'); if(CValue!=null) { dato = new Object(); dato['@id']='" & Me.DatoProceso.fColumnName.Replace("'", "''") & "'; dato['@valor']=CValue; Bloque.Formulario.campo.push(dato); }" & vbCrLf
    End Function

#End Region

End Class
