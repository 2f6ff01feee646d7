' Tab buttons rendered as li elements for a process header menu. The base class holds the area,
' the page and a confirmation message, and its overridable Text, ImageUrl, Alternate and
' TextoVisible properties return Nothing and ignore sets. cDynTabbutton adds an inner anchor that
' carries the text and, by default, the icon as a CSS background. The other classes change the
' class attribute and the icon position. The icon is applied only when the area reports
' CABECERA_PROCESO_ICONOS as visible, except in cDynTabbuttonNetControl, which always applies it.
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports System.Web.UI

Imports _Apunte
Imports _Comunes

Public Class cDynTabbutton_Base
    Inherits HtmlControls.HtmlGenericControl
    Public Boton As cCatalogProcesoBoton = Nothing
    Public MiCom As cComunArea = Nothing
    Protected pPag As Page = Nothing
    Protected pMsjconfirm As String = String.Empty

    ''' <summary>
    ''' The page is kept so that subclasses can pass it to the tooltip helper.
    ''' </summary>
    Sub New(ByVal aPag As Page)
        MyBase.New("li")
        pPag = aPag
    End Sub

    Public Overridable Property Alternate() As String
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Overridable Property ImageUrl() As String
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)
        End Set
    End Property
    'texto 
    Public Overridable Property Text() As String
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ' texto Visible?
    Public Overridable Property TextoVisible() As Boolean
        Get
            ' Nothing converts to False for a Boolean, so the base class always reports the text
            ' as hidden.
            Return Nothing
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    ''' <summary>
    ''' The message is only stored here and is not read by any code in this file.
    ''' </summary>
    Public Property Msjconfirm() As String
        Get
            Return pMsjconfirm
        End Get
        Set(ByVal value As String)
            pMsjconfirm = value
        End Set
    End Property
    Public Overridable Property Tooltip() As String
        Get 'a veces el Attributes.Item("title") devuelve nothing !!!
            ' Reads and writes the title attribute directly.
            Return Me.Attributes("title")
        End Get
        Set(ByVal value As String)
            Me.Attributes("title") = value
        End Set
    End Property
End Class


Public Class cDynTabbutton
    Inherits cDynTabbutton_Base

    Public ImageSrc As String = ""
    Public inneranchor As New HtmlControls.HtmlAnchor


    ''' <summary>
    ''' The anchor's id is derived from the button id with the suffix _TextButton. It is added as
    ''' the only child, so the text and icon render inside the li.
    ''' </summary>
    Sub New(ByVal aId As String, ByVal aCom As cComunArea, ByVal aPag As Page)
        MyBase.New(aPag)
        Me.ID = aId
        MiCom = aCom

        'a
        inneranchor.ID = aId + "_TextButton"
        Me.Controls.Add(inneranchor)
        Me.Style.Item("cursor") = "pointer"
        Me.Attributes("class") = " PWcabecera_menu_proceso_btn "

        ' The default empty icon is only stored here. No background style is set until ImageUrl is
        ' assigned.
        ImageSrc = cAppIco.UrlIcoXNombre("Vacio.gif", MiCom)


    End Sub


    Public Overrides Property Tooltip() As String
        Get 'a veces el Attributes.Item("title") devuelve nothing !!!
            ' A missing title is returned as an empty string instead of Nothing.
            Return IIf(cUtilCadena.IsNull(Me.Attributes("title")), "", Me.Attributes("title"))
        End Get
        Set(ByVal value As String)
            ' The setter does not write title itself. It delegates to faux_set_tooltip with a top
            ' position, so the getter reflects only what that helper stores.
            cUtilMisc.faux_set_tooltip(pPag, Me, value, _
                                       cUtilMisc.TooltipPosition.top)
        End Set
    End Property
    'url de la imagen del boton
    Public Overrides Property ImageUrl() As String
        Get
            Return ImageSrc
        End Get
        Set(ByVal value As String)
            ' When icons are hidden, ImageSrc is cleared but any background style already on the
            ' anchor is left as it is.
            If MiCom.EsVisible("CABECERA_PROCESO_ICONOS") Then
                ImageSrc = value
                ' The icon is centered horizontally and placed 4px from the top of the anchor.
                inneranchor.Style.Item("background") = "url(" & ImageSrc & ") no-repeat center 4px"
            Else
                ImageSrc = String.Empty
            End If



        End Set
    End Property

    ''' <summary>
    ''' The click handler is attached to the li, not to the anchor. A missing attribute reads as an
    ''' empty string.
    ''' </summary>
    Public Property OnClick() As String
        Get
            Return IIf(Me.Attributes("onclick") Is Nothing, "", Me.Attributes("onclick"))
        End Get
        Set(ByVal value As String)
            Me.Attributes("onclick") = value
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            Return inneranchor.InnerText
        End Get
        Set(ByVal value As String)
            inneranchor.InnerText = (value)
        End Set
    End Property

    ''' <summary>
    ''' A button counts as showing text whenever the anchor text is non-empty. Setting False clears
    ''' the text, while setting True does nothing, so the text must be assigned again through Text.
    ''' </summary>
    Public Overrides Property TextoVisible() As Boolean
        Get
            Return inneranchor.InnerText <> ""
        End Get
        Set(ByVal value As Boolean)
            If Not value Then inneranchor.InnerText = ""
        End Set
    End Property
