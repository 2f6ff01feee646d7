<System.Serializable()> Public Class cLimpiarVariablesDeSesionEnDesuso

    <System.Serializable()> Public Class cItem
        Public Key As String = ""
        Public DT As Date = Date.Now
        Public Sub New(ByVal aKey As String)
            Key = aKey
        End Sub
    End Class


    Public Const DEFAULTTIMEOUT As Integer = 20
    Public Const SCRIPT As String = ""




    Public Shared ReadOnly Property ExtractTimeOut(ByVal aCom As _Apunte.cComunArea) As Integer
        Get
            Dim R As String = aCom.Get_ConfigValue2("CONFIG_LIMPIAR_SESSION_CONTIMEOUT")
            Dim V As Integer = DEFAULTTIMEOUT
            ' An empty, non-numeric or non-positive config value falls back to DEFAULTTIMEOUT.
            If IsNumeric(R) AndAlso CInt(R) > 0 Then V = CInt(R)
            ExtractTimeOut = V
        End Get
    End Property
    Public TimeOut As Integer = DEFAULTTIMEOUT
    Public VariablesDeSesion As New Collection
    Public Sub New(ByVal aTimeOut As Integer)
        If aTimeOut <= 0 Then aTimeOut = DEFAULTTIMEOUT
        ' Entries live five minutes longer than the given timeout, so a timeout of 20 expires them
        ' after 25 minutes.
        TimeOut = aTimeOut + 5
    End Sub
    Public Sub RegistraVariableDeSesion(ByVal Key As String, ByRef P As System.Web.UI.Page)
        If P Is Nothing Then Exit Sub
        ' Re-registering a key drops the old entry first, which renews its timestamp and keeps
        ' Collection.Add from failing on a duplicate key.
        If VariablesDeSesion.Contains(Key) Then VariablesDeSesion.Remove(Key)
        VariablesDeSesion.Add(New cItem(Key), Key)
        ExpurgarVariablesDeSesionCaducadas(P)
    End Sub
    Public Sub ExpurgarVariablesDeSesionCaducadas(ByRef P As System.Web.UI.Page)
        For Each EI As cItem In VariablesDeSesion
            ' An entry expires once its registration time plus TimeOut is past, and then both the
            ' session value and its tracking entry go.
            If EI.DT.AddMinutes(TimeOut) < DateTime.Now Then
                P.Session.Remove(EI.Key)
                VariablesDeSesion.Remove(EI.Key)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Registers the session variable Key of page P with the cleaner that the sign-in keeps in the
    ''' session (cAppVSession.Cleaner), and puts in the page's form the keep-alive that renews it
    ''' while the page is open. A session without a cleaner keeps its variables as they are.
    ''' </summary>
    Public Shared Sub Registrar(ByVal Key As String, ByVal P As System.Web.UI.Page, ByVal aCom As _Apunte.cComunArea)
        Dim Limpiador As cLimpiarVariablesDeSesionEnDesuso = TryCast(P.Session(cAppVSession.Cleaner), cLimpiarVariablesDeSesionEnDesuso)
        If Limpiador Is Nothing Then Exit Sub
        Limpiador.RegistraVariableDeSesion(Key, P)
        P.Form.Controls.Add(CreateControl(Key, aCom))
    End Sub

    Public Shared Function CreateControl(ByVal Key As String, ByRef aCom As _Apunte.cComunArea) As System.Web.UI.Control
        Dim TimeOut As Integer = ExtractTimeOut(aCom)
        ' The zero-size hidden div and iframe load the keep-alive page without showing anything.
        Dim RR As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
        RR.Style("width") = "0px"
        RR.Style("height") = "0px"
        RR.Style("overflow") = "hidden"

        Dim rr2 As New System.Web.UI.HtmlControls.HtmlGenericControl("iframe")
        rr2.Style("width") = "0px"
        rr2.Style("height") = "0px"
        rr2.Style("overflow") = "hidden"
        rr2.Attributes("src") = "./WFKeepThisAlive.aspx?check=" & Key

        RR.Controls.Add(rr2)
        CreateControl = RR
    End Function
End Class
