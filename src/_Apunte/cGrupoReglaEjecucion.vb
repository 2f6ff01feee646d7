Imports System.Xml

Namespace _Apunte

    ''' <summary>
    ''' One recorded execution of a rule in a process step (a row of WF_HISTORIALPROCESO_REGLA):
    ''' its order among the step's executions and its XML (XMLGRENode). The XML's root
    ''' (gre) says when the rule ran (momento, fecha), which rule (nombre, regla), what it is
    ''' (tregla, ejecmultiple), the fields it writes (nres, ndict) and the answer of the step
    ''' (respuesta); each child (grupo) is a group of conditions, each condition (cond) with its
    ''' operands (op1nb, op1, op2, op3), its operator (cond), whether it held (eval) and, when it
    ''' gave the result (asig), the result and verdict (res, dict); conditions nest.
    ''' </summary>
    Public Class cGrupoReglaEjecucion
        Inherits cClaseBaseConCCom

        Private pId As String = String.Empty
        Private pOrden As Integer
        Private pXML As XmlNode

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' Reads the current row of a query of WF_HISTORIALPROCESO_REGLA (ID, ORDEN, XML). False
        ''' when its XML is missing or not XML.
        ''' </summary>
        Public Function LoadXRow(ByVal aRs As _Comunes.cSelect_) As Boolean
            Try
                pId = aRs.Campo("ID").ToString
                pOrden = CInt(aRs.CampoNum("ORDEN", 0))
                Dim texto As String = _Comunes.cUtilCadena.aPantalla(aRs.Campo("XML"))
                If _Comunes.cUtilCadena.IsNull(texto) Then Return False
                Dim doc As New XmlDocument
                doc.LoadXml(texto)
                pXML = doc.DocumentElement
                Return True
            Catch ex As Exception
                TrataError(ex, "LoadXRow", String.Empty, False)
                Return False
            End Try
        End Function

        Public ReadOnly Property Id As String
            Get
                Return pId
            End Get
        End Property

        ''' <summary>
        ''' The place of the execution among the step's; 99999999 and above for rules run in
        ''' sequence.
        ''' </summary>
        Public ReadOnly Property Orden As Integer
            Get
                Return pOrden
            End Get
        End Property

        Public ReadOnly Property XMLGRENode As XmlNode
            Get
                Return pXML
            End Get
        End Property

    End Class

End Namespace
