' Holds per-page state shared by auxiliary page objects: the common area, whose database
' ReabrirBD_ and CerrarBD_ reopen and close, a token, the current catalog form and a session name.
' cDefaultAux_ adds login data and an application name.
Imports _Apunte

<Serializable()>
Public Class cAuxPage_
    Implements IDisposable

    Public pb_Com As cComunArea
    Public pToken As cTokenW
    Protected pb_Formulario_ As cCatalogFormulario
    Public pControlesOcultosParaVisualizarCapaModal As New Collection
    Public vSesionName As String = String.Empty

    Public Sub ReabrirBD_()
        pb_Com.BaseDatos.ReAbrir()
    End Sub

    Public Sub CerrarBD_()
        pb_Com.BaseDatos.Cerrar()
    End Sub

    Public Overridable Property Formulario As cCatalogFormulario
        Get
            Return pb_Formulario_
        End Get
        Set(value As cCatalogFormulario)
            pb_Formulario_ = value
        End Set
    End Property

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

<Serializable()>
Public Class cDefaultAux_
    Inherits cAuxPage_

    Public Log As cLogin
    Public App As String = String.Empty

End Class
