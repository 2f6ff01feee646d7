' Holds one entry of the debug buffer: the statement or trace text, its kind, start time, duration
' in milliseconds, error and extra info. Every value comes in through the constructor and is
' exposed read-only, except SQl, which stays writable afterwards.
Namespace _Comunes

    ''' <summary>
    ''' One entry of the debug buffer: a statement run on the database (or a trace), its kind,
    ''' when it ran, how long it took and the error it gave.
    ''' </summary>
    Public Class CDebugItem

        ''' <summary>
        ''' Members take implicit values 0, 1, 2… in declaration order, so inserting one renumbers
        ''' all that follow it.
        ''' </summary>
        Public Enum eTipoCodigo
            NoTipificado
            ninguno
            ActualizacionListaTareas
            Arbol
            Aviso
            Calculo
            Calculo_OnLoad
            CalculoFormularioAdHoc
            CalculoGeneralFormulario
            Calendario
            Campo
            CampoForm
            CargaAgenda
            CargaAgendaTraza
            Command
            Consulta_Automatica
            ED_ArbolValores
            ED_Nomina
            ED_NominaPreparar
            ED_NominaRehacer
            ED_Reestructurar
            Edicion_Automatica
            Ejecucion
            ejecucionForm
            EjecutorProcedimientoAsincrono
            Formulario
            Lista
            ListaPreparar
            OnClickLabel
            PrimerVistazo
            Rendimiento
            Repositorio
            SQL
            Tab
            Trazas
            WebService
            Xml
        End Enum

        Private ReadOnly pTipo As eTipoCodigo
        Private ReadOnly pInfo As String
        Private ReadOnly pFHora As Date
        Private ReadOnly pMseg As Integer
        Private ReadOnly pErr As String
        Private ReadOnly pAdicionaInfo2Debug As String

        Public Sub New(ByVal aTipo As eTipoCodigo, ByVal aSQL As String, ByVal aInfo As String, ByVal aFHora As Date, ByVal aMseg As Integer, ByVal aErr As String, Optional ByVal aAdicionaInfo2Debug As String = "")
            pTipo = aTipo
            SQl = aSQL
            ' Only Info is normalised, so a Nothing becomes empty; Err and the extra info keep
            ' Nothing as given.
            pInfo = If(aInfo, String.Empty)
            pFHora = aFHora
            pMseg = aMseg
            pErr = aErr
            pAdicionaInfo2Debug = aAdicionaInfo2Debug
        End Sub

        ''' <summary>
        ''' Auto-property, the only value that can change after construction.
        ''' </summary>
        Public Property SQl As String

        Public ReadOnly Property Tipo As eTipoCodigo
            Get
                Return pTipo
            End Get
        End Property

        Public ReadOnly Property Info As String
            Get
                Return pInfo
            End Get
        End Property

        Public ReadOnly Property FHora As Date
            Get
                Return pFHora
            End Get
        End Property

        Public ReadOnly Property Mseg As Integer
            Get
                Return pMseg
            End Get
        End Property

        Public ReadOnly Property Err As String
            Get
                Return pErr
            End Get
        End Property

        Public ReadOnly Property AdicionaInfo2Debug As String
            Get
                Return pAdicionaInfo2Debug
            End Get
        End Property

    End Class

End Namespace
