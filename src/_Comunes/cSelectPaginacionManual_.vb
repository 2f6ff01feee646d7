Namespace _Comunes

    ''' <summary>
    ''' A query read by pages, with its timeout and the kind and text it leaves in the debug
    ''' buffer, and the values of its parameters (@p0, @p1, ...).
    ''' </summary>
    Public Class cSelectPaginacionManual_
        Inherits cSelect_

        Public Sub New(ByVal aBD As cbasedatos, ByVal aSQL As String, ByVal aPaginar As Boolean, ByVal aColumnaId As String, ByVal aTimeOut As Integer, ByVal aTipo As CDebugItem.eTipoCodigo, ByVal aInfo As String, Optional ByVal aValores As Object() = Nothing)
            MyBase.New(aBD.TablaConTipo(aSQL, aTipo, aInfo, aTimeOut, aValores))
        End Sub

    End Class

End Namespace
