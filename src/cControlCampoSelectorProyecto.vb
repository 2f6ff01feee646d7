Imports System.Web.UI

''' <summary>
''' Field that shows a project and opens the project selector in a modal iframe.
''' </summary>
Public Class cControlCampoSelectorProyecto
    Inherits cControlCampoBaseSelectoresVarios

#Region "mantenimiento eventos javascript"

#End Region
#Region "Mantenimiento"
    Public Sub New(ByRef P As Page)
        MyBase.New(P)

    End Sub

#End Region
#Region "Interface IControlCampoPROCESOS"
    ''' <summary>
    ''' Constructor del objeto contol
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub CreateControls(Optional SoloLectura As Boolean = False, Optional Posicionar As Boolean = True, Optional IncluirLabel As Boolean = True, Optional TopBase As Integer = 0, Optional LeftBase As Integer = 0, Optional EsVisible As Boolean = True)


        MyBase.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
        ' The open button is wired only when the field is editable. Read-only fields show the
        ' value with no selector.
        If Me.Editable Then
            Me.BtOpen.OnClientClick = "javascript:PantallaEnEspera('');"
            AddHandler Me.BtOpen.Click, AddressOf AddProyecto
        End If

    End Sub
    ''' <summary>
    ''' Pasa un valor cTexto a la presentación
    ''' </summary>
    ''' <param name="Mensaje"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        '----------PArmetros del boton de ver
        Me.T.Text = ""
        Me.HiddIDElemento.Value = ""
        ' The text shows the project description and the hidden field holds its Id. A missing
        ' value clears both.
        If pDatoProceso IsNot Nothing Then
            If pDatoProceso.ObjValor Is Nothing Then
                Me.T.Text = ""
                Me.HiddIDElemento.Value = ""
            Else
                Me.T.Text = Me.DatoProcesoProyecto.ToString
                Me.HiddIDElemento.Value = Me.DatoProcesoProyecto.Proyecto.Id
            End If
        End If
        Return True
    End Function
    Public Overrides ReadOnly Property Vacio As Boolean
        Get 'Equivale a no tener dato que presentar o a tener dato nulo.
            ' No data item, or a data item holding null, counts as empty.
            If Me.DatoProcesoProyecto Is Nothing Or Me.DatoProcesoProyecto Is DBNull.Value Then
                Return True
            Else
                Return Me.DatoProcesoProyecto.IsNull
            End If
        End Get
    End Property
    ''' <summary>
    ''' convierte el dato asignado a su representacion String que se guarda para comparar si hemos tocado el control.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Dato2Compare2String() As String
        Dim DatoProyecto As _Apunte.cProyecto
        Try
            ' When changes are not tracked this returns "". Otherwise it compares by project
            ' description, loaded from the stored Id. An Id that no longer loads gives "".
            If SenialarCambios() = False Then Return "" 'si no tenemos que tocar  no tee olvies del retorno.
            Dim strIdProyecto As String = Me.MiControlFormularioContenedor.Datos2Compare.Item(DatoProceso.Nombre).ToString.Trim
            DatoProyecto = New _Apunte.cProyecto(Me.MiFormulario.MiCom)
            If DatoProyecto.LoadXId(strIdProyecto) Then
                Return DatoProyecto.ToString
            Else
                Return "" 'ya no comprobamos que exista con lo cual es correcto.
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
#End Region
#Region "Propiedades ObjetoPresentado"

    Public ReadOnly Property DatoProcesoProyecto As _Apunte.cDatoProcesoProyecto
        Get
            Return Me.pDatoProceso
        End Get
    End Property
    Protected Overridable Sub AddProyecto(sender As Object, e As System.Web.UI.ImageClickEventArgs)
        Try

            Me.IFrame = New System.Web.UI.HtmlControls.HtmlGenericControl("iframe")
            Me.IFrame.ID = "IFRAMESELECTORCLIENTES_" & Me.NombreControlUnico
            Me.IFrame.Style.Item("width") = "100%"
            Me.IFrame.Style.Item("height") = "100%"
            Me.IFrame.Style.Item("left") = ""
            Me.IFrame.Style.Item("top") = ""
            Me.IFrame.Attributes.Item("scrolling") = "no"
            ' The current project is put in session under the exchange key, and that key is passed
            ' to the selector page as DatoProyecto. campoforzarpostback carries the client id of
            ' BtAUX.
            pPag.Session.Add(Me.StrVariableDeIntercambio, Me.DatoProcesoProyecto.Proyecto)
            Me.IFrame.Attributes.Item("src") = "./WFSelectorObjetivos.aspx?modo=1&identif=" & Me.DatoProcesoProyecto.IdRegistroDatos & "_" & Me.NombreControlUnico &
                                                "&campoforzarpostback=" & Me.PrefijoControlAjax & Me.BtAUX.ID &
                                                "&DatoProyecto=" & Me.StrVariableDeIntercambio
            Dim divCapaModal As System.Web.UI.HtmlControls.HtmlGenericControl = pPag.FindControl("DivCapaModal")
            Dim HiddenTemp As System.Web.UI.HtmlControls.HtmlInputHidden = pPag.FindControl("Hidden_IndicativoModal")

            ' The modal indicator holds a stack of open iframe ids. This id is pushed only when it
            ' is not already on top, so repeated clicks add it once.
            Dim seniales As New _Comunes.cStringStack(HiddenTemp.Value)
            If seniales.Peek.Value <> Me.IFrame.ID Then
                seniales.Push(New _Comunes.cStringStackItem(Me.IFrame.ID))
                HiddenTemp.Value = seniales.ToString
            End If

            ' The modal layer is emptied first, so it holds only this iframe.
            divCapaModal.Controls.Clear()
            divCapaModal.Controls.Add(Me.IFrame)
            Me.Tocado()

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "cControlCampoSelectorProyecto.AddProyecto[" & Me.NombreControl & "]", Me.pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' Identifica la variable que se va a utilizar para guardar el dato con el afan de comunicar valores. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function StrVariableDeIntercambio() As String
        Try
            ' The key includes IdRegistroDatos, so each record's field gets its own session entry.
            ' Any failure gives "".
            Return "PROCESO_" & Me.DatoProcesoProyecto.IdRegistroDatos & "_INTERCAMBIO"
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

End Class
