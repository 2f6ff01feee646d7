' Builds an HTML view of the rule evaluations recorded for one process history id.
' cReglaEjecuciones reads the WF_HISTORIALPROCESO_REGLA rows for that id, ordered by ORDEN and
' then ID, and keeps each row that loads as a cControlReglaEjecucion in a keyed Collection. The
' shared HTMLXIdHistorialProceso runs that load and joins each evaluation's HTML inside one div.
' Each cControlReglaEjecucion reads the attributes of its inherited XMLGRENode. HTML writes the
' header rows, then pHTML walks the top-level child groups and pHTMLRec recurses through the
' condition nodes, adding one padded table for each XML level.
Imports System.Text
Imports System.Web
Imports System.Xml

Public Class cReglaEjecuciones
    Inherits _Apunte.cClaseBaseConCCom

    ''' <summary>
    ''' Holds the loaded evaluations keyed by their Id, in query order. Enumeration keeps the order
    ''' in which they were added.
    ''' </summary>
    Private pEvaluaciones As Collection

    Private IdHistorial As String

    Public Sub New(ByVal aCom As _Apunte.cComunArea)
        MyBase.New(aCom)
        pEvaluaciones = New Collection()
    End Sub

    ''' <summary>
    ''' Replaces the current evaluations with those stored for aIdHistorial. Returns False on any
    ''' exception, so a caller cannot tell an empty history from a failed one by the collection
    ''' alone.
    ''' </summary>
    Public Function LoadXIdHistorial(ByVal aIdHistorial As String) As Boolean
        Try
            Me.IdHistorial = aIdHistorial
            ' The collection is reset before querying, so calling this again does not mix in
            ' evaluations from an earlier history id.
            pEvaluaciones = New Collection()
            With MyBase.NewQueryGen().AddCondition("IDHISTORIAL", _Comunes.cQueryGen.eTipoCond.Igual, _Comunes.cQueryGen.eTipoDato.EntComilla, "IDH", aIdHistorial).Add_OrderBy("ORDEN").Add_OrderBy("ID")
                .Table = MiCom.DataModel.WF_HISTORIALPROCESO_REGLA
                .DbgTipo = _Comunes.CDebugItem.eTipoCodigo.Xml
                .DbgInfo = DbgInfo("LoadXIdHistorial")
                Dim rs As _Comunes.cSelect_ = .Build_And_Execute_Select
                While Not rs.EOF
                    Dim regla As New cControlReglaEjecucion(MiCom)
                    ' Rows that LoadXRow rejects are skipped without any error, so the collection
                    ' can hold fewer items than the query returned.
                    If regla.LoadXRow(rs) Then
                        ' The Id is used as the Collection key. A duplicate Id raises an
                        ' exception, which ends the load with False and keeps the evaluations
                        ' added before it.
                        pEvaluaciones.Add(regla, regla.Id)
                    End If
                    rs.MoveNext()
                End While
            End With
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadXIdHistorial:" & aIdHistorial, "", False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds the complete markup in one call. On an exception it puts the message in MensajeError
    ''' and returns an empty string instead of markup.
    ''' </summary>
    Public Shared Function HTMLXIdHistorialProceso(ByVal aCom As _Apunte.cComunArea, ByVal aIDHistorial As String, ByRef MensajeError As String) As String
        Try
            Dim reglaEjecuciones As New cReglaEjecuciones(aCom)
            Dim sb As New StringBuilder("<div style=""width:100%;"">")
            ' If the load fails, the method still returns the empty div and leaves MensajeError
            ' unchanged, because LoadXIdHistorial handles its own exceptions.
            If reglaEjecuciones.LoadXIdHistorial(aIDHistorial) Then
                For Each rgEvl As cControlReglaEjecucion In reglaEjecuciones.pEvaluaciones
                    sb.AppendLine(rgEvl.HTML)
                Next
            End If
            sb.Append("</div>")
            Return sb.ToString
        Catch ex As Exception
            MensajeError = ex.Message
            Return String.Empty
        End Try
    End Function

End Class

Public Class cControlReglaEjecucion
    Inherits _Apunte.cGrupoReglaEjecucion
    Public Sub New(ByVal aCom As _Apunte.cComunArea)
        MyBase.New(aCom)
    End Sub

    ''' <summary>
    ''' Builds one table for this evaluation. It has a header row for the execution moment, a row
    ''' with three cells for the rule, its type and fields, and the response, and then the condition
    ''' rows from pHTML.
    ''' </summary>
    Public Function HTML() As String
        Try
            Dim sb As New StringBuilder()
            sb.AppendLine("<table style='width:100%;'>")
            'cabecera con momento de ejecución y fecha 
            Dim momentoMuestra As _Apunte.cRegla.eMomentoDeEjecucion = _Comunes.cUtilXML.IntAttribute(XMLGRENode, "momento", _Apunte.cRegla.eMomentoDeEjecucion.Individual)
            Dim nombreRegla As String
            Dim campoRespuesta As String
            Dim tipoRegla As _Apunte.cRegla.eTipoRegla
            Dim tipoEjecucion As _Apunte.cReglaOrigenDatos.eTipo
            Dim nbresultado As String
            Dim tipoReglaNb As String
            Dim nbDictamen As String

            sb.AppendLine("<tbody><tr class=' PWReglasEjec_ReglaInfoTR '>")
            tipoReglaNb = MiCom.GetWord(_Apunte.cRegla.shstrMomentoEjecucionRegla(momentoMuestra), Nothing)
            'Nombre y fecha de ejecución cuando secuencial
            If Orden >= 99999999 Then
                ' This runs only when the inherited Orden is at or above 99999999. The name and
                ' the date, read as dd/MM/yyyy and rewritten with MiCom.FormatoFechaHora, are
                ' appended to the moment label.
                tipoReglaNb &= " " & HttpUtility.HtmlEncode(_Comunes.cUtilXML.strAttribute(XMLGRENode, "nombre", "")) & " " & HttpUtility.HtmlEncode(New _Comunes.cCIBFecha(_Comunes.cUtilXML.strAttribute(XMLGRENode, "fecha", ""), "dd/MM/yyyy", Nothing).ToString(MiCom.FormatoFechaHora))
            End If
            sb.AppendLine("<td colspan='3' class=' PWReglasEjec_ReglaInfoTD ' title=" & _Comunes.cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Momento de ejecución", Nothing), "'") & ">" & tipoReglaNb & "</td> ")
            sb.AppendLine("</tr>")

            'ahora buscamos la regla
            sb.AppendLine("<tr class=' PWReglasEjec_ReglaInfoTR '>")
            nombreRegla = HttpUtility.HtmlEncode(MiCom.GetWord(_Comunes.cUtilXML.strAttribute(XMLGRENode, "regla", ""), Nothing))
            campoRespuesta = _Comunes.cUtilXML.strAttribute(XMLGRENode, "respuesta", "")
            ' When tregla is absent it defaults to Asignacion. Any value other than Asignacion is
            ' labelled as an increment field below.
            tipoRegla = _Comunes.cUtilXML.IntAttribute(XMLGRENode, "tregla", _Apunte.cRegla.eTipoRegla.Asignacion)
            tipoEjecucion = _Comunes.cUtilXML.IntAttribute(XMLGRENode, "ejecmultiple", _Apunte.cReglaOrigenDatos.eTipo.Normal)
            tipoReglaNb = String.Empty

            ' These names are HTML-encoded once here. pHTMLRec inserts NBCampoResultado and
            ' NBCampoDictamen without encoding them again.
            nbresultado = HttpUtility.HtmlEncode(_Comunes.cUtilXML.strAttribute(XMLGRENode, "nres", ""))
            nbDictamen = HttpUtility.HtmlEncode(_Comunes.cUtilXML.strAttribute(XMLGRENode, "ndict", ""))
            If tipoRegla = _Apunte.cRegla.eTipoRegla.Asignacion Then
                tipoReglaNb &= MiCom.GetWord("¬Campo de asignación", Nothing) & " : " & nbresultado
            Else
                tipoReglaNb &= MiCom.GetWord("¬Campo de incremento", Nothing) & " : " & nbresultado
            End If
            ' The dictamen line is added only when the ndict attribute has a value.
            If Not String.IsNullOrEmpty(nbDictamen) Then
                tipoReglaNb &= "</br>" & MiCom.GetWord("¬Campo de dictamen", Nothing) & " : " & nbDictamen
            End If

            sb.AppendLine("<td class=' PWReglasEjec_ReglaInfoTD ' title=" & _Comunes.cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Regla", Nothing), "'") & ">" & nombreRegla & "</td> ")
            sb.AppendLine("<td class=' PWReglasEjec_ReglaInfoTD ' title=" & _Comunes.cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Tipo de Regla", Nothing), "'") & ">" & tipoReglaNb & "</td>")
            sb.AppendLine("<td class=' PWReglasEjec_ReglaInfoTD ' title=" & _Comunes.cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Respuesta", Nothing), "'") & ">" & HttpUtility.HtmlEncode(MiCom.GetWord(campoRespuesta, Nothing)) & "</td>")
            sb.AppendLine("</tr>")

            ' Only the children of XMLGRENode are passed on. Each child becomes one group of
            ' condition rows.
            sb.AppendLine(pHTML(XMLGRENode.ChildNodes, tipoRegla, tipoEjecucion, nbresultado, nbDictamen))

            sb.Append("</tbody></table>")
            Return sb.ToString
        Catch ex As Exception
            TrataError(ex, "HTML", "", False)
            Return ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Renders each top-level node as a group. It hands that node's children to pHTMLRec, so the
    ''' top-level nodes themselves add no text.
    ''' </summary>
    Protected Function pHTML(ByVal Nodos As XmlNodeList, ByVal TipoDeRegla As _Apunte.cRegla.eTipoRegla, ByVal TipoOrigenDeDatos As _Apunte.cReglaOrigenDatos.eTipo, ByVal NBCampoResultado As String, ByVal NBCampoDictamen As String) As String
        Try
            Dim sb As New StringBuilder()
            Dim Conta As Integer = 0
            For Each Nodo As XmlNode In Nodos
                Conta += 1
                ' A blank spacer row goes between groups, never before the first one. For example,
                ' three groups produce two spacer rows.
                If Conta > 1 Then
                    sb.AppendLine("<tr><td colspan='3'>&nbsp;</td></tr> ")
                End If
                sb.AppendLine(pHTMLRec(Nodo.ChildNodes, TipoDeRegla, TipoOrigenDeDatos, NBCampoResultado, NBCampoDictamen))
            Next
            Return sb.ToString
        Catch ex As Exception
            TrataError(ex, "pHTML", "", False)
            Return ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Writes one row for each node and recurses into child nodes. The visual indentation follows
    ''' the depth of the XML. Missing attributes read as empty strings or False.
    ''' </summary>
    Protected Function pHTMLRec(ByVal Nodos As XmlNodeList, ByVal TipoDeRegla As _Apunte.cRegla.eTipoRegla, ByVal TipoOrigenDeDatos As _Apunte.cReglaOrigenDatos.eTipo, ByVal NBCampoResultado As String, ByVal NBCampoDictamen As String) As String
        Try
            Dim sb As New StringBuilder()
            Dim op1 As String
            Dim op1nb As String
            Dim op2 As String
            Dim op3 As String
            Dim strCond As String
            Dim bEval As Boolean
            Dim bAsign As Boolean
            Dim strRes As String
            Dim strDict As String
            'Para la ejecución simple.
            Dim strResultado As String
            Dim strOperador As String
            For Each Nodo As XmlNode In Nodos
                'Pinto el modo de las condiciones:

                sb.AppendLine("<tr class=' PWReglasEjec_CondicionTR '>")
                sb.AppendLine("<td colspan='5' class=' PWReglasEjec_CondicionTD ' style='width:100%;'>")
                op1 = _Comunes.cUtilXML.strAttribute(Nodo, "op1", "")
                op1nb = _Comunes.cUtilXML.strAttribute(Nodo, "op1nb", "")
                op2 = _Comunes.cUtilXML.strAttribute(Nodo, "op2", "")
                op3 = _Comunes.cUtilXML.strAttribute(Nodo, "op3", "")
                strCond = _Comunes.cUtilXML.strAttribute(Nodo, "cond", "")
                bEval = _Comunes.cUtilXML.BoolAttribute(Nodo, "eval", False)
                bAsign = _Comunes.cUtilXML.BoolAttribute(Nodo, "asig", False)
                strRes = _Comunes.cUtilXML.strAttribute(Nodo, "res", "")
                strDict = _Comunes.cUtilXML.strAttribute(Nodo, "dict", "")
                ' Builds the condition text with each value first looked up through GetWord. For
                ' example, op1nb "Edad", op1 "E1", cond ">" and op2 "18" give "Edad [E1] > 18".
                ' The op3 part is added only when op3 is not null, and a marker is added when eval
                ' is not true.
                sb.AppendLine(HttpUtility.HtmlEncode(MiCom.GetWord(op1nb, Nothing)) & IIf(String.IsNullOrEmpty(op1), " ", " [" & HttpUtility.HtmlEncode(MiCom.GetWord(op1, Nothing)) & "] ") & HttpUtility.HtmlEncode(MiCom.GetWord(strCond, Nothing)) & "&nbsp;" & HttpUtility.HtmlEncode(MiCom.GetWord(op2, Nothing)) & "&nbsp;" & IIf(_Comunes.cUtilCadena.IsNull(op3), String.Empty, MiCom.GetWord("¬y", Nothing) & " " & HttpUtility.HtmlEncode(MiCom.GetWord(op3, Nothing))) & "&nbsp;" & IIf(bEval, String.Empty, "<span class=' PWReglasEjec_NoEvaluada '>" & MiCom.GetWord("¬No se cumple la condicion", Nothing) & "</span>"))
                ' Assignment and dictamen lines appear only on nodes marked asig, and only for the
                ' field names that are non-empty.
                If bAsign Then
                    If Not String.IsNullOrEmpty(NBCampoResultado) Then
                        ' The rule type selects both the label and the operator. Asignacion gives
                        ' " = ", and any other type gives " += ".
                        strResultado = IIf(TipoDeRegla = _Apunte.cRegla.eTipoRegla.Asignacion, "¬Asignación ", "¬Incremento ")
                        strOperador = IIf(TipoDeRegla = _Apunte.cRegla.eTipoRegla.Asignacion, " = ", " += ")
                        sb.AppendLine("</br>&nbsp;<span class=' PWReglasEjec_Resultado '>" & MiCom.GetWord(strResultado, Nothing) & ":</span> " & " <span class=' PWReglasEjec_Resultado '> " & NBCampoResultado & strOperador & HttpUtility.HtmlEncode(MiCom.GetWord(strRes, Nothing)) & " </span>")
                    End If

                    If Not String.IsNullOrEmpty(NBCampoDictamen) Then
                        sb.AppendLine("</br>&nbsp;<span class=' PWReglasEjec_Resultado '>" & MiCom.GetWord("¬Dictamen ", Nothing) & ":</span> " & " <span class=' PWReglasEjec_Resultado '> " & NBCampoDictamen & " = " & HttpUtility.HtmlEncode(MiCom.GetWord(strDict, Nothing)) & " </span>")
                    End If
                End If

                ' Child nodes are rendered in a nested table with 50px left padding, inside the
                ' current cell.
                If Nodo.ChildNodes.Count > 0 Then
                    sb.AppendLine("<table style=""width:100%; padding-left:50px;"">")
                    sb.AppendLine(pHTMLRec(Nodo.ChildNodes, TipoDeRegla, TipoOrigenDeDatos, NBCampoResultado, NBCampoDictamen))
                    sb.AppendLine("</table>")
                End If
                ' Closes the cell and row opened at the start of this iteration. It comes after
                ' any nested table, so that table stays inside the cell.
                sb.Append("</td></tr>")
            Next
            Return sb.ToString
        Catch ex As Exception
            TrataError(ex, "pHTMLRec", "", False)
            Return ex.Message
        End Try
    End Function

End Class
