' Parent combo for a dependent (child) combo. It renders its own change button and is sized
' responsively. It never writes a value itself and reports itself as empty. Its identity,
' editability and async-calculation flag are derived from the child combo held in ComboHijo, which
' callers must assign.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _Apunte

Public Class cControlCampoComboPadre
    Inherits cControlCampoComboHTML

    Public Valor As String = ""
    Public ComboHijo As cControlCampoComboHTML = Nothing
    Protected BtnCambiaComboPadre As New Button

    Public Sub New(ByRef P As Page)
        MyBase.New(P)
    End Sub
    ReadOnly Property SQLInitHijo() As String
        Get
            If ComboHijo Is Nothing Then Return ""
            ' No child means no initialisation SQL for it.
            Return ComboHijo.CampoFormulario.Tipo.SqlInitHijo
        End Get
    End Property
    Overrides Sub AddControls_Generico(ByRef Ctrl As Control, Optional SoloLectura As Boolean = False, Optional Posicionar As Boolean = True, Optional IncluirLabel As Boolean = True, Optional TopBase As Integer = 0, Optional LeftBase As Integer = 0, Optional EsVisible As Boolean = True)
        ' The change button is added only once it has an ID, so an unconfigured button is never
        ' rendered.
        If BtnCambiaComboPadre IsNot Nothing AndAlso Not BtnCambiaComboPadre.ID Is Nothing Then pAuxAddControl(Ctrl, BtnCambiaComboPadre)
        MyBase.AddControls_Generico(Ctrl, SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
        ' Responsive sizing runs after the base has added the controls it resizes.
        If MiControlFormularioContenedor.ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive Then DimensionarControl_Responsive()
    End Sub

    Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean 'Mientras yo no lo diga Combopadre no asignará valor.
        ' Always succeeds without writing, so the parent's selection is never stored as field
        ' data.
        Return True
    End Function

    Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        Return True
    End Function


    Overrides ReadOnly Property Vacio() As Boolean
        Get
            ' Always empty, which keeps the parent out of required-value checks that rely on
            ' Vacio.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Intentionally does nothing at this level.
    ''' </summary>
    Overrides Sub CambiaComboPadre_Event(ByVal Sender As Object, ByVal E As EventArgs)
    End Sub


    Overrides ReadOnly Property NombreControlUnico() As String
        Get
            ' Name is built from the child, e.g. child unique name "C1" and control name "Prov"
            ' give "C1_PadreDe_Prov". That value is also stored as the form field's Ajax script
            ' name.
            Dim Nombre As String = ComboHijo.NombreControlUnico
            If ComboHijo IsNot Nothing Then
                Nombre = Nombre & "_PadreDe_" & ComboHijo.NombreControl
                If CampoFormulario IsNot Nothing Then CampoFormulario.AjaxJSInfoNombreControl = Nombre
            End If
            Return Nombre
        End Get
    End Property
    Protected Overrides Sub TabularconEnter()
        MyBase.TabularconEnter()
    End Sub

    Overrides ReadOnly Property SoyObjetoDeCalculo_Asincrono() As Boolean
        Get

            ' Async-calculation and editability follow the child combo, so ComboHijo must be set
            ' before these are read.
            Return ComboHijo.SoyObjetoDeCalculo_Asincrono

        End Get
    End Property

    Overrides ReadOnly Property Editable() As Boolean
        Get
            Return ComboHijo.Editable
        End Get
    End Property

End Class
