Namespace _Apunte

    ''' <summary>
    ''' Where a form field opens the form of one of its rows.
    ''' </summary>
    Public Enum eCampoFormularioModoFormularioemergente
        Modal = 0
        ModalEnPagina = 0
        SinFormulario = 1
        Sin_formulario_emergente = 1
        Deshabilitado = 1
        Acordeon = 2
        ModalEnIframe = 3
        modal_en_iframe = 3
        EnTabNuevo = 4
        CargarHtmlAsincrono = 5
    End Enum

End Namespace
