' Builds the client-side JavaScript for a kanban board. The script declares the board, defines a
' card template and a lane template, then adds each lane followed by its cards. KanbanBoard keeps
' its lanes in a keyed collection: GenerarLanes fills it from a grouping field's combo items plus
' an optional default lane, and the two Generar*Template methods store template script strings
' that KanbanScriptGenerator later joins. KanbanLane holds cards keyed by card id, and KanbanCard
' emits a content object and an addCard call. Ids nest as "KB_" plus the div ID, then "_LN_" plus
' the lane key, then "_CRD_" plus the card key.
Imports _Comunes.cUtilCadena
Imports _Apunte.cCatalogComponentePlan

Public Class KanbanBoard

    'Tarjeta standard
    Const TAG_CardContainer As String = "mycard-container"
    Const TAG_CardContent As String = "mycard-content"
    Const TAG_CardTitle As String = "mycard-title"
    Const TAG_CardText As String = "mycard-text"

    Public Const LANE_TEMPLATE As String = "var laneTemplate = Function laneTemplate (content) { Return content + [%PERMITIRADD%] }"
    ''' <summary>
    ''' The [%IDKANBAN%] and [%CONTENEDOR%] placeholders are filled in KanbanScriptGenerator.
    ''' </summary>
    Public Const DECLARE_KANBAN As String = "var [%IDKANBAN%] = new KanbanBoard('#[%CONTENEDOR%]');"

    Private CardTemplate As New System.Web.UI.HtmlControls.HtmlGenericControl(TAG_CardContainer)
    Private scriptCardTemplate As String = String.Empty
    Private scriptLaneTemplate As String = String.Empty
    ''' <summary>
    ''' The lanes are kept in a VB Collection keyed by idlane, so string lookups ignore case and a
    ''' duplicate key makes Add throw.
    ''' </summary>
    Protected KbLanes As New Collection
    Protected GroupField As _Apunte.cCatalogFormularioTipoDatos = Nothing
    Public idKanban As String = String.Empty
    Public ctrlcampoForm As cControlCampoFormularioKanban = Nothing


    ''' <summary>
    ''' The templates must be generated before this call, because it only concatenates the stored
    ''' strings, which stay empty otherwise.
    ''' </summary>
    Public Function KanbanScriptGenerator() As String


        ' Substring(3) strips the "KB_" prefix and gives back the div ID: div "campo1" yields "var
        ' KB_campo1 = new KanbanBoard('#campo1');".
        Dim Script As String = DECLARE_KANBAN.Replace("[%IDKANBAN%]", idKanban).Replace("[%CONTENEDOR%]", idKanban.Substring(3)) & vbCrLf
        Script += scriptCardTemplate & vbCrLf
        Script += scriptLaneTemplate & vbCrLf

        ' Each lane's addLane is emitted before the addCard calls of its cards.
        For Each mylane As KanbanLane In KbLanes
            Script += mylane.NewLaneScript() & vbCrLf
            For Each mycard As KanbanCard In mylane.KbCards
                Script += mycard.GetHtmlAddContent & vbCrLf
            Next

        Next

        Return Script
    End Function

    Sub New(ByVal DivCampoForm As System.Web.UI.HtmlControls.HtmlGenericControl, ByVal ctrlform As cControlCampoFormularioKanban, TipoCampoAgrupacion As _Apunte.cCatalogFormularioTipoDatos)

        idKanban = "KB_" & DivCampoForm.ID
        ctrlcampoForm = ctrlform
        GroupField = TipoCampoAgrupacion
    End Sub
    ''' <summary>
    ''' Integer indexing of a VB Collection is 1-based, and an index out of range throws.
    ''' </summary>
    Default Public ReadOnly Property GetLane(ByVal index As Integer) As KanbanLane
        Get
            If KbLanes Is Nothing Then
                Return Nothing
            End If
            Return KbLanes(index)
        End Get
    End Property
    ''' <summary>
    ''' The key is rebuilt as in KanbanLane, and a missing key gives Nothing. GenerarLanes keys item
    ''' lanes by display name without spaces, so "En curso" is found with GetLane("Encurso"), and
    ''' the default lane with "GEN".
    ''' </summary>
    Default Public ReadOnly Property GetLane(ByVal valuegroup As String) As KanbanLane
        Get

            Dim key As String
            If KbLanes Is Nothing Then
                Return Nothing
            End If
            key = Me.idKanban & "_LN_" & valuegroup
            If KbLanes.Contains(key) = False Then
                Return Nothing
            End If
            Return KbLanes(key)
        End Get
    End Property
    Public ReadOnly Property AllLanes As Collection
        Get
            Return KbLanes
        End Get
    End Property
    ''' <summary>
    ''' Placeholders become JavaScript concatenations, and the whole result is quoted. For example,
    ''' "&lt;mycard-title&gt;[%TITLECARD%]&lt;/mycard-title&gt;" becomes
    ''' "'&lt;mycard-title&gt;'+content.title+'&lt;/mycard-title&gt;'".
    ''' </summary>
    Public ReadOnly Property Gethtml(ByVal htmlctrl As System.Web.UI.HtmlControls.HtmlGenericControl) As String
        Get
            Dim myhtml As String = cUtilMisc.Html2Str(htmlctrl)
            myhtml = Replace(myhtml, "[%TITLECARD%]", "'+content.title+'")
            myhtml = Replace(myhtml, "[%TEXTCARD%]", "'+content.text+'")
            myhtml = Replace(myhtml, "[%IMAGECARD%]", "'+content.image+'")
            myhtml = Replace(myhtml, "[%CSSCARD%]", "'+content.css+'")
            myhtml = Replace(myhtml, "[%TOOLTIPCARD%]", "'+content.tooltip+'")
            myhtml = Replace(myhtml, "[%ICONTITLE%]", "'+content.icon+'")
            ' The escaped quotes around content.id make the id a quoted string literal inside the
            ' rendered onclick handler.
            myhtml = Replace(myhtml, "[%IDCARD%]", "\''+content.id+'\'")


            Return "'" & myhtml & "'"
        End Get
    End Property
    Public Sub GenerarLaneTemplate(ByVal add As Boolean)
        ' The lane template returns the lane content unchanged unless add appends the add icon's
        ' HTML as a quoted string.
        Dim template As String = "var laneTemplate = function laneTemplate(content) { return content "
        Dim actions As System.Web.UI.HtmlControls.HtmlGenericControl

        If add Then
            actions = New System.Web.UI.HtmlControls.HtmlGenericControl("img")
            actions.Attributes("class") = " CardIcon cardAdd "
            ' idKanban is unquoted here, so the handler receives the global board variable
            ' declared by DECLARE_KANBAN.
            actions.Attributes("onclick") = "event.stopPropagation();event.preventDefault();newCard(" & idKanban & ",this);"
            template += " + " & _Comunes.cUtilCadena.Str2JavascriptParametro(cUtilMisc.Html2Str(actions), """")
        End If
        template += "};  " & vbCrLf
        scriptLaneTemplate = template
    End Sub
    ''' <summary>
    ''' The campo* arguments are only tested with IsNotNull to decide which placeholders go into the
    ''' template, and their values are not used. numcampos &gt; 0 enables the text, and SL True
    ''' suppresses both buttons whatever del and Edit say.
    ''' </summary>
    Sub GenerarCardTemplate(ByVal campoimagen As String, ByVal campotitulo As String, ByVal campoicono As String, ByVal campocss As String, ByVal campoToolTip As String, ByVal numcampos As Integer, ByVal del As Boolean, ByVal Edit As Boolean, ByVal SL As Boolean)
        Dim maindiv, cardcontent, cardtext As System.Web.UI.HtmlControls.HtmlGenericControl
        Dim CardTitle As System.Web.UI.HtmlControls.HtmlGenericControl
        Dim mystr As String = String.Empty

        CardTemplate.Controls.Clear()



        maindiv = New System.Web.UI.HtmlControls.HtmlGenericControl(TAG_CardContainer)
        cardcontent = New System.Web.UI.HtmlControls.HtmlGenericControl(TAG_CardContent)
        CardTitle = New System.Web.UI.HtmlControls.HtmlGenericControl(TAG_CardTitle)
        cardtext = New System.Web.UI.HtmlControls.HtmlGenericControl(TAG_CardText)


        If numcampos > 0 Then
            cardtext.InnerHtml = "[%TEXTCARD%]"

        End If

        If IsNotNull(campoimagen) Then
            ' The image placeholder is put in front of any text placeholder inside the same text
            ' element.
            cardtext.InnerHtml = " [%IMAGECARD%] " & cardtext.InnerHtml

        End If


        If IsNotNull(campocss) Then
            maindiv.Attributes("class") = "[%CSSCARD%]"
        End If

        If IsNotNull(campotitulo) Then
            CardTitle.InnerHtml = "[%TITLECARD%]"
        End If
        If IsNotNull(campoicono) Then
            ' The icon placeholder is put in front of the title placeholder.
            CardTitle.InnerHtml = " [%ICONTITLE%] " & CardTitle.InnerHtml
        End If
        If IsNotNull(campoToolTip) Then
            maindiv.Attributes("data-toggle") = "tooltip"
            maindiv.Attributes("title") = "[%TOOLTIPCARD%]"
        End If

        If SL = False Then
            If del Then
                Dim deletebutton As New System.Web.UI.HtmlControls.HtmlGenericControl("div")

                deletebutton.Attributes("class") = " CardIcon cardDelete "
                ' As with newCard, the board is passed as the variable, while EditCard below
                ' receives the id as a quoted string.
                deletebutton.Attributes("onclick") = "event.preventDefault();event.stopPropagation();deleteCard(" & idKanban & ",[%IDCARD%]);"

                cardcontent.Controls.Add(deletebutton)
            End If

            If Edit Then
                Dim editbutton As New System.Web.UI.HtmlControls.HtmlGenericControl("div")

                editbutton.Attributes("class") = " CardIcon cardEdit "
                editbutton.Attributes("onclick") = "event.preventDefault();event.stopPropagation();EditCard(" & Str2JavascriptParametro(idKanban, "'") & ",[%IDCARD%]);"

                cardcontent.Controls.Add(editbutton)
            End If
        End If

        cardcontent.Controls.Add(CardTitle)
        cardcontent.Controls.Add(cardtext)

        maindiv.Controls.Add(cardcontent)

        ' The field is replaced by the new tree, so the Clear above only emptied the previous
        ' instance.
        CardTemplate = maindiv


        mystr = "var cardTemplate = function cardTemplate(content) {"
        mystr += "return " & Me.Gethtml(CardTemplate) & " }; " & vbCrLf
        scriptCardTemplate = mystr
    End Sub

    ''' <summary>
    ''' Returns False if anything throws, keeping whatever lanes were added before the failure. For
    ''' example, two items whose names match once spaces are removed give a duplicate key.
    ''' </summary>
    Function GenerarLanes() As Boolean

        KbLanes.Clear()
        Try


            ' Or evaluates both sides, so ctrlcampoForm must be set even when GroupField is
            ' Nothing. The default lane is added unless kblane_noasignado is explicitly false.
            If GroupField Is Nothing Or ctrlcampoForm.CampoForm.PropiedadesAvanzadas.ItemValueBool("kblane_noasignado", True) Then
                Dim lane As New KanbanLane(Me, "GEN", String.Empty)

                Dim deftitle As String = ctrlcampoForm.CampoForm.PropiedadesAvanzadas.ItemValueSTR("kblane_deftitle", "¬No Asignado")
                lane.title = ctrlcampoForm.MiCom.GetWord(deftitle, Nothing)
                KbLanes.Add(lane, lane.idlane)

            End If
            If GroupField Is Nothing = False Then

                For Each item As _Apunte.cCatalogItem In GroupField.ComboItems(False)
                    ' The lane key is the display name without spaces, while the lane's value
                    ' carries the item's Clave.
                    Dim newlane As New KanbanLane(Me, item.NombreFinal.Replace(" ", ""), item.Clave)
                    newlane.title = item.NombreFinal
                    KbLanes.Add(newlane, newlane.idlane)
                Next


            End If
            Return True
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormularioKanban.Kanban.GenerarLanes[" & ctrlcampoForm._Nombre & "]")
            Return False
        End Try

    End Function
End Class


Public Class KanbanLane
    Public title As String = String.Empty
    Public idlane As String = String.Empty
    Public value As String = String.Empty

    Public KbCards As New Collection
    Public Kanban As KanbanBoard = Nothing
    ''' <summary>
    ''' Without a board, idlane starts directly with "_LN_".
    ''' </summary>
    Sub New(ByVal key As String, ByVal valor As String)
        MyClass.New(Nothing, key, valor)


    End Sub
    Sub New(ByVal Kb As KanbanBoard, ByVal key As String, ByVal valor As String)
        Kanban = Kb
        idlane = If(Kb Is Nothing, String.Empty, Kb.idKanban) & "_LN_" & key
        value = valor
    End Sub
    ''' <summary>
    ''' A card with no lane gets its "_CRD_" id prefixed with this lane's id. A card that already
    ''' has a lane is taken out of that lane's collection and re-prefixed: "KB_b_LN_A_CRD_7" becomes
    ''' "KB_b_LN_B_CRD_7". Adding an id already present in this lane throws.
    ''' </summary>
    Sub add(ByRef KBCard As KanbanCard)
        If KBCard.KbLane Is Nothing Then

            KBCard.KbLane = Me
            KBCard.idcard = idlane & KBCard.idcard
        Else
            If KBCard.KbLane.KbCards.Contains(KBCard.idcard) Then KBCard.KbLane.KbCards.Remove(KBCard.idcard)
            KBCard.KbLane = Me
            ' Both KanbanCard constructors put "_CRD_" in idcard. Without it, IndexOf returns -1
            ' and Substring throws.
            Dim buscar As String = KBCard.idcard.Substring(KBCard.idcard.IndexOf("_CRD_"))
            KBCard.idcard = idlane & buscar
        End If

        KbCards.Add(KBCard, KBCard.idcard)
    End Sub
    Function NewLaneScript() As String
        ' This needs Kanban to be set. It refers to the global laneTemplate emitted earlier by
        ' KanbanScriptGenerator.
        NewLaneScript = Kanban.idKanban & ".addLane(new KanbanLane(" & Str2JavascriptParametro(idlane, "'") & "," & Str2JavascriptParametro(title, "'") & ",laneTemplate," & Str2JavascriptParametro(value, "'") & "));"
    End Function
End Class

Public Class KanbanCard
    Public idcard As String = String.Empty

    Public img As New System.Web.UI.HtmlControls.HtmlGenericControl("img")

    Public icon As New System.Web.UI.HtmlControls.HtmlGenericControl("img")

    Public css As String = String.Empty
    Public Title As String = String.Empty
    Public Tooltip As String = String.Empty
    Public content As New System.Web.UI.HtmlControls.HtmlGenericControl("div")

    Protected idvalue As String = String.Empty
    Public KbLane As KanbanLane = Nothing
    ''' <summary>
    ''' This creates a card with no lane, whose id is completed when KanbanLane.add places it.
    ''' </summary>
    Sub New(ByVal key As String)

        idcard = "_CRD_" & key
        idvalue = key
    End Sub

    ''' <summary>
    ''' The card points to the lane but is not in its KbCards until passed to add.
    ''' </summary>
    Sub New(ByVal Lane As KanbanLane, ByVal key As String)
        KbLane = Lane
        idcard = Lane.idlane & "_CRD_" & key

        idvalue = key
    End Sub
    Function GetHtmlAddContent() As String

        ' Title, css and tooltip are HTML-encoded, while text, image and icon are rendered as raw
        ' HTML. Each call assigns the global content before addCard uses it.
        GetHtmlAddContent = " content = { idvalue: " & Str2JavascriptParametro(Me.idvalue, "'") & ", title: " & Str2JavascriptParametro(System.Web.HttpUtility.HtmlEncode(Me.Title), "'") & ", text: " & Str2JavascriptParametro(cUtilMisc.Html2Str(Me.content), "'") & ", css: " & Str2JavascriptParametro(System.Web.HttpUtility.HtmlEncode(Me.css), "'") & ", tooltip:" & Str2JavascriptParametro(System.Web.HttpUtility.HtmlEncode(Me.Tooltip), "'") & ", image: " & Str2JavascriptParametro(cUtilMisc.Html2Str(Me.img), "'") & ", icon: " & Str2JavascriptParametro(cUtilMisc.Html2Str(Me.icon), "'") & ", id: " & Str2JavascriptParametro(Me.idcard, "'") & "};"
        ' The card needs KbLane and its Kanban to be set.
        GetHtmlAddContent &= Me.KbLane.Kanban.idKanban & ".addCard(new KanbanCard(content.id,content,cardTemplate)," & Str2JavascriptParametro(Me.KbLane.idlane, "'") & ");"

    End Function
End Class
