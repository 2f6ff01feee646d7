Imports _Apunte

Namespace _Comunes

    ''' <summary>
    ''' What the form designer (WFDiseno.aspx) keeps in the session under "WFDisenoForm"
    ''' (CLAVE_SESION, also its vSesionName): the common area of the user, the form being designed
    ''' (Formulario, loaded by ajxtoolDesigner.CargarFormDiseno) and the tables whose forms the tree
    ''' of tables and forms shows unfolded.
    ''' </summary>
    <Serializable()>
    Public Class cWFDisenoAux_
        Inherits Global.cAuxPage_

        Public Const CLAVE_SESION As String = "WFDisenoForm"

        Private ReadOnly pTablasDesplegadas As New List(Of String)

        ''' <summary>
        ''' The designer of the user of aCom.
        ''' </summary>
        Public Sub New(ByVal aCom As cComunArea)
            vSesionName = CLAVE_SESION
            pb_Com = aCom
        End Sub

        ''' <summary>
        ''' The tables the tree shows unfolded, each as "[TABLA]" (its name in upper case between
        ''' brackets, as ajxtoolDesigner.CargarTablasForm looks for it).
        ''' </summary>
        Public ReadOnly Property TablasDesplegadas As List(Of String)
            Get
                Return pTablasDesplegadas
            End Get
        End Property

    End Class

End Namespace
