Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' Who calls JasperVisualize4Plan: the identity is the key of a sign-in token (SYS_TOKEN, as
    ''' WSPlan hands them out); while it is valid, the calls act on the reports of that token's
    ''' contract (JASPER_INFORME), and on no one else's. Every answer that fails leaves its reason
    ''' in Mensaje.
    ''' </summary>
    Public Class cReportIdentity
        Inherits cClaseBaseConCCom

        Private ReadOnly pIdentidad As String
        Private pIdContrato As Integer
        Private pValida As Boolean

        Public Sub New(ByVal aCom As cComunArea, ByVal aIdentidad As String)
            MyBase.New(aCom)
            pIdentidad = If(aIdentidad, String.Empty).Trim()
        End Sub

        ''' <summary>
        ''' True when the identity is a token that exists, is enabled and has not expired; the
        ''' common area then takes that contract's data.
        ''' </summary>
        Public Function IdentidadValida(ByRef Mensaje As String) As Boolean
            pValida = False
            If pIdentidad = String.Empty Then
                Mensaje = MiCom.GetWord("¬Identidad no válida", Nothing)
                Return False
            End If
            Dim Token As New cToken(MiCom, pIdentidad)
            If Not Token.EsValido OrElse Not Integer.TryParse(Token.IdContrato, pIdContrato) Then
                Mensaje = MiCom.GetWord("¬Identidad no válida", Nothing)
                Return False
            End If
            MiCom.BuscarDatosGenerales_ConIdContrato(pIdContrato)
            pValida = True
            Return True
        End Function

        Private Function Comprobar(ByRef Mensaje As String) As Boolean
            If pValida Then Return True
            Return IdentidadValida(Mensaje)
        End Function

        ''' <summary>
        ''' The reports of the identity's contract, by name, without their content.
        ''' </summary>
        Public Function JasperVisualize4Plan_reports(ByRef Mensaje As String) As List(Of JasperVisualize4Plan_ReportInfo)
            Dim Lista As New List(Of JasperVisualize4Plan_ReportInfo)
            If Not Comprobar(Mensaje) Then Return Lista
            For Each R As DataRow In MiCom.BaseDatos.Tabla("SELECT ID, NOMBRE FROM JASPER_INFORME WHERE IDCONTRATO = @p0 ORDER BY NOMBRE, ID", pIdContrato).Rows
                Lista.Add(New JasperVisualize4Plan_ReportInfo(CInt(R("ID")), Convert.ToString(R("NOMBRE")), Nothing))
            Next
            Return Lista
        End Function

        ''' <summary>
        ''' The report aId with its content; Nothing (and the reason in Mensaje) when the contract
        ''' has no such report.
        ''' </summary>
        Public Function JasperVisualize4Plan_report(ByVal aId As Integer, ByRef Mensaje As String) As JasperVisualize4Plan_ReportInfo
            If Not Comprobar(Mensaje) Then Return Nothing
            Dim Dt As DataTable = MiCom.BaseDatos.Tabla("SELECT ID, NOMBRE, CONTENIDO FROM JASPER_INFORME WHERE ID = @p0 AND IDCONTRATO = @p1", aId, pIdContrato)
            If Dt.Rows.Count = 0 Then
                Mensaje = MiCom.GetWord("¬El informe no existe", Nothing)
                Return Nothing
            End If
            Dim R As DataRow = Dt.Rows(0)
            Return New JasperVisualize4Plan_ReportInfo(CInt(R("ID")), Convert.ToString(R("NOMBRE")), If(IsDBNull(R("CONTENIDO")), Nothing, CStr(R("CONTENIDO"))))
        End Function

        ''' <summary>
        ''' Keeps a new report of the contract and answers its id; "" (and the reason in Mensaje)
        ''' without a name.
        ''' </summary>
        Public Function JasperVisualize4Plan_newreport(ByVal aNombre As String, ByVal aContenido As String, ByRef Mensaje As String) As String
            If Not Comprobar(Mensaje) Then Return String.Empty
            If _Comunes.cUtilCadena.IsNull(aNombre) Then
                Mensaje = MiCom.GetWord("¬Falta el nombre del informe", Nothing)
                Return String.Empty
            End If
            Dim Id As Object = MiCom.BaseDatos.Escalar("INSERT INTO JASPER_INFORME (IDCONTRATO, NOMBRE, CONTENIDO) VALUES (@p0, @p1, @p2) RETURNING ID",
                                                       pIdContrato, aNombre.Trim(), If(CObj(aContenido), DBNull.Value))
            Return Convert.ToString(Id)
        End Function

        ''' <summary>
        ''' Changes the name and content of the contract's report aId; False when it has no such
        ''' report.
        ''' </summary>
        Public Function JasperVisualize4Plan_updreport(ByVal aId As Integer, ByVal aNombre As String, ByVal aContenido As String, ByRef Mensaje As String) As Boolean
            If Not Comprobar(Mensaje) Then Return False
            If _Comunes.cUtilCadena.IsNull(aNombre) Then
                Mensaje = MiCom.GetWord("¬Falta el nombre del informe", Nothing)
                Return False
            End If
            Dim n As Integer = MiCom.BaseDatos.Ejecutar("UPDATE JASPER_INFORME SET NOMBRE = @p0, CONTENIDO = @p1, FECHAMODIFICACION = LOCALTIMESTAMP WHERE ID = @p2 AND IDCONTRATO = @p3",
                                                        aNombre.Trim(), If(CObj(aContenido), DBNull.Value), aId, pIdContrato)
            If n = 0 Then Mensaje = MiCom.GetWord("¬El informe no existe", Nothing)
            Return n > 0
        End Function

        ''' <summary>
        ''' Removes the contract's report aId; False when it has no such report.
        ''' </summary>
        Public Function JasperVisualize4Plan_remreport(ByVal aId As Integer, ByRef Mensaje As String) As Boolean
            If Not Comprobar(Mensaje) Then Return False
            Dim n As Integer = MiCom.BaseDatos.Ejecutar("DELETE FROM JASPER_INFORME WHERE ID = @p0 AND IDCONTRATO = @p1", aId, pIdContrato)
            If n = 0 Then Mensaje = MiCom.GetWord("¬El informe no existe", Nothing)
            Return n > 0
        End Function

    End Class

End Namespace
