' Client-side SOAP proxy for a remote service that works with named "plantilla" values, sheet
' value sets and files, exposing nine operations over HTTP. Each operation comes in three calling
' styles that share one wire format: a blocking method that calls Invoke, a Begin/End pair built
' on BeginInvoke/EndInvoke, and an event-based XxxAsync method. The XxxAsync method routes
' completion through a lazily created SendOrPostCallback field to a private handler, which raises
' the matching XxxCompleted event. Every style passes the operation name as a string, and the base
' class uses that name to find the attributed blocking method, so that method's SOAP action,
' namespaces and parameter serialization govern all three styles. The Url set in the constructor
' decides which endpoint every call reaches.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

''' <summary>
''' The binding name and namespace must agree with the service description, since every SOAP action
''' below lives under the same namespace. DebuggerStepThrough makes the debugger step over these
''' members instead of into them.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="GALVERIXSoap", [Namespace]:="http://GALVERIX.com/")>  _
Public Class GALVERIX
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Completion delegate for RecuperaValorHojaAsync, created on the first call and reused
    ''' afterwards. Each of the eight fields that follow plays the same role for its own operation,
    ''' and none is ever reset, so the handler bound on first use serves every later call on this
    ''' instance.
    ''' </summary>
    Private RecuperaValorHojaOperationCompleted As System.Threading.SendOrPostCallback
    
    Private RecuperaValoresHojaOperationCompleted As System.Threading.SendOrPostCallback
    
    Private RecuperaArchivoOperationCompleted As System.Threading.SendOrPostCallback
    
    Private RecuperaURLOperationCompleted As System.Threading.SendOrPostCallback
    
    Private RecuperarPlantillaOperationCompleted As System.Threading.SendOrPostCallback
    
    Private ListarPlantillasOperationCompleted As System.Threading.SendOrPostCallback
    
    Private InsertarPlantillaOperationCompleted As System.Threading.SendOrPostCallback
    
    Private BorrarPlantillaOperationCompleted As System.Threading.SendOrPostCallback
    
    Private ModificarPlantillaOperationCompleted As System.Threading.SendOrPostCallback
    
    '''<remarks/>
    Public Sub New()
        MyBase.New
        ' The default endpoint is a service on the local machine. Callers that target another
        ' server must assign Url after construction and before the first call, because Invoke,
        ' BeginInvoke and InvokeAsync all read it when the request is sent.
        Me.Url = "http://localhost/HGE/GALVERIX.asmx"
    End Sub
    
    '''<remarks/>
    Public Event RecuperaValorHojaCompleted As RecuperaValorHojaCompletedEventHandler
    
    '''<remarks/>
    Public Event RecuperaValoresHojaCompleted As RecuperaValoresHojaCompletedEventHandler
    
    '''<remarks/>
    Public Event RecuperaArchivoCompleted As RecuperaArchivoCompletedEventHandler
    
    '''<remarks/>
    Public Event RecuperaURLCompleted As RecuperaURLCompletedEventHandler
    
    '''<remarks/>
    Public Event RecuperarPlantillaCompleted As RecuperarPlantillaCompletedEventHandler
    
    '''<remarks/>
    Public Event ListarPlantillasCompleted As ListarPlantillasCompletedEventHandler
    
    '''<remarks/>
    Public Event InsertarPlantillaCompleted As InsertarPlantillaCompletedEventHandler
    
    '''<remarks/>
    Public Event BorrarPlantillaCompleted As BorrarPlantillaCompletedEventHandler
    
    '''<remarks/>
    Public Event ModificarPlantillaCompleted As ModificarPlantillaCompletedEventHandler
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GALVERIX.com/RecuperaValorHoja", RequestNamespace:="http://GALVERIX.com/", ResponseNamespace:="http://GALVERIX.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function RecuperaValorHoja(ByVal plantilla As String, <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> ByVal juegoValores() As DatosHoja, ByVal hojaResultados As String, ByVal valorARecuperar As String) As String
        ' Invoke serializes the four arguments in array order into the wrapped request element, so
        ' the array must list them in the same order as the parameters. The string must equal this
        ' method's own name, because the base class looks up the SOAP metadata on the method
        ' carrying that name. A SOAP fault from the server surfaces here as a SoapException rather
        ' than as a return value.
        Dim results() As Object = Me.Invoke("RecuperaValorHoja", New Object() {plantilla, juegoValores, hojaResultados, valorARecuperar})
        ' The single return value always sits at index 0 of the results array. A nil response
        ' element comes back as Nothing, not as an empty string.
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Function BeginRecuperaValorHoja(ByVal plantilla As String, ByVal juegoValores() As DatosHoja, ByVal hojaResultados As String, ByVal valorARecuperar As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Serialization metadata comes from the blocking RecuperaValorHoja above, so its
        ' XmlArrayItem setting on juegoValores applies here even though this signature lacks it.
        ' Once the callback fires, EndRecuperaValorHoja must be called with the returned
        ' IAsyncResult to obtain the value.
        Return Me.BeginInvoke("RecuperaValorHoja", New Object() {plantilla, juegoValores, hojaResultados, valorARecuperar}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndRecuperaValorHoja(ByVal asyncResult As System.IAsyncResult) As String
        ' EndInvoke blocks if the request is still running and rethrows any transport or SOAP
        ' error at this point, not in BeginRecuperaValorHoja.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub RecuperaValorHojaAsync(ByVal plantilla As String, ByVal juegoValores() As DatosHoja, ByVal hojaResultados As String, ByVal valorARecuperar As String)
        ' Passes Nothing as userState, so this call has no state object of its own for CancelAsync
        ' or for telling completions apart in the event handler.
        Me.RecuperaValorHojaAsync(plantilla, juegoValores, hojaResultados, valorARecuperar, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub RecuperaValorHojaAsync(ByVal plantilla As String, ByVal juegoValores() As DatosHoja, ByVal hojaResultados As String, ByVal valorARecuperar As String, ByVal userState As Object)
        ' Lazy binding of the completion delegate: the first call stores it, and later calls reuse
        ' the same instance instead of allocating a new delegate.
        If (Me.RecuperaValorHojaOperationCompleted Is Nothing) Then
            Me.RecuperaValorHojaOperationCompleted = AddressOf Me.OnRecuperaValorHojaOperationCompleted
        End If
        ' InvokeAsync returns at once. When the reply arrives, it posts the delegate through the
        ' synchronization context captured at this call, so in a UI application
        ' OnRecuperaValorHojaOperationCompleted runs on the calling thread. The base class rejects
        ' two simultaneous calls that share the same non-Nothing userState, so give each
        ' concurrent call its own state object.
        Me.InvokeAsync("RecuperaValorHoja", New Object() {plantilla, juegoValores, hojaResultados, valorARecuperar}, Me.RecuperaValorHojaOperationCompleted, userState)
    End Sub
    
    Private Sub OnRecuperaValorHojaOperationCompleted(ByVal arg As Object)
        ' RecuperaValorHojaCompletedEvent is the hidden backing field VB creates for the event.
        ' When nobody has subscribed it is Nothing, and the result, including any error, is
        ' dropped without notice.
        If (Not (Me.RecuperaValorHojaCompletedEvent) Is Nothing) Then
            ' The base class hands an InvokeCompletedEventArgs to this callback, which is why the
            ' cast is direct.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Hands the raw results array, the error, the cancellation flag and the caller's state
            ' to RecuperaValorHojaCompletedEventArgs, which subscribers receive with this proxy as
            ' sender.
            RaiseEvent RecuperaValorHojaCompleted(Me, New RecuperaValorHojaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GALVERIX.com/RecuperaValoresHoja", RequestNamespace:="http://GALVERIX.com/", ResponseNamespace:="http://GALVERIX.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function RecuperaValoresHoja(ByVal plantilla As String, <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> ByVal juegoValores() As DatosHoja, ByVal hojaResultados As String) As System.Data.DataTable
        ' Same pattern as RecuperaValorHoja but with three arguments. The response must
        ' deserialize to a DataTable, which the XML serializer rebuilds from the schema and rows
        ' the server sends.
        Dim results() As Object = Me.Invoke("RecuperaValoresHoja", New Object() {plantilla, juegoValores, hojaResultados})
        ' A nil response yields Nothing, so callers should check the table before reading its
        ' rows.
        Return CType(results(0),System.Data.DataTable)
    End Function
    
    '''<remarks/>
    Public Function BeginRecuperaValoresHoja(ByVal plantilla As String, ByVal juegoValores() As DatosHoja, ByVal hojaResultados As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The argument array mirrors the three-element array in RecuperaValoresHoja; keep the two
        ' in step if a parameter changes.
        Return Me.BeginInvoke("RecuperaValoresHoja", New Object() {plantilla, juegoValores, hojaResultados}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndRecuperaValoresHoja(ByVal asyncResult As System.IAsyncResult) As System.Data.DataTable
        ' Rethrows errors from the asynchronous request, then casts index 0 exactly as the
        ' blocking version does.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Data.DataTable)
    End Function
    
    '''<remarks/>
    Public Overloads Sub RecuperaValoresHojaAsync(ByVal plantilla As String, ByVal juegoValores() As DatosHoja, ByVal hojaResultados As String)
        ' Short overload that passes Nothing as userState.
        Me.RecuperaValoresHojaAsync(plantilla, juegoValores, hojaResultados, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub RecuperaValoresHojaAsync(ByVal plantilla As String, ByVal juegoValores() As DatosHoja, ByVal hojaResultados As String, ByVal userState As Object)
        If (Me.RecuperaValoresHojaOperationCompleted Is Nothing) Then
            ' Bound once per instance, like the other completion delegates.
            Me.RecuperaValoresHojaOperationCompleted = AddressOf Me.OnRecuperaValoresHojaOperationCompleted
        End If
        ' Completion is posted to the context captured here, as described for
        ' RecuperaValorHojaAsync.
        Me.InvokeAsync("RecuperaValoresHoja", New Object() {plantilla, juegoValores, hojaResultados}, Me.RecuperaValoresHojaOperationCompleted, userState)
    End Sub
    
    Private Sub OnRecuperaValoresHojaOperationCompleted(ByVal arg As Object)
        ' With no subscribers the table and any error are discarded.
        If (Not (Me.RecuperaValoresHojaCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The args receive the raw results array, with the DataTable at index 0.
            RaiseEvent RecuperaValoresHojaCompleted(Me, New RecuperaValoresHojaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GALVERIX.com/RecuperaArchivo", RequestNamespace:="http://GALVERIX.com/", ResponseNamespace:="http://GALVERIX.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function RecuperaArchivo(ByVal plantilla As String, <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> ByVal juegoValores() As DatosHoja) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
        ' Sends only two arguments. The base64Binary data type on the return value makes the
        ' serializer decode the base64 text of the response into a byte array before it reaches
        ' results.
        Dim results() As Object = Me.Invoke("RecuperaArchivo", New Object() {plantilla, juegoValores})
        ' No further processing happens here; callers receive the bytes exactly as decoded.
        Return CType(results(0),Byte())
    End Function
    
    '''<remarks/>
    Public Function BeginRecuperaArchivo(ByVal plantilla As String, ByVal juegoValores() As DatosHoja, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Same two-element array as RecuperaArchivo, read against that method's metadata.
        Return Me.BeginInvoke("RecuperaArchivo", New Object() {plantilla, juegoValores}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndRecuperaArchivo(ByVal asyncResult As System.IAsyncResult) As Byte()
        ' Errors from the request are rethrown here, before the cast.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),Byte())
    End Function
    
    '''<remarks/>
    Public Overloads Sub RecuperaArchivoAsync(ByVal plantilla As String, ByVal juegoValores() As DatosHoja)
        ' Delegates to the userState overload with Nothing.
        Me.RecuperaArchivoAsync(plantilla, juegoValores, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub RecuperaArchivoAsync(ByVal plantilla As String, ByVal juegoValores() As DatosHoja, ByVal userState As Object)
        If (Me.RecuperaArchivoOperationCompleted Is Nothing) Then
            Me.RecuperaArchivoOperationCompleted = AddressOf Me.OnRecuperaArchivoOperationCompleted
        End If
        ' Completion reaches OnRecuperaArchivoOperationCompleted through the delegate stored
        ' above.
        Me.InvokeAsync("RecuperaArchivo", New Object() {plantilla, juegoValores}, Me.RecuperaArchivoOperationCompleted, userState)
    End Sub
    
    Private Sub OnRecuperaArchivoOperationCompleted(ByVal arg As Object)
        ' An unsubscribed event silently drops the returned bytes.
        If (Not (Me.RecuperaArchivoCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The raw results array is passed on with the bytes at index 0.
            RaiseEvent RecuperaArchivoCompleted(Me, New RecuperaArchivoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GALVERIX.com/RecuperaURL", RequestNamespace:="http://GALVERIX.com/", ResponseNamespace:="http://GALVERIX.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function RecuperaURL(ByVal plantilla As String, <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> ByVal juegoValores() As DatosHoja) As String
        ' Same two arguments as RecuperaArchivo, but the reply is read as a plain string rather
        ' than decoded from base64.
        Dim results() As Object = Me.Invoke("RecuperaURL", New Object() {plantilla, juegoValores})
        ' A nil reply comes back as Nothing.
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Function BeginRecuperaURL(ByVal plantilla As String, ByVal juegoValores() As DatosHoja, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The argument order must match RecuperaURL's parameters.
        Return Me.BeginInvoke("RecuperaURL", New Object() {plantilla, juegoValores}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndRecuperaURL(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub RecuperaURLAsync(ByVal plantilla As String, ByVal juegoValores() As DatosHoja)
        ' Short overload that passes Nothing as userState.
        Me.RecuperaURLAsync(plantilla, juegoValores, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub RecuperaURLAsync(ByVal plantilla As String, ByVal juegoValores() As DatosHoja, ByVal userState As Object)
        If (Me.RecuperaURLOperationCompleted Is Nothing) Then
            Me.RecuperaURLOperationCompleted = AddressOf Me.OnRecuperaURLOperationCompleted
        End If
        ' Uses the delegate bound on the first call for this operation.
        Me.InvokeAsync("RecuperaURL", New Object() {plantilla, juegoValores}, Me.RecuperaURLOperationCompleted, userState)
    End Sub
    
    Private Sub OnRecuperaURLOperationCompleted(ByVal arg As Object)
        If (Not (Me.RecuperaURLCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Subscribers get the string through RecuperaURLCompletedEventArgs built from the raw
            ' results.
            RaiseEvent RecuperaURLCompleted(Me, New RecuperaURLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GALVERIX.com/RecuperarPlantilla", RequestNamespace:="http://GALVERIX.com/", ResponseNamespace:="http://GALVERIX.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function RecuperarPlantilla(ByVal plantilla As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
        ' Takes a single string argument; the reply is decoded from base64 into bytes, as in
        ' RecuperaArchivo.
        Dim results() As Object = Me.Invoke("RecuperarPlantilla", New Object() {plantilla})
        Return CType(results(0),Byte())
    End Function
    
    '''<remarks/>
    Public Function BeginRecuperarPlantilla(ByVal plantilla As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' A one-element array whose contents match RecuperarPlantilla.
        Return Me.BeginInvoke("RecuperarPlantilla", New Object() {plantilla}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndRecuperarPlantilla(ByVal asyncResult As System.IAsyncResult) As Byte()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),Byte())
    End Function
    
    '''<remarks/>
    Public Overloads Sub RecuperarPlantillaAsync(ByVal plantilla As String)
        ' Short overload that passes Nothing as userState.
        Me.RecuperarPlantillaAsync(plantilla, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub RecuperarPlantillaAsync(ByVal plantilla As String, ByVal userState As Object)
        If (Me.RecuperarPlantillaOperationCompleted Is Nothing) Then
            Me.RecuperarPlantillaOperationCompleted = AddressOf Me.OnRecuperarPlantillaOperationCompleted
        End If
        ' Completion is posted back through the captured context to
        ' OnRecuperarPlantillaOperationCompleted.
        Me.InvokeAsync("RecuperarPlantilla", New Object() {plantilla}, Me.RecuperarPlantillaOperationCompleted, userState)
    End Sub
    
    Private Sub OnRecuperarPlantillaOperationCompleted(ByVal arg As Object)
        If (Not (Me.RecuperarPlantillaCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Forwards the raw results along with error, cancellation and state.
            RaiseEvent RecuperarPlantillaCompleted(Me, New RecuperarPlantillaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GALVERIX.com/ListarPlantillas", RequestNamespace:="http://GALVERIX.com/", ResponseNamespace:="http://GALVERIX.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function ListarPlantillas() As System.Data.DataTable
        ' New Object(-1) {} declares an array with upper bound -1, that is, length 0, which is how
        ' this parameterless operation tells Invoke there is nothing to serialize.
        Dim results() As Object = Me.Invoke("ListarPlantillas", New Object(-1) {})
        ' A nil response yields Nothing rather than an empty table.
        Return CType(results(0),System.Data.DataTable)
    End Function
    
    '''<remarks/>
    Public Function BeginListarPlantillas(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The same zero-length array, since the operation takes no arguments.
        Return Me.BeginInvoke("ListarPlantillas", New Object(-1) {}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndListarPlantillas(ByVal asyncResult As System.IAsyncResult) As System.Data.DataTable
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Data.DataTable)
    End Function
    
    '''<remarks/>
    Public Overloads Sub ListarPlantillasAsync()
        ' Here userState is the only parameter, so passing Nothing selects the other overload.
        Me.ListarPlantillasAsync(Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub ListarPlantillasAsync(ByVal userState As Object)
        If (Me.ListarPlantillasOperationCompleted Is Nothing) Then
            Me.ListarPlantillasOperationCompleted = AddressOf Me.OnListarPlantillasOperationCompleted
        End If
        ' The empty argument array is required even though there is nothing to send.
        Me.InvokeAsync("ListarPlantillas", New Object(-1) {}, Me.ListarPlantillasOperationCompleted, userState)
    End Sub
    
    Private Sub OnListarPlantillasOperationCompleted(ByVal arg As Object)
        If (Not (Me.ListarPlantillasCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Forwards the raw results with the DataTable at index 0.
            RaiseEvent ListarPlantillasCompleted(Me, New ListarPlantillasCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GALVERIX.com/InsertarPlantilla", RequestNamespace:="http://GALVERIX.com/", ResponseNamespace:="http://GALVERIX.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Sub InsertarPlantilla(ByVal nombre As String, ByVal observaciones As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal fichero() As Byte)
        ' The operation has no return value, so the results array from Invoke is ignored and
        ' success shows only as the absence of an exception.
        Me.Invoke("InsertarPlantilla", New Object() {nombre, observaciones, fichero})
    End Sub
    
    '''<remarks/>
    Public Function BeginInsertarPlantilla(ByVal nombre As String, ByVal observaciones As String, ByVal fichero() As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The byte array is sent as base64 because of the attribute on InsertarPlantilla's fichero
        ' parameter.
        Return Me.BeginInvoke("InsertarPlantilla", New Object() {nombre, observaciones, fichero}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Sub EndInsertarPlantilla(ByVal asyncResult As System.IAsyncResult)
        ' Must still be called, since it is the only place where errors from the asynchronous
        ' insert come out.
        Me.EndInvoke(asyncResult)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub InsertarPlantillaAsync(ByVal nombre As String, ByVal observaciones As String, ByVal fichero() As Byte)
        ' Short overload that passes Nothing as userState.
        Me.InsertarPlantillaAsync(nombre, observaciones, fichero, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub InsertarPlantillaAsync(ByVal nombre As String, ByVal observaciones As String, ByVal fichero() As Byte, ByVal userState As Object)
        If (Me.InsertarPlantillaOperationCompleted Is Nothing) Then
            Me.InsertarPlantillaOperationCompleted = AddressOf Me.OnInsertarPlantillaOperationCompleted
        End If
        ' Three arguments, in the same order as the blocking method.
        Me.InvokeAsync("InsertarPlantilla", New Object() {nombre, observaciones, fichero}, Me.InsertarPlantillaOperationCompleted, userState)
    End Sub
    
    Private Sub OnInsertarPlantillaOperationCompleted(ByVal arg As Object)
        If (Not (Me.InsertarPlantillaCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Because InsertarPlantilla returns nothing, its event carries plain
            ' AsyncCompletedEventArgs with no results array, so subscribers can inspect only
            ' Error, Cancelled and UserState.
            RaiseEvent InsertarPlantillaCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GALVERIX.com/BorrarPlantilla", RequestNamespace:="http://GALVERIX.com/", ResponseNamespace:="http://GALVERIX.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function BorrarPlantilla(ByVal plantilla As String) As Boolean
        ' Returns the server's Boolean unboxed from index 0. A transport or SOAP failure raises an
        ' exception instead of producing False.
        Dim results() As Object = Me.Invoke("BorrarPlantilla", New Object() {plantilla})
        Return CType(results(0),Boolean)
    End Function
    
    '''<remarks/>
    Public Function BeginBorrarPlantilla(ByVal plantilla As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Sends the same single argument as BorrarPlantilla.
        Return Me.BeginInvoke("BorrarPlantilla", New Object() {plantilla}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndBorrarPlantilla(ByVal asyncResult As System.IAsyncResult) As Boolean
        ' Rethrows request errors before unboxing the Boolean.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),Boolean)
    End Function
    
    '''<remarks/>
    Public Overloads Sub BorrarPlantillaAsync(ByVal plantilla As String)
        ' Short overload that passes Nothing as userState.
        Me.BorrarPlantillaAsync(plantilla, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub BorrarPlantillaAsync(ByVal plantilla As String, ByVal userState As Object)
        If (Me.BorrarPlantillaOperationCompleted Is Nothing) Then
            Me.BorrarPlantillaOperationCompleted = AddressOf Me.OnBorrarPlantillaOperationCompleted
        End If
        ' Completion is routed through the lazily bound delegate for this operation.
        Me.InvokeAsync("BorrarPlantilla", New Object() {plantilla}, Me.BorrarPlantillaOperationCompleted, userState)
    End Sub
    
    Private Sub OnBorrarPlantillaOperationCompleted(ByVal arg As Object)
        If (Not (Me.BorrarPlantillaCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The Boolean reaches subscribers inside the raw results array.
            RaiseEvent BorrarPlantillaCompleted(Me, New BorrarPlantillaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GALVERIX.com/ModificarPlantilla", RequestNamespace:="http://GALVERIX.com/", ResponseNamespace:="http://GALVERIX.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function ModificarPlantilla(ByVal nombre As String, ByVal observaciones As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal fichero() As Byte) As Boolean
        ' Takes the same three arguments as InsertarPlantilla, with the file sent as base64, but
        ' this operation returns a Boolean, taken from index 0.
        Dim results() As Object = Me.Invoke("ModificarPlantilla", New Object() {nombre, observaciones, fichero})
        Return CType(results(0),Boolean)
    End Function
    
    '''<remarks/>
    Public Function BeginModificarPlantilla(ByVal nombre As String, ByVal observaciones As String, ByVal fichero() As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Argument order must match ModificarPlantilla's parameters.
        Return Me.BeginInvoke("ModificarPlantilla", New Object() {nombre, observaciones, fichero}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndModificarPlantilla(ByVal asyncResult As System.IAsyncResult) As Boolean
        Dim results() As Object = Me.EndInvoke(asyncResult)
        ' Errors are rethrown here; otherwise the Boolean at index 0 is unboxed.
        Return CType(results(0),Boolean)
    End Function
    
    '''<remarks/>
    Public Overloads Sub ModificarPlantillaAsync(ByVal nombre As String, ByVal observaciones As String, ByVal fichero() As Byte)
        ' Short overload that passes Nothing as userState.
        Me.ModificarPlantillaAsync(nombre, observaciones, fichero, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub ModificarPlantillaAsync(ByVal nombre As String, ByVal observaciones As String, ByVal fichero() As Byte, ByVal userState As Object)
        If (Me.ModificarPlantillaOperationCompleted Is Nothing) Then
            Me.ModificarPlantillaOperationCompleted = AddressOf Me.OnModificarPlantillaOperationCompleted
        End If
        ' Completion arrives through the captured context, as with the other XxxAsync methods.
        Me.InvokeAsync("ModificarPlantilla", New Object() {nombre, observaciones, fichero}, Me.ModificarPlantillaOperationCompleted, userState)
    End Sub
    
    Private Sub OnModificarPlantillaOperationCompleted(ByVal arg As Object)
        If (Not (Me.ModificarPlantillaCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Forwards the raw results array, holding the Boolean.
            RaiseEvent ModificarPlantillaCompleted(Me, New ModificarPlantillaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        ' Shadows hides the base member but only forwards to it, so behaviour matches the base
        ' class: it cancels the pending XxxAsync request that was started with this same userState
        ' object.
        MyBase.CancelAsync(userState)
    End Sub
End Class
