' Exposes script-callable JSON web methods that let a page read and edit the responsive layout of
' a form kept in the session: labels, column widths, order, containing block and conversion of the
' whole form. Each public method first calls InicializarOperacion, which fetches the page object
' and form from the session, gets the form's common area and database, and reopens it. The method
' then resolves the target element from the element-type code and the name or id given, changes or
' reads it, and saves. It closes the database on each of its own exits. Reordering inside a block
' is delegated to ReorderContainerBlock, and tab moves to ReordenarTabs.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports _Comunes
Imports _Apunte

''' <summary>
''' ScriptService together with the ScriptMethod attributes below lets client script call these
''' methods and get JSON back; EnableSession on each method is required because all state is read
''' from the session.
''' </summary>
<System.Web.Script.Services.ScriptService()> _
<WebService(Namespace:="http://tempuri.org/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<ToolboxItem(False)> _
Public Class ajxtoolResponsive
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns layout facts for one element; ElementType 1 is a form field, 2 a design element, 3 a
    ''' block, and any other value returns Nothing.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function GetInformation(ByVal nbform As String, ByVal nbcampo As String, ByVal IdValue As String, ByVal idvsesion As String, ByVal ElementType As Integer) As String()
        Dim AuxCom As cComunArea = Nothing
        Dim Axp As cAuxPage_
        Dim BD As cbasedatos = Nothing
        Axp = Nothing
        Dim cCom As cComunArea
        Dim obj As Object
        Dim Formulario As cCatalogFormulario = Nothing
        cCom = Nothing

        If Not InicializarOperacion(AuxCom, Axp, idvsesion, Formulario, nbform, IdValue, cCom, BD, "GetInformation") Then
            Return Nothing
        End If

        ' Dim Arr(5) gives indices 0 to 5; only 1 to 5 are filled: 1 responsive column class, 2
        ' form responsive status, 3 order, 4 type name, 5 field type id.
        Dim Arr(5) As String
        obj = Nothing
        ' Index 5 only gets a real value for fields, so design elements and blocks report "0".
        Arr(5) = "0"
        Select Case ElementType
            Case 1
                ' The incoming name may be a column name rather than a field key, so it is
                ' normalised before the lookup.
                nbcampo = ObtenerNombreCampo(Formulario, nbcampo)
                obj = Formulario.CamposFormulario(nbcampo)
                Arr(4) = obj.tipo.Nombre
                Arr(5) = obj.tipocampoid
            Case 2
                obj = Formulario.ElementosDiseno(nbcampo)
                Arr(4) = obj.tipoElementoDiseno.ToString
            Case 3
                ' Only blocks are checked for existence first; a missing block returns Nothing
                ' after closing the database.
                If Formulario.Bloques.Contains(nbcampo) Then
                    obj = Formulario.Bloques(nbcampo)
                    Arr(4) = obj.tipo.ToString
                Else
                    If BD IsNot Nothing Then BD.Cerrar()
                    Return Nothing
                End If
            Case Else
                If BD IsNot Nothing Then BD.Cerrar()
                Return Nothing
        End Select

        ' obj is late bound here, so ncol, orden and the type members must exist on whichever
        ' element kind was picked above.
        Arr(1) = obj.ncol.ResponsiveClass
        Arr(2) = Formulario.Responsive_Status
        Arr(3) = obj.orden.ToString
        If BD IsNot Nothing Then BD.Cerrar()
        Return Arr
    End Function

    ''' <summary>
    ''' Returns the title of a field or design element; blocks get an empty string, and a failed
    ''' initialisation returns a visible error text instead.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function GetLabel(ByVal nbform As String, ByVal nbcampo As String, ByVal IdValue As String, ByVal idvsesion As String, ByVal ElementType As Integer) As String
        Dim AuxCom As cComunArea = Nothing
        Dim Axp As cAuxPage_
        Dim BD As cbasedatos = Nothing
        Axp = Nothing
        Dim cCom As cComunArea
        Dim obj As Object
        Dim Formulario As cCatalogFormulario = Nothing
        cCom = Nothing

        If Not InicializarOperacion(AuxCom, Axp, idvsesion, Formulario, nbform, IdValue, cCom, BD, "GetLabel") Then
            Return "[Error al recuperar título]"
        End If

        obj = Nothing
        obj = ObtenerControlAdecuado(ElementType, Formulario, nbcampo)
        ' The database is closed before the title is read, since reading it needs only the
        ' in-memory object.
        If BD IsNot Nothing Then BD.Cerrar()
        ' TypeOf on Nothing is False, so the non-short-circuit Or does not fail when no element
        ' was found.
        If obj Is Nothing Or TypeOf obj Is cCatalogFormularioBloque Then
            Return String.Empty
        End If

        Return obj.titulo
    End Function

    ''' <summary>
    ''' Sets the title of the resolved element and saves it, returning False when initialisation
    ''' fails, the element is not found or the save throws.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
     <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function SetLabel(ByVal nbform As String, ByVal nbcampo As String, ByVal IdValue As String, ByVal idvsesion As String, ByVal ElementType As Integer, ByVal value As String) As Boolean
        Dim AuxCom As cComunArea = Nothing
        Dim Axp As cAuxPage_
        Dim BD As cbasedatos = Nothing
        Axp = Nothing
        Dim cCom As cComunArea
        Dim obj As Object
        Dim Formulario As cCatalogFormulario = Nothing
        cCom = Nothing

        If Not InicializarOperacion(AuxCom, Axp, idvsesion, Formulario, nbform, IdValue, cCom, BD, "SetLabel") Then
            Return False
        End If

        obj = Nothing
        obj = ObtenerControlAdecuado(ElementType, Formulario, nbcampo)

        If obj Is Nothing Then
            If BD IsNot Nothing Then BD.Cerrar()
            Return False
        End If

        ' The Finally block closes the database on both the success and the exception paths, even
        ' though each path returns from inside the Try.
        Try
            obj.titulo = value
            obj.save(True, True)
            Return True
        Catch ex As Exception
            Return False
        Finally
            If BD IsNot Nothing Then BD.Cerrar()
        End Try

    End Function

    ''' <summary>
    ''' Moves an element to position value inside its containing block, or moves a tab when
    ''' ElementType is 4.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function ChangeOrder(ByVal nbform As String, ByVal nbcampo As String, ByVal IdValue As String, ByVal idvsesion As String, ByVal ElementType As Integer, ByVal value As Integer) As Boolean
        Dim AuxCom As cComunArea = Nothing
        Dim Axp As cAuxPage_
        Dim BD As cbasedatos = Nothing
        Axp = Nothing
        Dim MiBloque As cCatalogFormularioBloque
        Dim cCom As cComunArea
        Dim obj As Object
        Dim Formulario As cCatalogFormulario = Nothing
        cCom = Nothing

        If Not InicializarOperacion(AuxCom, Axp, idvsesion, Formulario, nbform, IdValue, cCom, BD, "ChangeOrder") Then
            Return False
        End If

        obj = Nothing
        MiBloque = Nothing

        ' Each element kind finds its container differently: a field through
        ' MiTabBloqueContenedor, a design element by looking its container id up again in
        ' Formulario.Bloques, and a block through its parent Bloquecontenedor.
        Select Case ElementType
            Case 1
                nbcampo = ObtenerNombreCampo(Formulario, nbcampo)
                obj = Formulario.CamposFormulario(nbcampo)
                MiBloque = obj.MiTabBloqueContenedor
            Case 2
                obj = Formulario.ElementosDiseno(nbcampo)
                Dim id As String = obj.MiTabBloqueContenedor.id
                MiBloque = Formulario.Bloques(id)
            Case 3
                obj = Formulario.Bloques(nbcampo)
                MiBloque = obj.Bloquecontenedor
            Case 4
                ' Tabs are reordered through their own collection and return straight away.
                Return ReordenarTabs(cCom, Formulario, nbcampo, value)
        End Select

        ' An unknown ElementType also leaves MiBloque as Nothing and ends here with False.
        If MiBloque Is Nothing Then
            If BD IsNot Nothing Then BD.Cerrar()
            Return False
        End If

        ' The element's current Orden is used as its index in ControlesOrdenados, so the two must
        ' agree; the helper may clamp the target, and the returned position is what gets stored.
        value = ReorderContainerBlock(Formulario, MiBloque.Controles, MiBloque.ControlesOrdenados, obj.Orden, value)
        obj.orden = value

        Try
            ' Saving the container block persists the new order of every sibling renumbered by the
            ' helper.
            MiBloque.Save(True)
            Return True
        Catch ex As Exception
            Return False
        Finally
            If BD IsNot Nothing Then BD.Cerrar()
        End Try

    End Function

    ''' <summary>
    ''' Changes a column width and returns the resulting responsive class, or an empty string when
    ''' anything fails.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
     <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function ChangeNCol(ByVal nbform As String, ByVal nbcampo As String, ByVal IdValue As String, ByVal idvsesion As String, ByVal ElementType As Integer, ByVal value As String) As String
        Dim AuxCom As cComunArea = Nothing
        Dim Axp As cAuxPage_
        Dim BD As cbasedatos = Nothing
        Axp = Nothing
        Dim cCom As cComunArea
        Dim obj As Object
        Dim Formulario As cCatalogFormulario = Nothing
        cCom = Nothing

        If Not InicializarOperacion(AuxCom, Axp, idvsesion, Formulario, nbform, IdValue, cCom, BD, "ChangeNCol") Then
            Return String.Empty
        End If

        obj = Nothing

        obj = ObtenerControlAdecuado(ElementType, Formulario, nbcampo)
        If obj Is Nothing Then
            If BD IsNot Nothing Then BD.Cerrar()
            Return String.Empty
        End If

        ' A numeric value sets an absolute width, "+" and "-" step it by one, and any other text
        ' is rejected without saving.
        If IsNumeric(value) Then
            obj.setNColumns(CInt(value))
        ElseIf value = "+" Then
            obj.IncrementNColumns(1)
        ElseIf value = "-" Then
            obj.incrementNcolumns(-1)
        Else
            If BD IsNot Nothing Then BD.Cerrar()
            Return String.Empty
        End If

        Try
            obj.save(False, True)
            ' The class is read after the save, so it reflects the width as set by the element.
            Return obj.ncol.ResponsiveClass
        Catch ex As Exception
            Return String.Empty
        Finally
            If BD IsNot Nothing Then BD.Cerrar()
        End Try
    End Function

    ''' <summary>
    ''' Moves an element from one block to another; an empty origin or destination name means no
    ''' block on that side.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
        <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function ChangeBlock(ByVal nbform As String, ByVal nbcampo As String, ByVal IdValue As String, ByVal idvsesion As String, ByVal ElementType As Integer, ByVal nbBloqueOrigen As String, ByVal nbBloqueDestino As String, ByVal orden As Integer) As Boolean
        Dim AuxCom As cComunArea = Nothing
        Dim Axp As cAuxPage_
        Dim BD As cbasedatos = Nothing
        Axp = Nothing
        Dim MiBloqueOrigen, MiBloqueDestino As cCatalogFormularioBloque
        Dim cCom As cComunArea
        Dim obj As Object
        Dim Formulario As cCatalogFormulario = Nothing
        cCom = Nothing

        If Not InicializarOperacion(AuxCom, Axp, idvsesion, Formulario, nbform, IdValue, cCom, BD, "ChangeBlock") Then
            Return False
        End If

        MiBloqueOrigen = Nothing : MiBloqueDestino = Nothing

        ' Names are mapped to Nothing here so that later steps can test for presence instead of
        ' repeating the string checks.
        If cUtilCadena.IsNull(nbBloqueOrigen) Then
            MiBloqueOrigen = Nothing
        Else
            MiBloqueOrigen = Formulario.Bloques(nbBloqueOrigen)
        End If

        If cUtilCadena.IsNull(nbBloqueDestino) Then
            MiBloqueDestino = Nothing
        Else
            MiBloqueDestino = Formulario.Bloques(nbBloqueDestino)
        End If

        obj = Nothing

        Try
            Select Case ElementType
                ' A field can be removed from its origin with no destination, which leaves it
                ' without a block; design elements and blocks are refused in that case.
                Case 1
                    nbcampo = ObtenerNombreCampo(Formulario, nbcampo)
                    obj = Formulario.CamposFormulario(nbcampo)
                    If MiBloqueOrigen IsNot Nothing Then MiBloqueOrigen.RemoveCampo(obj)
                    If MiBloqueDestino IsNot Nothing Then MiBloqueDestino.AddCampo(obj)
                Case 2
                    obj = Formulario.ElementosDiseno(nbcampo)
                    If MiBloqueDestino IsNot Nothing Then
                        If MiBloqueOrigen IsNot Nothing Then MiBloqueOrigen.RemoveED(obj)
                        MiBloqueDestino.AddED(obj)
                    Else
                        Return False 'Sección deshabilitada
                    End If
                Case 3
                    obj = Formulario.Bloques(nbcampo)
                    If MiBloqueDestino IsNot Nothing Then
                        Dim MiBloque As cCatalogFormularioBloque = MiBloqueDestino
                        ' Walks up from the destination through its ancestors until it reaches the
                        ' moved block or the top; for example, moving A into C where C sits in B
                        ' and B sits in A visits C, B, A and stops on A.
                        Do While MiBloque.id <> obj.id And MiBloque.Bloquecontenedor IsNot Nothing
                            MiBloque = MiBloque.Bloquecontenedor
                        Loop
                        ' A match means the destination is the block itself or one of its
                        ' descendants, and nesting it there would form a cycle.
                        If obj.id = MiBloque.id Then
                            Return False 'Bloqueo de loop infinito. Un bloque no se puede insertar a si mismo o sobre un descendiente
                        End If
                        ' The block is detached from its current parent object, not from the block
                        ' named as origin.
                        If MiBloqueOrigen IsNot Nothing Then obj.Bloquecontenedor.RemoveBloqueHijo(obj)
                        MiBloqueDestino.AddBloqueHijo(obj)
                    Else
                        Return False 'Sección deshabilitada
                    End If
            End Select

            If MiBloqueDestino IsNot Nothing Then
                ' Orden is set to the count of the destination's ordered controls after the add,
                ' for example 3 when it then holds three.
                obj.orden = MiBloqueDestino.ControlesOrdenados.Count
            End If

            ' With no destination, the element is marked unassigned and saved.
            If MiBloqueDestino Is Nothing Then
                obj.UnassigendTAB()
                obj.save(True, True)
                ' For a block, ReasignarAlPadre runs first; the block is then removed from its
                ' parent and the parent is saved before the block leaves the form's collection and
                ' is deleted.
                If ElementType = 3 Then
                    MiBloqueOrigen = Formulario.Bloques(nbcampo)
                    MiBloqueOrigen.ReasignarAlPadre()
                    Dim MiBloque As cCatalogFormularioBloque = MiBloqueOrigen.Bloquecontenedor
                    MiBloque.RemoveBloqueHijo(MiBloqueOrigen)
                    MiBloque.Save(True)
                    Formulario.Bloques.Remove(nbcampo)
                    MiBloqueOrigen.Delete()
                End If
            Else
                MiBloqueDestino.Save(True, True)
                ' Only fields carry idbloque, and it is set to the destination name after the
                ' destination is saved.
                If TypeOf obj Is cCatalogProcesoCampo Then obj.idbloque = nbBloqueDestino
            End If

            ' The origin is saved last so that it stores the removal made above.
            If MiBloqueOrigen IsNot Nothing Then
                MiBloqueOrigen.Save(True, True)
            End If

            Return True

        Catch ex As Exception
            Return False
        Finally
            If BD IsNot Nothing Then BD.Cerrar()
        End Try

    End Function

    ''' <summary>
    ''' Converts the whole form to responsive layout in the given mode by delegating to the shared
    ''' converter; any exception gives False.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
     <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function ConvertToResponsive(ByVal nbform As String, ByVal IdValue As String, ByVal idvsesion As String, ByVal mode As String) As Boolean
        Dim AuxCom As cComunArea = Nothing
        Dim Axp As cAuxPage_
        Dim BD As cbasedatos = Nothing
        Axp = Nothing
        Dim cCom As cComunArea
        Dim Formulario As cCatalogFormulario = Nothing
        cCom = Nothing

        If Not InicializarOperacion(AuxCom, Axp, idvsesion, Formulario, nbform, IdValue, cCom, BD, "ConvertToResponsive") Then
            Return False
        End If

        Try
            Return cCatalogFormulario.ConvertirFormularioAResponsive(Formulario, mode)
        Catch ex As Exception
            Return False
        Finally
            If BD IsNot Nothing Then BD.Cerrar()
        End Try
    End Function

