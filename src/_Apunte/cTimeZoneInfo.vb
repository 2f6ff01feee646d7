Namespace _Apunte

    ''' <summary>
    ''' A time zone of the users (EMPLEADO.ZonaHoraria), converting between its wall-clock time
    ''' and UTC. An unknown zone id falls back to the server's own zone.
    ''' </summary>
    <Serializable()>
    Public Class cTimeZoneInfo

        Private ReadOnly pZona As TimeZoneInfo

        Public Sub New(ByVal aId As String)
            pZona = TimeZoneInfo.Local
            If Not String.IsNullOrEmpty(aId) Then
                Try
                    pZona = TimeZoneInfo.FindSystemTimeZoneById(aId.Trim)
                Catch ex As Exception
                    pZona = TimeZoneInfo.Local
                End Try
            End If
        End Sub

        Private Sub New(ByVal aZona As TimeZoneInfo)
            pZona = aZona
        End Sub

        ''' <summary>
        ''' The zone of the server, in which the database keeps its dates.
        ''' </summary>
        Public Shared Function LocalTimeZoneInfo() As cTimeZoneInfo
            Return New cTimeZoneInfo(TimeZoneInfo.Local)
        End Function

        Public ReadOnly Property Id As String
            Get
                Return pZona.Id
            End Get
        End Property

        Public ReadOnly Property Descripcion As String
            Get
                Return pZona.DisplayName
            End Get
        End Property

        Public Function ConvertUTCToTimeZoneDate(ByVal aFechaUTC As Date) As Date
            Return TimeZoneInfo.ConvertTimeFromUtc(Date.SpecifyKind(aFechaUTC, DateTimeKind.Utc), pZona)
        End Function

        ''' <summary>
        ''' A wall-clock time skipped by a daylight-saving change (it does not exist in the zone)
        ''' is taken one hour later.
        ''' </summary>
        Public Function ConvertTimeZoneDateToUTC(ByVal aFecha As Date) As Date
            Dim f As Date = Date.SpecifyKind(aFecha, DateTimeKind.Unspecified)
            If pZona.IsInvalidTime(f) Then f = f.AddHours(1)
            Return TimeZoneInfo.ConvertTimeToUtc(f, pZona)
        End Function

    End Class

End Namespace