End Class
''' <summary>
''' Removes the base menu class. The icon is aligned left, with 20px of left padding so the text
''' does not overlap it.
''' </summary>
Public Class cDynTabbuttonSeccion
    Inherits cDynTabbutton

    Sub New(ByVal aId As String, ByVal aCom As cComunArea, ByVal aPag As Page)
        MyBase.New(aId, aCom, aPag)
        Me.Attributes("class") = ""
    End Sub
    'url de la imagen del boton
    Public Overrides Property ImageUrl() As String
        Get
            Return ImageSrc
        End Get
        Set(ByVal value As String)
            If MiCom.EsVisible("CABECERA_PROCESO_ICONOS") Then
                ImageSrc = value
                inneranchor.Style.Item("background") = "url(" & ImageSrc & ") no-repeat left 4px"
                inneranchor.Style.Item("padding-left") = "20px"
            Else
                ImageSrc = String.Empty
            End If
        End Set
    End Property

End Class
''' <summary>
''' Removes the class attribute set by its base. Text always reads as empty and ignores assignments.
''' </summary>
Public Class cDynTabbuttonNetControl
    Inherits cDynTabbuttonNet

    Sub New(ByVal aId As String, ByVal aCom As cComunArea, ByVal aPag As Page)
        MyBase.New(aId, aCom, aPag)
        Me.Attributes.Remove("class")
    End Sub
    Public Overrides Property Text() As String
        Get
            Return String.Empty
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    'url de la imagen del boton
    Public Overrides Property ImageUrl() As String
        Get
            Return ImageSrc
        End Get
        Set(ByVal value As String)
            ' Applies the icon without checking the CABECERA_PROCESO_ICONOS visibility setting.
            ImageSrc = value
            inneranchor.Style.Item("background") = "url(" & ImageSrc & ") no-repeat left 5px"
        End Set
    End Property

End Class
''' <summary>
''' Removes the class attribute set by its base.
''' </summary>
Public Class cDynTabbuttonAccion
    Inherits cDynTabbuttonNet


    Sub New(ByVal aId As String, ByVal aCom As cComunArea, ByVal aPag As Page)
        MyBase.New(aId, aCom, aPag)
        Me.Attributes.Remove("class")
    End Sub


    'url de la imagen del boton
    Public Overrides Property ImageUrl() As String
        Get
            Return ImageSrc
        End Get
        Set(ByVal value As String)
            If MiCom.EsVisible("CABECERA_PROCESO_ICONOS") Then
                ImageSrc = value
                ' The icon is placed on the li itself rather than on the anchor. It sits at 5px by
                ' 5px, and 25px of left padding keeps the content clear of it.
                Me.Style.Item("background-image") = "url(" & ImageSrc & ")"
                Me.Style.Item("background-repeat") = "no-repeat"
                Me.Style.Item("background-position") = "5px 5px"
                Me.Style.Item("padding-left") = "25px"
            Else
                ImageSrc = String.Empty
            End If
        End Set
    End Property

End Class
