Namespace _Apunte

    ''' <summary>
    ''' Columns of the Bootstrap grid (of 12) that an element takes at each screen size. Also used
    ''' as a running counter of the columns already filled in a row.
    ''' </summary>
    Public Class cNcol

        Public Const MAXNCOL As Integer = 12

        Public Property NcolXs As Integer
        Public Property NcolSm As Integer
        Public Property NcolMd As Integer
        Public Property NcolLg As Integer

        ''' <summary>
        ''' An empty counter (every size at 0).
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The same number of columns at every size.
        ''' </summary>
        Public Sub New(ByVal aNcol As Integer)
            Me.New(aNcol, aNcol, aNcol, aNcol)
        End Sub

        Public Sub New(ByVal aNcolXs As Integer, ByVal aNcolSm As Integer, ByVal aNcolMd As Integer, ByVal aNcolLg As Integer)
            NcolXs = aNcolXs
            NcolSm = aNcolSm
            NcolMd = aNcolMd
            NcolLg = aNcolLg
        End Sub

        ''' <summary>
        ''' True when no size has any column.
        ''' </summary>
        Public ReadOnly Property isNull As Boolean
            Get
                Return NcolXs = 0 AndAlso NcolSm = 0 AndAlso NcolMd = 0 AndAlso NcolLg = 0
            End Get
        End Property

        ''' <summary>
        ''' Adds an element's columns to this counter (arguments from the largest size down).
        ''' </summary>
        Public Sub Incrementa(ByVal aNcolLg As Integer, ByVal aNcolMd As Integer, ByVal aNcolSm As Integer, ByVal aNcolXs As Integer)
            NcolLg += aNcolLg
            NcolMd += aNcolMd
            NcolSm += aNcolSm
            NcolXs += aNcolXs
        End Sub

        ''' <summary>
        ''' True when adding aElemento to this counter would pass 12 columns at some size.
        ''' </summary>
        Public Function DesbordamientoNcol(ByVal aElemento As cNcol) As Boolean
            If aElemento Is Nothing Then Return False
            Return NcolXs + aElemento.NcolXs > MAXNCOL OrElse NcolSm + aElemento.NcolSm > MAXNCOL _
                OrElse NcolMd + aElemento.NcolMd > MAXNCOL OrElse NcolLg + aElemento.NcolLg > MAXNCOL
        End Function

        ''' <summary>
        ''' The Bootstrap classes for these columns, e.g. " col-xs-12 col-sm-6 col-md-6 col-lg-4 ".
        ''' A size at 0 gets no class.
        ''' </summary>
        Public Function ResponsiveClass() As String
            Dim s As New Text.StringBuilder(" ")
            If NcolXs > 0 Then s.Append("col-xs-" & Math.Min(NcolXs, MAXNCOL) & " ")
            If NcolSm > 0 Then s.Append("col-sm-" & Math.Min(NcolSm, MAXNCOL) & " ")
            If NcolMd > 0 Then s.Append("col-md-" & Math.Min(NcolMd, MAXNCOL) & " ")
            If NcolLg > 0 Then s.Append("col-lg-" & Math.Min(NcolLg, MAXNCOL) & " ")
            Return s.ToString()
        End Function

    End Class

End Namespace
