Namespace _Apunte

    ''' <summary>
    ''' The audit trail of what users do in forms and processes (SYS_AUDITORIA), written while the
    ''' option CONFIG_AUDITORIA is on.
    ''' </summary>
    Public Class cAuditoria

        Public Const OPCION_AUDITORIA As String = "CONFIG_AUDITORIA"

        Public Enum eAuditoriaAccion
            Visita
            Modificacion
            modificar
            Borrar
            Borrado
            Pulsar
            ClickEnboton
            EjecucionBotonDefinido
        End Enum

        ''' <summary>
        ''' A button (design element) of a form was pressed.
        ''' </summary>
        Public Shared Sub LogAudit_Boton_(ByVal aCom As cComunArea, ByVal Accion As eAuditoriaAccion, ByVal ElementoDiseno As cCatalogFormularioElementoDiseno)
            If ElementoDiseno Is Nothing Then Return
            pRegistrar(aCom, Accion, "BOTON", ElementoDiseno.Id, String.Empty, String.Empty, ElementoDiseno.Titulo)
        End Sub

        ''' <summary>
        ''' A subform field (campo formulario) was changed, or a row of it deleted.
        ''' </summary>
        Public Shared Sub LogAudit_Campoformulario_(ByVal aCom As cComunArea, ByVal Accion As eAuditoriaAccion, ByVal CampoFormulario As cCatalogProcesoCampo_Formulario)
            If CampoFormulario Is Nothing Then Return
            pRegistrar(aCom, Accion, "CAMPOFORMULARIO", CampoFormulario.Nombre, String.Empty, String.Empty, String.Empty)
        End Sub

        ''' <summary>
        ''' A form was opened; Escritura is True when it was opened for writing.
        ''' </summary>
        Public Shared Sub LogAudit_Formulario_(ByVal aCom As cComunArea, ByVal Accion As eAuditoriaAccion, ByVal Formulario As cCatalogFormulario, ByVal Escritura As Object)
            If Formulario Is Nothing Then Return
            Dim Detalle As String = If(Escritura IsNot Nothing AndAlso CBool(Escritura), "ESCRITURA", "LECTURA")
            pRegistrar(aCom, Accion, "FORMULARIO", Formulario.Nombre, Formulario.Nombre, Formulario.IdRegistroDatos, Detalle)
        End Sub

        ''' <summary>
        ''' An action on the process of an activity (agenda), from a form; Detalle and IdTipoBoton
        ''' say which (for example the type of the button pressed).
        ''' </summary>
        Public Shared Sub LogAudit_Proceso_(ByVal aCom As cComunArea, ByVal Proceso As cProceso, ByVal Accion As eAuditoriaAccion, ByVal Detalle As Object, ByVal Formulario As cCatalogFormulario, ByVal IdTipoBoton As Object)
            If Proceso Is Nothing Then Return
            Dim Texto As String = String.Empty
            If Detalle IsNot Nothing Then Texto = Detalle.ToString()
            If IdTipoBoton IsNot Nothing Then Texto = (Texto & " BOTON:" & IdTipoBoton.ToString()).Trim()
            pRegistrar(aCom, Accion, "PROCESO", Proceso.AgendaId,
                       If(Formulario Is Nothing, String.Empty, Formulario.Nombre),
                       If(Formulario Is Nothing, String.Empty, Formulario.IdRegistroDatos), Texto)
        End Sub

        ''' <summary>
        ''' One row of SYS_AUDITORIA, with the user's contract and the time of the database. A
        ''' failure goes to the log and is not passed on: the user's action goes on.
        ''' </summary>
        Private Shared Sub pRegistrar(ByVal aCom As cComunArea, ByVal Accion As eAuditoriaAccion, ByVal TipoObjeto As String, ByVal Objeto As String, ByVal Formulario As String, ByVal IdRegistro As String, ByVal Detalle As String)
            If aCom Is Nothing OrElse Not aCom.Habilitado(OPCION_AUDITORIA) Then Return
            Try
                aCom.BaseDatos.Ejecutar("INSERT INTO SYS_AUDITORIA (FECHA, IDCONTRATO, ACCION, TIPOOBJETO, OBJETO, FORMULARIO, IDREGISTRO, DETALLE)" &
                                        " VALUES (CURRENT_TIMESTAMP, @p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                                        CInt(aCom.MiContratoId), Accion.ToString(), TipoObjeto,
                                        If(Objeto, String.Empty), If(Formulario, String.Empty), If(IdRegistro, String.Empty), If(Detalle, String.Empty))
            Catch ex As Exception
                aCom.Log(ex, "cAuditoria." & TipoObjeto)
            End Try
        End Sub

    End Class

End Namespace
