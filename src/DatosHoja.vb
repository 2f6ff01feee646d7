''' <summary>
''' Holds four values that pass through XML serialization: a string in Hoja, a DataTable in Valores,
''' an integer CorrecionFila and a flag OcultarHoja. Each is a plain property over a private field
''' with no checks, so Valores may be Nothing and the number and flag start at 0 and False. The
''' classes after it carry the outcome of an asynchronous call: the error, the cancel flag, the
''' caller's state and a results array. Their Result property returns element 0 cast to the call's
''' return type. Because reading Result throws when the call failed or was cancelled, a handler
''' should check Error or Cancelled first.
''' </summary>
<System.Serializable(),
 System.ComponentModel.DesignerCategory("code"),
 System.CodeDom.Compiler.GeneratedCode("wsdl", "2.0.50727.42"),
 System.Xml.Serialization.XmlType([Namespace]:="http://ws.example/"),
 System.Diagnostics.DebuggerStepThrough()>
Public Class DatosHoja

    Private hojaField As String

    ''' <summary>
    ''' Backing field for Valores; the setter stores the reference it is given, so changes made to
    ''' that table elsewhere show through the property.
    ''' </summary>
    Private valoresField As System.Data.DataTable

    ''' <summary>
    ''' Stays 0 until set, and the setter accepts any Integer, negatives included.
    ''' </summary>
    Private correcionFilaField As Integer

    ''' <summary>
    ''' False until set.
    ''' </summary>
    Private ocultarHojaField As Boolean

    ''' <summary>
    ''' Public parameterless constructor, which XmlSerializer needs to create the object while
    ''' deserializing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Property Hoja() As String
        Get
            Return Me.hojaField
        End Get
        Set(value As String)
            Me.hojaField = value
        End Set
    End Property

    Public Property Valores() As System.Data.DataTable
        Get
            Return Me.valoresField
        End Get
        Set(value As System.Data.DataTable)
            Me.valoresField = value
        End Set
    End Property

    Public Property CorrecionFila() As Integer
        Get
            Return Me.correcionFilaField
        End Get
        Set(value As Integer)
            Me.correcionFilaField = value
        End Set
    End Property

    Public Property OcultarHoja() As Boolean
        Get
            Return Me.ocultarHojaField
        End Get
        Set(value As Boolean)
            Me.ocultarHojaField = value
        End Set
    End Property
End Class

<System.ComponentModel.DesignerCategory("code"),
 System.Diagnostics.DebuggerStepThrough(),
 System.CodeDom.Compiler.GeneratedCode("wsdl", "2.0.50727.42")>
Public Class RecuperaValorHojaCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    ''' <summary>
    ''' Results handed over by the completing call; only element 0 is read, and the array is kept by
    ''' reference, not copied.
    ''' </summary>
    Private results() As Object

    ''' <summary>
    ''' Friend, so only code in this assembly creates these arguments; exception, cancelled and
    ''' userState go to the base class, which exposes them as Error, Cancelled and UserState.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            ' Throws InvalidOperationException if the call was cancelled or
            ' TargetInvocationException wrapping Error if it failed, so no value is read from an
            ' unsuccessful call.
            Me.RaiseExceptionIfNecessary()
            ' A Nothing element comes back as Nothing rather than failing.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCode("wsdl", "2.0.50727.42"),
 System.ComponentModel.DesignerCategory("code"),
 System.Diagnostics.DebuggerStepThrough()>
Public Class RecuperaValoresHojaCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As System.Data.DataTable
        Get
            Me.RaiseExceptionIfNecessary()
            ' An element that is not a DataTable raises InvalidCastException here, after the error
            ' check has passed.
            Return CType(Me.results(0), System.Data.DataTable)
        End Get
    End Property
End Class

<System.ComponentModel.DesignerCategory("code"),
 System.Diagnostics.DebuggerStepThrough(),
 System.CodeDom.Compiler.GeneratedCode("wsdl", "2.0.50727.42")>
Public Class RecuperaArchivoCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As Byte()
        Get
            Me.RaiseExceptionIfNecessary()
            ' Returns the array held in the results, not a copy of it.
            Return CType(Me.results(0), Byte())
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCode("wsdl", "2.0.50727.42"),
 System.ComponentModel.DesignerCategory("code"),
 System.Diagnostics.DebuggerStepThrough()>
Public Class RecuperaURLCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

<System.ComponentModel.DesignerCategory("code"),
 System.Diagnostics.DebuggerStepThrough(),
 System.CodeDom.Compiler.GeneratedCode("wsdl", "2.0.50727.42")>
Public Class RecuperarPlantillaCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As Byte()
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), Byte())
        End Get
    End Property
End Class

<System.Diagnostics.DebuggerStepThrough(),
 System.ComponentModel.DesignerCategory("code"),
 System.CodeDom.Compiler.GeneratedCode("wsdl", "2.0.50727.42")>
Public Class ListarPlantillasCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As System.Data.DataTable
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), System.Data.DataTable)
        End Get
    End Property
End Class

<System.ComponentModel.DesignerCategory("code"),
 System.CodeDom.Compiler.GeneratedCode("wsdl", "2.0.50727.42"),
 System.Diagnostics.DebuggerStepThrough()>
Public Class BorrarPlantillaCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As Boolean
        Get
            Me.RaiseExceptionIfNecessary()
            ' A Nothing element converts to False, so a missing result reads the same as a
            ' negative one.
            Return CType(Me.results(0), Boolean)
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCode("wsdl", "2.0.50727.42"),
 System.ComponentModel.DesignerCategory("code"),
 System.Diagnostics.DebuggerStepThrough()>
Public Class ModificarPlantillaCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As Boolean
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), Boolean)
        End Get
    End Property
End Class
