' Turns the action produced by a design-element calculation into a relative page URL.
' CalculoElementodisenoResultado2Url chooses a page by the action's function type and builds its
' query from the action's parameters, handing form opening to
' CalculoElementodisenoResultado2Url_OpenForm. CalculoElementodisenoResultado2Campoform2Excel is a
' standalone variant of the Excel branch. An empty string signals that no URL could be built,
' whether because the action is missing, its required parameters are absent, or its type has no
' case here.
Imports _Apunte
Imports _Comunes

Public Class cUtil_ElemtForm

    ''' <summary>
    ''' A case that cannot build a URL leaves the Select without returning, so control reaches the
    ''' final empty-string return.
    ''' </summary>
    Public Shared Function CalculoElementodisenoResultado2Url(ByVal FuncionCalculo As cAccionResultadoCalculo) As String
        If FuncionCalculo Is Nothing Then Return String.Empty

        Select Case FuncionCalculo.TiPoFuncion
            Case cAccionResultadoCalculo.eTipoFuncion.AbrirFormulario
                Return CalculoElementodisenoResultado2Url_OpenForm(FuncionCalculo)

            Case cAccionResultadoCalculo.eTipoFuncion.URL
                ' The URL type treats its first parameter as a complete address, trimmed.
                If FuncionCalculo.Parametros IsNot Nothing Then
                    Return FuncionCalculo.Parametros(0).Trim()
                End If

            Case cAccionResultadoCalculo.eTipoFuncion.Macro
                If FuncionCalculo.Macro IsNot Nothing Then
                    ' Workflow-process macros also carry the process in TP. Every other macro type
                    ' goes in TA as its numeric value, and both forms include the macro ID.
                    Select Case FuncionCalculo.Macro.Tipo
                        Case eCatalogAgenda.ProcesoWF
                            Return "./WFProceso.aspx?Id=0&TA=" & CStr(eCatalogAgenda.ProcesoWF) & "&TP=" & FuncionCalculo.Macro.WF_Proceso & "&macro=" & FuncionCalculo.Macro.Id
                        Case Else
                            Return "./WFProceso.aspx?Id=0&TA=" & CStr(FuncionCalculo.Macro.Tipo) & "&macro=" & FuncionCalculo.Macro.Id
                    End Select
                End If

            ' Parametro(0) names the process, and Parametros entries from the third onward are
            ' appended raw as query pairs, skipping the second. For example, Parametro(0) P7 with
            ' four entries whose third and fourth are a=1 and b=2 gives
            ' ./WFProceso.aspx?id=P7&a=1&b=2. A blank Parametro(0) falls through to the empty
            ' result.
            Case cAccionResultadoCalculo.eTipoFuncion.AbrirProceso
                Dim UrlProceso As String
                Dim Indice As Integer
                If FuncionCalculo.Parametro(0) IsNot Nothing Then
                    UrlProceso = ""
                    If FuncionCalculo.Parametro(0).Trim() <> "" Then
                        UrlProceso = "./WFProceso.aspx?id=" & FuncionCalculo.Parametro(0)
                        For Indice = 3 To FuncionCalculo.Parametros.Length
                            UrlProceso = UrlProceso & "&" & FuncionCalculo.Parametros(Indice - 1)
                        Next
                        Return UrlProceso
                    End If
                End If

            ' The report page is returned with an empty info value, whatever the parameters.
            Case cAccionResultadoCalculo.eTipoFuncion.Informe
                Return "./xls/WFReport.aspx?info="

            Case cAccionResultadoCalculo.eTipoFuncion.PrimerVistazoCarpeta
                Dim UrlCarpeta As String
                If FuncionCalculo.Parametro(0) IsNot Nothing Then
                    UrlCarpeta = "./WFPrimervistazoForm.aspx?folder=" & FuncionCalculo.Parametro(0)
                    ' The id is added only when a second, non-empty parameter exists.
                    If FuncionCalculo.Parametros.Length >= 2 AndAlso Not cUtilCadena.IsNull(FuncionCalculo.Parametros(1)) Then
                        UrlCarpeta = UrlCarpeta & "&id=" & FuncionCalculo.Parametros(1)
                    End If
                    Return UrlCarpeta
                End If

            Case cAccionResultadoCalculo.eTipoFuncion.PrimerVistazoAtributo
                Dim UrlAtributo As String
                Dim IdRepositorio As String
                If FuncionCalculo.Parametro(0) IsNot Nothing Then
                    UrlAtributo = "./WFPrimervistazoForm.aspx?attribute=" & FuncionCalculo.Parametro(0)
                    ' A second parameter supplies the id when it is non-empty. With fewer than two
                    ' entries, the repository is looked up from the attribute in the action's
                    ' database and added only if the lookup returns a value.
                    If FuncionCalculo.Parametros.Length >= 2 Then
                        If Not cUtilCadena.IsNull(FuncionCalculo.Parametros(1)) Then
                            UrlAtributo = UrlAtributo & "&id=" & FuncionCalculo.Parametros(1)
                        End If
                    Else
                        Dim BD As cbasedatos = FuncionCalculo.BaseDatos
                        IdRepositorio = cPrimerVistazoAtributo.RepositorioXPrimervistazoAtributo(BD, FuncionCalculo.Parametro(0))
                        If Not cUtilCadena.IsNull(IdRepositorio) Then
                            UrlAtributo = UrlAtributo & "&id=" & IdRepositorio
                        End If
                    End If
                    Return UrlAtributo
                End If

            Case cAccionResultadoCalculo.eTipoFuncion.PrimerVistazoBusqueda
                If FuncionCalculo.Parametro(0) IsNot Nothing Then
                    Return "./WFPrimervistazoForm.aspx?search=" & FuncionCalculo.Parametro(0)
                End If

            ' Parameters map by position to form, cform, id and pid, so entries F, C, 9 give
            ' ./xls/WFCampoForm2Excel.aspx?form=F&cform=C&id=9. Values are appended without
            ' trimming or encoding.
            Case cAccionResultadoCalculo.eTipoFuncion.CampoForm2Excel
                Dim UrlExcel As String
                If FuncionCalculo.Parametro(0) IsNot Nothing Then
                    UrlExcel = "./xls/WFCampoForm2Excel.aspx"
                    If FuncionCalculo.Parametros.Length > 0 Then
                        UrlExcel = UrlExcel & "?form=" & FuncionCalculo.Parametros(0)
                    End If
                    If FuncionCalculo.Parametros.Length > 1 Then
                        UrlExcel = UrlExcel & "&cform=" & FuncionCalculo.Parametros(1)
                    End If
                    If FuncionCalculo.Parametros.Length > 2 Then
                        UrlExcel = UrlExcel & "&id=" & FuncionCalculo.Parametros(2)
                    End If
                    If FuncionCalculo.Parametros.Length > 3 Then
                        UrlExcel = UrlExcel & "&pid=" & FuncionCalculo.Parametros(3)
                    End If
                    Return UrlExcel
                End If

            ' Same positional scheme as above, mapping up to five entries to plantilla,
            ' Formulario, Id, campoform and workseet.
            Case cAccionResultadoCalculo.eTipoFuncion.ExcelGen
                Dim UrlExcelGen As String
                If FuncionCalculo.Parametro(0) IsNot Nothing Then
                    UrlExcelGen = "./WFExcelGen.aspx"
                    If FuncionCalculo.Parametros.Length > 0 Then
                        UrlExcelGen = UrlExcelGen & "?plantilla=" & FuncionCalculo.Parametros(0)
                    End If
                    If FuncionCalculo.Parametros.Length > 1 Then
                        UrlExcelGen = UrlExcelGen & "&Formulario=" & FuncionCalculo.Parametros(1)
                    End If
                    If FuncionCalculo.Parametros.Length > 2 Then
                        UrlExcelGen = UrlExcelGen & "&Id=" & FuncionCalculo.Parametros(2)
                    End If
                    If FuncionCalculo.Parametros.Length > 3 Then
                        UrlExcelGen = UrlExcelGen & "&campoform=" & FuncionCalculo.Parametros(3)
                    End If
                    If FuncionCalculo.Parametros.Length > 4 Then
                        UrlExcelGen = UrlExcelGen & "&workseet=" & FuncionCalculo.Parametros(4)
                    End If
                    Return UrlExcelGen
                End If
        End Select

        Return String.Empty
    End Function

    ''' <summary>
    ''' Needs at least two non-empty parameters, the form and the id. If Parametros is Nothing or
    ''' either value is missing, an empty string is returned.
    ''' </summary>
    Public Shared Function CalculoElementodisenoResultado2Url_OpenForm(ByVal FuncionCalculo As cAccionResultadoCalculo) As String
        If FuncionCalculo.Parametros IsNot Nothing Then
            If FuncionCalculo.Parametros.Length < 2 OrElse (cUtilCadena.IsNull(FuncionCalculo.Parametros(0)) Or cUtilCadena.IsNull(FuncionCalculo.Parametros(1))) Then
                Return String.Empty
            End If
            If FuncionCalculo.Parametros.Length >= 2 Then
                Dim TieneCab As Boolean
                Dim TieneNoRedim As Boolean
                Dim UrlFormulario As String
                Dim Modo As String
                Dim NumModo As Integer
                Dim PermiteGuardar As Boolean
                Dim SoloLectura As Boolean
                Dim ParamExtra As String
                Dim Indice As Integer

                ' identif joins form and id with a double underscore and turns dots into
                ' underscores, so form A.B with id 5 gives identif=A_B__5.
                UrlFormulario = "./WFFormulario.aspx?form=" & FuncionCalculo.Parametros(0) & "&id=" & FuncionCalculo.Parametros(1) & "&identif=" & (FuncionCalculo.Parametros(0) & "__" & FuncionCalculo.Parametros(1)).Replace(".", "_")
                If FuncionCalculo.Parametros.Length >= 3 Then
                    Modo = FuncionCalculo.Parametros(2)
                    ' A numeric third parameter selects the mode: 0 or less is read-only, 1 is
                    ' editable, and anything higher is editable with save=0 added. A non-numeric
                    ' mode is read-only only when it is SL, ignoring case and surrounding spaces.
                    ' Without a third parameter the form opens editable.
                    If IsNumeric(Modo) Then
                        NumModo = CInt(Val(Modo))
                        SoloLectura = False
                        PermiteGuardar = True
                        If NumModo <= 0 Then
                            SoloLectura = True
                            PermiteGuardar = True
                        ElseIf NumModo = 1 Then
                            SoloLectura = False
                            PermiteGuardar = True
                        Else
                            SoloLectura = False
                            PermiteGuardar = False
                        End If
                        UrlFormulario &= "&readonly=" & IIf(SoloLectura, "1", "0") & IIf(Not PermiteGuardar, "&save=0", String.Empty)
                    Else
                        UrlFormulario &= "&readonly=" & IIf(Modo.ToUpper().Trim() = "SL", "1", "0")
                    End If
                Else
                    UrlFormulario &= "&readonly=0"
                End If

                TieneCab = False
                TieneNoRedim = False
                ' Entries from the fourth onward are appended unchanged. Their lowercased text is
                ' only inspected for cab= or noredim=, so the defaults cab=1 and noredim=1 are
                ' added only when no extra entry sets them. For example, entries F, 1, 2, cab=0
                ' give
                ' ./WFFormulario.aspx?form=F&id=1&identif=F__1&readonly=0&save=0&cab=0&noredim=1.
                For Indice = 4 To FuncionCalculo.Parametros.Length
                    ParamExtra = FuncionCalculo.Parametros(Indice - 1).ToLower().Trim()
                    If ParamExtra.StartsWith("cab=") Or ParamExtra.Contains("&cab=") Then
                        TieneCab = True
                    End If
                    If ParamExtra.StartsWith("noredim=") Or ParamExtra.Contains("&noredim=") Then
                        TieneNoRedim = True
                    End If
                    UrlFormulario = UrlFormulario & "&" & FuncionCalculo.Parametros(Indice - 1)
                Next
                If Not TieneCab Then
                    UrlFormulario &= "&cab=1"
                End If
                If Not TieneNoRedim Then
                    UrlFormulario &= "&noredim=1"
                End If
                Return UrlFormulario
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the same positional Excel URL as the CampoForm2Excel case but trims each value; the
    ''' action itself must not be Nothing, since it is read without a check.
    ''' </summary>
    Public Shared Function CalculoElementodisenoResultado2Campoform2Excel(ByVal FuncionCalculo As cAccionResultadoCalculo) As String
        If FuncionCalculo.Parametro(0) IsNot Nothing Then
            Dim UrlExcel As String = "./xls/WFCampoForm2Excel.aspx"
            If FuncionCalculo.Parametros.Length > 0 Then
                UrlExcel = UrlExcel & "?form=" & FuncionCalculo.Parametros(0).Trim()
            End If
            If FuncionCalculo.Parametros.Length > 1 Then
                UrlExcel = UrlExcel & "&cform=" & FuncionCalculo.Parametros(1).Trim()
            End If
            If FuncionCalculo.Parametros.Length > 2 Then
                UrlExcel = UrlExcel & "&id=" & FuncionCalculo.Parametros(2).Trim()
            End If
            If FuncionCalculo.Parametros.Length > 3 Then
                UrlExcel = UrlExcel & "&pid=" & FuncionCalculo.Parametros(3).Trim()
            End If
            Return UrlExcel
        Else
            Return String.Empty
        End If
    End Function

End Class
