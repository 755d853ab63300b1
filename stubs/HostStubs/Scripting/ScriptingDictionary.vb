' Stand-in for Scripting.Dictionary of the Microsoft Scripting Runtime (scrrun.dll, a Windows COM library): JsonCOM builds and reads it early-bound, DictionaryCOM gets it from CreateObject("Scripting.Dictionary"); only the members they and their callers use.
Namespace Scripting
    ''' <summary>
    ''' Keys stay in the order they were added; Keys() and Items() return zero-based arrays. Keys are
    ''' compared as objects (binary compare), so 1 and "1" are two keys.
    ''' </summary>
    Public Class Dictionary
        Private ReadOnly _keys As New List(Of Object)
        Private ReadOnly _items As New System.Collections.Generic.Dictionary(Of Object, Object)

        Public ReadOnly Property Count As Integer
            Get
                Return _keys.Count
            End Get
        End Property

        ''' <summary>Adding a key that is already there throws, as in VBA (error 457).</summary>
        Public Sub Add(key As Object, item As Object)
            If _items.ContainsKey(key) Then Throw New ArgumentException("This key is already associated with an element of this collection")
            _items.Add(key, item)
            _keys.Add(key)
        End Sub

        ''' <summary>Reading a missing key adds it with Empty (Nothing); writing adds or replaces.</summary>
        Default Public Property Item(key As Object) As Object
            Get
                If Not _items.ContainsKey(key) Then Add(key, Nothing)
                Return _items(key)
            End Get
            Set(value As Object)
                If Not _items.ContainsKey(key) Then _keys.Add(key)
                _items(key) = value
            End Set
        End Property

        Public Function Exists(key As Object) As Boolean
            Return _items.ContainsKey(key)
        End Function

        Public Function Keys() As Object
            Return _keys.ToArray()
        End Function

        Public Function Items() As Object
            Return _keys.Select(Function(k) _items(k)).ToArray()
        End Function
    End Class
End Namespace
