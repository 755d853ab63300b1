' Wraps a fixed array of web elements for COM callers, giving its count, bounds-checked access by
' index, the array itself, or an untyped object array.
Imports System.Runtime.InteropServices

Namespace SWWebView2
<ComVisible(True)>
<Guid("D7AA208A-7BB9-4342-93CC-1655D3D2561C")>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ISWWebElementCollection))>
Public Class SWWebElementCollection
    Implements ISWWebElementCollection

    Private ReadOnly _elements As ISWWebElement()

    Public Sub New(elements As ISWWebElement())
        ' A Nothing argument becomes an empty array, so every member can read _elements without a
        ' null check.
        Me._elements = If(elements IsNot Nothing, elements, New ISWWebElement() {})
    End Sub

    Public ReadOnly Property Count As Integer Implements ISWWebElementCollection.Count
        Get
            Return _elements.Length
        End Get
    End Property

    Public ReadOnly Property Item(index As Integer) As ISWWebElement
        Get
            ' An out-of-range index returns Nothing instead of throwing; with three elements,
            ' index 3 or -1 gives Nothing.
            If index < 0 OrElse index >= _elements.Length Then Return Nothing
            Return _elements(index)
        End Get
    End Property

    Public Function ToArray() As ISWWebElement() Implements ISWWebElementCollection.ToArray
        ' Returns the same array the collection holds, not a copy.
        Return _elements
    End Function

    ''' <summary>
    ''' Copies the elements in order into a new Object array.
    ''' </summary>
    Public Function ToListCOM() As Object Implements ISWWebElementCollection.ToListCOM
        Dim list As New List(Of Object)
        For Each e As ISWWebElement In _elements
            list.Add(e)
        Next
        Return list.ToArray()
    End Function
End Class
End Namespace
