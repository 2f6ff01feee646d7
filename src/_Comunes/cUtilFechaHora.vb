Namespace _Comunes

    ''' <summary>
    ''' Formatos de fechas, horas y duraciones para listas.
    ''' </summary>
    Public Class cUtilFechaHora

        ''' <summary>
        ''' Tiempo de Inicio a Fin (fechas u horas en cualquier forma que lea cCIBFechaHora, como
        ''' "yyyyMMddHHmm") en la forma de Minutos2Formato con "h", p. ej. "26:05". Si falta alguna
        ''' de las dos, cadena vacía.
        ''' </summary>
        Public Shared Function DiferenciaEntreFechaHoras(ByVal Inicio As Object, ByVal Fin As Object) As String
            Dim FInicio As New cCIBFechaHora(Inicio)
            Dim FFin As New cCIBFechaHora(Fin)
            If FInicio.IsNothing OrElse FFin.IsNothing Then Return String.Empty
            Return Minutos2Formato(Math.Floor((FFin.Fecha - FInicio.Fecha).TotalMinutes), "h")
        End Function

        ''' <summary>
        ''' Fecha y hora en "dd/MM/yyyy HH:mm"; vacía o ilegible, cadena vacía.
        ''' </summary>
        Public Shared Function FechaHora2Formato(ByVal Valor As Object) As String
            Return New cCIBFechaHora(Valor).ToString("dd/MM/yyyy HH:mm")
        End Function

        ''' <summary>
        ''' Minutos con Formato "h" como horas:minutos ("1:30" para 90, "-0:15" para -15); con
        ''' otro formato, los minutos tal cual. Vacío o no numérico, cadena vacía.
        ''' </summary>
        Public Shared Function Minutos2Formato(ByVal Minutos As Object, ByVal Formato As String) As String
            If cUtilCadena.IsNull(Minutos) OrElse Not IsNumeric(Minutos) Then Return String.Empty
            Dim Total As Long = CLng(Minutos)
            If Formato <> "h" Then Return Total.ToString
            Dim Signo As String = IIf(Total < 0, "-", String.Empty)
            Total = Math.Abs(Total)
            Return Signo & (Total \ 60).ToString & ":" & (Total Mod 60).ToString("00")
        End Function

    End Class

End Namespace
