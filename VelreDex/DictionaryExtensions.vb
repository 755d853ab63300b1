' Reads a value as a string from an Object dictionary keyed by string, giving an empty string for
' a Nothing dictionary, a missing key or a Nothing value.
Imports System.Runtime.InteropServices

''' <summary>
''' Dictionary 辅助方法，供内部使用
''' </summary>
<ComVisible(False)>
Module DictionaryExtensions
    ''' <summary>
    ''' Dictionary 值获取方法（内部使用）
    ''' </summary>
    Public Function GetValueOrDefault(ByVal dict As Dictionary(Of String, Object), ByVal key As String) As String
        If dict Is Nothing Then Return ""
        If dict.ContainsKey(key) Then
            Dim value = dict(key)
            If value IsNot Nothing Then Return value.ToString()
        End If
        Return ""
    End Function
End Module
