Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' One result function of a calculation: the text [@PGSFunc!Nombre(p1, p2, ...)] read as an
    ''' action (open a form, open a URL, refresh the form, ...) with its parameters by index. The
    ''' executors (cEjecutorDeFuncionesResultado and the src classes derived from it) carry it out.
    ''' </summary>
    Public Class cAccionResultadoCalculo

        ''' <summary>
        ''' The action a result function asks for. Several names stand for the same action (the
        ''' names each executor was written with: Accion_OpenForm, OpenForm, AbreFormulario,
        ''' AbrirFormulario, ABRIR_FORMULARIO...), so that every executor recognises the function
        ''' whichever of its names the calculation used. Some names are what an action means in one
        ''' context: after a phase of a process Info is MensajeAlUsuario (a message after the
        ''' step), Url is AccionExecDirecturl and OpenAgenda AccionExecDirecturl_Desdetarea (where
        ''' to go next); in a floating box (OnHover) Info is LightInfo and OpenForm
        ''' LightAbrirFormulario. The function name in the text is any of these names, without
        ''' regard to case.
        ''' </summary>
        Public Enum eTipoFuncion
            DoNothing = 0
            Accion_continue = 1

            Accion_info = 2
            Info = 2
            MensajeAlUsuario = 2
            LightInfo = 2

            Accion_openurl = 3
            OpenUrl = 3
            ABRIR_PAGINA = 3

            Accion_url = 4
            Url = 4
            AccionExecDirecturl = 4

            Accion_OpenAgenda = 5
            OpenAgenda = 5
            AbrirProceso = 5
            AccionExecDirecturl_Desdetarea = 5

            Accion_exeMacro = 6
            ExeMacro = 6
            Macro = 6

            Accion_Upload_OpenPreview = 7
            UploadOpenPreview = 7

            Accion_OpenAttribute = 8
            PrimerVistazoAtributo = 8
            Accion_OpenAttributeFolder = 9
            PrimerVistazoCarpeta = 9
            Accion_OpenAttributeSearch = 10
            PrimerVistazoBusqueda = 10

            Accion_Download_File = 11
            Descargar = 11
            Accion_DownloadFileFromURL = 12
            Accion_DownloadDBFile = 13

            Accion_OpenRepositorio = 14
            OpenRepositorio = 14
            Accion_OpenSubRepositorio = 15

            Accion_OpenForm = 16
            OpenForm = 16
            AbreFormulario = 16
            AbrirFormulario = 16
            ABRIR_FORMULARIO = 16
            AbrirFormSecundario = 16
            LightAbrirFormulario = 16

            Accion_OpenExcel = 17
            CampoForm2Excel = 17
            ExportarExcel = 17
            Accion_OpenExceln = 18

            Accion_OpenReport = 19
            OpenReport = 19
            Informe = 19

            Accion_OpenBe4Web = 20
            Accion_Upload_FileFromReport = 21
            Accion_Inbox_Call = 22
            Accion_Inbox_SMS = 23
            Accion_Invox_Contact = 24

            ExecUrl = 25
            AccionExecUrl = 25

            ACtualizaFormulario = 26
            UPDATEFORM = 26
            Guardar = 26

            RebuildForm = 27

            RefreshForm = 28
            Refrescar = 28
            REFRESCAR_FORMULARIO = 28

            ReCalculaFormulario = 29
            EXECCALC = 29

            ChangeTab = 30
            CAMBIARTAB = 30

            CloseForm = 31
            CerrarFormulario = 31

            ExecButton = 32


            SetValor = 39
            Imprimir = 40
            Alert = 41
            EnviarMail = 42
            Navegar = 43
            Confirmar = 44
            Copiar = 45
            Borrar = 46
            Nuevo = 47
            ExcelGen = 48
        End Enum

        ''' <summary>
        ''' A macro: a predefined activity that the function exeMacro(IdMacro) creates, of an agenda
        ''' type (eCatalogAgenda) and, for the types that run a workflow, of a process. Read from
        ''' the MACRO table.
        ''' </summary>
        Public Class cMacro
            Private ReadOnly pId As String
            Private ReadOnly pNombre As String
            Private ReadOnly pTipo As Integer
            Private ReadOnly pWF_Proceso As String

            Public Sub New(ByVal aId As String, ByVal aNombre As String, ByVal aTipo As Integer, ByVal aWF_Proceso As String)
                pId = aId
                pNombre = aNombre
                pTipo = aTipo
                pWF_Proceso = aWF_Proceso
            End Sub

            ''' <summary>
            ''' The macro of that id, or Nothing when there is none.
            ''' </summary>
            Public Shared Function LoadXId(ByVal aBD As _Comunes.cbasedatos, ByVal aId As String) As cMacro
                If aBD Is Nothing OrElse _Comunes.cUtilCadena.IsNull(aId) Then Return Nothing
                Dim dt As DataTable = aBD.TablaConTipo("SELECT ID, NOMBRE, TIPO, WF_PROCESO FROM MACRO WHERE CAST(ID AS VARCHAR) = @p0", _Comunes.CDebugItem.eTipoCodigo.Calculo, "cAccionResultadoCalculo.cMacro.LoadXId", -1, New Object() {aId.Trim})
                If dt.Rows.Count = 0 Then Return Nothing
                Dim r As DataRow = dt.Rows(0)
                Return New cMacro(r("ID").ToString, _Comunes.cUtilCadena.aPantalla(r("NOMBRE")), CInt(r("TIPO")), _Comunes.cUtilCadena.aPantalla(r("WF_PROCESO")))
            End Function

            Public ReadOnly Property Id As String
                Get
                    Return pId
                End Get
            End Property

            Public ReadOnly Property Nombre As String
                Get
                    Return pNombre
                End Get
            End Property

            ''' <summary>
            ''' The agenda type (an eCatalogAgenda value) of the activity the macro creates.
            ''' </summary>
            Public ReadOnly Property Tipo As Integer
                Get
                    Return pTipo
                End Get
            End Property

            ''' <summary>
            ''' The process the activity runs, for workflow and calendar macros.
            ''' </summary>
            Public ReadOnly Property WF_Proceso As String
                Get
                    Return pWF_Proceso
                End Get
            End Property
        End Class

        Private ReadOnly pBD As _Comunes.cbasedatos
        Private ReadOnly pTipoFuncion As eTipoFuncion
        Private ReadOnly pNombre As String
        Private ReadOnly pParametros As String()
        Private ReadOnly pAsincrona As Boolean
        Private pMacro As cMacro
        Private pMacroLeida As Boolean

        ''' <summary>
        ''' aNombre is the name the function was written with; aAsincrona says whether the action
        ''' can be answered with browser script, without a postback of the form
        ''' (a_TFR_TipoFuncionResultadoCalculo.TFR_ASINCRONA).
        ''' </summary>
        Public Sub New(ByVal aBD As _Comunes.cbasedatos, ByVal aTipoFuncion As eTipoFuncion, ByVal aNombre As String, ByVal aParametros As String(), ByVal aAsincrona As Boolean)
            pBD = aBD
            pTipoFuncion = aTipoFuncion
            pNombre = aNombre
            pParametros = If(aParametros, New String() {})
            pAsincrona = aAsincrona
        End Sub

        Public ReadOnly Property BaseDatos As _Comunes.cbasedatos
            Get
                Return pBD
            End Get
        End Property

        Public ReadOnly Property TiPoFuncion As eTipoFuncion
            Get
                Return pTipoFuncion
            End Get
        End Property

        ''' <summary>
        ''' The function's name as the calculation wrote it.
        ''' </summary>
        Public ReadOnly Property Nombre As String
            Get
                Return pNombre
            End Get
        End Property

        ''' <summary>
        ''' The parameters in order, never Nothing (empty for a function written without them).
        ''' </summary>
        Public ReadOnly Property Parametros As String()
            Get
                Return pParametros
            End Get
        End Property

        ''' <summary>
        ''' The parameter at aIndice, or aPorDefecto when the function has fewer parameters.
        ''' </summary>
        Public Function Parametro(ByVal aIndice As Integer, Optional ByVal aPorDefecto As String = Nothing) As String
            If aIndice < 0 OrElse aIndice >= pParametros.Length Then Return aPorDefecto
            Return pParametros(aIndice)
        End Function

        Public ReadOnly Property Asincrona As Boolean
            Get
                Return pAsincrona
            End Get
        End Property

        ''' <summary>
        ''' For exeMacro(IdMacro[, NuevaVentana]): the macro its first parameter names, read once
        ''' from the database. Nothing for other functions or an unknown macro.
        ''' </summary>
        Public ReadOnly Property Macro As cMacro
            Get
                If Not pMacroLeida Then
                    pMacroLeida = True
                    If pTipoFuncion = eTipoFuncion.Accion_exeMacro Then pMacro = cMacro.LoadXId(pBD, Parametro(0))
                End If
                Return pMacro
            End Get
        End Property

        ''' <summary>
        ''' The function as it is written in a calculation's text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim escritos As New List(Of String)
            For Each p As String In pParametros
                If p.IndexOfAny(New Char() {","c, "("c, ")"c, "'"c, """"c}) >= 0 OrElse p <> p.Trim Then
                    escritos.Add("'" & p.Replace("'", "''") & "'")
                Else
                    escritos.Add(p)
                End If
            Next
            Return cCalculoAccionResultados.MARCA_FUNCION & pNombre & "(" & String.Join(", ", escritos) & ")]"
        End Function

    End Class

End Namespace
