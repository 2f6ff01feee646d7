Imports _Comunes

Namespace _Apunte

    ''' <summary>
    ''' The value of one field of a form for the form's record (the catalog's cCatalogProcesoCampo
    ''' gives the field its holder, see Crear): what the form read from its table or the user
    ''' typed (ObjValor, of whatever type the field's control keeps: text, number, date, an
    ''' object chosen in a selector), the field's name and column, and the record it belongs to.
    ''' Subclasses add what the controls of each kind of field need.
    ''' </summary>
    Public Class cDatoProceso
        Inherits cClaseBaseConCCom

        ''' <summary>
        ''' How a value goes into SQL when variables are substituted (cUtilSustituirVariables).
        ''' </summary>
        Public Enum eModoSqlValue
            Normal = 0
            No_usar_AplicarFiltros = 1
        End Enum

        Protected pCampo As cCatalogProcesoCampo
        Protected pValor As Object
        Protected pIdRegistroDatos As String = Nothing

        Public Sub New()
        End Sub

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' The holder of the value of field aCampo.
        ''' </summary>
        Public Sub New(ByVal aCom As cComunArea, ByVal aCampo As cCatalogProcesoCampo)
            MyBase.New(aCom)
            pCampo = aCampo
        End Sub

        ''' <summary>
        ''' The holder that fits field aCampo (the class its controls read): by the field's class
        ''' (subforms, advanced fields, employees, files, HTML text, code, diagrams, lists and
        ''' combos), then by its data type's control (CONTACTO, PROYECTO, COMBOABIERTO) and kind
        ''' (dates and times); any other field keeps a plain cDatoProceso.
        ''' </summary>
        Public Shared Function Crear(ByVal aCom As cComunArea, ByVal aCampo As cCatalogProcesoCampo) As cDatoProceso
            If TypeOf aCampo Is cCatalogProcesoCampo_Formulario Then Return New cDatoProcesoFormulario(aCom, aCampo)
            If TypeOf aCampo Is cCatalogProcesoCampo_Avanzado Then Return New cDatoProcesoCampoAvanzado(aCom, aCampo)
            If TypeOf aCampo Is cCatalogProcesoCampo_Empleado Then Return New cDatoProcesoEmpleado(aCom, aCampo)
            If TypeOf aCampo Is cCatalogProcesoCampo_Archivo Then Return New cDatoProcesoArchivo(aCom, aCampo)
            If TypeOf aCampo Is cCatalogProcesoCampo_TxtHTML Then Return New cDatoProcesoTextHTML(aCom, aCampo)
            If TypeOf aCampo Is cCatalogProcesoCampo_EditorCodigo Then Return New cDatoProcesoEditorCodigo(aCom, aCampo)
            If TypeOf aCampo Is cCatalogProcesoCampo_DiagramaProceso Then Return New cDatoProcesoDiagramaProceso(aCom, aCampo)
            If TypeOf aCampo Is cCatalogProcesoCampo_Diagrama Then Return New cDatoProcesoDiagrama(aCom, aCampo)
            If TypeOf aCampo Is cCatalogProceso_CampoLista Then Return New cDatoProcesoLista(aCom, aCampo)

            Dim Tipo As cCatalogFormularioTipoDatos = If(aCampo Is Nothing, Nothing, aCampo.Tipo(False))
            Dim Control As String = If(Tipo Is Nothing, String.Empty, Tipo.CatalogTipoControl.ToUpperInvariant)
            Select Case Control
                Case "CONTACTO" : Return New cDatoProcesoContacto(aCom, aCampo)
                Case "PROYECTO" : Return New cDatoProcesoProyecto(aCom, aCampo)
            End Select
            If TypeOf aCampo Is cCatalogProcesoCampo_Combo Then
                If Control = "COMBOABIERTO" OrElse (Tipo IsNot Nothing AndAlso Tipo.PermitirAltas) Then Return New cDatoProcesoComboAbierto(aCom, aCampo)
                Return New cDatoProcesoCombo(aCom, aCampo)
            End If
            If Tipo IsNot Nothing Then
                Select Case Tipo.TipoCampo
                    Case eTipoCampoformulario.Fecha : Return New cDatoProcesoFecha(aCom, aCampo)
                    Case eTipoCampoformulario.FechaHora : Return New cDatoProcesoFechaHora(aCom, aCampo)
                    Case eTipoCampoformulario.IsFechaHora : Return New cDatoProcesoFechaHoraSegundos(aCom, aCampo)
                    Case eTipoCampoformulario.Hora : Return New cDatoProcesoHora(aCom, aCampo)
                End Select
            End If
            Return New cDatoProceso(aCom, aCampo)
        End Function

        ''' <summary>The field whose value this is.</summary>
        Public ReadOnly Property MiCampo As cCatalogProcesoCampo
            Get
                Return pCampo
            End Get
        End Property

        ''' <summary>The field's name.</summary>
        Public ReadOnly Property Nombre As String
            Get
                If pCampo Is Nothing Then Return String.Empty
                Return pCampo.Nombre
            End Get
        End Property

        ''' <summary>The column of the form's table that keeps the value.</summary>
        Public ReadOnly Property fColumnName As String
            Get
                If pCampo Is Nothing Then Return String.Empty
                Return pCampo.ColumnName
            End Get
        End Property

        ''' <summary>
        ''' The value: Nothing (or DBNull) when the field has none.
        ''' </summary>
        Public Overridable Property ObjValor As Object
            Get
                Return pValor
            End Get
            Set(ByVal value As Object)
                pValor = value
            End Set
        End Property

        ''' <summary>
        ''' Whether the field has no value (Nothing, DBNull or empty text). Subclasses give it as
        ''' IsNull to their controls.
        ''' </summary>
        Protected Overridable Function SinValor() As Boolean
            Return cUtilCadena.IsNull(ObjValor)
        End Function

        ''' <summary>
        ''' The record the value belongs to: the one given (see cDatoProcesoArchivo), else the
        ''' form's current record.
        ''' </summary>
        Public ReadOnly Property IdRegistroDatos As String
            Get
                If pIdRegistroDatos IsNot Nothing Then Return pIdRegistroDatos
                If pCampo Is Nothing OrElse pCampo.MiFormulario Is Nothing Then Return String.Empty
                Return If(pCampo.MiFormulario.IdRegistroDatos, String.Empty)
            End Get
        End Property

        ''' <summary>
        ''' The form the field belongs to.
        ''' </summary>
        Protected ReadOnly Property MiFormularioDelCampo As cCatalogFormulario
            Get
                If pCampo Is Nothing Then Return Nothing
                Return pCampo.MiFormulario
            End Get
        End Property

        ''' <summary>
        ''' The value as text (empty when there is none).
        ''' </summary>
        Public Overrides Function ToString() As String
            If SinValor() Then Return String.Empty
            Return ObjValor.ToString
        End Function

    End Class

End Namespace
