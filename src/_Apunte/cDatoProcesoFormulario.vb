Imports _Comunes

Namespace _Apunte

    ''' <summary>
    ''' The value of a subform field (cCatalogProcesoCampo_Formulario): the child records of the
    ''' form's record (IdRegistroDatos is the parent), the form that edits one of them
    ''' (DatoFormulario), the row being edited (EdicionRowInfo) and the rows selected; on a board,
    ''' also the form that moves a card (DatoFormularioMovimiento).
    ''' </summary>
    Public Class cDatoProcesoFormulario
        Inherits cDatoProceso

        ''' <summary>
        ''' Which row of the subform is being edited, and whether it is a new one.
        ''' </summary>
        Public Class cRowEditandose_
            Private pIdRow As String = String.Empty

            Public Sub New()
            End Sub

            Public Property IdRowEditandose As String
                Get
                    Return pIdRow
                End Get
                Set(ByVal value As String)
                    pIdRow = If(value, String.Empty)
                End Set
            End Property

            Public Property EditandoUnRegistroNuevo As Boolean

            ''' <summary>The first row opens for editing when the subform is shown.</summary>
            Public Property EditarPrimerRegistroPorDefecto As Boolean

            Public ReadOnly Property EditandoUnRegistro As Boolean
                Get
                    Return pIdRow <> String.Empty OrElse EditandoUnRegistroNuevo
                End Get
            End Property

            Public Sub Limpiar()
                pIdRow = String.Empty
                EditandoUnRegistroNuevo = False
            End Sub
        End Class

        Private pFormulario As cCatalogFormulario
        Private ReadOnly pEdicion As New cRowEditandose_

        Public Sub New()
        End Sub

        Public Sub New(ByVal aCom As cComunArea, ByVal aCampo As cCatalogProcesoCampo)
            MyBase.New(aCom, aCampo)
        End Sub

        Private ReadOnly Property CampoForm As cCatalogProcesoCampo_Formulario
            Get
                Return TryCast(pCampo, cCatalogProcesoCampo_Formulario)
            End Get
        End Property

        ''' <summary>
        ''' The form that edits a row (read once), its parent being the form's record.
        ''' </summary>
        Public ReadOnly Property DatoFormulario As cCatalogFormulario
            Get
                If pFormulario Is Nothing AndAlso CampoForm IsNot Nothing AndAlso Not cUtilCadena.IsNull(CampoForm.NombreFormulario) Then
                    Dim F As New cCatalogFormulario(MiCom)
                    If F.LoadXNombre(CampoForm.NombreFormulario, Me, True, False) Then pFormulario = F
                End If
                If pFormulario IsNot Nothing Then pFormulario.IdRegistroDatosPadre = IdRegistroDatos
                Return pFormulario
            End Get
        End Property

        ''' <summary>The form whose fields are the columns of the rows.</summary>
        Public ReadOnly Property DatoFormularioParaColumnas As cCatalogFormulario
            Get
                If CampoForm Is Nothing Then Return Nothing
                Return CampoForm.FomularioParaColumnas
            End Get
        End Property

        ''' <summary>The form that moves a card of a board to another lane.</summary>
        Public Property DatoFormularioMovimiento As cCatalogFormulario

        ''' <summary>The values of the row being edited, by field.</summary>
        Public ReadOnly Property Datos As Collection
            Get
                If DatoFormulario Is Nothing Then Return New Collection
                Return DatoFormulario.DatosFormulario
            End Get
        End Property

        ''' <summary>The fields of the form that edits a row.</summary>
        Public Function Campos(ByVal aRecargar As Boolean) As IEnumerable
            If DatoFormulario Is Nothing Then Return New List(Of cCatalogProcesoCampo)
            Return DatoFormulario.CamposFormulario
        End Function

        Public Function CargarEstructuraFormulario() As Boolean
            If DatoFormulario Is Nothing Then Return False
            Return DatoFormulario.CargarEstructuraFormulario()
        End Function

        Public ReadOnly Property EdicionRowInfo As cRowEditandose_
            Get
                Return pEdicion
            End Get
        End Property

        ''' <summary>The id column of the rows.</summary>
        Public ReadOnly Property NombreIdColumn As String
            Get
                If CampoForm Is Nothing Then Return "id"
                Return CampoForm.NombreIdColumnSQLObtenerDatosParaColumnas
            End Get
        End Property

        ''' <summary>The rows selected in the table (Nothing: the table has no selection).</summary>
        Public Property Seleccionados As cSeleccionCampoFormulario

        ''' <summary>
        ''' Reads row aIdRegistro into the form that edits it.
        ''' </summary>
        Public Function LeerRegistro(ByVal aIdRegistro As String) As Boolean
            If DatoFormulario Is Nothing Then Return False
            If Not DatoFormulario.CargarDatosDelformularioXId(aIdRegistro) Then Return False
            pEdicion.IdRowEditandose = aIdRegistro
            pEdicion.EditandoUnRegistroNuevo = False
            Return True
        End Function

        ''' <summary>
        ''' Leaves no row in edition; with aLimpiarDatos the form is emptied too. aNuevo prepares
        ''' the edition of a new row.
        ''' </summary>
        Public Function LimpiarRegistro(ByVal aLimpiarDatos As Boolean, Optional ByVal aNuevo As Boolean = False) As Boolean
            pEdicion.Limpiar()
            pEdicion.EditandoUnRegistroNuevo = aNuevo
            If DatoFormulario Is Nothing Then Return False
            If aLimpiarDatos Then
                DatoFormulario.LimpiarDatosDelFormulario(True)
                DatoFormulario.IdRegistroDatos = String.Empty
            End If
            Return True
        End Function

        Public Sub LimpiarRegistroMovimiento()
            If DatoFormularioMovimiento Is Nothing Then Exit Sub
            DatoFormularioMovimiento.LimpiarDatosDelFormulario(True)
        End Sub

        ''' <summary>
        ''' Stores the form as a new row of the form's record. aHecho tells that something was
        ''' stored; aMensaje why not.
        ''' </summary>
        Public Function InsertarNuevoRegistro(ByVal aCampo As cCatalogProcesoCampo_Formulario, ByRef aHecho As Boolean, ByRef aMensaje As String) As Boolean
            Dim F As cCatalogFormulario = DatoFormulario
            If F Is Nothing Then
                aMensaje = MiCom.GetWord("¬No existe el formulario")
                Return False
            End If
            F.IdRegistroDatos = String.Empty
            If Not F.GuardarValoresDelFormulario_(String.Empty, aMensaje, True, False, False) Then Return False
            aHecho = True
            pEdicion.IdRowEditandose = F.IdRegistroDatos
            pEdicion.EditandoUnRegistroNuevo = False
            Return True
        End Function

        ''' <summary>
        ''' Stores an empty row (with the default values) of the form's record.
        ''' </summary>
        Public Function InsertarNuevoRegistroVacio(ByVal aCampo As cCatalogProcesoCampo_Formulario, ByRef aMensaje As String) As Boolean
            Dim F As cCatalogFormulario = DatoFormulario
            If F Is Nothing Then
                aMensaje = MiCom.GetWord("¬No existe el formulario")
                Return False
            End If
            F.LimpiarDatosDelFormulario(True)
            F.IdRegistroDatos = String.Empty
            If Not F.GuardarValoresDelFormulario_(String.Empty, aMensaje, False, False, False) Then Return False
            pEdicion.IdRowEditandose = F.IdRegistroDatos
            pEdicion.EditandoUnRegistroNuevo = False
            Return True
        End Function

        ''' <summary>
        ''' Stores the form in row aIdRegistro when it changed (or aTocado); aHecho tells that it
        ''' was stored.
        ''' </summary>
        Public Function ModificarRegistro(ByVal aCampo As cCatalogProcesoCampo_Formulario, ByVal aIdRegistro As String, ByVal aTocado As Boolean, ByRef aHecho As Boolean, ByRef aMensaje As String) As Boolean
            Dim F As cCatalogFormulario = DatoFormulario
            If F Is Nothing Then
                aMensaje = MiCom.GetWord("¬No existe el formulario")
                Return False
            End If
            If Not aTocado AndAlso Not F.check_HaCambiado Then Return True
            F.IdRegistroDatos = aIdRegistro
            If Not F.GuardarValoresDelFormulario_(aIdRegistro, aMensaje, True, False, False) Then Return False
            aHecho = True
            Return True
        End Function

        ''' <summary>
        ''' Stores the form that moved a card, in row aIdRegistro.
        ''' </summary>
        Public Function ModificarRegistroMovimiento(ByVal aIdRegistro As String, ByVal aTocado As Boolean, ByRef aMensaje As String) As Boolean
            Dim F As cCatalogFormulario = DatoFormularioMovimiento
            If F Is Nothing Then Return True
            If Not aTocado AndAlso Not F.check_HaCambiado Then Return True
            F.IdRegistroDatos = aIdRegistro
            Return F.GuardarValoresDelFormulario_(aIdRegistro, aMensaje, True, False, False)
        End Function

        ''' <summary>
        ''' The statement that selects row aIdRegistro or not ([@PGSCte!VALOR], true or false)
        ''' in the selection column of the rows (property columnaseleccion of the field), which
        ''' ajxtool.SeleccionaEnBD runs: with aMultiple only that row changes; otherwise (one row
        ''' selected at most) the other rows of the parent are unselected, and with no row all are.
        ''' The row's and the parent's ids go in as numbers.
        ''' </summary>
        Public Function SQLSeleccion2(ByVal aIdRegistro As String, ByVal aMultiple As Boolean) As String
            Dim F As cCatalogFormulario = DatoFormularioParaColumnas
            If F Is Nothing OrElse CampoForm Is Nothing Then Return String.Empty
            Dim Columna As String = CampoForm.PropiedadesAvanzadas.ItemValueSTR("columnaseleccion", String.Empty)
            If cUtilCadena.IsNull(Columna) Then Return String.Empty
            Dim Numero As Func(Of String, String) = Function(S) If(cUtilCadena.IsNull(S), String.Empty, CLng(S).ToString)
            Dim Fila As String = "CAST(" & NombreIdColumn & " AS text) = '" & Numero(aIdRegistro) & "'"
            Dim Valor As String = cUtilSustituirVariables.MARCA_CONSTANTE & "VALOR]"
            If Not aMultiple Then Valor = If(cUtilCadena.IsNull(aIdRegistro), "false", "(" & Fila & " AND " & Valor & ")")
            Dim Condiciones As New List(Of String)
            Dim Padre As String = CampoForm.NombreCampoPadreId
            If Not cUtilCadena.IsNull(Padre) Then Condiciones.Add("CAST(" & Padre & " AS text) = '" & Numero(IdRegistroDatos) & "'")
            If aMultiple Then Condiciones.Add(Fila)
            Dim SQL As String = "UPDATE " & F.TablaDatos & " SET " & Columna & " = " & Valor
            If Condiciones.Count > 0 Then SQL &= " WHERE " & String.Join(" AND ", Condiciones)
            Return SQL
        End Function

    End Class

End Namespace
