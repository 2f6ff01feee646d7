' Loads, inserts and updates one row of WF_DIAGRAMA, mapping its TIPO, TITULO and DATOS columns
' onto Tipo, Titulo and Datos. Id stays empty until LoadXId or Insert sets it, and ToString
' returns it, so the stored text of a diagram is its row id.
Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A diagram of a diagram field (WF_DIAGRAMA): its kind, title and the JSON the page draws
    ''' (Datos). Its text is its id, which the field's column keeps.
    ''' </summary>
    Public Class cDiagrama
        Inherits cClaseBaseConCCom

        ''' <summary>
        ''' TIPO stores these as integers; LoadXId casts the stored integer without checking that it
        ''' is defined here.
        ''' </summary>
        Public Enum eTipoDiagrama
            Mapa = 0
            Proceso = 1
        End Enum

        Private pId As String = String.Empty

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        Public Property Tipo As eTipoDiagrama = eTipoDiagrama.Mapa
        Public Property Titulo As String = String.Empty
        Public Property Datos As String = String.Empty

        ''' <summary>The id (empty until it is stored).</summary>
        Public ReadOnly Property Id As String
            Get
                Return pId
            End Get
        End Property

        Public Function LoadXId(ByVal aId As String) As Boolean
            Dim Id As Integer
            ' A blank or non-numeric id returns False before any query; " 42 " trims and parses to
            ' 42.
            If Not Integer.TryParse(Convert.ToString(aId).Trim, Id) Then Return False
            Dim T As DataTable = MiCom.BaseDatos.Tabla("SELECT ID, TIPO, TITULO, DATOS FROM WF_DIAGRAMA WHERE ID = @p0", Id)
            If T.Rows.Count = 0 Then Return False
            pId = T.Rows(0)("ID").ToString
            Tipo = CType(CInt(T.Rows(0)("TIPO")), eTipoDiagrama)
            Titulo = If(IsDBNull(T.Rows(0)("TITULO")), String.Empty, T.Rows(0)("TITULO").ToString)
            Datos = If(IsDBNull(T.Rows(0)("DATOS")), String.Empty, T.Rows(0)("DATOS").ToString)
            Return True
        End Function

        Public Sub Insert()
            ' RETURNING ID hands back the new row's id, which becomes pId.
            pId = MiCom.BaseDatos.Escalar("INSERT INTO WF_DIAGRAMA (TIPO, TITULO, DATOS) VALUES (@p0, @p1, @p2) RETURNING ID", CInt(Tipo), Titulo, Datos).ToString
        End Sub

        Public Sub Update()
            ' CInt(pId) needs a numeric id, so the diagram must first come from Insert or a
            ' successful LoadXId.
            MiCom.BaseDatos.Ejecutar("UPDATE WF_DIAGRAMA SET TIPO = @p0, TITULO = @p1, DATOS = @p2 WHERE ID = @p3", CInt(Tipo), Titulo, Datos, CInt(pId))
        End Sub

        Public Overrides Function ToString() As String
            Return pId
        End Function

    End Class

End Namespace
