' A generic HTML control, a span by the parameterless HtmlGenericControl constructor. It only
' stores the node Collection given to its constructor and exposes it read-only.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _Comunes
Imports System.Web.UI.HtmlControls

Public Class cMiControlArbolPrimerVistazo
    Inherits HtmlGenericControl
#Region "Propiedades y Variables"
    Protected pColeccionPrincipalDeNodos As Collection

    Public ReadOnly Property ColeccionPrincipalDeNodos() As Collection
        Get
            Return pColeccionPrincipalDeNodos
        End Get
    End Property

#End Region

    Public Sub New(ByVal aColeccionDeNodos As Collection)
        '--
        MyBase.New()
        '--
        pColeccionPrincipalDeNodos = aColeccionDeNodos

    End Sub

End Class
