' Declares the handler signatures that asynchronous service operations call on completion, one
' delegate per operation. Each takes the sender and an event-args object. Most args types are
' specific to their operation. The ticketEliminator and ticketRegistration handlers instead take
' the base AsyncCompletedEventArgs, which the ComponentModel import supplies.
Imports System.ComponentModel

''' <summary>
''' The sender comes first, as in standard .NET events, and the handler reads the call's outcome
''' from the args type in the second parameter.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub authPkcsRegisteredCompletedEventHandler(ByVal sender As Object, ByVal e As authPkcsRegisteredCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub authenticationServiceCompletedEventHandler(ByVal sender As Object, ByVal e As authenticationServiceCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub authenticationServicePkcsCompletedEventHandler(ByVal sender As Object, ByVal e As authenticationServicePkcsCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub authorizationServiceCompletedEventHandler(ByVal sender As Object, ByVal e As authorizationServiceCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub blowfishTokenGeneratorCompletedEventHandler(ByVal sender As Object, ByVal e As blowfishTokenGeneratorCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub getEncryptedPasswordCompletedEventHandler(ByVal sender As Object, ByVal e As getEncryptedPasswordCompletedEventArgs)

''' <summary>
''' Uses the base AsyncCompletedEventArgs, so the handler gets only Error, Cancelled and UserState
''' and no result value.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub ticketEliminatorCompletedEventHandler(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub ticketGeneratorCompletedEventHandler(ByVal sender As Object, ByVal e As ticketGeneratorCompletedEventArgs)

''' <summary>
''' Like ticketEliminator, this carries no result, so a handler must check e.Error before treating
''' the operation as successful.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub ticketRegistrationCompletedEventHandler(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub ticketValidationCompletedEventHandler(ByVal sender As Object, ByVal e As ticketValidationCompletedEventArgs)
