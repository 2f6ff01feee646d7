' Declares the handler signatures that a second group of asynchronous service operations call on
' completion, one delegate per operation. Each takes the sender and an event-args object. Every
' delegate except InsertarPlantillaCompletedEventHandler pairs with an operation-specific args
' type. That one takes the base AsyncCompletedEventArgs from the ComponentModel import.
Imports System.ComponentModel

''' <summary>
''' The operation-specific args type in the second parameter is where the handler reads what the
''' completed call returned.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub ListarPlantillasCompletedEventHandler(ByVal sender As Object, ByVal e As ListarPlantillasCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub RecuperarPlantillaCompletedEventHandler(ByVal sender As Object, ByVal e As RecuperarPlantillaCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub RecuperaArchivoCompletedEventHandler(ByVal sender As Object, ByVal e As RecuperaArchivoCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub RecuperaValoresHojaCompletedEventHandler(ByVal sender As Object, ByVal e As RecuperaValoresHojaCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub RecuperaValorHojaCompletedEventHandler(ByVal sender As Object, ByVal e As RecuperaValorHojaCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub ModificarPlantillaCompletedEventHandler(ByVal sender As Object, ByVal e As ModificarPlantillaCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub RecuperaURLCompletedEventHandler(ByVal sender As Object, ByVal e As RecuperaURLCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub BorrarPlantillaCompletedEventHandler(ByVal sender As Object, ByVal e As BorrarPlantillaCompletedEventArgs)

''' <summary>
''' This is the only handler in this group that receives the base AsyncCompletedEventArgs. It gets
''' Error, Cancelled and UserState but no result, so check e.Error to detect failure.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub InsertarPlantillaCompletedEventHandler(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
