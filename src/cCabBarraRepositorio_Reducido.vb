' Reduced header-bar variant that only changes how a group label is drawn. It splits the raw text
' into an icon id and display text, then puts the icon as a CSS background. The display text
' becomes the inner text of span-like or anchor elements.
Imports _Apunte
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _Comunes.cUtilHtml

Public Class cCabBarraRepositorio_Reducido
    Inherits cCabBarraRepositorio_clasica

    Public Sub New(ByVal aCom As cComunArea, ByVal aPag As System.Web.UI.Page, ByVal aIdInfoTocado As String, ByVal aIdDeLaCabecera As String)
        MyBase.New(aCom, aPag, aIdInfoTocado, aIdDeLaCabecera)
    End Sub
    Overrides Sub fAuxGrupoTexto_Icono(ByVal aCom As _Apunte.cComunArea, ByVal TextoSinTratar As String, ByVal sp As System.Web.UI.HtmlControls.HtmlControl, Optional ByVal aplicarEstiloSubmenu As Boolean = False)
        Dim Idioma As String = ""
        Dim GrupoTexto As String = ""
        ' The helper fills Idioma (used as an icon id) and GrupoTexto (the text to show) from
        ' TextoSinTratar. An empty Idioma means no icon is applied.
        cUtilCaracteresEspeciales.Grupo_Icono_Idioma(aCom, TextoSinTratar, Idioma, GrupoTexto)
        If Idioma <> "" Then
            If aplicarEstiloSubmenu Then
                ' Submenu entries offset the icon by .5em/.8em and keep their existing padding.
                ' Other entries use a .2em offset plus 2.5em left padding so the text starts clear
                ' of the icon.
                sp.Style("background") = "url(" & cAppIco.UrlIcoXId_html(Idioma, aCom) & ") no-repeat .5em .8em"
            Else
                sp.Style("background") = "url(" & cAppIco.UrlIcoXId_html(Idioma, aCom) & ") no-repeat .2em .2em"
                sp.Style("padding-left") = "2.5em"
            End If
        End If
        ' Only HtmlGenericControl and HtmlAnchor receive the text; any other HtmlControl type gets
        ' just the background style.
        If TypeOf sp Is HtmlControls.HtmlGenericControl Then
            CType(sp, HtmlControls.HtmlGenericControl).InnerText = GrupoTexto
        ElseIf TypeOf sp Is HtmlControls.HtmlAnchor Then
            CType(sp, HtmlControls.HtmlAnchor).InnerText = GrupoTexto
        End If

    End Sub
End Class
