' Keeps, per session, which tabs of each form control are open, so a form can show the same tabs
' again on later requests. All members share one Collection stored under a fixed session key and
' keyed by control name. Its values are cInfoTabVisibleParaControlFormulario_Item records that tie
' a record Id to a list of tab numbers. Writers remove an existing entry before adding one.
' Readers return a stored entry only when its Id matches the record the form now shows, and
' otherwise fall back to the default from pGetFListaTabsSiNoExiste.
Imports _Apunte
Imports _Comunes

<Serializable()> _
Public Class cInfoTabsVisiblesParaControlFormulario
    ''' <summary>
    ''' Lowercases, trims and turns dots into underscores; for example " Sales.Form " becomes
    ''' "sales_form".
    ''' </summary>
    Private Shared Function NormalizeNBForm(ByVal nbForm As String) As String
        Return nbForm.ToLower.Trim.Replace(".", "_")
    End Function

    Public Shared Sub AddFtab(ByRef ControlFormulario As cControlFormulario _
                            , ByRef Pagina As System.Web.UI.Page _
                            , ByVal NTabVisible As Integer)
        pAddFtab(ControlFormulario, Pagina, NTabVisible, True)
    End Sub


    ''' <summary>
    ''' Same storage as AddFtab, but it returns the stored item. The session collection keeps the
    ''' same item, so tabs the caller adds to it later are seen there.
    ''' </summary>
    Public Shared Function AddFtab_ACx(ByRef ControlFormulario As cControlFormulario _
                           , ByRef Pagina As System.Web.UI.Page _
                           , ByVal NTabVisible As Integer) As cInfoTabVisibleParaControlFormulario_Item
        AddFtab_ACx = pAddFtab(ControlFormulario, Pagina, NTabVisible, False)
    End Function
    ''' <summary>
    ''' Always builds a fresh item tied to the form's current record Id, so tabs stored earlier for
    ''' the control are dropped, not merged. Returns Nothing when an argument is missing or when an
    ''' exception is logged and alerted.
    ''' </summary>
    Protected Shared Function pAddFtab(ByRef ControlFormulario As cControlFormulario _
                                , ByRef Pagina As System.Web.UI.Page _
                                , ByVal NTabVisible As Integer _
                                , ByVal Reemplazar As Boolean) As cInfoTabVisibleParaControlFormulario_Item
        If ControlFormulario Is Nothing Or Pagina Is Nothing Then Return Nothing
        Try
            Dim ListaTabs As Collection = Pagina.Session("INFORMACION_DE_TABS_VISIBLES_EN_FORMULARIOS")
            If ListaTabs Is Nothing Then
                ListaTabs = New Collection
                Pagina.Session("INFORMACION_DE_TABS_VISIBLES_EN_FORMULARIOS") = ListaTabs
            End If
            ' Removal comes first because adding an existing key to a Collection throws.
            If ListaTabs.Contains(ControlFormulario.NombreControl) Then
                ListaTabs.Remove(ControlFormulario.NombreControl)
            End If
            Dim DatosorFtab = New cInfoTabVisibleParaControlFormulario_Item
            DatosorFtab.Id = ControlFormulario.pFormulario.IdRegistroDatos
            If Reemplazar Then
                DatosorFtab.Ntab = NTabVisible
            Else
                DatosorFtab.Add(NTabVisible)
            End If
            ListaTabs.Add(DatosorFtab _
                    , ControlFormulario.NombreControl _
                    )
            Return DatosorFtab
        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Pagina _
                                   , ex _
                                   , ControlFormulario.MiCom _
                                   , "Add[" & ControlFormulario.NombreFormulario & "]" _
                                   , Pagina _
                                   , "MyBody")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Stores a ready-made item under the given name and replaces any earlier entry; the item's own
    ''' Id is kept as it is.
    ''' </summary>
    Public Shared Sub AddFtabItem(ByRef aCom As _Apunte.cComunArea _
                                , ByRef Pagina As System.Web.UI.Page _
                                , ByVal NombreControlFormulario As String _
                                , ByVal IdActualControlFormulario As String _
                                , ByVal it As cInfoTabVisibleParaControlFormulario_Item)
        Dim ListaTabs As Collection = Pagina.Session("INFORMACION_DE_TABS_VISIBLES_EN_FORMULARIOS")
        If ListaTabs Is Nothing Then
            ListaTabs = New Collection
            Pagina.Session("INFORMACION_DE_TABS_VISIBLES_EN_FORMULARIOS") = ListaTabs
        End If
        If ListaTabs.Contains(NombreControlFormulario) Then
            ListaTabs.Remove(NombreControlFormulario)
        End If
        ListaTabs.Add(it _
                , NombreControlFormulario _
                )
    End Sub
    ''' <summary>
    ''' Sets the first tab through AddFtabXNombre without marking it as user-changed. The collection
    ''' is written back because AddFtabXNombre creates one when the session had none. With an empty
    ''' name it returns before creating one, so nothing is stored.
    ''' </summary>
    Public Shared Sub AddFtabNTab(ByRef aCom As _Apunte.cComunArea _
                              , ByRef Pagina As System.Web.UI.Page _
                              , ByVal NombreControlFormulario As String _
                              , ByVal IdActualControlFormulario As String _
                              , ByVal Ntab As Integer _
                              , ByRef MensajeError As String)
        Dim FichasVisibles As Collection = Pagina.Session("INFORMACION_DE_TABS_VISIBLES_EN_FORMULARIOS")
        AddFtabXNombre(aCom, NombreControlFormulario, IdActualControlFormulario, Ntab, FichasVisibles, False, MensajeError)
        If FichasVisibles IsNot Nothing Then Pagina.Session("INFORMACION_DE_TABS_VISIBLES_EN_FORMULARIOS") = FichasVisibles
    End Sub
    ''' <summary>
    ''' Returns the stored item when it belongs to the record now shown. A stored item for another
    ''' record is removed and the default is built instead. The default is not saved, so it is
    ''' rebuilt on each call until a writer stores an entry.
    ''' </summary>
    Public Shared Function GetFListaTabs(ByVal ControlFormulario As cControlFormulario _
                                        , ByVal Pagina As System.Web.UI.Page _
                                        , ByVal aCom As _Apunte.cComunArea _
                                        , ByVal EstiloDelFormulario As _Apunte.cCatalogFormulario.eEstiloTabs) As cInfoTabVisibleParaControlFormulario_Item
        If ControlFormulario Is Nothing Or Pagina Is Nothing Then Return pGetFListaTabsSiNoExiste(ControlFormulario, aCom, EstiloDelFormulario)
        Try
            Dim ListaTabs As Collection
            ListaTabs = Pagina.Session("INFORMACION_DE_TABS_VISIBLES_EN_FORMULARIOS")
            If ListaTabs Is Nothing Then Return pGetFListaTabsSiNoExiste(ControlFormulario, aCom, EstiloDelFormulario)
            If ListaTabs.Contains(ControlFormulario.NombreControl) Then
                Dim DatosorFtab As cInfoTabVisibleParaControlFormulario_Item = ListaTabs.Item(ControlFormulario.NombreControl)
                ' For example, an item saved for record 12 is dropped once the form shows record
                ' 13.
                If DatosorFtab.Id = ControlFormulario.pFormulario.IdRegistroDatos Then
                    Return DatosorFtab
                Else
                    ListaTabs.Remove(ControlFormulario.NombreControl)
                End If
            End If
            Return pGetFListaTabsSiNoExiste(ControlFormulario, aCom, EstiloDelFormulario)
        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Pagina _
                                   , ex _
                                   , ControlFormulario.MiCom _
                                   , "Add[" & ControlFormulario.NombreFormulario & "]" _
                                   , Pagina _
                                   , "MyBody")
            Return pGetFListaTabsSiNoExiste(ControlFormulario, aCom, EstiloDelFormulario)
        End Try
    End Function

    ''' <summary>
    ''' Tab 0 is listed unless the form uses accordion style and the named setting is off; in that
    ''' case no tab is listed. Id is set only when the control has a form.
    ''' </summary>
    Protected Shared Function pGetFListaTabsSiNoExiste(ByVal ControlFormulario As cControlFormulario, ByVal aCom As _Apunte.cComunArea, ByVal EstiloDelFormulario As _Apunte.cCatalogFormulario.eEstiloTabs) As cInfoTabVisibleParaControlFormulario_Item
        Dim DatosorFtab As New cInfoTabVisibleParaControlFormulario_Item
        If aCom.Habilitado("CONFIG_CAMPOFORMULARIO_ACORDEONDEPLEGARXDEFECTO") Or EstiloDelFormulario <> cCatalogFormulario.eEstiloTabs.Acordeon Then
            DatosorFtab.Add(0)
        End If
        If ControlFormulario.pFormulario IsNot Nothing Then
            DatosorFtab.Id = ControlFormulario.pFormulario.IdRegistroDatos
        End If
        Return DatosorFtab
    End Function
    ''' <summary>
    ''' Works on the collection passed by reference and creates it when Nothing. An entry with the
    ''' same Id is reused and only its first tab is replaced, e.g. {2, 4} with NTabVisible 5 becomes
    ''' {5, 4}. For another Id, or when there is no entry, a new item holding {5} is made. The
    ''' user-changed flag can be turned on here but never off. Errors go to MensajeError and the log
    ''' instead of being thrown.
    ''' </summary>
    Public Shared Sub AddFtabXNombre(ByRef aCom As _Apunte.cComunArea _
                               , ByVal NombreControlFormulario As String _
                               , ByVal IdActualControlFormulario As String _
                               , ByVal NTabVisible As Integer _
                               , ByRef ColeccionDeFormularios As Collection _
                               , ByVal ModificadoXElUsuario As Boolean _
                               , ByRef MensajeError As String)
        ' Cleared first so callers can test for an empty message after any call, including the
        ' early return on an empty name.
        MensajeError = ""
        If cUtilCadena.IsNull(NombreControlFormulario) Then Return
        Try
            If ColeccionDeFormularios Is Nothing Then ColeccionDeFormularios = New Collection
            Dim DatosorFtab As cInfoTabVisibleParaControlFormulario_Item = Nothing
            If ColeccionDeFormularios.Contains(NombreControlFormulario) Then
                DatosorFtab = ColeccionDeFormularios.Item(NombreControlFormulario)
                If DatosorFtab.Id <> IdActualControlFormulario Then
                    DatosorFtab = New cInfoTabVisibleParaControlFormulario_Item
                End If
            Else
                DatosorFtab = New cInfoTabVisibleParaControlFormulario_Item
            End If
            DatosorFtab.Id = IdActualControlFormulario
            DatosorFtab.Ntab = NTabVisible
            If Not DatosorFtab.ModificadoXElUsuario Then DatosorFtab.ModificadoXElUsuario = ModificadoXElUsuario

            If ColeccionDeFormularios.Contains(NombreControlFormulario) Then
                ColeccionDeFormularios.Remove(NombreControlFormulario)
            End If
            ColeccionDeFormularios.Add(DatosorFtab _
                                   , NombreControlFormulario _
                                   )
        Catch ex As Exception
            MensajeError = ex.Message
            Call cUtilMisc.LogError(aCom, MensajeError)
        End Try
    End Sub
    ''' <summary>
    ''' For an entry with the same Id, toggles the tab: {0, 2} with 2 gives {0}, and with 3 gives
    ''' {0, 2, 3}. The item is then marked as user-changed whatever flag was passed, and it is
    ''' changed in place so no re-add is needed. With no entry, or with an entry for another record,
    ''' the call falls back to AddFtabXNombre with the given flag.
    ''' </summary>
    Public Shared Sub AddFtabXNombreMultiple(ByRef aCom As _Apunte.cComunArea _
                            , ByVal NombreControlFormulario As String _
                            , ByVal IdActualControlFormulario As String _
                            , ByVal NTabVisible As Integer _
                            , ByRef ColeccionDeFormularios As Collection _
                            , ByVal ModificadoXElUsuario As Boolean _
                            , ByRef MensajeError As String)
        MensajeError = ""
        If cUtilCadena.IsNull(NombreControlFormulario) Then Return
        Try
            If ColeccionDeFormularios Is Nothing Then ColeccionDeFormularios = New Collection
            If ColeccionDeFormularios.Contains(NombreControlFormulario) Then
                Dim DatosorFtab As cInfoTabVisibleParaControlFormulario_Item _
                    = ColeccionDeFormularios.Item(NombreControlFormulario)
                If DatosorFtab.Id = IdActualControlFormulario Then
                    If DatosorFtab.Contains(NTabVisible) Then
                        DatosorFtab.Remove(NTabVisible)
                    Else
                        DatosorFtab.Add(NTabVisible)
                    End If
                    DatosorFtab.ModificadoXElUsuario = True
                    Exit Sub
                End If
            End If
            'Si no existe directamente llamar a la funcion que no toca MODIFICADO X ELl usuario
            Call AddFtabXNombre(aCom, NombreControlFormulario, IdActualControlFormulario, NTabVisible, ColeccionDeFormularios, ModificadoXElUsuario, MensajeError)
        Catch ex As Exception
            MensajeError = ex.Message
            Call cUtilMisc.LogError(aCom, MensajeError)
        End Try
    End Sub
    ''' <summary>
    ''' Forgets the stored tabs for the control, so the next GetFListaTabs builds the default again.
    ''' </summary>
    Public Shared Sub RemoveTab(ByRef ControlFormulario As cControlFormulario _
                            , ByRef Pagina As System.Web.UI.Page)
        If ControlFormulario Is Nothing Or Pagina Is Nothing Then Exit Sub
        Try
            Dim ListaTabs As Collection
            ListaTabs = Pagina.Session("INFORMACION_DE_TABS_VISIBLES_EN_FORMULARIOS")
            If ListaTabs Is Nothing Then Exit Sub
            If ListaTabs.Contains(ControlFormulario.NombreControl) Then
                ListaTabs.Remove(ControlFormulario.NombreControl)
            End If
        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Pagina _
                                   , ex _
                                   , ControlFormulario.MiCom _
                                   , "Add[" & ControlFormulario.NombreFormulario & "]" _
                                   , Pagina _
                                   , "MyBody")
        End Try
    End Sub
    ''' <summary>
    ''' Holds the tabs of one control for one record as zero-based numbers. Add and Remove keep each
    ''' number at most once, and Ntab views the first element.
    ''' </summary>
    <Serializable()> _
    Public Class cInfoTabVisibleParaControlFormulario_Item
        Public Id As String = ""
        Public Formname As String = ""
        Public Ntabs As New ArrayList
        Public ModificadoXElUsuario As Boolean = False
        ''' <summary>
        ''' An empty list reads as tab 0. Setting a value on an empty list appends it; otherwise
        ''' only the first entry is overwritten and the rest are kept.
        ''' </summary>
        Public Property Ntab() As Integer
            Get
                If Ntabs.Count = 0 Then Return 0
                Return Ntabs.Item(0)
            End Get
            Set(ByVal Value As Integer)
                If Ntabs.Count = 0 Then
                    Ntabs.Add(Value)
                Else
                    Ntabs(0) = Value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Moves the tab to the end, adding it if absent; e.g. {1, 3} with 1 becomes {3, 1}.
        ''' </summary>
        Public Sub AddNtabMultiple(ByVal aNtab As Integer)
            If Ntabs.Contains(aNtab) Then
                Ntabs.Remove(aNtab)
            End If
            Ntabs.Add(aNtab)
        End Sub
        ''' <summary>
        ''' Toggles a single open tab: picking the current one stores -1, which matches no tab, and
        ''' any other value replaces it. Because an empty list reads as 0, passing 0 on an empty
        ''' list stores -1.
        ''' </summary>
        Public Sub AddNtabUnico(ByVal aNtab As Integer)
            If Ntab = aNtab Then
                Ntab = -1
            Else
                Ntab = aNtab
            End If
        End Sub
        ''' <summary>
        ''' Default indexer, so item(3) is True when tab 3 is listed.
        ''' </summary>
        Default Public ReadOnly Property Contains(ByVal aNtab As Integer) As Boolean
            Get
                Return Ntabs.Contains(aNtab)
            End Get
        End Property
        Public ReadOnly Property IsNull() As Boolean
            Get
                Return (Ntabs.Count <= 0)
            End Get
        End Property
        Public Sub Add(ByVal aNtab As Integer)
            If Not Ntabs.Contains(aNtab) Then Ntabs.Add(aNtab)
        End Sub
        Public Sub Remove(ByVal aNtab As Integer)
            If Ntabs.Contains(aNtab) Then Ntabs.Remove(aNtab)
        End Sub
        Public Sub Clear()
            Ntabs.Clear()
        End Sub
        ''' <summary>
        ''' Lists the tabs one-based in list order; e.g. {0, 2} gives "[1][3]".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim Str As String = ""
            Dim mNtab As Integer
            For Each mNtab In Ntabs
                Str = Str & "[" & (mNtab + 1).ToString & "]"
            Next
            Return Str
        End Function
    End Class
End Class
