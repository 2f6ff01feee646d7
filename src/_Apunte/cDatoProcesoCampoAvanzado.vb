Imports _Comunes

Namespace _Apunte

    ''' <summary>
    ''' The value of an advanced field: the id of a related record (ObjValor), edited in the
    ''' field's own form (property "formulario" of the field, DatoFormulario), whose record the
    ''' field shows as a summary (ToString: the text of the form's fields).
    ''' </summary>
    Public Class cDatoProcesoCampoAvanzado
        Inherits cDatoProceso

        Private pFormulario As cCatalogFormulario

        Public Sub New()
        End Sub

        Public Sub New(ByVal aCom As cComunArea, ByVal aCampo As cCatalogProcesoCampo)
            MyBase.New(aCom, aCampo)
        End Sub

        ''' <summary>Whether the field has no value.</summary>
        Public ReadOnly Property IsNull As Boolean
            Get
                Return SinValor()
            End Get
        End Property

        ''' <summary>
        ''' The form that edits the related record (read once).
        ''' </summary>
        Public ReadOnly Property DatoFormulario As cCatalogFormulario
            Get
                If pFormulario Is Nothing AndAlso pCampo IsNot Nothing Then
                    Dim Nombre As String = pCampo.PropiedadesAvanzadas.ItemValueSTR("formulario")
                    If Not cUtilCadena.IsNull(Nombre) Then
                        Dim F As New cCatalogFormulario(MiCom)
                        If F.LoadXNombre(Nombre, Me, True, False) Then pFormulario = F
                    End If
                End If
                Return pFormulario
            End Get
        End Property

        ''' <summary>
        ''' The related record: the field's value (empty while there is none).
        ''' </summary>
        Public Property DatoFormulario_IdRegistroDatos As String
            Get
                If IsNull Then Return String.Empty
                Return ObjValor.ToString
            End Get
            Set(ByVal value As String)
                ObjValor = If(cUtilCadena.IsNull(value), Nothing, value)
            End Set
        End Property

        ''' <summary>
        ''' Reads the related record into the form (a new one when there is none).
        ''' </summary>
        Public Sub CargarDatosDelCampoAvanzado()
            If DatoFormulario Is Nothing Then Exit Sub
            If DatoFormulario_IdRegistroDatos = String.Empty Then
                DatoFormulario.LimpiarDatosDelFormulario(True)
            Else
                DatoFormulario.CargarDatosDelformularioXId(DatoFormulario_IdRegistroDatos)
            End If
        End Sub

        Public Function LeerRegistro() As Boolean
            If DatoFormulario Is Nothing Then Return False
            If DatoFormulario_IdRegistroDatos = String.Empty Then Return DatoFormulario.LimpiarDatosDelFormulario(True)
            Return DatoFormulario.CargarDatosDelformularioXId(DatoFormulario_IdRegistroDatos)
        End Function

        Public Sub LimpiarRegistro(ByVal aLimpiarDatos As Boolean)
            If DatoFormulario Is Nothing Then Exit Sub
            DatoFormulario.LimpiarDatosDelFormulario(aLimpiarDatos)
        End Sub

        ''' <summary>
        ''' Stores the form as a new related record, which becomes the field's value.
        ''' </summary>
        Public Function InsertarNuevoRegistro(ByRef aMensaje As String) As Boolean
            Dim F As cCatalogFormulario = DatoFormulario
            If F Is Nothing Then
                aMensaje = MiCom.GetWord("¬No existe el formulario")
                Return False
            End If
            F.IdRegistroDatos = String.Empty
            If Not F.GuardarValoresDelFormulario_(String.Empty, aMensaje, True, False, False) Then Return False
            DatoFormulario_IdRegistroDatos = F.IdRegistroDatos
            Return True
        End Function

        ''' <summary>
        ''' Stores the form in related record aIdRegistro when it changed (or aTocado).
        ''' </summary>
        Public Function ModificarRegistro(ByVal aIdRegistro As String, ByVal aTocado As Boolean, ByRef aMensaje As String) As Boolean
            Dim F As cCatalogFormulario = DatoFormulario
            If F Is Nothing Then
                aMensaje = MiCom.GetWord("¬No existe el formulario")
                Return False
            End If
            If Not aTocado AndAlso Not F.check_HaCambiado Then Return True
            F.IdRegistroDatos = aIdRegistro
            Return F.GuardarValoresDelFormulario_(aIdRegistro, aMensaje, True, False, False)
        End Function

        ''' <summary>
        ''' The summary of the related record: the values of its form's fields, joined by " - ".
        ''' </summary>
        Public Overrides Function ToString() As String
            If IsNull OrElse DatoFormulario Is Nothing Then Return String.Empty
            Dim Partes As New List(Of String)
            Dim Datos As Collection = DatoFormulario.DatosFormulario
            If Datos IsNot Nothing Then
                For Each D As cDatoProceso In Datos
                    Dim T As String = D.ToString
                    If T <> String.Empty Then Partes.Add(T)
                Next
            End If
            Return String.Join(" - ", Partes)
        End Function

    End Class

End Namespace
