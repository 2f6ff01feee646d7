Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' Where a rule takes its data from: the fields of its form (Listadatos), read from the form's
    ''' catalog. Normal rules run on one record of the form; Multiple ones on each record of a
    ''' set (each execution is recorded apart).
    ''' </summary>
    Public Class cReglaOrigenDatos
        Inherits cClaseBaseConCCom

        Public Enum eTipo
            Normal = 0
            Multiple = 1
        End Enum

        Private ReadOnly pTipo As eTipo
        Private ReadOnly pFormulario As String
        Private ReadOnly pFormularioDefinicion As cCatalogFormulario
        Private pListaDatos As List(Of cReglaDato)

        ''' <param name="aFormulario">The name of the rule's form.</param>
        ''' <param name="aFormularioDefinicion">The form's definition, when loaded, to give each
        ''' datum its field.</param>
        Public Sub New(ByVal aCom As cComunArea, ByVal aTipo As eTipo, ByVal aFormulario As String, ByVal aFormularioDefinicion As cCatalogFormulario)
            MyBase.New(aCom)
            pTipo = aTipo
            pFormulario = If(aFormulario, String.Empty)
            pFormularioDefinicion = aFormularioDefinicion
        End Sub

        Public ReadOnly Property Tipo As eTipo
            Get
                Return pTipo
            End Get
        End Property

        Public ReadOnly Property Formulario As String
            Get
                Return pFormulario
            End Get
        End Property

        ''' <summary>
        ''' The fields of the form, in the catalog's order (read once).
        ''' </summary>
        Public ReadOnly Property Listadatos As List(Of cReglaDato)
            Get
                If pListaDatos Is Nothing Then
                    pListaDatos = New List(Of cReglaDato)
                    Dim rs As _Comunes.cSelect_ = cSQLDesigner.GetListaCampos(MiCom, pFormulario)
                    While rs IsNot Nothing AndAlso Not rs.EOF
                        Dim nombre As String = rs.CampoSiExiste("CAMPO", String.Empty).ToString
                        pListaDatos.Add(New cReglaDato(nombre, rs.CampoSiExiste("TITULO", String.Empty).ToString, CampoDe(nombre)))
                        rs.MoveNext()
                    End While
                End If
                Return pListaDatos
            End Get
        End Property

        ''' <summary>
        ''' The datum of that name (without regard to case), or Nothing.
        ''' </summary>
        Public Function DatoXNombre(ByVal aNombre As String) As cReglaDato
            If String.IsNullOrEmpty(aNombre) Then Return Nothing
            For Each d As cReglaDato In Listadatos
                If String.Equals(d.Nombre.Trim, aNombre.Trim, StringComparison.OrdinalIgnoreCase) Then Return d
            Next
            Return Nothing
        End Function

        Private Function CampoDe(ByVal aNombre As String) As cCatalogProcesoCampo
            If pFormularioDefinicion Is Nothing Then Return Nothing
            Try
                Return pFormularioDefinicion.CamposFormulario(aNombre)
            Catch ex As ArgumentException
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
