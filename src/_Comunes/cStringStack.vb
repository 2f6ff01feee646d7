Imports System.Collections.Generic

Namespace _Comunes

    ''' <summary>
    ''' Pila de cadenas que se guarda como texto en un campo oculto ("a|b|c", la cima al final), p.
    ''' ej. los identificadores de las capas modales abiertas. Peek de una pila vacía da un elemento
    ''' con valor "" (el comodín).
    ''' </summary>
    <Serializable()>
    Public Class cStringStack

        Public Const SEPARADOR As String = "|"

        Private ReadOnly pPila As New List(Of String)

        ''' <summary>
        ''' Lee la pila de su forma de texto (ToString); los elementos vacíos se descartan.
        ''' </summary>
        Public Sub New(ByVal Texto As String)
            If String.IsNullOrEmpty(Texto) Then Return
            For Each s As String In Texto.Split(New String() {SEPARADOR}, StringSplitOptions.RemoveEmptyEntries)
                pPila.Add(s)
            Next
        End Sub

        ''' <summary>
        ''' Los valores de la cima hacia abajo; Nothing si la pila está vacía.
        ''' </summary>
        Public ReadOnly Property ArrayPila As String()
            Get
                If pPila.Count = 0 Then Return Nothing
                Dim a() As String = pPila.ToArray
                Array.Reverse(a)
                Return a
            End Get
        End Property

        Public Function contains(ByVal Valor As String) As Boolean
            Return pPila.Contains(Valor)
        End Function

        Public Function Peek() As cStringStackItem
            If pPila.Count = 0 Then Return New cStringStackItem(String.Empty)
            Return New cStringStackItem(pPila(pPila.Count - 1))
        End Function

        ''' <summary>
        ''' Quita la cima; en una pila vacía no hace nada.
        ''' </summary>
        Public Sub Pop()
            If pPila.Count > 0 Then pPila.RemoveAt(pPila.Count - 1)
        End Sub

        ''' <summary>
        ''' Apila el valor (uno vacío no se guarda, porque "" es el comodín de pila vacía).
        ''' </summary>
        Public Sub Push(ByVal Item As cStringStackItem)
            If Item Is Nothing OrElse Item.Value = String.Empty Then Return
            pPila.Add(Item.Value)
        End Sub

        Public Overrides Function ToString() As String
            Return String.Join(SEPARADOR, pPila)
        End Function

    End Class

End Namespace
