' Adds to ListCOM a string-transform Map, an element-wise ZipJoin of two inputs, index and array
' access, a dictionary filler, and comparer classes used for sorting. Map and ZipJoin build and
' return a new ListCOM, leaving the source list untouched. CreateDictionaries instead grows the
' current list and returns it. Map cleans its optional arguments through CollectArgs and then
' dispatches on a lower-cased name to the Op helpers and the mStr routines. ZipJoin runs both
' inputs through NormalizeToObjArray, so it only ever walks flat zero-based object arrays.
Namespace ListCOM
    Partial Public Class ListCOM

        ''' <summary>
        ''' Applies one named text operation to every element and returns a new list of the same
        ''' length, so position i of the result always comes from position i of the source.
        ''' </summary>
        Public Function Map(funcName As String, Optional arg1 As Object = Nothing, Optional arg2 As Object = Nothing, Optional arg3 As Object = Nothing) As ListCOM Implements IListCOM.Map
            ' An empty list returns this same instance rather than a new one, so later changes to
            ' the result also change the source.
            If _list.Count = 0 Then Return Me

            Dim key As String = funcName.Trim.ToLower

            ' ★ 统一收集参数：空值 + Missing → 干净数组

            '    不管外部传 Nothing、不传、或用 Missing.Value，都变成干净参数

            Dim args As Object() = CollectArgs(arg1, arg2, arg3)
            ' ★ 结果列表使用 object，支持任意类型
            Dim resultList As New List(Of Object)

            For i As Integer = 0 To _list.Count - 1
                ' Only Nothing, IConvertible values (strings, numbers, dates) and Char arrays are
                ' transformed; any other object, such as a nested list or dictionary, is copied
                ' through unchanged.
                If _list(i) IsNot Nothing AndAlso Not TypeOf _list(i) Is IConvertible AndAlso Not TypeOf _list(i) Is Char() Then
                    resultList.Add(_list(i))
                    Continue For
                End If
                ' CType turns numbers and Char arrays into their string form, so the integer 42 is
                ' handled as "42" by the operation below.
                Dim original As String = CType(_list(i), String)
                Dim result As String = original  ' 先理解为默认无操作
                Select Case key
                    ' ===== 截取系列 =====
                    Case "left", "l" : result = OpLeft(original, args)
                    Case "right", "r" : result = OpRight(original, args)
                    Case "mid", "m" : result = OpMid(original, args)
                    ' Slice reads three arguments by position, so fewer than three collected
                    ' arguments raises an index error that propagates out of Map.
                    Case "slice" : result = mStr.Slice(original, CInt(args(0)), CInt(args(1)), CInt(args(2)))


                        ' ===== 替换系列 =====
                    Case "replace", "rep" : result = OpReplace(original, args)
                    ' Like slice, this needs three arguments after Nothing values have been
                    ' dropped.
                    Case "replaceregex", "repreg" : result = mStr.RegexReplace(original, CStr(args(0)), CStr(args(1)), CInt(args(2)))


                        ' ===== 修剪 / 大小写 =====
                    Case "trim", "t" : result = Trim(original)
                    Case "ucase", "upper", "u" : result = UCase(original)
                    Case "lcase", "lower", "lc" : result = LCase(original)

                        ' ===== 补齐 / 拼接 =====
                    Case "padleft", "pl" : result = OpPadLeft(original, args)
                    Case "padright", "pr" : result = OpPadRight(original, args)
                    Case "joinleft", "jl" : result = OpJoinLeft(original, args)
                    Case "joinright", "jr" : result = OpJoinRight(original, args)


                        ' ===== 数字/反转 =====
                    Case "trimtext" : result = mStr.TrimAdvanced(original, CStr(args(0)))
                    Case "trimstart" : result = mStr.TrimStartAdvanced(original, CStr(args(0)))
                    Case "trimend" : result = mStr.TrimEndAdvanced(original, CStr(args(0)))

                    Case "extractdigits", "digits", "num" : result = ExtractDigits(original)

                    Case "reverse", "rev" : result = StrReverse(original)

                    ' ===== 双参数格式化 =====
                    Case "customformat", "cf"
                        ' With one argument the suffix becomes "default"; with none the value is
                        ' kept as is.
                        If args.Length >= 2 Then
                            result = MyCustomFormat(original, CStr(args(0)), CStr(args(1)))
                        ElseIf args.Length = 1 Then
                            result = MyCustomFormat(original, CStr(args(0)), "default")
                        Else
                            result = original
                        End If

                    ' ===== 智能截断 =====
                    Case "smarttruncate", "st"
                        ' Without a width argument the value is kept rather than truncated to
                        ' nothing.
                        If args.Length > 0 Then
                            result = SmartTruncate(original, CInt(args(0)))
                        Else
                            result = original
                        End If

                        ' 在这里新增你的自定义函数！只需添加一个 Case 分支即可，无需修改主框架
                    Case "your_new_function"   ' 新增的自定义功能函数
                        result = YourNewFunction(original, args)


                    ' An unrecognised name is not an error; the element passes through unchanged.
                    Case Else
                        result = original
                End Select

                ' ★ 无论成功失败，始终添加！绝不丢失任何元素
                resultList.Add(result)

            Next
            ' The transformed strings become the new list's contents directly, so the source list
            ' is never written to.
            Dim newListCom As New ListCOM

            ' 设置内部列表
            newListCom._list = resultList

            Return newListCom
        End Function


        ''' <summary>
        ''' Takes the leftmost n characters; for "abcdef" with 3 the result is "abc", and n larger
        ''' than the length returns the whole string.
        ''' </summary>
        Private Function OpLeft(value As String, args As Object()) As String
            If args.Length = 0 Then Return value
            Return Left$(value, CInt(args(0)))
        End Function

        ''' <summary>
        ''' Takes the rightmost n characters; "abcdef" with 2 gives "ef".
        ''' </summary>
        Private Function OpRight(value As String, args As Object()) As String
            If args.Length = 0 Then Return value
            Return Right$(value, CInt(args(0)))
        End Function

        ''' <summary>
        ''' Prepends the first argument, so "x" with "pre_" becomes "pre_x".
        ''' </summary>
        Private Function OpJoinLeft(value As String, args As Object()) As String
            If args.Length = 0 Then Return value
            Return CStr(args(0)) & value
        End Function

        Private Function OpJoinRight(value As String, args As Object()) As String
            If args.Length = 0 Then Return value
            Return value & CStr(args(0))
        End Function

        ''' <summary>
        ''' Start is one-based: Mid$("abcdef", 2, 3) gives "bcd", and with only a start,
        ''' Mid$("abcdef", 2) gives "bcdef".
        ''' </summary>
        Private Function OpMid(value As String, args As Object()) As String
            If args.Length = 0 Then Return value
            If args.Length >= 2 Then
                Return Mid$(value, CInt(args(0)), CInt(args(1)))
            End If
            Return Mid$(value, CInt(args(0)))
        End Function

        Private Function OpReplace(value As String, args As Object()) As String
            ' Because CollectArgs drops Nothing, passing Nothing as the replacement leaves one
            ' argument, and the value comes back unchanged.
            If args.Length < 2 Then Return value
            Return value.Replace(CStr(args(0)), CStr(args(1)))
        End Function

        Private Function OpPadLeft(value As String, args As Object()) As String
            If args.Length = 0 Then Return value
            Dim width As Integer = CInt(args(0))
            ' CChar keeps only the first character of a string argument, so "0" pads with zeros:
            ' "7" at width 3 becomes "007".
            Dim c As Char = If(args.Length > 1, CChar(args(1)), " "c)
            ' A width at or below the current length returns the value unchanged.
            Return value.PadLeft(width, c)
        End Function

        Private Function OpPadRight(value As String, args As Object()) As String
            If args.Length = 0 Then Return value
            Dim width As Integer = CInt(args(0))
            ' Same defaults as OpPadLeft; "7" at width 3 with "-" becomes "7--".
            Dim c As Char = If(args.Length > 1, CChar(args(1)), " "c)
            Return value.PadRight(width, c)
        End Function

        ' ================== Map 函数 - 新增自定义函数示例 ==================

        ' 示例 1：只保留数字
        Public Function ExtractDigits(value As String) As String
            ' Char.IsDigit accepts any Unicode decimal digit, not only 0 to 9; "a1b2" gives "12".
            Return New String(value.Where(Function(c) Char.IsDigit(c)).ToArray())
        End Function

        ' 示例 2：按照视觉宽度截断（一个汉字算2个字符宽度，其他算1）
        Public Function SmartTruncate(value As String, maxWidth As Integer) As String
            ' Running display width; each UTF-16 unit above 255 counts 2, all others count 1.
            Dim w As Integer = 0
            Dim sb As New Text.StringBuilder

            For Each c As Char In value
                Dim cw = If(AscW(c) > 255, 2, 1) ' 简单判断中文/全角（其实100%全角也会是这个逻辑）
                ' Stops at the first character that would overflow rather than skipping it: with
                ' width 5, "中文ab" yields "中文a" (2+2+1), because adding "b" would make 6.
                If w + cw > maxWidth Then Exit For
                sb.Append(c)
                w += cw
            Next
            Return sb.ToString
        End Function


        Public Function MyCustomFormat(value As String, prefix As String, suffix As String) As String
            ' Appends today's local date, so the same input yields different output on different
            ' days; "x" with "A" and "B" becomes "A-x-B-" followed by the yyyyMMdd date.
            Return $"{prefix}-{value}-{suffix}-{Now:yyyyMMdd}"
        End Function

        ' ================== 参数统一化函数 ==================
        Public Function YourNewFunction(value As String, args As Object()) As String
            ' 你的自定义处理逻辑，完全放心自由操作
            Return value.ToUpper & "-processed"
        End Function

        ''' <summary>
        ''' Drops Nothing and Missing and compacts what remains, so positions shift: Map("left",
        ''' Nothing, 3) gives args = {3}, and 3 is read as the first argument.
        ''' </summary>
        Private Function CollectArgs(ParamArray rawArgs() As Object) As Object()
            Return rawArgs _
                   .Where(Function(a) a IsNot Nothing AndAlso Not TypeOf a Is Reflection.Missing) _
                   .ToArray()
        End Function

        Public Function ToArray() As Object()
            ' Returns a snapshot array; later changes to the list do not reach it.
            Return _list.ToArray()
        End Function

        ' 供 COM 后期绑定访问
        Property Items(index As Integer) As Object
            Get
                ' An index outside 0 to Count-1 raises the list's out-of-range exception.
                Return _list(index)
            End Get
            Set(value As Object)
                _list(index) = value
            End Set
        End Property
        ' ★ 智能拉链合并
        Public Function ZipJoin(list1 As Object,
                                list2 As Object,
                                Optional separator As String = "-",
                                Optional nullAsEmpty As Boolean = True,
                                Optional prefix As String = "",
                                Optional suffix As String = "") As ListCOM Implements IListCOM.ZipJoin
            ' The result length is the longer input's length, and the missing side contributes an
            ' empty part: {"a","b"} with {"1"} gives "a-1" and "b-".
            Try
                Dim arr1 As Object() = NormalizeToObjArray(list1)
                Dim arr2 As Object() = NormalizeToObjArray(list2)
                Dim maxLen As Integer = Math.Max(arr1.Length, arr2.Length)

                Dim result As New ListCOM

                Dim part1 As String
                Dim part2 As String

                ' Prefix and suffix wrap each part even when it is empty; with "<" and ">" the
                ' second row above becomes "<b>-<>".
                For i As Integer = 0 To maxLen - 1
                    part1 = ""
                    part2 = ""

                    ' ===== 处理第1个值 =====
                    If i < arr1.Length Then
                        Dim v As Object = arr1(i)
                        If v Is Nothing OrElse v Is DBNull.Value Then
                            ' With nullAsEmpty False, Nothing and DBNull appear as the literal
                            ' text "Nothing" instead of an empty part.
                            If Not nullAsEmpty Then part1 = "Nothing" ' 必须定义这一行，不然Nothing 会变成空字符串
                        Else
                            part1 = v.ToString()
                        End If
                    End If

                    ' ===== 处理第2个值 =====
                    If i < arr2.Length Then
                        Dim v As Object = arr2(i)
                        If v Is Nothing OrElse v Is DBNull.Value Then
                            If Not nullAsEmpty Then part2 = "Nothing"
                        Else
                            part2 = v.ToString()
                        End If
                    End If

                    ' ===== 拼接结果 =====
                    result.Add(prefix & part1 & suffix & separator & prefix & part2 & suffix)
                Next
                Return result
            Catch ex As Exception
                ' Any failure, including the rank check in NormalizeToObjArray, is rethrown as a
                ' plain Exception that carries only the original message.
                Throw New Exception($"ZipJoin error: {ex.Message}")
            End Try
        End Function
        '.net数组转出来只能是 objec[] 数组 ，NormalizeToObjArray 函数逻辑：是object 格式的参数，然后判断是不是空值的 object 空值的 object = is null=true , 其他情况根据 object 的判断方法 来判断是什么数组 ，具体情况具体判断然后Dim arr() as object 定义为object元素的数组。arr(i)= object ,如果是空的object 是null = true，别的判断，别用IsNothing, IsArray 来判断，而是用 Object = Null 这种可返回值的方式来判断！
        Private Function NormalizeToObjArray(input As Object) As Object()
            ' ===== 情况1：null 或 Nothing =====
            If input Is Nothing Then
                ' Nothing becomes an empty array, so ZipJoin emits only the other side's parts.
                Return New Object(-1) {}
            End If

            ' ===== 情况2：已经是 ListCOM =====
            If TypeOf input Is ListCOM Then
                Dim com As ListCOM = CType(input, ListCOM)
                ' Copies through the default indexer and turns Missing entries into Nothing, so
                ' ZipJoin treats them like any null.
                Dim arr(com.Count - 1) As Object
                For i As Integer = 0 To com.Count - 1
                    Dim v As Object = com(i)
                    If TypeOf v Is Reflection.Missing Then v = Nothing
                    arr(i) = v
                Next
                Return arr
            End If

            ' ===== 情况3：VBA动态数组 / .NET 数组 =====
            If TypeOf input Is Array Then
                Dim arr As Array = CType(input, Array)
                ' Only one-dimensional arrays are accepted; a two-dimensional array stops the
                ' ZipJoin.
                If arr.Rank <> 1 Then
                    Throw New ArgumentException("输入必须是一维数组")
                End If
                ' Honours a non-zero lower bound, so a one-based array from VBA still fills result
                ' from index 0.
                Dim lb As Integer = arr.GetLowerBound(0)
                Dim result(arr.Length - 1) As Object
                For j As Integer = 0 To arr.Length - 1
                    Dim v As Object = arr.GetValue(lb + j)
                    If TypeOf v Is Reflection.Missing Then v = Nothing
                    result(j) = v
                Next
                Return result
            End If

            ' ===== 情况4：明确的 Missing =====
            If TypeOf input Is Reflection.Missing Then
                ' Missing as the whole argument behaves like Nothing; any other value, including a
                ' plain String (which is not an Array), falls through to a one-element array.
                Return New Object(-1) {}
            End If

            ' ===== 情况5：单个对象 =====
            Return New Object() {input}
        End Function
        ''' <summary>
        ''' Appends count new DictionaryCOM objects to this list and returns the same instance for
        ''' chaining; zero or a negative count changes nothing.
        ''' </summary>
        Public Function CreateDictionaries(count As Integer) As ListCOM Implements IListCOM.CreateDictionaries
            If count <= 0 Then
                Return Me
            End If

            For i As Integer = 0 To count - 1
                _list.Add(New Global.VelreDex.DictionaryCOM.DictionaryCOM())
            Next

            Return Me
        End Function

        ''' <summary>
        ''' Flips the sign of the wrapped comparer to reverse any ascending order.
        ''' </summary>
        Private Class ReverseComparerAdapter
            Implements IComparer(Of Object)
            Private _inner As IComparer(Of Object)

            Public Sub New(inner As IComparer(Of Object))
                _inner = inner
            End Sub

            Public Function Compare(x As Object, y As Object) As Integer Implements IComparer(Of Object).Compare
                Return -1 * _inner.Compare(x, y)
            End Function
        End Class


        ''' <summary>
        ''' Orders objects by the value of a named member, falling back to dictionary lookup, with
        ''' Nothing sorting first when ascending.
        ''' </summary>
        Private Class PropertyComparer
            Implements IComparer(Of Object)
            Private _keyName As String
            Private _descending As Boolean

            Public Sub New(keyName As String, descending As Boolean)
                _keyName = keyName
                _descending = descending
            End Sub

            Public Function Compare(x As Object, y As Object) As Integer Implements IComparer(Of Object).Compare
                Dim xVal = GetValue(x)
                Dim yVal = GetValue(y)

                Dim result = CompareValues(xVal, yVal)
                ' Descending simply negates the ascending result, so nulls move to the end.
                If _descending Then result = -result
                Return result
            End Function

            ''' <summary>
            ''' Looks for a public property first, then a public field, then a dictionary key; if
            ''' none matches, the value is Nothing and sorts with the nulls.
            ''' </summary>
            Private Function GetValue(obj As Object) As Object
                If obj Is Nothing Then Return Nothing

                Dim t = obj.GetType()

                ' Reflection 优先
                Dim p = t.GetProperty(_keyName)
                If p IsNot Nothing Then
                    Return p.GetValue(obj, Nothing)
                End If

                Dim f = t.GetField(_keyName)
                If f IsNot Nothing Then
                    Return f.GetValue(obj)
                End If

                ' Dictionary fallback
                If TypeOf obj Is IDictionary Then
                    Dim d = DirectCast(obj, IDictionary)
                    If d.Contains(_keyName) Then Return d(_keyName)
                End If

                Return Nothing
            End Function

            ''' <summary>
            ''' Nothing is smaller than any value, so in ascending order elements missing the key
            ''' come first.
            ''' </summary>
            Private Shared Function CompareValues(x As Object, y As Object) As Integer
                ' null / Nothing
                If x Is Nothing AndAlso y Is Nothing Then Return 0
                If x Is Nothing Then Return -1
                If y Is Nothing Then Return 1

                ' IComparable 优先
                If TypeOf x Is IComparable AndAlso TypeOf y Is IComparable Then
                    ' CompareTo runs only when both runtime types match exactly; Integer 3 against
                    ' Long 5 falls through to the numeric branch and compares as decimals, giving
                    ' -1.
                    If x.GetType() Is y.GetType() Then
                        Return DirectCast(x, IComparable).CompareTo(y)
                    End If
                End If

                ' 数值类型
                If IsNumeric(x) AndAlso IsNumeric(y) Then
                    Return Decimal.Compare(Convert.ToDecimal(x), Convert.ToDecimal(y))
                End If

                ' 兜底：字符串比较
                Return String.Compare(Convert.ToString(x), Convert.ToString(y), StringComparison.CurrentCulture)
            End Function

            ''' <summary>
            ''' Only the seven listed types count here; a string such as "12" is not numeric, so it
            ''' falls back to text comparison.
            ''' </summary>
            Private Shared Function IsNumeric(value As Object) As Boolean
                If value Is Nothing Then Return False
                Return TypeOf value Is Byte OrElse
                       TypeOf value Is Short OrElse
                       TypeOf value Is Integer OrElse
                       TypeOf value Is Long OrElse
                       TypeOf value Is Single OrElse
                       TypeOf value Is Double OrElse
                       TypeOf value Is Decimal
            End Function
        End Class


        Partial Private Class TextTransformComparer
            Implements IComparer(Of Object)

            ''' <summary>
            ''' Name of the member whose value is fed to Transform.
            ''' </summary>
            Private _keyName As String
            Private _func As String
            Private _param As Object
            Private _descending As Boolean

            Public Sub New(keyName As String, func As String, param As Object, descending As Boolean)
                _keyName = keyName
                ' Normalised to upper case so "len", "Len" and "LEN" select the same branch.
                _func = func.Trim().ToUpperInvariant()
                _param = param
                _descending = descending
            End Sub

            Public Function Compare(x As Object, y As Object) As Integer Implements IComparer(Of Object).Compare

                Dim result As Integer
                Select Case _func
                    Case "LEN", "LENGTH"
                        ' The LEN branch compares Transform's result as integers, so 10 sorts
                        ' after 9, whereas as text "10" would sort before "9".
                        Dim nx As Integer = Convert.ToInt32(Transform(x))
                        Dim ny As Integer = Convert.ToInt32(Transform(y))
                        result = nx.CompareTo(ny)

                    Case Else
                        Dim sx As String = Transform(x)
                        Dim sy As String = Transform(y)
                        ' Every other function name compares Transform's output as
                        ' culture-sensitive text.
                        result = String.Compare(
                            sx,
                            sy,
                            StringComparison.CurrentCulture
                        )
                End Select

                ' Descending negates the final result, as in PropertyComparer.
                If _descending Then result = -result
                Return result
            End Function

        End Class

    End Class
End Namespace
