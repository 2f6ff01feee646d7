Namespace _Apunte

    ''' <summary>
    ''' The kind of data a form field holds (wf_catalogtipodatos.tipocampo). Names from several
    ''' generations of the catalog share one value when they mean the same kind, so any of them
    ''' matches a field of that kind.
    ''' </summary>
    Public Enum eTipoCampoformulario
        INDEFINIDO = 0
        TextoCorto = 1
        Texto = 1
        TEXT = 1
        TextoLargo = 2
        TEXTAREA = 2
        fTextoLargo = 2
        Num_Entero = 3
        Numero_Entero = 3
        INT = 3
        fNumero = 3
        Num_Decimal = 4
        Numero_Real = 4
        [DECIMAL] = 4
        Fecha = 5
        [DATE] = 5
        fFecha = 5
        FechaHora = 6
        Fecha_Hora = 6
        FechaYHora = 6
        DATETIME = 6
        IsFechaHora = 7
        Fecha_Hora_Seg = 7
        FechaYHoraYSegundos = 7
        Hora = 8
        HOUR24 = 8
        Logico = 9
        Si_No = 9
        SINO = 9
        fBooleano = 9
        Combo_desplegable = 10
        fDesplegable = 10
        Combo_popup = 11
        Listado = 12
        lista = 12
        Comprobacion_Lista = 13
        Matriz_Comprobacion = 14
        EMAIL = 15
        EMAILTEXT = 15
        fPWEMailxx = 15
        TEXTAREAHTML = 16
        ' An image is a file field whose data type has the control IMAGEN (the image control is
        ' a file selector, which takes only files and PDFs).
        archivo = 18
        Imagen = 18
        fImagen = 18
        PDF = 19
        Campo_Formulario = 20
        LD = 21
        Diagrama = 22
        DiagramaProceso = 23
        EditorCodigo = 24
        Hipervinculo = 25
        WEB = 25
        LINK = 25
        Moneda = 26
        Password = 27
        StPassword = 27
        fPWxPassword = 27
        TELEFONO = 28
        FIRMA = 29
        DATEYEAR = 30
        Cookie = 31
        Grafico = 32
        Personalizado = 33
        JERARQUIA = 34
        Secuencia = 35
        TablaExterna = 36
        ETIQUETA_CAMPO_FORMULARIO = 37
        ETIQUETA_CAMPO_PADRE = 38
        ETIQUETA_DOCUMENTO = 39
        ETIQUETA_IMAGEN_ALBUM = 40
        ETIQUETA_TABLA_EXTERNA = 41
        ETIQUETA_TABLA_EXTERNAMULTI = 42
        ENTIDAD_COMPLETA = 43
        ENTIDAD_COMPLETA_CON_ESTADO = 44
        ENTIDAD_CON_AUTONUMERICO = 45
        USUARIO_CON_EMAIL = 46
        NODQUA = 47
        NODSEL = 48
        fSoloVisual = 49
        Campo_de_codigo_importado = 50
    End Enum

End Namespace
