Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' One person's part in an activity (AGENDA_TRABAJO): how they take part, the minutes they
    ''' spent (more than 0 once they finished it), whether they have seen it since it last
    ''' changed, their follow-up mark, their answer to a meeting, their last access, and who added
    ''' them and when.
    ''' </summary>
    <Serializable()>
    Public Class cAgendaTrabajo

        Private ReadOnly pAgenda As cAgenda
        Private pIdContrato As String = String.Empty
        Private pNombre As String = String.Empty
        Private pApellidos As String = String.Empty
        Private pModo As eModoAgenda = eModoAgenda.Normal
        Private pMinutos As Integer
        Private pVisto As Boolean
        Private pMarca As Boolean
        Private pConfirmado As Integer = -1
        Private pFUltAcc As Object
        Private pOriginalFUlAcc As Object
        Private pIdQuienIncorpora As String = String.Empty
        Private pNbQuienIncorpora As String = String.Empty
        Private pCuandoIncorpora As Object
        Private pEnBaseDeDatos As Boolean
        Private pAjeno As Boolean

        ''' <summary>Changed in memory and still to be saved.</summary>
        Public Property Modificado As Boolean

        ''' <summary>
        ''' A new participation of aEmpleado in aAgenda, added now by the current user; it is not
        ''' stored until Insert.
        ''' </summary>
        Friend Sub New(ByVal aAgenda As cAgenda, ByVal aEmpleado As cEmpleadoBase, ByVal aModo As eModoAgenda)
            pAgenda = aAgenda
            pIdContrato = aEmpleado.IDContrato
            pNombre = aEmpleado.Nombre
            pApellidos = aEmpleado.Apellidos
            pModo = aModo
            pVisto = (pIdContrato = CStr(aAgenda.MiCom.MiContratoId))
            pIdQuienIncorpora = CStr(aAgenda.MiCom.MiContratoId)
            pNbQuienIncorpora = aAgenda.MiCom.MiNombre
            pCuandoIncorpora = aAgenda.MiCom.BaseDatos.Now()
            Modificado = True
        End Sub

        ''' <summary>
        ''' The participation read from one row of AGENDA_TRABAJO (with the names of the person and
        ''' of who added them).
        ''' </summary>
        Friend Sub New(ByVal aAgenda As cAgenda, ByVal aFila As DataRow)
            pAgenda = aAgenda
            pIdContrato = Convert.ToString(aFila("IdContrato"))
            pNombre = Convert.ToString(aFila("Nombre")).Trim
            pApellidos = Convert.ToString(aFila("Apellidos")).Trim
            pModo = CType(CInt(aFila("Modo")), eModoAgenda)
            pMinutos = CInt(aFila("Minutos"))
            pVisto = CInt(aFila("Visto")) <> 0
            pMarca = CInt(aFila("Marca")) <> 0
            pConfirmado = CInt(aFila("Confirmado"))
            pFUltAcc = If(IsDBNull(aFila("FUltAcc")), Nothing, aFila("FUltAcc"))
            pOriginalFUlAcc = pFUltAcc
            pIdQuienIncorpora = Convert.ToString(aFila("IdContratoIncorpora"))
            pNbQuienIncorpora = (Convert.ToString(aFila("NbIncorpora")).Trim & " " & Convert.ToString(aFila("ApellIncorpora")).Trim).Trim
            pCuandoIncorpora = If(IsDBNull(aFila("FIncorpora")), Nothing, aFila("FIncorpora"))
            pEnBaseDeDatos = True
        End Sub

        ''' <summary>
        ''' The viewpoint of the current user on an activity they do not take part in: it is never
        ''' stored, and nothing done to it is saved.
        ''' </summary>
        Friend Shared Function NuevoAjeno(ByVal aAgenda As cAgenda) As cAgendaTrabajo
            Dim Emp As cEmpleadoBase = aAgenda.MiCom.MiEmpleadoObject
            Dim T As cAgendaTrabajo
            If Emp Is Nothing Then
                Emp = New cEmpleado(aAgenda.MiCom)
            End If
            T = New cAgendaTrabajo(aAgenda, Emp, eModoAgenda.Normal)
            T.pIdContrato = CStr(aAgenda.MiCom.MiContratoId)
            T.pAjeno = True
            T.pVisto = True
            T.Modificado = False
            Return T
        End Function

        Public ReadOnly Property ContratoId As String
            Get
                Return pIdContrato
            End Get
        End Property

        Public ReadOnly Property ParticipanteNombreCompleto As String
            Get
                Return (pNombre & " " & pApellidos).Trim
            End Get
        End Property

        Public Property Modo As eModoAgenda
            Get
                Return pModo
            End Get
            Set(ByVal value As eModoAgenda)
                If pModo <> value Then Modificado = True
                pModo = value
            End Set
        End Property

        ''' <summary>
        ''' Minutes spent on the activity; more than 0 means this person finished it.
        ''' </summary>
        Public Property Minutos As Integer
            Get
                Return pMinutos
            End Get
            Set(ByVal value As Integer)
                If pMinutos <> value Then Modificado = True
                pMinutos = value
            End Set
        End Property

        Public ReadOnly Property Visto As Boolean
            Get
                Return pVisto
            End Get
        End Property

        Friend Property Marca As Boolean
            Get
                Return pMarca
            End Get
            Set(ByVal value As Boolean)
                pMarca = value
            End Set
        End Property

        ''' <summary>
        ''' The answer to a meeting: 1 attends, 0 does not, -1 not answered yet.
        ''' </summary>
        Public ReadOnly Property Confirmado As Integer
            Get
                Return pConfirmado
            End Get
        End Property

        Public ReadOnly Property FUltAcc As _Comunes.cCIBFecha
            Get
                Return New _Comunes.cCIBFecha(pFUltAcc)
            End Get
        End Property

        ''' <summary>
        ''' The last access as it was when the activity was read, before this visit: what is newer
        ''' than it is new to this person.
        ''' </summary>
        Public ReadOnly Property OriginalFUlAcc As _Comunes.cCIBFecha
            Get
                Return New _Comunes.cCIBFecha(pOriginalFUlAcc)
            End Get
        End Property

        Public ReadOnly Property IdContratoQuienIncorpora As String
            Get
                Return pIdQuienIncorpora
            End Get
        End Property

        Public ReadOnly Property QuienIncorporaNombreCompleto As String
            Get
                Return pNbQuienIncorpora
            End Get
        End Property

        Public ReadOnly Property CuandoIncorpora As _Comunes.cCIBFecha
            Get
                Return New _Comunes.cCIBFecha(pCuandoIncorpora)
            End Get
        End Property

        ''' <summary>
        ''' The state of the activity for this person.
        ''' </summary>
        Friend ReadOnly Property Estado As eEstadoActividad
            Get
                If pAgenda.Anulada Then Return eEstadoActividad.Anulada
                If pModo = eModoAgenda.Informado Then Return eEstadoActividad.Informativa
                If pMinutos > 0 Then Return eEstadoActividad.Finalizada
                Return eEstadoActividad.Pendiente
            End Get
        End Property

        ''' <summary>
        ''' What the activity is for this person (pending, finished, informative, cancelled), in
        ''' the user's language.
        ''' </summary>
        Public ReadOnly Property ActividadNb As String
            Get
                Return pAgenda.MiCom.GetWord(cAgenda.strXEstadoActividad(Estado), Nothing)
            End Get
        End Property

        Friend ReadOnly Property EnBaseDeDatos As Boolean
            Get
                Return pEnBaseDeDatos
            End Get
        End Property

        ''' <summary>
        ''' Stores the participation in an activity that is already stored.
        ''' </summary>
        Public Sub Insert()
            If pAjeno OrElse pEnBaseDeDatos Then Exit Sub
            pAgenda.MiCom.BaseDatos.Ejecutar("INSERT INTO AGENDA_TRABAJO (IdAgenda, IdContrato, Modo, Minutos, Visto, Marca, Confirmado, FUltAcc, IdContratoIncorpora, FIncorpora) " _
                & "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
                CInt(pAgenda.IdAgenda), CInt(pIdContrato), CInt(pModo), pMinutos, If(pVisto, 1, 0), If(pMarca, 1, 0), pConfirmado,
                pFUltAcc, If(pIdQuienIncorpora = String.Empty, Nothing, CObj(CInt(Val(pIdQuienIncorpora)))), pCuandoIncorpora)
            pEnBaseDeDatos = True
            Modificado = False
        End Sub

        ''' <summary>
        ''' Saves mode, minutes and seen flag; a participation not yet stored is stored now. False
        ''' when nothing was saved (the current user's view of an activity they are not in).
        ''' </summary>
        Public Function Update() As Boolean
            If pAjeno Then Return False
            If Not pEnBaseDeDatos Then
                Insert()
                Return True
            End If
            Dim n As Integer = pAgenda.MiCom.BaseDatos.Ejecutar("UPDATE AGENDA_TRABAJO SET Modo = @p0, Minutos = @p1, Visto = @p2 WHERE IdAgenda = @p3 AND IdContrato = @p4",
                CInt(pModo), pMinutos, If(pVisto, 1, 0), CInt(pAgenda.IdAgenda), CInt(pIdContrato))
            Modificado = False
            Return n > 0
        End Function

        ''' <summary>
        ''' Removes the person from the stored activity. False when the removal failed.
        ''' </summary>
        Public ReadOnly Property Delete As Boolean
            Get
                If pAjeno Then Return False
                Try
                    If pEnBaseDeDatos Then
                        pAgenda.MiCom.BaseDatos.Ejecutar("DELETE FROM AGENDA_TRABAJO WHERE IdAgenda = @p0 AND IdContrato = @p1", CInt(pAgenda.IdAgenda), CInt(pIdContrato))
                        pAgenda.MiCom.BaseDatos.Ejecutar("DELETE FROM AGENDA_SOLICITUDRESPUESTA WHERE IdAgenda = @p0 AND (IdSolicitante = @p1 OR IdPerseguido = @p1)", CInt(pAgenda.IdAgenda), CInt(pIdContrato))
                        pEnBaseDeDatos = False
                    End If
                    Return True
                Catch ex As Exception
                    pAgenda.MiCom.TrataError(ex.Message, "cAgendaTrabajo.Delete", pIdContrato, False)
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Marks the activity as seen (and records this access) or as not seen by this person.
        ''' </summary>
        Public Sub MarcarcomoVisto(ByVal aVisto As Boolean)
            pVisto = aVisto
            If pAjeno OrElse Not pEnBaseDeDatos Then Exit Sub
            If aVisto Then
                pAgenda.MiCom.BaseDatos.Ejecutar("UPDATE AGENDA_TRABAJO SET Visto = 1, FUltAcc = LOCALTIMESTAMP WHERE IdAgenda = @p0 AND IdContrato = @p1", CInt(pAgenda.IdAgenda), CInt(pIdContrato))
                pFUltAcc = pAgenda.MiCom.BaseDatos.Now()
            Else
                pAgenda.MiCom.BaseDatos.Ejecutar("UPDATE AGENDA_TRABAJO SET Visto = 0 WHERE IdAgenda = @p0 AND IdContrato = @p1", CInt(pAgenda.IdAgenda), CInt(pIdContrato))
            End If
        End Sub

    End Class

End Namespace
