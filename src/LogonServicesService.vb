' Wraps ten remote SOAP operations of a logon service as client methods, and each can be called in
' three ways: a blocking call, a Begin/End pair built on IAsyncResult, and an Async call that
' reports back through an event. All three paths pack the arguments into an object array in
' parameter order and pass it, with the operation name, to the base protocol class. The base class
' serializes an RPC-style request to the endpoint held in Url and hands back the reply values as
' an object array; for operations with a return value, that value is the first element. On the
' Async path, each operation has one callback field, created on first use, and that callback turns
' the base class's completion data into the operation's Completed event. Outstanding Async calls
' are told apart by their userState, which is also the key CancelAsync takes.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

''' <summary>
''' The binding attribute ties every SOAP method below to the named binding and namespace, so
''' requests are built against that contract rather than against the class name. DebuggerStepThrough
''' makes the debugger step over these wrappers, so a breakpoint is needed inside one to stop there.
''' </summary>
<System.Web.Services.WebServiceBindingAttribute(Name:="OcscWebServicesSoapBinding", [Namespace]:="ws.ocsc.guf.es"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class LogonServicesService
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Holds the completion callback for ticketGeneratorAsync; it stays Nothing until the first
    ''' Async call, which creates it, and later calls reuse the same delegate. The other
    ''' OperationCompleted fields below follow the same rule for their own operations.
    ''' </summary>
    Private ticketGeneratorOperationCompleted As System.Threading.SendOrPostCallback
    
    Private ticketValidationOperationCompleted As System.Threading.SendOrPostCallback
    
    Private authorizationServiceOperationCompleted As System.Threading.SendOrPostCallback
    
    Private authenticationServicePkcsOperationCompleted As System.Threading.SendOrPostCallback
    
    Private authenticationServiceOperationCompleted As System.Threading.SendOrPostCallback
    
    Private ticketEliminatorOperationCompleted As System.Threading.SendOrPostCallback
    
    Private ticketRegistrationOperationCompleted As System.Threading.SendOrPostCallback
    
    Private authPkcsRegisteredOperationCompleted As System.Threading.SendOrPostCallback
    
    Private getEncryptedPasswordOperationCompleted As System.Threading.SendOrPostCallback
    
    Private blowfishTokenGeneratorOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Starts from the base protocol's defaults and only fixes the endpoint, so timeouts,
    ''' credentials and proxy are whatever the base class supplies unless the caller sets them.
    ''' </summary>
    Public Sub New()
        MyBase.New
        ' Every Invoke, BeginInvoke and InvokeAsync below reads Url at call time, so assigning Url
        ' on an instance before calling redirects all operations of that instance to another host.
        Me.Url = "http://logon.intranet.example/ocscws/services/OcscWebServices"
    End Sub
    
    ''' <summary>
    ''' The Completed events are raised only for calls started through the matching Async method;
    ''' the blocking and Begin/End paths never raise them, and a call made while no handler is
    ''' attached drops its result.
    ''' </summary>
    Public Event ticketGeneratorCompleted As ticketGeneratorCompletedEventHandler
    
    Public Event ticketValidationCompleted As ticketValidationCompletedEventHandler
    
    Public Event authorizationServiceCompleted As authorizationServiceCompletedEventHandler
    
    Public Event authenticationServicePkcsCompleted As authenticationServicePkcsCompletedEventHandler
    
    Public Event authenticationServiceCompleted As authenticationServiceCompletedEventHandler
    
    Public Event ticketEliminatorCompleted As ticketEliminatorCompletedEventHandler
    
    Public Event ticketRegistrationCompleted As ticketRegistrationCompletedEventHandler
    
    Public Event authPkcsRegisteredCompleted As authPkcsRegisteredCompletedEventHandler
    
    Public Event getEncryptedPasswordCompleted As getEncryptedPasswordCompletedEventHandler
    
    Public Event blowfishTokenGeneratorCompleted As blowfishTokenGeneratorCompletedEventHandler
    
    ''' <summary>
    ''' RPC style with an empty action means the SOAP element names on the wire come from the method
    ''' and parameter names here, so renaming a parameter changes the request the server receives.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="ws.ocsc.guf.es", ResponseNamespace:="ws.ocsc.guf.es")>  _
    Public Function ticketGenerator(<System.Xml.Serialization.SoapElementAttribute(DataType:="base64Binary")> ByVal byteArrayCertUser As Byte(), ByVal ipCliente As String) As <System.Xml.Serialization.SoapElementAttribute("ticketGeneratorReturn")> String
        ' Blocks the calling thread until the reply arrives or the base class throws; a SOAP fault
        ' or transport failure surfaces as an exception from Invoke, not as a returned value.
        Dim results() As Object = Me.Invoke("ticketGenerator", New Object() {byteArrayCertUser, ipCliente})
        ' With Option Strict Off this CType is a late-bound conversion; if the reply carries no
        ' value, results(0) is Nothing and the method returns Nothing rather than an empty string.
        Return CType(results(0),String)
    End Function
    
    ''' <summary>
    ''' Starts the request without blocking and returns at once; the caller must later pass the same
    ''' IAsyncResult to EndticketGenerator to obtain the string, and callback, if given, is invoked
    ''' when the reply is ready.
    ''' </summary>
    Public Function BeginticketGenerator(ByVal byteArrayCertUser() As Byte, ByVal ipCliente As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("ticketGenerator", New Object() {byteArrayCertUser, ipCliente}, callback, asyncState)
    End Function
    
    Public Function EndticketGenerator(ByVal asyncResult As System.IAsyncResult) As String
        ' EndInvoke waits if the call has not finished yet and rethrows any failure from the
        ' request, so errors on the Begin/End path appear here rather than in
        ' BeginticketGenerator.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    ''' <summary>
    ''' Convenience overload that passes Nothing as userState.
    ''' </summary>
    Public Overloads Sub ticketGeneratorAsync(ByVal byteArrayCertUser() As Byte, ByVal ipCliente As String)
        Me.ticketGeneratorAsync(byteArrayCertUser, ipCliente, Nothing)
    End Sub
    
    Public Overloads Sub ticketGeneratorAsync(ByVal byteArrayCertUser() As Byte, ByVal ipCliente As String, ByVal userState As Object)
        ' Creates the callback delegate once and caches it in the field, so repeated Async calls
        ' do not allocate a new delegate each time.
        If (Me.ticketGeneratorOperationCompleted Is Nothing) Then
            Me.ticketGeneratorOperationCompleted = AddressOf Me.OnticketGeneratorOperationCompleted
        End If
        ' InvokeAsync returns immediately; when the reply arrives, the base class calls the cached
        ' callback with an InvokeCompletedEventArgs. Each call that is outstanding at the same
        ' time needs its own userState so that it can be matched in the event and in CancelAsync.
        Me.InvokeAsync("ticketGenerator", New Object() {byteArrayCertUser, ipCliente}, Me.ticketGeneratorOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Runs on completion of ticketGeneratorAsync and converts the base class's completion object
    ''' into the typed event arguments that handlers receive.
    ''' </summary>
    Private Sub OnticketGeneratorOperationCompleted(ByVal arg As Object)
        ' ticketGeneratorCompletedEvent is the hidden delegate field VB creates for the event;
        ' checking it first skips the cast and the allocation when nobody is listening.
        If (Not (Me.ticketGeneratorCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Results, Error, Cancelled and UserState are passed on unchanged, so a handler sees a
            ' failure or a cancellation through the event arguments rather than through an
            ' exception on this thread.
            RaiseEvent ticketGeneratorCompleted(Me, New ticketGeneratorCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Same RPC pattern as ticketGenerator, but with two string parameters, ticket and ipCliente,
    ''' in that order.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="ws.ocsc.guf.es", ResponseNamespace:="ws.ocsc.guf.es")>  _
    Public Function ticketValidation(ByVal ticket As String, ByVal ipCliente As String) As <System.Xml.Serialization.SoapElementAttribute("ticketValidationReturn")> Integer
        ' The object array order must match the parameter order the server expects; swapping
        ' ticket and ipCliente would send each value under the other's position.
        Dim results() As Object = Me.Invoke("ticketValidation", New Object() {ticket, ipCliente})
        ' The reply is converted to Integer. If the server returns no value, results(0) is Nothing
        ' and CType gives 0, so a missing result cannot be told apart from a real 0.
        Return CType(results(0),Integer)
    End Function
    
    Public Function BeginticketValidation(ByVal ticket As String, ByVal ipCliente As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("ticketValidation", New Object() {ticket, ipCliente}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Like EndticketGenerator, but converts the first reply value to Integer, with the same
    ''' 0-for-Nothing behavior.
    ''' </summary>
    Public Function EndticketValidation(ByVal asyncResult As System.IAsyncResult) As Integer
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),Integer)
    End Function
    
    Public Overloads Sub ticketValidationAsync(ByVal ticket As String, ByVal ipCliente As String)
        Me.ticketValidationAsync(ticket, ipCliente, Nothing)
    End Sub
    
    Public Overloads Sub ticketValidationAsync(ByVal ticket As String, ByVal ipCliente As String, ByVal userState As Object)
        ' Same lazy creation of the callback as in ticketGeneratorAsync, using the field reserved
        ' for ticketValidation.
        If (Me.ticketValidationOperationCompleted Is Nothing) Then
            Me.ticketValidationOperationCompleted = AddressOf Me.OnticketValidationOperationCompleted
        End If
        Me.InvokeAsync("ticketValidation", New Object() {ticket, ipCliente}, Me.ticketValidationOperationCompleted, userState)
    End Sub
    
    Private Sub OnticketValidationOperationCompleted(ByVal arg As Object)
        ' The event is raised only when a handler is attached; otherwise the completed validation
        ' result is discarded.
        If (Not (Me.ticketValidationCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent ticketValidationCompleted(Me, New ticketValidationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Sends three strings in the order strEmployeeCode, strSystem, ipCliente and returns the
    ''' server's string reply as is.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="ws.ocsc.guf.es", ResponseNamespace:="ws.ocsc.guf.es")>  _
    Public Function authorizationService(ByVal strEmployeeCode As String, ByVal strSystem As String, ByVal ipCliente As String) As <System.Xml.Serialization.SoapElementAttribute("authorizationServiceReturn")> String
        Dim results() As Object = Me.Invoke("authorizationService", New Object() {strEmployeeCode, strSystem, ipCliente})
        Return CType(results(0),String)
    End Function
    
    Public Function BeginauthorizationService(ByVal strEmployeeCode As String, ByVal strSystem As String, ByVal ipCliente As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("authorizationService", New Object() {strEmployeeCode, strSystem, ipCliente}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Returns Nothing when the reply holds no value, in the same way as the blocking
    ''' authorizationService.
    ''' </summary>
    Public Function EndauthorizationService(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    Public Overloads Sub authorizationServiceAsync(ByVal strEmployeeCode As String, ByVal strSystem As String, ByVal ipCliente As String)
        Me.authorizationServiceAsync(strEmployeeCode, strSystem, ipCliente, Nothing)
    End Sub
    
    Public Overloads Sub authorizationServiceAsync(ByVal strEmployeeCode As String, ByVal strSystem As String, ByVal ipCliente As String, ByVal userState As Object)
        ' Creates the authorizationService callback on first use; later Async calls reuse it.
        If (Me.authorizationServiceOperationCompleted Is Nothing) Then
            Me.authorizationServiceOperationCompleted = AddressOf Me.OnauthorizationServiceOperationCompleted
        End If
        Me.InvokeAsync("authorizationService", New Object() {strEmployeeCode, strSystem, ipCliente}, Me.authorizationServiceOperationCompleted, userState)
    End Sub
    
    Private Sub OnauthorizationServiceOperationCompleted(ByVal arg As Object)
        If (Not (Me.authorizationServiceCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Wraps the reply in authorizationServiceCompletedEventArgs so handlers read a typed
            ' result from the Results array.
            RaiseEvent authorizationServiceCompleted(Me, New authorizationServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' The byte array parameter is marked base64Binary, so the certificate bytes travel as base64
    ''' text inside the SOAP body rather than as an array of separate elements.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="ws.ocsc.guf.es", ResponseNamespace:="ws.ocsc.guf.es")>  _
    Public Function authenticationServicePkcs(ByVal ticket As String, <System.Xml.Serialization.SoapElementAttribute(DataType:="base64Binary")> ByVal byteArrayCertUser As Byte(), ByVal strSystem As String, ByVal ipCliente As String) As <System.Xml.Serialization.SoapElementAttribute("authenticationServicePkcsReturn")> String
        ' Argument order is ticket, certificate bytes, strSystem, ipCliente; the array must keep
        ' this order because RPC parameters are matched by position and name.
        Dim results() As Object = Me.Invoke("authenticationServicePkcs", New Object() {ticket, byteArrayCertUser, strSystem, ipCliente})
        Return CType(results(0),String)
    End Function
    
    ''' <summary>
    ''' The Begin form uses the same four values in the same order; the base64 marking on the
    ''' blocking method's parameter describes how these bytes are encoded on this path too.
    ''' </summary>
    Public Function BeginauthenticationServicePkcs(ByVal ticket As String, ByVal byteArrayCertUser() As Byte, ByVal strSystem As String, ByVal ipCliente As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("authenticationServicePkcs", New Object() {ticket, byteArrayCertUser, strSystem, ipCliente}, callback, asyncState)
    End Function
    
    Public Function EndauthenticationServicePkcs(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    Public Overloads Sub authenticationServicePkcsAsync(ByVal ticket As String, ByVal byteArrayCertUser() As Byte, ByVal strSystem As String, ByVal ipCliente As String)
        Me.authenticationServicePkcsAsync(ticket, byteArrayCertUser, strSystem, ipCliente, Nothing)
    End Sub
    
    Public Overloads Sub authenticationServicePkcsAsync(ByVal ticket As String, ByVal byteArrayCertUser() As Byte, ByVal strSystem As String, ByVal ipCliente As String, ByVal userState As Object)
        ' Lazy creation of the callback for authenticationServicePkcs, as in the other operations.
        If (Me.authenticationServicePkcsOperationCompleted Is Nothing) Then
            Me.authenticationServicePkcsOperationCompleted = AddressOf Me.OnauthenticationServicePkcsOperationCompleted
        End If
        Me.InvokeAsync("authenticationServicePkcs", New Object() {ticket, byteArrayCertUser, strSystem, ipCliente}, Me.authenticationServicePkcsOperationCompleted, userState)
    End Sub
    
    Private Sub OnauthenticationServicePkcsOperationCompleted(ByVal arg As Object)
        If (Not (Me.authenticationServicePkcsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The typed event arguments carry the string result of the PKCS authentication along
            ' with error, cancellation and userState.
            RaiseEvent authenticationServicePkcsCompleted(Me, New authenticationServicePkcsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Takes six strings and sends them in parameter order, so szPassword and szNPassword travel as
    ''' two separate SOAP parameters; changing their order would swap their roles on the server.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="ws.ocsc.guf.es", ResponseNamespace:="ws.ocsc.guf.es")>  _
    Public Function authenticationService(ByVal szUsuario As String, ByVal szPassword As String, ByVal szNPassword As String, ByVal szServidor As String, ByVal szIdProyecto As String, ByVal ipCliente As String) As <System.Xml.Serialization.SoapElementAttribute("authenticationServiceReturn")> String
        ' The six values go into the request body exactly as passed; this method does no trimming,
        ' null checks or encoding of its own.
        Dim results() As Object = Me.Invoke("authenticationService", New Object() {szUsuario, szPassword, szNPassword, szServidor, szIdProyecto, ipCliente})
        Return CType(results(0),String)
    End Function
    
    Public Function BeginauthenticationService(ByVal szUsuario As String, ByVal szPassword As String, ByVal szNPassword As String, ByVal szServidor As String, ByVal szIdProyecto As String, ByVal ipCliente As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("authenticationService", New Object() {szUsuario, szPassword, szNPassword, szServidor, szIdProyecto, ipCliente}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Rethrows failures of an authenticationService call started with BeginauthenticationService
    ''' and returns the string reply.
    ''' </summary>
    Public Function EndauthenticationService(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    Public Overloads Sub authenticationServiceAsync(ByVal szUsuario As String, ByVal szPassword As String, ByVal szNPassword As String, ByVal szServidor As String, ByVal szIdProyecto As String, ByVal ipCliente As String)
        Me.authenticationServiceAsync(szUsuario, szPassword, szNPassword, szServidor, szIdProyecto, ipCliente, Nothing)
    End Sub
    
    Public Overloads Sub authenticationServiceAsync(ByVal szUsuario As String, ByVal szPassword As String, ByVal szNPassword As String, ByVal szServidor As String, ByVal szIdProyecto As String, ByVal ipCliente As String, ByVal userState As Object)
        ' Creates the authenticationService callback once per instance.
        If (Me.authenticationServiceOperationCompleted Is Nothing) Then
            Me.authenticationServiceOperationCompleted = AddressOf Me.OnauthenticationServiceOperationCompleted
        End If
        Me.InvokeAsync("authenticationService", New Object() {szUsuario, szPassword, szNPassword, szServidor, szIdProyecto, ipCliente}, Me.authenticationServiceOperationCompleted, userState)
    End Sub
    
    Private Sub OnauthenticationServiceOperationCompleted(ByVal arg As Object)
        If (Not (Me.authenticationServiceCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Forwards the result of authenticationService to handlers through
            ' authenticationServiceCompletedEventArgs.
            RaiseEvent authenticationServiceCompleted(Me, New authenticationServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' A Sub with RPC style: the server sends back no return value, so nothing is read from the
    ''' reply.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="ws.ocsc.guf.es", ResponseNamespace:="ws.ocsc.guf.es")>  _
    Public Sub ticketEliminator(ByVal ipCliente As String)
        ' The reply array from Invoke is ignored, but a fault still surfaces as an exception.
        Me.Invoke("ticketEliminator", New Object() {ipCliente})
    End Sub
    
    Public Function BeginticketEliminator(ByVal ipCliente As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("ticketEliminator", New Object() {ipCliente}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Still has to be called after BeginticketEliminator, because it is the only place where
    ''' failures of that call are rethrown.
    ''' </summary>
    Public Sub EndticketEliminator(ByVal asyncResult As System.IAsyncResult)
        Me.EndInvoke(asyncResult)
    End Sub
    
    Public Overloads Sub ticketEliminatorAsync(ByVal ipCliente As String)
        Me.ticketEliminatorAsync(ipCliente, Nothing)
    End Sub
    
    Public Overloads Sub ticketEliminatorAsync(ByVal ipCliente As String, ByVal userState As Object)
        ' Creates the ticketEliminator callback on first use.
        If (Me.ticketEliminatorOperationCompleted Is Nothing) Then
            Me.ticketEliminatorOperationCompleted = AddressOf Me.OnticketEliminatorOperationCompleted
        End If
        Me.InvokeAsync("ticketEliminator", New Object() {ipCliente}, Me.ticketEliminatorOperationCompleted, userState)
    End Sub
    
    Private Sub OnticketEliminatorOperationCompleted(ByVal arg As Object)
        If (Not (Me.ticketEliminatorCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Uses the plain AsyncCompletedEventArgs because there is no result to carry; handlers
            ' only learn whether the call failed or was cancelled.
            RaiseEvent ticketEliminatorCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Sends ticket then ipCliente and expects no return value, like ticketEliminator.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="ws.ocsc.guf.es", ResponseNamespace:="ws.ocsc.guf.es")>  _
    Public Sub ticketRegistration(ByVal ticket As String, ByVal ipCliente As String)
        Me.Invoke("ticketRegistration", New Object() {ticket, ipCliente})
    End Sub
    
    Public Function BeginticketRegistration(ByVal ticket As String, ByVal ipCliente As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("ticketRegistration", New Object() {ticket, ipCliente}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Waits for and rethrows failures of a ticketRegistration call started with
    ''' BeginticketRegistration; there is no value to return.
    ''' </summary>
    Public Sub EndticketRegistration(ByVal asyncResult As System.IAsyncResult)
        Me.EndInvoke(asyncResult)
    End Sub
    
    Public Overloads Sub ticketRegistrationAsync(ByVal ticket As String, ByVal ipCliente As String)
        Me.ticketRegistrationAsync(ticket, ipCliente, Nothing)
    End Sub
    
    Public Overloads Sub ticketRegistrationAsync(ByVal ticket As String, ByVal ipCliente As String, ByVal userState As Object)
        ' Creates the ticketRegistration callback on first use.
        If (Me.ticketRegistrationOperationCompleted Is Nothing) Then
            Me.ticketRegistrationOperationCompleted = AddressOf Me.OnticketRegistrationOperationCompleted
        End If
        Me.InvokeAsync("ticketRegistration", New Object() {ticket, ipCliente}, Me.ticketRegistrationOperationCompleted, userState)
    End Sub
    
    Private Sub OnticketRegistrationOperationCompleted(ByVal arg As Object)
        If (Not (Me.ticketRegistrationCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' As with ticketEliminator, the event arguments hold only error, cancellation and
            ' userState.
            RaiseEvent ticketRegistrationCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Sends only ipCliente and returns a string, so the server works out the result from that
    ''' value alone.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="ws.ocsc.guf.es", ResponseNamespace:="ws.ocsc.guf.es")>  _
    Public Function authPkcsRegistered(ByVal ipCliente As String) As <System.Xml.Serialization.SoapElementAttribute("authPkcsRegisteredReturn")> String
        Dim results() As Object = Me.Invoke("authPkcsRegistered", New Object() {ipCliente})
        Return CType(results(0),String)
    End Function
    
    Public Function BeginauthPkcsRegistered(ByVal ipCliente As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("authPkcsRegistered", New Object() {ipCliente}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Returns Nothing when the reply has no value.
    ''' </summary>
    Public Function EndauthPkcsRegistered(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    Public Overloads Sub authPkcsRegisteredAsync(ByVal ipCliente As String)
        Me.authPkcsRegisteredAsync(ipCliente, Nothing)
    End Sub
    
    Public Overloads Sub authPkcsRegisteredAsync(ByVal ipCliente As String, ByVal userState As Object)
        ' Creates the authPkcsRegistered callback on first use.
        If (Me.authPkcsRegisteredOperationCompleted Is Nothing) Then
            Me.authPkcsRegisteredOperationCompleted = AddressOf Me.OnauthPkcsRegisteredOperationCompleted
        End If
        Me.InvokeAsync("authPkcsRegistered", New Object() {ipCliente}, Me.authPkcsRegisteredOperationCompleted, userState)
    End Sub
    
    Private Sub OnauthPkcsRegisteredOperationCompleted(ByVal arg As Object)
        If (Not (Me.authPkcsRegisteredCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Passes the string reply to handlers through authPkcsRegisteredCompletedEventArgs.
            RaiseEvent authPkcsRegisteredCompleted(Me, New authPkcsRegisteredCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Sends one string, user, and returns the server's string reply without changing it.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="ws.ocsc.guf.es", ResponseNamespace:="ws.ocsc.guf.es")>  _
    Public Function getEncryptedPassword(ByVal user As String) As <System.Xml.Serialization.SoapElementAttribute("getEncryptedPasswordReturn")> String
        Dim results() As Object = Me.Invoke("getEncryptedPassword", New Object() {user})
        Return CType(results(0),String)
    End Function
    
    Public Function BegingetEncryptedPassword(ByVal user As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getEncryptedPassword", New Object() {user}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Rethrows failures and returns the reply string, or Nothing if the reply has no value.
    ''' </summary>
    Public Function EndgetEncryptedPassword(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    Public Overloads Sub getEncryptedPasswordAsync(ByVal user As String)
        Me.getEncryptedPasswordAsync(user, Nothing)
    End Sub
    
    Public Overloads Sub getEncryptedPasswordAsync(ByVal user As String, ByVal userState As Object)
        ' Creates the getEncryptedPassword callback on first use.
        If (Me.getEncryptedPasswordOperationCompleted Is Nothing) Then
            Me.getEncryptedPasswordOperationCompleted = AddressOf Me.OngetEncryptedPasswordOperationCompleted
        End If
        Me.InvokeAsync("getEncryptedPassword", New Object() {user}, Me.getEncryptedPasswordOperationCompleted, userState)
    End Sub
    
    Private Sub OngetEncryptedPasswordOperationCompleted(ByVal arg As Object)
        If (Not (Me.getEncryptedPasswordCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The reply reaches handlers through getEncryptedPasswordCompletedEventArgs together
            ' with userState.
            RaiseEvent getEncryptedPasswordCompleted(Me, New getEncryptedPasswordCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' The last parameter here is named ipClient, not ipCliente as in the other operations, and
    ''' because RPC element names come from parameter names, the request uses that spelling for this
    ''' operation.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="ws.ocsc.guf.es", ResponseNamespace:="ws.ocsc.guf.es")>  _
    Public Function blowfishTokenGenerator(ByVal user As String, ByVal userGroup As String, ByVal country As String, ByVal company As String, ByVal ipClient As String) As <System.Xml.Serialization.SoapElementAttribute("blowfishTokenGeneratorReturn")> String
        ' The five values are sent in the order user, userGroup, country, company, ipClient.
        Dim results() As Object = Me.Invoke("blowfishTokenGenerator", New Object() {user, userGroup, country, company, ipClient})
        Return CType(results(0),String)
    End Function
    
    Public Function BeginblowfishTokenGenerator(ByVal user As String, ByVal userGroup As String, ByVal country As String, ByVal company As String, ByVal ipClient As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("blowfishTokenGenerator", New Object() {user, userGroup, country, company, ipClient}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Like the other End methods, it rethrows failures and converts the first reply value to
    ''' String.
    ''' </summary>
    Public Function EndblowfishTokenGenerator(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    Public Overloads Sub blowfishTokenGeneratorAsync(ByVal user As String, ByVal userGroup As String, ByVal country As String, ByVal company As String, ByVal ipClient As String)
        Me.blowfishTokenGeneratorAsync(user, userGroup, country, company, ipClient, Nothing)
    End Sub
    
    Public Overloads Sub blowfishTokenGeneratorAsync(ByVal user As String, ByVal userGroup As String, ByVal country As String, ByVal company As String, ByVal ipClient As String, ByVal userState As Object)
        ' Creates the blowfishTokenGenerator callback on first use.
        If (Me.blowfishTokenGeneratorOperationCompleted Is Nothing) Then
            Me.blowfishTokenGeneratorOperationCompleted = AddressOf Me.OnblowfishTokenGeneratorOperationCompleted
        End If
        Me.InvokeAsync("blowfishTokenGenerator", New Object() {user, userGroup, country, company, ipClient}, Me.blowfishTokenGeneratorOperationCompleted, userState)
    End Sub
    
    Private Sub OnblowfishTokenGeneratorOperationCompleted(ByVal arg As Object)
        If (Not (Me.blowfishTokenGeneratorCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Forwards the token string to handlers through
            ' blowfishTokenGeneratorCompletedEventArgs.
            RaiseEvent blowfishTokenGeneratorCompleted(Me, New blowfishTokenGeneratorCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Shadows the base method but only forwards to it. The userState must be the same object
    ''' passed to an Async call; that call's Completed event then reports Cancelled instead of a
    ''' result.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub
End Class
