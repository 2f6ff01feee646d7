Namespace _Apunte

    ''' <summary>
    ''' A field that holds code (SQL or JavaScript), edited in the code editor, which offers as
    ''' snippets the program's constants and functions and the fields and forms of the catalog.
    ''' </summary>
    Public Class cCatalogProcesoCampo_EditorCodigo
        Inherits cCatalogProcesoCampo

        Public Enum eTipoCodigo
            SQL = 0
            JavaScript = 1
        End Enum

        Protected pTipoCodigo As eTipoCodigo = eTipoCodigo.SQL

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' Settles the language of the editor from property lenguaje ("sql" or "javascript").
        ''' </summary>
        Public Sub SetScope()
            Select Case pPropiedadesAvanzadas.ItemValueSTR("lenguaje", "sql").Trim.ToLowerInvariant
                Case "javascript", "js", "jscript"
                    pTipoCodigo = eTipoCodigo.JavaScript
                Case Else
                    pTipoCodigo = eTipoCodigo.SQL
            End Select
        End Sub

        ''' <summary>
        ''' The editor's mode as the page's script takes it: 'sql' or 'javascript' (quoted).
        ''' </summary>
        Public ReadOnly Property pModoEditor As String
            Get
                If pTipoCodigo = eTipoCodigo.JavaScript Then Return "'javascript'"
                Return "'sql'"
            End Get
        End Property

        Public ReadOnly Property CargarCampos As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("snippets_campos", True)
            End Get
        End Property

        Public ReadOnly Property CargarCte As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("snippets_constantes", True)
            End Get
        End Property

        Public ReadOnly Property CargarForms As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("snippets_formularios", True)
            End Get
        End Property

        Public ReadOnly Property CargarFunc As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("snippets_funciones", True)
            End Get
        End Property

        ''' <summary>
        ''' A snippet for each field of the form (or of form aNombreFormulario), which writes the
        ''' field's variable.
        ''' </summary>
        Public Function pSnippetsCampo(ByVal aNombreFormulario As String, ByVal aTipoCodigo As eTipoCodigo) As String
            Dim S As New Text.StringBuilder
            Dim F As cCatalogFormulario = pFormulario
            If Not cUtilCadena.IsNull(aNombreFormulario) AndAlso (F Is Nothing OrElse Not String.Equals(F.Nombre, aNombreFormulario, StringComparison.OrdinalIgnoreCase)) Then
                F = New cCatalogFormulario(MiCom)
                If Not F.LoadXNombre(aNombreFormulario, Nothing, True, False) Then Return String.Empty
            End If
            If F Is Nothing Then Return String.Empty
            For Each C As cCatalogProcesoCampo In F.CamposFormulario
                Dim Variable As String = cUtilSustituirVariables.MARCA_CAMPO & C.Nombre & "]"
                If aTipoCodigo = eTipoCodigo.JavaScript Then Variable = "$F.getValue(" & cUtilCadena.Str2JavascriptParametro(C.Nombre, "'") & ")"
                S.Append(cSnippetSQL.Snippet("PLAN.CAMPO." & C.Nombre, "# CAMPO " & C.Titulo, Variable))
            Next
            Return S.ToString
        End Function

        ''' <summary>
        ''' A snippet for each form of the catalog, which writes its name.
        ''' </summary>
        Public ReadOnly Property pListaForms As String
            Get
                Dim S As New Text.StringBuilder
                For Each R As System.Data.DataRow In MiCom.BaseDatos.Tabla("SELECT nombre, titulo FROM wf_catalogformulario ORDER BY nombre").Rows
                    S.Append(cSnippetSQL.Snippet("PLAN.FORMULARIO." & R("nombre").ToString, "# FORMULARIO " & If(IsDBNull(R("titulo")), String.Empty, R("titulo").ToString), R("nombre").ToString))
                Next
                Return S.ToString
            End Get
        End Property

    End Class

End Namespace
