' Builds in one StringBuilder the HTML list of an activity's messages, which HtmlC hands out after
' either Generar method runs. Each Generar call clears the buffer first, so HtmlC holds only the
' latest result. GenerarPreviewWebMensajes writes any unsaved answer first, then the pending
' answer requests, then the stored answers, each group newest first. While writing, it counts
' answers by others since the previous access as new. Every message passes through AddMensaje,
' whose outer div Estilo styles either by CSS class or inline for mail.
Imports System.Data
Imports System.Text
Imports _Comunes

Namespace _Apunte

    ''' <summary>
    ''' The HTML of the answers of an activity (AGENDA_RESPUESTA), newest first, each with its
    ''' author and time, those after the user's previous access marked new, and the requests for
    ''' an answer still waiting (AGENDA_SOLICITUDRESPUESTA); for the page, or inline-styled for a
    ''' mail (aParaMail).
    ''' </summary>
    Public Class cVistaPrevia
        Inherits cClaseBaseConCCom

        ''' <summary>
        ''' Fixed at construction; makes every message's outer div take the inline style of Estilo
        ''' instead of its classes.
        ''' </summary>
        Private ReadOnly pParaMail As Boolean
        ''' <summary>
        ''' Shared by both Generar methods, which clear it first; HtmlC returns this same builder,
        ''' not a copy.
        ''' </summary>
        Private ReadOnly pHtml As New StringBuilder

        Public Sub New(ByVal aCom As cComunArea, ByVal aParaMail As Boolean)
            MyBase.New(aCom)
            pParaMail = aParaMail
        End Sub

        ''' <summary>The HTML generated.</summary>
        Public ReadOnly Property HtmlC As StringBuilder
            Get
                Return pHtml
            End Get
        End Property

        Private Function Estilo(ByVal aCss As String) As String
            ' In mail mode aCss is dropped, " PWNew" included, so a new message shows only through
            ' its badge span.
            If pParaMail Then Return " style='border-bottom:1px solid #ddd;padding:4px 0;font-family:Arial;font-size:12px'"
            Return " class='" & aCss & "'"
        End Function

        Private Sub AddMensaje(ByVal aAutor As String, ByVal aFecha As String, ByVal aTexto As String, ByVal aCss As String, ByVal aNuevo As Boolean)
            ' aCss can carry several classes, e.g. "PWRespuesta" with aNuevo becomes "PWRespuesta
            ' PWNew".
            pHtml.Append("<div" & Estilo(aCss & If(aNuevo, " PWNew", String.Empty)) & ">")
            pHtml.Append("<div class='PWRespuestaCabecera'><b>" & cUtilCadena.Str2InnerHtmlEncode(aAutor) & "</b> " & cUtilCadena.Str2InnerHtmlEncode(aFecha))
            If aNuevo Then pHtml.Append(" <span class='PWiconoCss PWNew'>" & cUtilCadena.Str2InnerHtmlEncode(MiCom.GetWord("¬Nuevo")) & "</span>")
            ' The text is encoded before vbLf turns into <br/>, so the inserted tags stay
            ' unescaped.
            pHtml.Append("</div><div class='PWRespuestaTexto'>" & cUtilCadena.Str2InnerHtmlEncode(aTexto).Replace(vbLf, "<br/>") & "</div></div>")
        End Sub

        ''' <summary>
        ''' The preview of an answer not stored yet (the activity is new).
        ''' </summary>
        Public Sub GenerarPreviewRespuesta(ByVal aRespuestaSinGuardar As String)
            pHtml.Clear()
            pHtml.Append("<div class='PWRespuestas'>")
            If Not cUtilCadena.IsNull(aRespuestaSinGuardar) Then
                AddMensaje(MiCom.MiNombre, MiCom.GetWord("¬Sin guardar"), aRespuestaSinGuardar, "PWRespuesta PWRespuestaSinGuardar", False)
            End If
            pHtml.Append("</div>")
        End Sub

        ''' <summary>
        ''' The answers of activity aIdAgenda, with the one not stored yet first; those after
        ''' aFechaAnteriorAcceso by others count as pending to read (aPendienteLeer).
        ''' </summary>
        Public Sub GenerarPreviewWebMensajes(ByVal aIdAgenda As String, ByVal aFechaAnteriorAcceso As Object, ByVal aRespuestaSinGuardar As String, ByRef aPendienteLeer As Integer)
            pHtml.Clear()
            ' Reset so the count covers only the answers of this call.
            aPendienteLeer = 0
            ' When the previous access holds no date, Anterior.IsNothing makes every answer by
            ' others count as new.
            Dim Anterior As New cCIBFechaHora(aFechaAnteriorAcceso)
            Dim Id As Integer
            pHtml.Append("<div class='PWRespuestas'>")
            If Not cUtilCadena.IsNull(aRespuestaSinGuardar) Then
                AddMensaje(MiCom.MiNombre, MiCom.GetWord("¬Sin guardar"), aRespuestaSinGuardar, "PWRespuesta PWRespuestaSinGuardar", False)
            End If
            ' An id that is not an integer skips both queries, leaving only the unsaved answer
            ' inside the wrapper.
            If Integer.TryParse(Convert.ToString(aIdAgenda).Trim, Id) Then
                Dim BD As cbasedatos = MiCom.BaseDatos
                ' Both employee joins are LEFT, so a requester or addressee without a row still
                ' gives a line.
                For Each R As DataRow In BD.Tabla("SELECT s.IDSOLICITANTE, s.FECHAHORA, s.OBSERVACIONES, a.NOMBRE AS NBA, a.APELLIDOS AS APA, b.NOMBRE AS NBB, b.APELLIDOS AS APB " _
                        & "FROM AGENDA_SOLICITUDRESPUESTA s LEFT JOIN VW_EMPLEADO a ON a.IDCONTRATO = s.IDSOLICITANTE LEFT JOIN VW_EMPLEADO b ON b.IDCONTRATO = s.IDPERSEGUIDO " _
                        & "WHERE s.IDAGENDA = @p0 ORDER BY s.FECHAHORA DESC", Id).Rows
                    Dim Texto As String = MiCom.CadenaNombre_(R("NBA"), R("APA")) & " " & MiCom.GetWord("¬solicita respuesta a") & " " & MiCom.CadenaNombre_(R("NBB"), R("APB"))
                    ' Observations are added after a colon only when not blank.
                    If Not IsDBNull(R("OBSERVACIONES")) AndAlso R("OBSERVACIONES").ToString.Trim <> String.Empty Then Texto &= ": " & R("OBSERVACIONES").ToString
                    AddMensaje(MiCom.GetWord("¬Solicitud de respuesta"), cUtilMisc.TimezoneSistema_A_TimeZoneUsuario(New cCIBFechaHora(R("FECHAHORA")), MiCom).ToString(MiCom.FormatoFechaHora), Texto, "PWRespuesta PWSolicitudRespuesta", False)
                Next
                For Each R As DataRow In BD.Tabla("SELECT r.IDCONTRATO, r.FECHAHORA, r.TEXTO, e.NOMBRE, e.APELLIDOS FROM AGENDA_RESPUESTA r LEFT JOIN VW_EMPLEADO e ON e.IDCONTRATO = r.IDCONTRATO " _
                        & "WHERE r.IDAGENDA = @p0 ORDER BY r.FECHAHORA DESC, r.IDRESPUESTA DESC", Id).Rows
                    Dim Fecha As New cCIBFechaHora(R("FECHAHORA"))
                    ' Compared in server time, before the conversion for display; own answers are
                    ' never new. With a previous access at 10:00, another's answer at 10:05 is new
                    ' and adds 1.
                    Dim Nuevo As Boolean = R("IDCONTRATO").ToString <> MiCom.MiContratoId.ToString AndAlso (Anterior.IsNothing OrElse Fecha.Fecha > Anterior.Fecha)
                    If Nuevo Then aPendienteLeer += 1
                    ' Converted only for the text shown; the comparison above keeps the server
                    ' time.
                    Dim FechaUsuario As cCIBFechaHora = cUtilMisc.TimezoneSistema_A_TimeZoneUsuario(Fecha, MiCom)
                    AddMensaje(MiCom.CadenaNombre_(R("NOMBRE"), R("APELLIDOS")), FechaUsuario.ToString(MiCom.FormatoFechaHora), R("TEXTO").ToString, "PWRespuesta", Nuevo)
                Next
            End If
            pHtml.Append("</div>")
        End Sub

    End Class

End Namespace
