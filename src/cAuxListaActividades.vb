' Shared helpers that turn a row object (cSelect_) or a raw value into display text for activity
' lists. Most of them share the signature (value, cComunArea, agenda id), read fields through
' Campo or CampoSiExiste, and return String.Empty on any exception. Labels are translated with
' Com.GetWord. Date values are moved from the system time zone to the user's with
' cUtilMisc.TimezoneSistema_A_TimeZoneUsuario and then formatted with the area's FormatoFecha or
' FormatoFechaHora. Where a field's text equals COL_ERR, the helpers that check it return that
' text unchanged instead of translating it.
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports System.Web.UI

Imports _Comunes
Imports _Apunte


<Serializable()> _
Public Class cAuxListaActividades


    ''' <summary>
    ''' The four modes have fixed integer values 0 to 3.
    ''' </summary>
    Enum eModoFuncionamiento
        'Desde el bloque de proximas actividades
        'Primer vistazo a la proxima actividades vencidas o con una planificacion a hoy, se marcan
        Primervistazo = 0
        'Desde el bloque de proximas actividades. Se marcan con un tachado los visitados
        Seguimiento = 1

        'Lista de las actividades encontradas con un filtro activo (desde el panel de busqueda avanzada por ejemplo)
        BusquedasPredefinidas = 2
        'Listado imprimible. Visualiza solo los datos
        Impresion = 3
    End Enum

    'Constantes para marcar el codigo si no se puede hacer una evaluacion de un Select_
    Const COL_ERR As String = "!·$%&/"

    ''' <summary>
    ''' Nonzero values are formatted by Numero2FormatoBonito with False as its second argument. Zero
    ''' is returned as is and implicitly converted to a String, so the result is "0". The comparison
    ''' relies on late binding because Num is an Object.
    ''' </summary>
    Public Shared Function AuxNumero(ByVal Num As Object, ByVal Com As cComunArea, ByVal IdAgenda As String) As String
        If Num <> 0 Then
            Return cUtilNumero.Numero2FormatoBonito(Num, False)
        Else
            Return Num
        End If
    End Function

    ''' <summary>
    ''' Ignores all of its arguments and always returns an empty string.
    ''' </summary>
    Public Shared Function AuxOmitir(ByVal Num As Object, ByVal Com As cComunArea, ByVal IdAgenda As String) As String
        Dim Texto As String = String.Empty

        Return Texto
    End Function

    ''' <summary>
    ''' Builds a single value from the day part of the Fecha field and the time part of the Hora
    ''' field. A missing field is looked up with a default of 0.
    ''' </summary>
    Public Shared Function AuxFechaActividad(ByVal ObjSel As Object, ByVal Com As cComunArea, ByVal IdAgenda As String) As String
        Try
            Dim C As cSelect_ = ObjSel
            Dim xHora As New cCIBFecha(C.CampoSiExiste("Hora", 0))
            Dim xFecha As New cCIBFecha(C.CampoSiExiste("Fecha", 0))

            Dim FechaHoraPrev As New cCIBFecha(xFecha.Anio, xFecha.Mes, xFecha.Dia, xHora.Hora, xHora.Minuto, xHora.Segundo)

            ' An empty combined value gives an empty string on both paths below.
            If FechaHoraPrev.IsNothing Then Return String.Empty
            ' Without an area there is no time-zone conversion: the value is formatted with fixed
            ' day/month/year patterns, and the time is appended only when Hora holds a value.
            If Com Is Nothing Then
                If xHora.IsNothing Then Return FechaHoraPrev.ToString("dd/MM/yyyy")
                Return FechaHoraPrev.ToString("dd/MM/yyyy HH:mm")
            End If

            'Conversion con el USUARIO
            Dim FechaHoraUsu As cCIBFechaHora
            FechaHoraUsu = cUtilMisc.TimezoneSistema_A_TimeZoneUsuario(FechaHoraPrev, Com)

            ' The time-zone conversion still runs, but an empty Hora means only the user's date
            ' format is applied.
            If xHora.IsNothing Then Return FechaHoraUsu.ToString(Com.FormatoFecha)
            Return FechaHoraUsu.ToString(Com.FormatoFechaHora)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Takes only the row. The Asunto field is preferred, and the NbActividad field, passed through
    ''' aPantalla, is used when Asunto is DBNull. DBNull.ToString gives an empty string, which is
    ''' never equal to COL_ERR, so a null Asunto always reaches the fallback.
    ''' </summary>
    Public Shared Function AuxAsunto(ByVal ObjSel As Object) As String
        Try
            Dim C As cSelect_ = ObjSel
            Dim Col As String = C.Campo("Asunto").ToString
            If Col <> COL_ERR Then
                ' IIf evaluates both arguments, so the NbActividad lookup and aPantalla run even
                ' when Asunto has a value.
                Col = IIf(C.Campo("Asunto") Is DBNull.Value, cUtilCadena.aPantalla(C.CampoSiExiste("NbActividad")), C.Campo("Asunto"))
            End If
            Return Col
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Joins the trimmed first name and surname with a space. If both are blank, the joined text is
    ''' a single space, and it trims to empty.
    ''' </summary>
    Public Shared Function AuxCreador(ByVal ObjSel As Object, ByVal Com As cComunArea, ByVal IdAgenda As String) As String
        Try
            Dim C As cSelect_ = ObjSel
            Dim Nombre As String = C.CampoSiExiste("NbCreador").ToString.Trim & " " & C.CampoSiExiste("APELLCREADOR").ToString.Trim
            ' Blank names fall back to the creador field. With only a first name present, the
            ' result is that name, because the trailing space is removed by the final Trim.
            Nombre = IIf(Nombre.Trim = String.Empty, C.Campo("creador"), Nombre)
            Return Nombre.Trim
        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Formats the Minutos field through Minutos2Formato, passing "h" as the unit.
    ''' </summary>
    Public Shared Function AuxTiempo(ByVal ObjSel As Object, ByVal Com As cComunArea, ByVal IdAgenda As String) As String
        Try
            Dim V As cSelect_ = ObjSel
            Dim Texto As String = cUtilFechaHora.Minutos2Formato(V.CampoSiExiste("Minutos"), "h")
            Return Texto
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Only rows whose Tipo equals 5 produce text, and every other row gets an empty string. For
    ''' those rows, a null fechahorafinal reads as the translated Activo label. Otherwise the result
    ''' is Cerrado followed by the end date and time in the user's zone.
    ''' </summary>
    Public Shared Function AuxFechaHoraFinal(ByVal ObjSel As Object, ByVal Com As cComunArea, ByVal IdAgenda As String) As String
        Try
            Dim V As cSelect_ = ObjSel
            Dim Texto As String = String.Empty

            If V.Campo("Tipo") = 5 Then

                If V.Campo("fechahorafinal") Is DBNull.Value Then
                    'No tiene fecha de fin, indica que está Activo
                    If Texto <> COL_ERR Then Texto = Com.GetWord("¬Activo")
                Else
                    'Tiene fecha de fin
                    If Texto <> COL_ERR Then
                        Dim FechaFinal As New cCIBFecha(V.Campo("fechahorafinal"))
                        Texto = Com.GetWord("¬Cerrado")
                        ' An end value that cannot be read as a date leaves just the Cerrado
                        ' label.
                        If Not FechaFinal.IsNothing Then
                            Dim FechaHora As cCIBFechaHora
                            FechaHora = cUtilMisc.TimezoneSistema_A_TimeZoneUsuario(FechaFinal, Com)
                            Texto = Texto & " " & FechaHora.ToString(Com.FormatoFechaHora)
                        End If
                    End If

                End If

            Else
                Texto = String.Empty
            End If
            Return Texto
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' The field text is turned into a number with Val, so non-numeric text becomes 0 before the
    ''' Select.
    ''' </summary>
    Public Shared Function AuxAtrasadaHoyPlanificada(ByVal ObjSel As Object, ByVal Com As cComunArea, ByVal IdAgenda As String) As String
        Try
            Dim V As cSelect_ = ObjSel
            Dim Texto As String = V.CampoSiExiste("atrasadahoyplanificada").Value
            If Texto <> COL_ERR Then
                Select Case Val(Texto)
                    Case eCatalogVenceOHoy.tHoy
                        Texto = Com.GetWord("¬Hoy")
                    Case eCatalogVenceOHoy.tPlanificada
                        Texto = Com.GetWord("¬Planificada")
                    ' Every value other than tHoy and tPlanificada, including unparseable text, is
                    ' shown as Pendiente.
                    Case Else
                        Texto = Com.GetWord("¬Pendiente")
                End Select
            End If
            Return Texto
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Here ObjSel is a date value, not a row. Without an area, formatting is delegated to
    ''' cUtilFechaHora.FechaHora2Formato.
    ''' </summary>
    Public Shared Function AuxFechaHora2Formato(ByVal ObjSel As Object, ByVal Com As cComunArea, ByVal IdAgenda As String) As String
        If Com Is Nothing Then
            Return cUtilFechaHora.FechaHora2Formato(ObjSel)
        Else
            Dim Fecha As New cCIBFecha(ObjSel)
            If Fecha.IsNothing Then Return String.Empty
            ' A time of exactly 00:00:00 is treated as date-only, and that branch is formatted
            ' without the time-zone conversion.
            If (Fecha.Hora = 0 And Fecha.Minuto = 0 And Fecha.Segundo = 0) Then Return Fecha.ToString(Com.FormatoFecha)
            Dim FechaHoraUsu As cCIBFechaHora
            FechaHoraUsu = cUtilMisc.TimezoneSistema_A_TimeZoneUsuario(Fecha, Com)
            Return FechaHoraUsu.ToString(Com.FormatoFechaHora)
        End If

    End Function

    ''' <summary>
    ''' Val of the confirmado field gives 1 for Asiste and -1 for Pendiente. Any other value, such
    ''' as 0 or non-numeric text, gives No Asiste.
    ''' </summary>
    Public Shared Function AuxConfirmado(ByVal ObjSel As Object, ByVal Com As cComunArea, ByVal IdAgenda As String) As String
        Try
            Dim V As cSelect_ = ObjSel
            Dim Texto As String = V.CampoSiExiste("confirmado").Value
            If Texto <> COL_ERR Then
                If Val(Texto) = 1 Then
                    Texto = Com.GetWord("¬Asiste")
                ElseIf Val(Texto) = -1 Then
                    Texto = Com.GetWord("¬Pendiente")
                Else
                    Texto = Com.GetWord("¬No Asiste")
                End If

            End If
            Return Texto.Trim
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Builds an img tag for the row's Tipo, using the catalog type name translated as alt text.
    ''' </summary>
    Public Shared Function GetImage(ByVal ObjSel As Object, ByVal Com As cComunArea, ByVal IdAgenda As String) As String
        Try
            Dim V As cSelect_ = ObjSel
            Dim Ico As String

            Dim Tipo As eCatalogAgenda = V.CampoSiExiste("Tipo")

            Ico = "<Img src='URL' alt='" & Com.GetWord(Com.CatalogAgenda.Nombre(Tipo)) & "'/>"
            ' The src is filled in after the tag is built, by replacing the URL placeholder with
            ' the icon address that the catalog gives for that type.
            Return Ico.Replace("URL", Com.CatalogAgenda.UrlIconoXTipo(Tipo, Com))
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Always returns an empty string.
    ''' </summary>
    Public Shared Function GetTipo_(ByVal ObjSel As Object) As String
        Try
            Dim Texto As String = String.Empty

            Return Texto
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
End Class
