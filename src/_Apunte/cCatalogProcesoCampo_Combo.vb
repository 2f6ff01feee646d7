Imports System.Data
Imports System.Web.UI.HtmlControls

Namespace _Apunte

    ''' <summary>
    ''' A combo field: its options come from its data type. A combo may depend on a parent combo:
    ''' another field of the form (catalog column campopadre) or, when its data type has a parent
    ''' data type, a parent combo made from that type (which holds no value of its own: its value
    ''' is the parent option of the child's value).
    ''' </summary>
    Public Class cCatalogProcesoCampo_Combo
        Inherits cCatalogProcesoCampo

        Protected pCampoPadre As cCatalogProcesoCampo_Combo = Nothing
        Protected pCampoPadreLeido As Boolean = False
        Protected pCampoHijo As cCatalogProcesoCampo_Combo = Nothing
        Protected pTipoVirtual As cCatalogFormularioTipoDatos = Nothing

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' The parent combo a dependent combo shows before it, made from the parent data type of
        ''' aHijo; it has no column.
        ''' </summary>
        Private Shared Function CrearPadreVirtual(ByVal aHijo As cCatalogProcesoCampo_Combo, ByVal aTipoPadre As cCatalogFormularioTipoDatos) As cCatalogProcesoCampo_Combo
            Dim P As New cCatalogProcesoCampo_Combo(aHijo.MiCom)
            P.pFormulario = aHijo.pFormulario
            P.pId = aHijo.pId & "_P"
            P.pNombre = aHijo.Nombre & "__padre"
            P.pTitulo = aTipoPadre.Nombre
            P.pColumnName = String.Empty
            P.pIdTipoDatos = aTipoPadre.Id
            P.pTipoVirtual = aTipoPadre
            P.pTipoCampoId = eTipoCampo.Combo
            P.pFila = aHijo.pFila
            P.pBloqueContenedor = aHijo.pBloqueContenedor
            P.pSoloLectura = aHijo.pSoloLectura
            P.pCampoHijo = aHijo
            Return P
        End Function

        Public Overrides Function Tipo(Optional ByVal aRecargar As Boolean = False) As cCatalogFormularioTipoDatos
            If pTipoVirtual IsNot Nothing Then Return pTipoVirtual
            Return MyBase.Tipo(aRecargar)
        End Function

        ''' <summary>
        ''' The parent combo: the field named in column campopadre, else one made from the parent
        ''' data type, else Nothing.
        ''' </summary>
        Public Overrides ReadOnly Property CampoPadre As cCatalogProcesoCampo
            Get
                If Not pCampoPadreLeido Then
                    pCampoPadreLeido = True
                    Dim NombrePadre As String = If(pTipoVirtual Is Nothing, Texto(pFila, "campopadre"), String.Empty)
                    If Not cUtilCadena.IsNull(NombrePadre) AndAlso pFormulario IsNot Nothing AndAlso pFormulario.CamposFormulario.Contains(NombrePadre) Then
                        pCampoPadre = TryCast(pFormulario.CamposFormulario(NombrePadre), cCatalogProcesoCampo_Combo)
                        If pCampoPadre IsNot Nothing Then pCampoPadre.pCampoHijo = Me
                    Else
                        Dim T As cCatalogFormularioTipoDatos = Tipo(False)
                        If T IsNot Nothing AndAlso Not cUtilCadena.IsNull(T.IdTipoDatosPadre) AndAlso pFormulario IsNot Nothing Then
                            Dim TP As cCatalogFormularioTipoDatos = pFormulario.TipoDatosXId(T.IdTipoDatosPadre, False)
                            If TP IsNot Nothing Then pCampoPadre = CrearPadreVirtual(Me, TP)
                        End If
                    End If
                End If
                Return pCampoPadre
            End Get
        End Property

        ''' <summary>
        ''' The combo that depends on this one (Nothing when none does).
        ''' </summary>
        Public ReadOnly Property CampoHijo As cCatalogProcesoCampo_Combo
            Get
                If pCampoHijo Is Nothing AndAlso pFormulario IsNot Nothing AndAlso pTipoVirtual Is Nothing Then
                    For Each C As cCatalogProcesoCampo In pFormulario.CamposFormulario
                        If C IsNot Me AndAlso TypeOf C Is cCatalogProcesoCampo_Combo AndAlso CType(C, cCatalogProcesoCampo_Combo).CampoPadre Is Me Then
                            pCampoHijo = CType(C, cCatalogProcesoCampo_Combo)
                            Exit For
                        End If
                    Next
                End If
                Return pCampoHijo
            End Get
        End Property

        ''' <summary>
        ''' This combo or one of its parents, by name (the parents made from data types are
        ''' named "child__padre").
        ''' </summary>
        Public Function Find_CampoPadreXNombre(ByVal aNombre As String) As cCatalogProcesoCampo
            Dim C As cCatalogProcesoCampo_Combo = Me
            Do While C IsNot Nothing
                If String.Equals(C.Nombre, aNombre, StringComparison.OrdinalIgnoreCase) Then Return C
                C = TryCast(C.CampoPadre, cCatalogProcesoCampo_Combo)
            Loop
            Return Nothing
        End Function

        ''' <summary>
        ''' The user may add options (the data type allows it and the field is editable).
        ''' </summary>
        Public ReadOnly Property PermitirAltas As Boolean
            Get
                Dim T As cCatalogFormularioTipoDatos = Tipo(False)
                Return T IsNot Nothing AndAlso T.PermitirAltas AndAlso Not Sololectura_
            End Get
        End Property

        ''' <summary>
        ''' The options the combo lists (a new collection the caller may change). A dependent
        ''' combo lists those under the parent option of its value (with no value, those under its
        ''' parent field's value; with neither, all).
        ''' </summary>
        Public Function GetItems(ByVal aRefrescar As Boolean) As Collection
            Dim T As cCatalogFormularioTipoDatos = Tipo(False)
            If T Is Nothing Then Return New Collection
            Dim Todos As Collection = T.ComboItems(aRefrescar)
            If CampoPadre Is Nothing OrElse pDatoProceso Is Nothing Then Return Todos
            If Not cUtilCadena.IsNull(pDatoProceso.ObjValor) Then Return T.ObtenerComboItemsXValor(pDatoProceso.ObjValor.ToString)
            Dim DatoPadre As cDatoProceso = CampoPadre.MiDatoProceso
            If DatoPadre IsNot Nothing AndAlso Not cUtilCadena.IsNull(DatoPadre.ObjValor) Then Return T.ObtenerComboItemsXValorPadre(DatoPadre.ObjValor.ToString, pFormulario)
            Return Todos
        End Function

        ''' <summary>
        ''' The options whose text contains what the user typed (at most 50).
        ''' </summary>
        Public Overrides Function GetAutocompleteValues(ByVal aQuery As String) As List(Of _Comunes.cAutocomplete_Item)
            Dim Res As New List(Of _Comunes.cAutocomplete_Item)
            Dim T As cCatalogFormularioTipoDatos = Tipo(False)
            If T Is Nothing Then Return Res
            Dim Q As String = cUtilCadena.NormalizarCadenaParaComparaciones(If(aQuery, String.Empty))
            For Each I As cCatalogItem In T.pComboItems
                Dim Texto As String = cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, I.NombreFinal)
                If Q <> String.Empty AndAlso Not cUtilCadena.NormalizarCadenaParaComparaciones(Texto).Contains(Q) Then Continue For
                Dim A As New _Comunes.cAutocomplete_Item
                A.value = I.Clave
                A.label = Texto
                A.active = True
                Res.Add(A)
                If Res.Count >= 50 Then Exit For
            Next
            Return Res
        End Function

        ''' <summary>
        ''' For a dependent combo whose parent took value aValorPadre: the HTML of its new list of
        ''' options (0), the value it keeps (1: the current one if it is still an option, else
        ''' the only option, else empty) and the client id of that option's list item (2).
        ''' </summary>
        Public Function AUXListItems_DDPorIdPadre(ByVal aValorPadre As String, ByVal aValorActual As String) As String()
            Dim Res(2) As String
            Dim T As cCatalogFormularioTipoDatos = Tipo(False)
            If T Is Nothing Then Return Res
            Dim Items As Collection = If(cUtilCadena.IsNull(aValorPadre), New Collection, T.ObtenerComboItemsXValorPadre(aValorPadre, pFormulario))
            Dim Valor As String = String.Empty
            If Not cUtilCadena.IsNull(aValorActual) AndAlso Items.Contains(aValorActual) Then
                Valor = aValorActual
            ElseIf Items.Count = 1 Then
                Valor = CType(Items(1), cCatalogItem).Clave
            End If
            Dim Unico As String = If(cUtilCadena.IsNull(AjaxJSInfoNombreControl), Nombre, AjaxJSInfoNombreControl)
            Dim Ul As New HtmlGenericControl("ul")
            T.CargarComboHTML(Items, Ul, Unico, Valor)
            Dim Html As New Text.StringBuilder
            Using W As New IO.StringWriter(Html)
                Using HW As New System.Web.UI.HtmlTextWriter(W)
                    For Each C As System.Web.UI.Control In Ul.Controls
                        C.RenderControl(HW)
                    Next
                End Using
            End Using
            Res(0) = Html.ToString
            Res(1) = Valor
            ' The page's script looks the item up as $('#' + Res(2) + ' a'), so with no value it gets
            ' an id no item has rather than an empty one.
            Res(2) = "LI_" & Unico & "_" & cCatalogFormularioTipoDatos.LimpiarId(Valor)
            Return Res
        End Function

    End Class

End Namespace
