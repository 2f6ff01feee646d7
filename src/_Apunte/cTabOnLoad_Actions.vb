Namespace _Apunte

    ''' <summary>
    ''' The values that a tab's on-load calculation gives for its Visible and Estatico results
    ''' (cCalculoResultado_ParaTabOnload): 0 leaves the tab as it is.
    ''' </summary>
    Public Class cTabOnLoad_Actions

        ''' <summary>
        ''' Visible result: the tab is hidden.
        ''' </summary>
        Public Shared ReadOnly Property Tab_not_visible As Integer
            Get
                Return 2
            End Get
        End Property

        ''' <summary>
        ''' Estatico result: the tab stays out of the tab bar (it does not fade in and out).
        ''' </summary>
        Public Shared ReadOnly Property No_Desvanecer As Integer
            Get
                Return 1
            End Get
        End Property

    End Class

End Namespace
