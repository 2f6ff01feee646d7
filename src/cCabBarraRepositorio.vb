' Builds a navigation menu from repository data for a page, remembering the page, the touched-info
' id and the header id. Callers obtain instances through the shared factory rather than the
' constructor. The factory always returns a cCabBarraRepositorio_2014 typed as this base class.
' Because the base generarHtmlMenu_ has an empty body, the menu HTML comes from that subclass's
' override.
Imports System.Web.UI

''' <summary>
''' Permite crear un menu a partir de los datos deun repositorio. 
''' </summary>
''' <remarks></remarks>
Public Class cCabBarraRepositorio
    Inherits _Apunte.cClaseBaseConCCom
    Public Const ESTILO_X_DEFECTO As String = "default"
    Public Const ESTILO_CLASICO As String = "clasico"
    Public Const ESTILO_DEMO As String = "demo"
#Region "Atributos"
    Protected pPag As Page = Nothing
    Protected pIdInfoTocado As String = String.Empty
    ''' <summary>
    ''' Stores which header this instance renders, since one presentation may use only some of the
    ''' available headers.
    ''' </summary>
    Protected pIdDeLaCabecera As String = String.Empty 'Disintos contextos (Presentaciones) no tienen porque hacer uso de todas las cabeceras.
#End Region
#Region "Mantenimiento"
    Public Sub New(aCom As _Apunte.cComunArea, aPag As Page, aIdInfoTocado As String, aIdDeLaCabecera As String)
        MyBase.New(aCom)
        Me.pPag = aPag
        pIdInfoTocado = aIdInfoTocado
        pIdDeLaCabecera = aIdDeLaCabecera
    End Sub
#End Region
    Shared Function GetApropitate_cCabBarraRepositorio(ByRef aCom As _Apunte.cComunArea,
                                                       aPag As Page,
                                                       aIdInfoTocado As String,
                                                       aIdDeLaCabecera As String) As cCabBarraRepositorio
        Return New cCabBarraRepositorio_2014(aCom, aPag, aIdInfoTocado, aIdDeLaCabecera)
    End Function
#Region "Interface de la clase"

    ''' <summary>
    ''' Empty in the base class, so calling it on a plain cCabBarraRepositorio adds nothing to
    ''' controlPadre; real output requires an override.
    ''' </summary>
    Public Overridable Sub generarHtmlMenu_(ID As String, TabSeleccionado As String, entradasMenu As Generic.List(Of WUCBarraPrincipal3_Tab), ByRef controlPadre As System.Web.UI.HtmlControls.HtmlGenericControl, Nivel As Integer, numEntradasPorFilaMenu As Integer)
    End Sub

#End Region

End Class
