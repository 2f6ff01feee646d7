Imports System.Data
Imports System.Globalization

Namespace _Apunte

    ''' <summary>
    ''' A person of the company through the contract that identifies them everywhere
    ''' (VW_EMPLEADO: the contract SYS_CONTRATO, the person SYS_USUARIO and their EMPLEADO data):
    ''' names, area and post, whether the contract is in force, and the culture and time zone in
    ''' which that person reads dates and numbers.
    ''' </summary>
    <Serializable()>
    Public Class cEmpleadoBase

        ''' <summary>
        ''' The columns every employee is read with; the WHERE is added by the caller.
        ''' </summary>
        Protected Friend Const SQL_EMPLEADO As String = "SELECT e.IdContrato, e.DNI, e.Nombre, e.Apellidos, e.NbAlias, e.Activo, e.Cultura, e.ZonaHoraria, e.NbArea, e.NbPuesto " _
            & "FROM VW_EMPLEADO e "

        Protected pIdContrato As String = String.Empty
        Protected pDNI As String = String.Empty
        Protected pNombre As String = String.Empty
        Protected pApellidos As String = String.Empty
        Protected pNbAlias As String = String.Empty
        Protected pNbArea As String = String.Empty
        Protected pNbPuesto As String = String.Empty
        Protected pActivo As Boolean
        Protected pCultura As String = String.Empty
        Protected pZonaHoraria As String = String.Empty
        <NonSerialized()> Private pCultureInfo As System.Globalization.CultureInfo
        Private pTimeZone As cTimeZoneInfo

        ''' <summary>
        ''' Takes the values of one row read with SQL_EMPLEADO.
        ''' </summary>
        Protected Friend Sub CargarDesdeFila(ByVal aFila As DataRow)
            pIdContrato = Convert.ToString(aFila("IdContrato"))
            pDNI = pTexto(aFila("DNI"))
            pNombre = pTexto(aFila("Nombre"))
            pApellidos = pTexto(aFila("Apellidos"))
            pNbAlias = pTexto(aFila("NbAlias"))
            pNbArea = pTexto(aFila("NbArea"))
            pNbPuesto = pTexto(aFila("NbPuesto"))
            pActivo = Not IsDBNull(aFila("Activo")) AndAlso CInt(aFila("Activo")) <> 0
            pCultura = pTexto(aFila("Cultura"))
            pZonaHoraria = pTexto(aFila("ZonaHoraria"))
            pCultureInfo = Nothing
            pTimeZone = Nothing
        End Sub

        Private Shared Function pTexto(ByVal aValor As Object) As String
            If aValor Is Nothing OrElse IsDBNull(aValor) Then Return String.Empty
            Return CStr(aValor).Trim
        End Function

        Public ReadOnly Property IDContrato As String
            Get
                Return pIdContrato
            End Get
        End Property

        Public ReadOnly Property DNI As String
            Get
                Return pDNI
            End Get
        End Property

        Public ReadOnly Property Nombre As String
            Get
                Return pNombre
            End Get
        End Property

        Public ReadOnly Property Apellidos As String
            Get
                Return pApellidos
            End Get
        End Property

        Public ReadOnly Property NombreCompleto As String
            Get
                Return (pNombre & " " & pApellidos).Trim
            End Get
        End Property

        Public ReadOnly Property NbAlias As String
            Get
                Return pNbAlias
            End Get
        End Property

        Public ReadOnly Property NbArea As String
            Get
                Return pNbArea
            End Get
        End Property

        Public ReadOnly Property NbPuesto As String
            Get
                Return pNbPuesto
            End Get
        End Property

        Public ReadOnly Property Activo As Boolean
            Get
                Return pActivo
            End Get
        End Property

        ''' <summary>
        ''' The culture of the person (SYS_USUARIO.CULTURA, e.g. es-ES); the server's culture when it
        ''' is empty or unknown.
        ''' </summary>
        Public ReadOnly Property CultureInfo As System.Globalization.CultureInfo
            Get
                If pCultureInfo Is Nothing Then
                    pCultureInfo = System.Globalization.CultureInfo.CurrentCulture
                    If pCultura <> String.Empty Then
                        Try
                            pCultureInfo = System.Globalization.CultureInfo.GetCultureInfo(pCultura)
                        Catch ex As CultureNotFoundException
                        End Try
                    End If
                End If
                Return pCultureInfo
            End Get
        End Property

        ''' <summary>
        ''' The country of the culture (ES for es-ES), as the number formatters of the page take it;
        ''' the language when the culture names no country.
        ''' </summary>
        Public ReadOnly Property CulturaPais As String
            Get
                Try
                    Return New RegionInfo(CultureInfo.Name).TwoLetterISORegionName
                Catch ex As ArgumentException
                    Return CultureInfo.TwoLetterISOLanguageName
                End Try
            End Get
        End Property

        ''' <summary>
        ''' The time zone of the person (EMPLEADO.ZonaHoraria); the server's zone when empty.
        ''' </summary>
        Public ReadOnly Property TimeZone As cTimeZoneInfo
            Get
                If pTimeZone Is Nothing Then
                    If pZonaHoraria = String.Empty Then
                        pTimeZone = cTimeZoneInfo.LocalTimeZoneInfo()
                    Else
                        pTimeZone = New cTimeZoneInfo(pZonaHoraria)
                    End If
                End If
                Return pTimeZone
            End Get
        End Property

    End Class

End Namespace
