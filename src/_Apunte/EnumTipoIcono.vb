Namespace _Apunte

    ''' <summary>
    ''' The icons of the tree nodes; cIconosArbol maps each one to its image file.
    ''' </summary>
    Public Enum EnumTipoIcono
        vacio = 0
        app
        appgrey
        appn
        carpeta
        carpetanocambiable
        fecha_pendiente
        oportunidades
        oportunidades_aplazadas
        oportunidadesmal
        oportunidadesok
        proyecto
        pva_atributo_expand_priv
        pva_atributo_expand_public
        pva_atributo_off_priv
        pva_atributo_on_priv
        pva_atributo_refresh_priv
        pva_panel_de_control
        pva_proyecto_cliente
        pva_proyecto_favoritos
        pva_proyecto_normal
        pva_proyecto_reciente
        rrhh
    End Enum

End Namespace
