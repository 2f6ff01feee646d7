' Builds an XSD for the XML a form gives and takes, and stores it in the form's catalog row. The
' one shared method loads the form by name and builds the schema tree through the Elemento helper.
' It then lists the version and the form's fields in an annotation and writes the schema text with
' a single UPDATE.
Imports System.Xml

Namespace _Apunte

    ''' <summary>
    ''' Writes the XML schema (XSD) of the XML that a form gives and takes (cCatalogFormulario
    ''' Form2XML): a root "formulario" with a "campo" element for each field. The schema is kept in
    ''' the form's catalog row (esquemaxml).
    ''' </summary>
    Public Class cEsquemaXMLGenerador

        Private Const XS As String = "http://www.w3.org/2001/XMLSchema"

        Public Shared Sub GenerarEsquemaXML_FormularioSimple(ByVal aCom As cComunArea, ByVal aNombreFormulario As Object, ByVal aVersion As Object)
            Dim F As New cCatalogFormulario(aCom)
            ' A missing name becomes an empty string; when the form does not load, nothing is
            ' written.
            If Not F.LoadXNombre(If(aNombreFormulario, String.Empty).ToString, Nothing, True, False) Then Exit Sub
            Dim Doc As New XmlDocument
            Dim Esquema As XmlElement = Doc.CreateElement("xs", "schema", XS)
            Doc.AppendChild(Esquema)
            Dim Raiz As XmlElement = Elemento(Doc, Esquema, "element", "name", "formulario")
            Dim Tipo As XmlElement = Elemento(Doc, Raiz, "complexType")
            Dim Secuencia As XmlElement = Elemento(Doc, Tipo, "sequence")
            Dim Campo As XmlElement = Elemento(Doc, Secuencia, "element", "name", "campo")
            ' A form with no fields still validates, and any number of campo elements may follow.
            Campo.SetAttribute("minOccurs", "0")
            Campo.SetAttribute("maxOccurs", "unbounded")
            Dim TipoCampo As XmlElement = Elemento(Doc, Campo, "complexType")
            ' Every attribute is typed xs:string, so the schema checks structure, not values.
            For Each A As String In {"nombre", "columna", "titulo", "tipo", "obligatorio", "sololectura", "visible", "valor", "texto"}
                Elemento(Doc, TipoCampo, "attribute", "name", A).SetAttribute("type", "xs:string")
            Next
            For Each A As String In {"nombre", "titulo", "id", "idpadre", "sololectura"}
                Elemento(Doc, Tipo, "attribute", "name", A).SetAttribute("type", "xs:string")
            Next
            ' The fields the version knows, as documentation of the schema.
            Dim Doc_ As XmlElement = Elemento(Doc, Elemento(Doc, Raiz, "annotation"), "documentation")
            ' Version 2 with a field importe on column IMP gives "version=2;importe=IMP;"; a null
            ' version gives "version=;".
            Dim Lista As New Text.StringBuilder("version=" & If(aVersion, String.Empty).ToString & ";")
            For Each C As cCatalogProcesoCampo In F.CamposFormulario
                Lista.Append(C.Nombre & "=" & C.ColumnName & ";")
            Next
            Doc_.InnerText = Lista.ToString
            ' The whole schema replaces esquemaxml; CInt fails on a non-numeric form id.
            aCom.BaseDatos.Ejecutar("UPDATE wf_catalogformulario SET esquemaxml = @p0 WHERE id = @p1", Doc.OuterXml, CInt(F.Id))
        End Sub

        ''' <summary>
        ''' Each element is created with the xs prefix in the schema namespace and appended before
        ''' it is returned, so calls can nest.
        ''' </summary>
        Private Shared Function Elemento(ByVal aDoc As XmlDocument, ByVal aPadre As XmlElement, ByVal aNombre As String, Optional ByVal aAtributo As String = Nothing, Optional ByVal aValor As String = Nothing) As XmlElement
            Dim E As XmlElement = aDoc.CreateElement("xs", aNombre, XS)
            If aAtributo IsNot Nothing Then E.SetAttribute(aAtributo, aValor)
            aPadre.AppendChild(E)
            Return E
        End Function

    End Class

End Namespace
