Namespace _Apunte

    ''' <summary>
    ''' A calculation that belongs to a component of a form: a field (MiCampo) or a design element
    ''' (its OnLoad, OnClick, OnHover... calculation). Asincrono says whether the form runs it
    ''' through an ajax call (EjecutarCalculoAsincrono*) instead of a postback.
    ''' </summary>
    Public Class cCalculo_Campo
        Inherits cCalculo

        Protected pCampo As cCatalogProcesoCampo
        Protected pAsincrono As Boolean

        Public Sub New(ByVal aCom As cComunArea, ByVal aStrCalculo As String, Optional ByVal aCampo As cCatalogProcesoCampo = Nothing, Optional ByVal aAsincrono As Boolean = False)
            MyBase.New(aCom, aStrCalculo)
            pCampo = aCampo
            pAsincrono = aAsincrono
        End Sub

        ''' <summary>
        ''' The field the calculation belongs to; Nothing for a design element's calculation.
        ''' </summary>
        Public ReadOnly Property MiCampo As cCatalogProcesoCampo
            Get
                Return pCampo
            End Get
        End Property

        Public ReadOnly Property Asincrono As Boolean
            Get
                Return pAsincrono
            End Get
        End Property

        ''' <summary>
        ''' Runs the calculation for one row of a table of records (a subform shown as a table):
        ''' [@PGSCte!IDREGISTRO] (and a field named IDREGISTRO) is the row's record, aIdRegistro.
        ''' </summary>
        Public Sub ActualizarResultadoCalculoParaEtiquetaEnTabla(ByVal aAgenda As cAgenda, ByVal aCatalogProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario,
                                                                 Optional ByRef aMensaje As String = "", Optional ByVal aIdRegistro As String = "",
                                                                 Optional ByVal aElementoDiseno As cCatalogFormularioElementoDiseno = Nothing)
            Ejecutar(aAgenda, aFormulario, ValoresDeFila(aIdRegistro), aMensaje, _Comunes.CDebugItem.eTipoCodigo.Calculo_OnLoad, TrazaDeFila(aElementoDiseno, aIdRegistro, " [ On Load ]"))
        End Sub

        ''' <summary>
        ''' The same for the OnHover calculation of an element in a row of a table.
        ''' </summary>
        Public Sub ActualizarResultadoCalculoParaEtiquetaEnTabla_OnHover(ByVal aAgenda As cAgenda, ByVal aCatalogProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario,
                                                                         Optional ByRef aMensaje As String = "", Optional ByVal aIdRegistro As String = "",
                                                                         Optional ByVal aElementoDiseno As cCatalogFormularioElementoDiseno = Nothing)
            Ejecutar(aAgenda, aFormulario, ValoresDeFila(aIdRegistro), aMensaje, _Comunes.CDebugItem.eTipoCodigo.Calculo, TrazaDeFila(aElementoDiseno, aIdRegistro, " [ On Hover ]"))
        End Sub

        Private Shared Function ValoresDeFila(ByVal aIdRegistro As String) As Dictionary(Of String, String)
            Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"IDREGISTRO", If(aIdRegistro, String.Empty)}}
        End Function

        Private Shared Function TrazaDeFila(ByVal aElementoDiseno As cCatalogFormularioElementoDiseno, ByVal aIdRegistro As String, ByVal aMomento As String) As String
            Return If(aElementoDiseno Is Nothing, String.Empty, aElementoDiseno.TrazaParaDebug) & "[ID=" & aIdRegistro & "]" & aMomento
        End Function

    End Class

End Namespace
