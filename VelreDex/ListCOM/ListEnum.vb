' Steps through a list of objects for IEnumerator callers, COM clients included, with one position
' that MoveNext advances and Reset rewinds.
Imports System.Runtime.InteropServices

Namespace ListCOM
<ComVisible(True)>
<Guid("8F4CE5C7-8E05-4B96-9D52-9E48E7F4F0B9")>
Public Class ListEnum
    Implements IEnumerator

    Private ReadOnly _list As List(Of Object)
    ''' <summary>
    ''' Starts before the first item, so the first MoveNext lands on 0.
    ''' </summary>
    Private _index As Integer = -1

    Friend Sub New(list As List(Of Object))
        _list = list
    End Sub

    Public ReadOnly Property Current As Object Implements IEnumerator.Current
        Get
            Return _list(_index)
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        _index += 1
        ' With three items, the fourth call reaches 3 and returns False.
        Return _index < _list.Count
    End Function

    Public Sub Reset() Implements IEnumerator.Reset
        _index = -1
    End Sub
End Class
End Namespace
