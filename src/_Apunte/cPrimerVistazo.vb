Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' The first glance of a repository: its folders and attributes (PRIMERVISTAZO_ITEM), nested
    ''' by IDPADRE, each level in the order of ORDEN. Items holds the ones at the top.
    ''' </summary>
    Public Class cPrimerVistazo
        Inherits cClaseBaseConCCom

        Private ReadOnly pIdRepositorio As String
        Private pItems As New Collection

        Public Sub New(ByVal aCom As cComunArea, ByVal aIdRepositorio As String)
            MyBase.New(aCom)
            pIdRepositorio = If(aIdRepositorio, String.Empty).Trim()
            Cargar()
        End Sub

        Public ReadOnly Property IdRepositorio As String
            Get
                Return pIdRepositorio
            End Get
        End Property

        ''' <summary>
        ''' The folders and attributes at the top.
        ''' </summary>
        Public ReadOnly Property Items As Collection
            Get
                Return pItems
            End Get
        End Property

        ''' <summary>
        ''' Reads the items again from the database.
        ''' </summary>
        Public Sub Cargar()
            pItems = New Collection
            Dim Dt As DataTable = MiCom.BaseDatos.Tabla("SELECT ID, IDREPOSITORIO, IDPADRE, TIPO, NOMBRE, ICONO, SQLSELECT, SQLCOND, SQLORDEN, SQLGROUP, SQLFROMGROUP, FORMULARIO, ACTUALIZARNUMERO " &
                                                        "FROM PRIMERVISTAZO_ITEM WHERE IDREPOSITORIO = @p0 ORDER BY ORDEN, ID", pIdRepositorio)
            Dim PorId As New Dictionary(Of Integer, cPrimerVistazoItem)
            For Each R As DataRow In Dt.Rows
                Dim Item As cPrimerVistazoItem
                If Convert.ToString(R("TIPO")).Trim().ToUpperInvariant() = cPrimerVistazoItem.PREFIJO_CARPETA Then
                    Item = New cPrimerVistazoCarpeta(MiCom, R)
                Else
                    Item = New cPrimerVistazoAtributo(MiCom, R)
                End If
                PorId(Item.Id) = Item
            Next
            For Each R As DataRow In Dt.Rows
                Dim Item As cPrimerVistazoItem = PorId(CInt(R("ID")))
                Dim Padre As cPrimerVistazoItem = Nothing
                If Not IsDBNull(R("IDPADRE")) Then PorId.TryGetValue(CInt(R("IDPADRE")), Padre)
                If Padre Is Nothing Then
                    pItems.Add(Item, Item.Key)
                Else
                    Padre.AniadirInferior(Item)
                End If
            Next
        End Sub

        ''' <summary>
        ''' The folder, attribute or grouping whose key is aKey (see cPrimerVistazoItem.Key);
        ''' Nothing when there is none.
        ''' </summary>
        Public Function FindItem(ByVal aKey As String) As cPrimerVistazoItem
            If String.IsNullOrEmpty(aKey) Then Return Nothing
            For Each I As cPrimerVistazoItem In pItems
                Dim R As cPrimerVistazoItem = I.FindItem(aKey)
                If R IsNot Nothing Then Return R
            Next
            Return Nothing
        End Function

    End Class

End Namespace
