Imports _Comunes

Namespace _Apunte

    ''' <summary>
    ''' The value of a date or time field (cDatoProcesoFecha, cDatoProcesoFechaHora,
    ''' cDatoProcesoFechaHoraSegundos, cDatoProcesoHora): a Date, a cCIBFechaBase or a text the
    ''' controls put in ObjValor, kept in the system's time zone.
    ''' </summary>
    Public Class cDatoProcesoFechaBase
        Inherits cDatoProceso

        Public Sub New()
        End Sub

        Public Sub New(ByVal aCom As cComunArea, ByVal aCampo As cCatalogProcesoCampo)
            MyBase.New(aCom, aCampo)
        End Sub

        ''' <summary>
        ''' The value as a date (empty when there is none or it can't be read).
        ''' </summary>
        Protected Function FechaValor(ByVal aZonaHorariaUsuario As Boolean) As cCIBFechaHoraSegundos
            Dim F As New cCIBFechaHoraSegundos(If(IsNull, Nothing, ObjValor))
            If aZonaHorariaUsuario AndAlso Not F.IsNothing AndAlso MiCom IsNot Nothing Then
                F = New cCIBFechaHoraSegundos(cUtilMisc.TimezoneSistema_A_TimeZoneUsuario(F, MiCom))
            End If
            Return F
        End Function

        Protected Overrides Function SinValor() As Boolean
            If MyBase.SinValor() Then Return True
            If TypeOf ObjValor Is cCIBFechaBase Then Return CType(ObjValor, cCIBFechaBase).IsNothing
            Return False
        End Function

        ''' <summary>Whether the field has no value.</summary>
        Public ReadOnly Property IsNull As Boolean
            Get
                Return SinValor()
            End Get
        End Property


        ''' <summary>
        ''' The times of a day offered by a time selector, every aLapsoMinutos minutes, keyed by
        ''' minutes after midnight: "HH:mm".
        ''' </summary>
        Public Function Horario(ByVal aLapsoMinutos As Integer) As Dictionary(Of Integer, String)
            Return Horario(aLapsoMinutos, -1, -1)
        End Function

        ''' <summary>
        ''' The same from hour aDesde to hour aHasta (-1: the whole day).
        ''' </summary>
        Public Function Horario(ByVal aLapsoMinutos As Integer, ByVal aDesde As Integer, ByVal aHasta As Integer) As Dictionary(Of Integer, String)
            Dim Lista As New Dictionary(Of Integer, String)
            If aLapsoMinutos <= 0 Then aLapsoMinutos = 30
            Dim Inicio As Integer = If(aDesde < 0, 0, aDesde * 60)
            Dim Fin As Integer = If(aHasta < 0, 24 * 60, aHasta * 60)
            For m As Integer = Inicio To Fin - 1 Step aLapsoMinutos
                Lista.Add(m, (m \ 60).ToString("00") & ":" & (m Mod 60).ToString("00"))
            Next
            Return Lista
        End Function

        ''' <summary>
        ''' The date in the user's format (in the user's time zone with aZonaHorariaUsuario).
        ''' </summary>
        Public Function ToStringSoloFecha(ByVal aZonaHorariaUsuario As Boolean) As String
            Return Formateada(aZonaHorariaUsuario, If(MiCom Is Nothing, "dd/MM/yyyy", MiCom.FormatoFecha))
        End Function

        ''' <summary>The time, "HH:mm" (in the user's time zone with aZonaHorariaUsuario).</summary>
        Public Function ToStringSoloHora(ByVal aZonaHorariaUsuario As Boolean) As String
            Return Formateada(aZonaHorariaUsuario, If(MiCom Is Nothing, "HH:mm", MiCom.FormatoHora))
        End Function

        ''' <summary>The time with seconds, "HH:mm:ss".</summary>
        Public Function ToStringSoloHoraConSegundos(ByVal aZonaHorariaUsuario As Boolean) As String
            Return Formateada(aZonaHorariaUsuario, If(MiCom Is Nothing, "HH:mm:ss", MiCom.FormatoHoraSegundos))
        End Function

        Private Function Formateada(ByVal aZonaHorariaUsuario As Boolean, ByVal aFormato As String) As String
            Dim F As cCIBFechaHoraSegundos = FechaValor(aZonaHorariaUsuario)
            If F.IsNothing Then Return String.Empty
            Return F.ToString(aFormato)
        End Function

    End Class

End Namespace
