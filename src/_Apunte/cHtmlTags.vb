' Gives HTML attribute names, a CSS unit and, in the nested CSSstyle class, CSS property names.
' Each is a shared read-only property whose getter returns a constant string, so every read gives
' the same text.
Namespace _Apunte

    ''' <summary>
    ''' Names of HTML attributes and CSS properties, so that code building controls spells them
    ''' once.
    ''' </summary>
    Public Class cHtmlTags

        Public Shared ReadOnly Property pClass As String
            Get
                Return "class"
            End Get
        End Property

        ''' <summary>
        ''' Meant to follow a number, e.g. 120 &amp; CSS_Pixel gives "120px".
        ''' </summary>
        Public Shared ReadOnly Property CSS_Pixel As String
            Get
                Return "px"
            End Get
        End Property

        ''' <summary>
        ''' CSS property names.
        ''' </summary>
        Public Class CSSstyle

            ''' <summary>
            ''' Callers use this name to get the CSS property "position".
            ''' </summary>
            Public Shared ReadOnly Property PortitionMode As String
                Get
                    Return "position"
                End Get
            End Property

            Public Shared ReadOnly Property pLeft As String
                Get
                    Return "left"
                End Get
            End Property

            Public Shared ReadOnly Property pTop As String
                Get
                    Return "top"
                End Get
            End Property

            Public Shared ReadOnly Property width As String
                Get
                    Return "width"
                End Get
            End Property

            Public Shared ReadOnly Property height As String
                Get
                    Return "height"
                End Get
            End Property

            ''' <summary>
            ''' Hyphenated names are returned as written in CSS, not in the camel case of script
            ''' style objects.
            ''' </summary>
            Public Shared ReadOnly Property vAlign As String
                Get
                    Return "vertical-align"
                End Get
            End Property

            Public Shared ReadOnly Property whiteSP As String
                Get
                    Return "white-space"
                End Get
            End Property

        End Class

    End Class

End Namespace
