Imports System.Data
Imports _Comunes

Namespace _Apunte

    ''' <summary>
    ''' A branch (answer) of a phase (WF_CATALOGRESPUESTA): from its phase to the next one, with
    ''' its text, help and confirmation, whether it needs a written answer, and the calculations
    ''' that validate it and run when it is taken.
    ''' </summary>
    Public Class cCatalogProcesoRespuesta
        Inherits cClaseBaseConCCom

        Private ReadOnly pFila As DataRow

        Public Sub New(ByVal aCom As cComunArea, ByVal aFila As DataRow)
            MyBase.New(aCom)
            pFila = aFila
        End Sub

        Private Function Campo(ByVal aColumna As String) As String
            Return cCatalogComponentePlan.Texto(pFila, aColumna)
        End Function

        Public ReadOnly Property Id As String
            Get
                Return Campo("id")
            End Get
        End Property

        Public ReadOnly Property IdFaseOrigen As String
            Get
                Return Campo("idfaseorigen")
            End Get
        End Property

        ''' <summary>The phase the branch leads to (empty: it ends the process where it is).</summary>
        Public ReadOnly Property IdFaseDestino As String
            Get
                Return Campo("idfasedestino")
            End Get
        End Property

        ''' <summary>The branch's text (a word, which may carry an icon).</summary>
        Public ReadOnly Property Texto As String
            Get
                Return Campo("nombre")
            End Get
        End Property

        Public ReadOnly Property Orden As Integer
            Get
                Return cCatalogComponentePlan.Entero(pFila, "orden", 0)
            End Get
        End Property

        Public ReadOnly Property Visible As Boolean
            Get
                Return cCatalogComponentePlan.Logico(pFila, "visible", True)
            End Get
        End Property

        Public ReadOnly Property ConfirmarAvanceFase As Boolean
            Get
                Return cCatalogComponentePlan.Logico(pFila, "confirmar", False)
            End Get
        End Property

        Public ReadOnly Property Msjconfirm As String
            Get
                Return Campo("msjconfirm")
            End Get
        End Property

        Public ReadOnly Property MsjAyuda As String
            Get
                Return Campo("msjayuda")
            End Get
        End Property

        ''' <summary>The branch needs a written answer.</summary>
        Public ReadOnly Property PedirRespuesta As Boolean
            Get
                Return cCatalogComponentePlan.Logico(pFila, "pedirrespuesta", False)
            End Get
        End Property

        ''' <summary>The phase's form must be complete to take the branch.</summary>
        Public ReadOnly Property ValidarFormulario As Boolean
            Get
                Return cCatalogComponentePlan.Logico(pFila, "validarformulario", True)
            End Get
        End Property

        ''' <summary>The form shown (and saved) before the branch is taken.</summary>
        Public ReadOnly Property Formulario As String
            Get
                Return Campo("formulario")
            End Get
        End Property

        Public ReadOnly Property CalculoValidar As String
            Get
                Return Campo("calculo_validar")
            End Get
        End Property

        Public ReadOnly Property CalculoAccion As String
            Get
                Return Campo("calculo_accion")
            End Get
        End Property

        ''' <summary>
        ''' The branch as a link of the process diagram: id, source, target and label.
        ''' </summary>
        Public ReadOnly Property GeneraEstrucutraParaGrafico As Dictionary(Of String, Object)
            Get
                Return New Dictionary(Of String, Object) From {
                    {"id", "b" & Id}, {"tipo", "bf"}, {"idbd", Id},
                    {"source", "f" & IdFaseOrigen}, {"target", If(IdFaseDestino = String.Empty, Nothing, "f" & IdFaseDestino)},
                    {"label", MiCom.GetWord(cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(Texto))},
                    {"confirmar", ConfirmarAvanceFase}, {"visible", Visible}}
            End Get
        End Property

    End Class

End Namespace
