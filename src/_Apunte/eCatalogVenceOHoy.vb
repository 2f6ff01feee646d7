Namespace _Apunte

    ''' <summary>
    ''' When an activity falls against today (column ATRASADAHOYPLANIFICADA of the activity
    ''' views): 0 is overdue, tHoy today and tPlanificada a later day.
    ''' </summary>
    Public Enum eCatalogVenceOHoy
        tHoy = 1
        tPlanificada = 2
    End Enum

End Namespace