#Region "PRIVATE METHODS"

    ''' <summary>
    ''' Moves the item at position oldorder to neworder in a 1-based Collection and writes each
    ''' shifted sibling's new position back to its form object, found by id or, for fields, by
    ''' nombre. Moving back from 5 to 2 removes item 5, inserts it before 2, and renumbers positions
    ''' 3 to 5. Moving forward from 2 to 4 removes item 2, inserts it before 4, and renumbers
    ''' positions 2 and 3. The moved item itself is not renumbered here; the caller stores the
    ''' returned position.
    ''' </summary>
    Private Shared Function ReorderContainerBlock(ByVal formulario As cCatalogFormulario, ByRef ElemCol As Collection, ByRef ColBlocksOrder As Collection, ByVal oldorder As Integer, ByVal neworder As Integer) As Integer
        '********************************************************************** 
        ' Dins un bloc contenidor, reordena la posició d'un tab dins de l'objecte col·leció. 
        '********************************************************************** 
        Dim element = ColBlocksOrder(oldorder)
        Dim indexname As String

        If neworder < oldorder Then
            ColBlocksOrder.Remove(oldorder)
            ColBlocksOrder.Add(element, Nothing, neworder)
            For i = neworder + 1 To oldorder
                If TypeOf ColBlocksOrder(i) Is cCatalogFormularioBloque Then
                    indexname = ColBlocksOrder(i).id
                    formulario.Bloques(indexname).orden = i
                ElseIf TypeOf ColBlocksOrder(i) Is cCatalogFormularioElementoDiseno Then
                    indexname = ColBlocksOrder(i).id
                    formulario.ElementosDiseno(indexname).orden = i
                ElseIf TypeOf ColBlocksOrder(i) Is cCatalogProcesoCampo Then
                    indexname = ColBlocksOrder(i).nombre
                    formulario.CamposFormulario(indexname).orden = i
                End If
            Next
        ElseIf neworder >= oldorder Then
            ColBlocksOrder.Remove(oldorder)
            ' A target past the end after the removal appends instead, and the returned position
            ' becomes the new count.
            If ColBlocksOrder.Count >= neworder Then
                ColBlocksOrder.Add(element, Nothing, neworder)
            Else
                ColBlocksOrder.Add(element, Nothing)
                neworder = ColBlocksOrder.Count
            End If
            For i = oldorder To neworder - 1
                If TypeOf ColBlocksOrder(i) Is cCatalogFormularioBloque Then
                    indexname = ColBlocksOrder(i).id
                    formulario.Bloques(indexname).orden = i
                ElseIf TypeOf ColBlocksOrder(i) Is cCatalogFormularioElementoDiseno Then
                    indexname = ColBlocksOrder(i).id
                    formulario.ElementosDiseno(indexname).orden = i
                ElseIf TypeOf ColBlocksOrder(i) Is cCatalogProcesoCampo Then
                    indexname = ColBlocksOrder(i).nombre
                    formulario.CamposFormulario(indexname).orden = i
                End If
            Next
        End If

        Return neworder
    End Function

    ''' <summary>
    ''' newpos is an offset, so the target is oldorder + newpos + 1: from 2 with newpos 0 the target
    ''' is 3, and with newpos -2 it is 1. A target outside 1 to Tabs.Count returns True without
    ''' changes.
    ''' </summary>
    Private Function ReordenarTabs(ByVal aCom As cComunArea, ByVal F As cCatalogFormulario, ByVal idtab As String, ByVal newpos As Integer) As Boolean
        Try
            If Not F.Tabs.Contains(idtab) Then
                Return False
            End If
            ' ReordenarTabs on the form is called before Orden is read, so the old position is
            ' taken after that call.
            F.ReordenarTabs()
            Dim neworder As Integer
            Dim MovingTab As cCatalogFormularioTab = F.Tabs(idtab)
            Dim oldorder As Integer = CType(MovingTab, cCatalogFormularioBloque).Orden
            neworder = oldorder + newpos + 1
            If neworder <= 0 Or neworder > F.Tabs.Count Then
                Return True
            End If
            ' An Integer index picks the tab by position, while idtab above is used as a key.
            Dim neworderTab As cCatalogFormularioTab = F.Tabs(neworder)
            If neworderTab Is Nothing Then
                Return True
            End If
            ' The two tabs swap their Orden values and both are saved, then the moving tab is
            ' removed and reinserted so that the collection order matches.
            CType(MovingTab, cCatalogFormularioBloque).Orden = CType(neworderTab, cCatalogFormularioBloque).Orden
            MovingTab.Save(False)
            CType(neworderTab, cCatalogFormularioBloque).Orden = oldorder

            neworderTab.Save(False)
            F.Tabs.Remove(idtab)

            If newpos >= 0 Then
                ' The tab is put back after position neworder - 1 when moving forward, and before the
                ' target position when moving back.
                F.Tabs.Add(MovingTab, idtab, , neworder - 1)
            ElseIf newpos < 0 Then
                ' Backward moves insert before position neworder, the same value as oldorder +
                ' newpos + 1.
                F.Tabs.Add(MovingTab, idtab, oldorder + newpos + 1)
            End If
            Return True
        Catch ex As Exception
            ' Unlike the public methods, failures here are logged through the form's common area.
            aCom.Log(ex, "ReordenarTabs")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the name as-is when it is a field key, otherwise treats it as a column name and maps it
    ''' to the field name; IIf evaluates both branches, so the column lookup runs in either case.
    ''' </summary>
    Private Function ObtenerNombreCampo(ByVal formulario As cCatalogFormulario, ByVal nbcampo As String) As String
        Return IIf(formulario.CamposFormulario.Contains(nbcampo), nbcampo, formulario.NombreCampoXNombrecolumna(nbcampo))
    End Function

    ''' <summary>
    ''' Fills the ByRef outputs from the session: the global area under "VariablesGlobales", and the
    ''' page object under the key idvsesion, from which the form, its common area and its database
    ''' follow. Any missing link returns False. On an exception it logs the error through the global
    ''' area when that is present, and closes the database if one was obtained.
    ''' </summary>
    Private Function InicializarOperacion(ByRef AuxCom As cComunArea, ByRef Axp As cAuxPage_, ByVal idvsesion As String, ByRef Formulario As cCatalogFormulario, ByVal nbform As String, ByVal idvalue As String, ByRef cCom As cComunArea, ByRef BD As cbasedatos, ByVal Procedimiento As String) As Boolean
        Try
            AuxCom = CType(HttpContext.Current.Session("VariablesGlobales"), cComunArea)
            Axp = CType(HttpContext.Current.Session(idvsesion), cAuxPage_)
            If Axp Is Nothing Then
                Return False
            End If
            Formulario = Axp.Formulario
            If Formulario Is Nothing Then
                Return False
            End If
            cCom = CType(Formulario, cClaseBaseConCCom).MiCom
            If cCom Is Nothing Then
                Return False
            End If

            BD = cCom.BaseDatos
            BD.debug = AuxCom.BaseDatos.debug

            If BD Is Nothing Then
                Return False
            End If

            ' The common area is reopened only after every object has been found, so a False
            ' return from the checks never reopens it.
            cCom.Reabrir()

            Return True
        Catch ex As Exception
            If AuxCom IsNot Nothing Then cClaseBase.TrataErrorSTATIC(ex, AuxCom, Procedimiento, False)
            If BD IsNot Nothing Then BD.Cerrar()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The Integer passed by the web methods is taken as the responsive ElementType enum, and a
    ''' value that matches no member returns Nothing.
    ''' </summary>
    Private Function ObtenerControlAdecuado(ByVal ElementType As cControlFormulario_Responsive.ElementType, ByVal Formulario As cCatalogFormulario, ByVal nbcampo As String) As Object
        Select Case ElementType
            Case cControlFormulario_Responsive.ElementType.CONTROL
                nbcampo = ObtenerNombreCampo(Formulario, nbcampo)
                Return Formulario.CamposFormulario(nbcampo)
            Case cControlFormulario_Responsive.ElementType.DESIGNELEMENT
                Return Formulario.ElementosDiseno(nbcampo)
            Case cControlFormulario_Responsive.ElementType.BLOCK
                Return Formulario.Bloques(nbcampo)
            Case Else : Return Nothing
        End Select

    End Function

#End Region

End Class
