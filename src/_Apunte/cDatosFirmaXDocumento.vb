Imports System.Data
Imports System.Xml
Imports _Comunes

Namespace _Apunte

    ''' <summary>
    ''' The signatures of the file of a file field: the form's table keeps, beside the file's
    ''' column, a column of signature data (XML: &lt;firmas&gt;&lt;firma idcontrato="" nombre=""
    ''' fecha=""/&gt;…&lt;/firmas&gt;) and one of the signed file. Read for the record (and its
    ''' parent) of the form.
    ''' </summary>
    Public Class cDatosFirmaXDocumento
        Inherits cClaseBaseConCCom

        Private ReadOnly pTabla As String
        Private ReadOnly pColumnaDatos As String
        Private ReadOnly pColumnaArchivo As String
        Private ReadOnly pColumnaFirma As String
        Private ReadOnly pColumnaId As String
        Private ReadOnly pColumnaPadre As String
        Private ReadOnly pIdRegistro As String
        Private ReadOnly pIdRegistroPadre As String
        Private ReadOnly pFirmantes As New Dictionary(Of String, cDatosFirmaXContrato)

        Public Sub New(ByVal aCom As cComunArea, ByVal aTabla As Object, ByVal aColumnaDatos As Object, ByVal aColumnaArchivo As Object, ByVal aColumnaFirma As Object,
                       ByVal aColumnaId As Object, ByVal aColumnaPadre As Object, ByVal aIdRegistro As Object, ByVal aIdRegistroPadre As String)
            MyBase.New(aCom)
            pTabla = Convert.ToString(aTabla)
            pColumnaDatos = Convert.ToString(aColumnaDatos)
            pColumnaArchivo = Convert.ToString(aColumnaArchivo)
            pColumnaFirma = Convert.ToString(aColumnaFirma)
            pColumnaId = Convert.ToString(aColumnaId)
            pColumnaPadre = Convert.ToString(aColumnaPadre)
            pIdRegistro = Convert.ToString(aIdRegistro)
            pIdRegistroPadre = aIdRegistroPadre
        End Sub

        ''' <summary>
        ''' Reads the signers of the record. False when the table keeps no signature data or the
        ''' record can't be read.
        ''' </summary>
        Public Function Load() As Boolean
            pFirmantes.Clear()
            Dim BD As cbasedatos = MiCom.BaseDatos
            Try
                If cUtilCadena.IsNull(pIdRegistro) OrElse Not BD.IsValidTableName(pTabla) OrElse Not BD.IsValidColumnName(pColumnaId) Then Return False
                If Not BD.ExisteColumna(pColumnaDatos, pTabla) Then Return False
                Dim SQL As String = "SELECT " & pColumnaDatos & " FROM " & pTabla & " WHERE CAST(" & pColumnaId & " AS varchar) = @p0"
                Dim Valores As New List(Of Object) From {pIdRegistro}
                If Not cUtilCadena.IsNull(pColumnaPadre) AndAlso Not cUtilCadena.IsNull(pIdRegistroPadre) AndAlso BD.IsValidColumnName(pColumnaPadre) Then
                    SQL &= " AND CAST(" & pColumnaPadre & " AS varchar) = @p1"
                    Valores.Add(pIdRegistroPadre)
                End If
                Dim Datos As Object = BD.Escalar(SQL, Valores.ToArray)
                If Datos Is Nothing OrElse Datos.ToString.Trim = String.Empty Then Return True
                Dim Doc As New XmlDocument
                Doc.XmlResolver = Nothing
                Doc.LoadXml(Datos.ToString)
                For Each N As XmlNode In Doc.SelectNodes("//firma")
                    Dim Id As String = cUtilXML.strAttribute(N, "idcontrato", String.Empty)
                    If Id = String.Empty OrElse pFirmantes.ContainsKey(Id) Then Continue For
                    pFirmantes.Add(Id, New cDatosFirmaXContrato(Id, cUtilXML.strAttribute(N, "nombre", String.Empty), cUtilXML.strAttribute(N, "fecha", String.Empty)))
                Next
                Return True
            Catch ex As Exception
                TrataError(ex, "Load", pTabla & "." & pColumnaDatos & "[" & pIdRegistro & "]")
                Return False
            End Try
        End Function

        ''' <summary>Whether anyone signed.</summary>
        Public ReadOnly Property Con_Firmas As Boolean
            Get
                Return pFirmantes.Count > 0
            End Get
        End Property

        ''' <summary>The signers by contract id.</summary>
        Public Function ListaFirmantes() As Dictionary(Of String, cDatosFirmaXContrato)
            Return pFirmantes
        End Function

        ''' <summary>The signature of aIdContrato (Nothing when they did not sign).</summary>
        Public Function DatosFirmaXContrato(ByVal aIdContrato As String) As cDatosFirmaXContrato
            Dim F As cDatosFirmaXContrato = Nothing
            pFirmantes.TryGetValue(aIdContrato, F)
            Return F
        End Function

    End Class

End Namespace
