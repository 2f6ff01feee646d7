''' <summary>
''' Maps tree-node icon kinds to image file names and turns a kind into an icon URL through
''' cAppIco.UrlIcoXNombre for a given area context. The table is filled once, in the shared
''' constructor, before any use of the class and is only read afterwards. Kinds with no entry fall
''' back to the vacio image.
''' </summary>
Public Class cIconosArbol
    ''' <summary>
    ''' Keyed by EnumTipoIcono values and holds bare file names, not paths; cAppIco builds the full
    ''' URL.
    ''' </summary>
    Private Shared Iconos As Hashtable

    Shared Sub New()
        RellenarColeccionDeIconos()
    End Sub

    Private Shared Sub RellenarColeccionDeIconos()
        ' Hashtable.Add throws on a repeated key, so each kind can be registered only once.
        ' Different kinds may share a file, as carpeta and carpetanocambiable do.
        Iconos = New Hashtable


        Iconos.Add(_Apunte.EnumTipoIcono.vacio, "vacio.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.carpeta, "pva_carpeta.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.carpetanocambiable, "pva_carpeta.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.app, "pva_app.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.appgrey, "pva_appgrey.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.appn, "pva_appn.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.fecha_pendiente, "pva_fechapendiente.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.proyecto, "pva_proyecto.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.rrhh, "pva_rrhh.gif")


        Iconos.Add(_Apunte.EnumTipoIcono.oportunidades, "pva_oportunidades.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.oportunidadesok, "pva_oportunidadesok.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.oportunidadesmal, "pva_oportunidadesmal.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.oportunidades_aplazadas, "pva_oportunidadesaplazadas.gif")

        Iconos.Add(_Apunte.EnumTipoIcono.pva_proyecto_reciente, "pva_proyecto_recientes.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.pva_proyecto_favoritos, "pva_proyecto_fav.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.pva_proyecto_normal, "pva_proyecto_normal.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.pva_proyecto_cliente, "pva_proyecto_cliente.gif")

        Iconos.Add(_Apunte.EnumTipoIcono.pva_atributo_on_priv, "pva_atributo_on_priv.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.pva_atributo_off_priv, "pva_atributo_off_priv.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.pva_atributo_refresh_priv, "pva_atributo_refresh_priv.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.pva_atributo_expand_priv, "pva_atributo_expand_priv.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.pva_atributo_expand_public, "pva_atributo_expand_public.gif")
        Iconos.Add(_Apunte.EnumTipoIcono.pva_panel_de_control, "pva_panel_de_control.gif")

    End Sub


    Public Shared ReadOnly Property Url(ByVal Tipo As _Apunte.EnumTipoIcono, ByVal acom As _Apunte.cComunArea) As String
        Get
            ' Unknown kinds get the vacio image rather than an error, which relies on vacio being
            ' registered in the table.
            If Iconos.Contains(Tipo) Then
                Return _Apunte.cAppIco.UrlIcoXNombre(CStr(Iconos.Item(Tipo)), acom)
            Else
                Return _Apunte.cAppIco.UrlIcoXNombre(CStr(Iconos.Item(_Apunte.EnumTipoIcono.vacio)), acom)
            End If
        End Get

    End Property




End Class
