Namespace _Apunte

    ''' <summary>
    ''' The XML schema a form (or the program) works with: its version, and whether the form is
    ''' in design (drawn for the designer, which then offers no "design this form").
    ''' </summary>
    Public Class cSys_EsquemaXMLBase

        Public Enum eVersionEsquemaXML
            V1 = 1
            V2 = 2
            V3 = 3
            V4 = 4
        End Enum

        Private ReadOnly pVersion As eVersionEsquemaXML
        Private ReadOnly pDesarrollo As Boolean

        Public Sub New()
            Me.New(eVersionEsquemaXML.V1, False)
        End Sub

        Public Sub New(ByVal aVersion As eVersionEsquemaXML, ByVal aDesarrollo As Boolean)
            pVersion = aVersion
            pDesarrollo = aDesarrollo
        End Sub

        Public ReadOnly Property Version As eVersionEsquemaXML
            Get
                Return pVersion
            End Get
        End Property

        Public ReadOnly Property Desarrollo As Boolean
            Get
                Return pDesarrollo
            End Get
        End Property

    End Class

End Namespace
