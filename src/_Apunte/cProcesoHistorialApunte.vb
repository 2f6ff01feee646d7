Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' One step of the history of a process (WF_HISTORIALPROCESO): the phase it went through,
    ''' when it reached it (FechaHoraIni) and when and how it left it (FechaHora, the branch and
    ''' answer, who), with the rules run in it. Dates are "yyyyMMddHHmm", the program's internal
    ''' format; a pending step has no FechaHora.
    ''' </summary>
    Public Class cProcesoHistorialApunte

        Private ReadOnly pFila As DataRow

        Public Sub New(ByVal aFila As DataRow)
            pFila = aFila
        End Sub

        Private Function Campo(ByVal aColumna As String) As String
            Return cCatalogComponentePlan.Texto(pFila, aColumna)
        End Function

        Private Function Fecha(ByVal aColumna As String) As String
            If IsDBNull(pFila(aColumna)) Then Return String.Empty
            Return CDate(pFila(aColumna)).ToString("yyyyMMddHHmm")
        End Function

        Public ReadOnly Property Id As String
            Get
                Return Campo("id")
            End Get
        End Property

        Public ReadOnly Property CatalogFaseId As String
            Get
                Return Campo("idcatalogfase")
            End Get
        End Property

        Public ReadOnly Property CatalogFaseNB As String
            Get
                Return Campo("nbfase")
            End Get
        End Property

        ''' <summary>The branch taken (empty while the step is pending).</summary>
        Public ReadOnly Property CatalogRespuestaId As String
            Get
                Return Campo("idcatalogrespuesta")
            End Get
        End Property

        Public ReadOnly Property CatalogRespuestaNB As String
            Get
                Return Campo("nbrespuesta")
            End Get
        End Property

        ''' <summary>The written answer given with the branch.</summary>
        Public ReadOnly Property Respuesta As String
            Get
                Return Campo("respuesta")
            End Get
        End Property

        ''' <summary>The word of the role of who controls the phase.</summary>
        Public ReadOnly Property CatalogTipoRolNB As String
            Get
                Return Campo("rol")
            End Get
        End Property

        ''' <summary>Who held the phase, or left it.</summary>
        Public ReadOnly Property ContratoId As String
            Get
                Return Campo("idcontrato")
            End Get
        End Property

        Public ReadOnly Property Nombre As String
            Get
                Return Campo("nombre")
            End Get
        End Property

        Public ReadOnly Property Apellidos As String
            Get
                Return Campo("apellidos")
            End Get
        End Property

        Public ReadOnly Property EsFinal As Boolean
            Get
                Return cCatalogComponentePlan.Logico(pFila, "esfinal", False)
            End Get
        End Property

        Public ReadOnly Property Nivel As Integer
            Get
                Return cCatalogComponentePlan.Entero(pFila, "nivel", 0)
            End Get
        End Property

        Public ReadOnly Property EstaPendiente As Boolean
            Get
                Return IsDBNull(pFila("fechahora"))
            End Get
        End Property

        Public ReadOnly Property FechaHoraIni As String
            Get
                Return Fecha("fechahoraini")
            End Get
        End Property

        Public ReadOnly Property FechaHora As String
            Get
                Return Fecha("fechahora")
            End Get
        End Property

        ''' <summary>The rules run in the step (WF_HISTORIALPROCESO_REGLA).</summary>
        Public ReadOnly Property ContReglas As Integer
            Get
                Return cCatalogComponentePlan.Entero(pFila, "contreglas", 0)
            End Get
        End Property

    End Class

End Namespace
