' Converts loosely written caller arguments into fixed internal values for a COM-visible class.
' Keyword aliases become one lowercase token, and return-mode text or a flag becomes 0, 1 or 2.
' Aggregation specifiers, given singly, as comma text or as arrays, become integers from 0 to 6.
' The shared helpers read no fields, so they can be called in any order. When input is not
' recognised, each helper falls back to an empty string, zero, or the trimmed lowercase text.
Imports System.Runtime.InteropServices

Namespace ArrayCOM
<ComVisible(True)>
<Guid("F64761A6-00E9-46BE-9DBB-4711F035782F")>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("VelreDex.ArrayCOM")>
Partial Public Class ArrayCOM
    Implements IArrayCOM

    Private _mapi As Global.VelreDex.ApiHelper.ApiHelper


    ''' <summary>
    ''' Nothing or empty gives "". A word with no alias passes through trimmed and lowercased, so "
    ''' Foo " returns "foo" and callers can test their own tokens.
    ''' </summary>
    Friend Shared Function NormalizeKeyword(s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        s = s.Trim().ToLowerInvariant()
        Select Case s
            Case "1d", "arr" : Return "1d"
            Case "2d", "array" : Return "2d"
            Case "row" : Return "row"
            Case "col", "column" : Return "col"
            Case "jag", "jagged" : Return "jag"
            Case "list", "lc" : Return "list"
            Case "listarr", "lcarr", "list1d" : Return "listarr"
            Case "dict", "dic" : Return "dict"
            Case "obj" : Return "obj"
            Case "json" : Return "json"
            Case "jarr", "jsonarr" : Return "jarr"
            Case "str", "string" : Return "str"
            Case "df", "dataframe" : Return "df"
            Case "diclist" : Return "diclist"
            Case "vbadict" : Return "vbadict"
            Case "coll", "collection", "vbacoll" : Return "coll"
            Case "listbox", "lb" : Return "listbox"
            Case "selection", "sel" : Return "selection"
            Case "transpose", "trans", "转置", "t" : Return "transpose"
            Case "v", "vertical" : Return "v"
            Case "h", "horizontal" : Return "h"
            Case "c", "concat" : Return "c"
            Case Else : Return s
        End Select
    End Function


    ''' <summary>
    ''' Matching text overrides the flag. Text that matches nothing, such as "middle", falls back to
    ''' returnFirst and gives 1 when it is true and 0 otherwise.
    ''' </summary>
    Friend Shared Function NormalizeReturnMode(returnFirst As Boolean, returnMode As String) As Integer
        If Not String.IsNullOrEmpty(returnMode) Then

            ' This uses culture-sensitive ToLower, whereas the other helpers use ToLowerInvariant.
            Select Case returnMode.Trim().ToLower()
                Case "first", "首", "首个" : Return 1
                Case "last", "尾", "末", "末个" : Return 2
                Case "all", "全部", "所有" : Return 0
            End Select
        End If
        If returnFirst Then
            Return 1
        Else
            Return 0
        End If
    End Function


    Friend Shared Function NormalizeAggType(v As Object) As Integer
        If v Is Nothing Then Return 0

        ' A boxed integral code outside 0 to 6, such as 9, returns 0. A Long beyond the Integer
        ' range makes CInt throw OverflowException instead.
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Long Then
            Dim n = CInt(v)
            If n >= 0 AndAlso n <= 6 Then Return n
            Return 0
        End If

        ' Other types are matched as text. A Double 2.0 prints "2" and gives 2, while 2.5 fails
        ' both the parse and the name match and gives 0.
        Dim s = v.ToString().Trim()
        Dim parsed As Integer
        If Integer.TryParse(s, parsed) AndAlso parsed >= 0 AndAlso parsed <= 6 Then Return parsed

        s = s.ToLowerInvariant()
        Select Case s
            Case "sum", "求和", "加和", "合计" : Return ArrayAggregator.ArrayAggregator.AggregateType.Sum
            Case "count", "计数", "个数", "数量" : Return ArrayAggregator.ArrayAggregator.AggregateType.Count
            Case "avg", "average", "平均值", "均值", "平均" : Return ArrayAggregator.ArrayAggregator.AggregateType.Average
            Case "max", "maximum", "最大值", "最大", "最高" : Return ArrayAggregator.ArrayAggregator.AggregateType.Max
            Case "min", "minimum", "最小值", "最小", "最低" : Return ArrayAggregator.ArrayAggregator.AggregateType.Min
            Case "first", "首个", "第一个", "首条", "第一条" : Return ArrayAggregator.ArrayAggregator.AggregateType.First
            Case "last", "末个", "最后一个", "末条", "最后一条" : Return ArrayAggregator.ArrayAggregator.AggregateType.Last
            ' An unknown name returns 0, the same value as Nothing.
            Case Else : Return 0
        End Select
    End Function


    Friend Shared Function NormalizeAggTypeArray(arr As Object) As Integer()
        If arr Is Nothing Then Return Nothing
        If TypeOf arr Is String Then
            Dim s As String = CStr(arr)
            ' Each part is trimmed inside NormalizeAggType, so "sum, 2" gives {Sum, 2}. Empty
            ' parts, as in "sum,,", give 0.
            If s.Contains(",") Then
                Dim parts = s.Split(","c)
                Dim result(parts.Length - 1) As Integer
                For i As Integer = 0 To parts.Length - 1
                    result(i) = NormalizeAggType(parts(i))
                Next
                Return result
            Else
                Return {NormalizeAggType(s)}
            End If
        End If

        ' Enumerating every element makes arrays that start at 1, and multi-dimensional ranges, read
        ' the same as zero-based ones. An empty array gives an empty result.
        Dim arrObj = TryCast(arr, System.Array)
        ' A single non-array value is wrapped as a one-element array. A Nothing input returns
        ' Nothing instead, before this point.
        If arrObj Is Nothing Then Return {NormalizeAggType(arr)}
        Dim len = arrObj.Length
        ' With a length of 0 this declares aggTypes(-1), which is a zero-length array.
        Dim aggTypes(len - 1) As Integer
        Dim k As Integer = 0
        For Each item As Object In arrObj
            aggTypes(k) = NormalizeAggType(item)
            k += 1
        Next
        Return aggTypes
    End Function


    ''' <summary>
    ''' Unlike NormalizeKeyword, an unknown word returns "" here rather than passing through.
    ''' Callers therefore get one of four tokens or an empty string.
    ''' </summary>
    Friend Shared Function NormalizeSetOpKeyword(s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        s = s.Trim().ToLowerInvariant()
        Select Case s
            Case "intersect", "intersection", "交", "交集", "相交" : Return "intersect"
            Case "except", "subtract", "exclude", "差", "差集", "排除", "减" : Return "except"
            Case "union", "merge", "并", "并集", "合并去重", "合并" : Return "union"
            Case "distinct", "unique", "去重", "唯一", "唯一值" : Return "distinct"
            Case Else : Return ""
        End Select
    End Function


End Class

End Namespace
