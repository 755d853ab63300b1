' Provides a COM-visible set of stateless string helpers. They cover splitting and joining,
' trimming and slicing, searching and replacing (plain, batch and regex), case conversion,
' URL/HTML/Base64 encoding, hashing, path parsing, number and date formatting and parsing,
' counting, and edit-distance similarity. The class has no fields: each method reads only its
' arguments, so one instance can serve any number of calls in any order. Methods that return
' arrays box a zero-based .NET String array in Object, and give an empty array, never Nothing, for
' empty input. Integer flags from callers are cast straight to StringComparison or RegexOptions. A
' few methods build on others: EnsureSurrounded chains the two Ensure methods, ReplaceBatch loops
' through Replace, Similarity uses DistanceLevenshtein, and the three hash methods share
' ComputeHash.
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.IO


Namespace StringCOM
    ''' <summary>
    ''' StringCOM 类 - 处理字符串的函数集
    ''' </summary>
    <ComVisible(True)>
    <Guid("CD1839B4-8A5E-4470-8DA5-5EB91AF2551E")>
    <ClassInterface(ClassInterfaceType.None)>
    <ProgId("VelreDex.StringCOM")>
    Public Class StringCOM
        Implements IStringCOM


        ''' <summary>
        ''' Returns a constant literal and reads no state, so every instance reports the same value.
        ''' </summary>
        Public Function Version() As String Implements IStringCOM.Version
            Return "2026-03-02-1"
        End Function

        ''' <summary>
        ''' 按单个分隔符拆分字符串，返回 String(0 To n)（使用基于0的索引）
        ''' </summary>
        ''' <param name="text">要拆分的源字符串</param>
        ''' <param name="separator">分隔符</param>
        ''' <param name="options">拆分选项：0 = None（默认），1 = RemoveEmptyEntries（移除空字符串）</param>
        ''' <returns>拆分后的数组（基于0的VB.NET数组）</returns>
        Public Function Split(text As String,
                      separator As String,
                      Optional options As Integer = 0) _
        As Object Implements IStringCOM.Split

            ' 输入为空则返回空数组
            If String.IsNullOrEmpty(text) Then
                ' A zero-length array has upper bound -1, so a COM caller receives an empty array
                ' it can test with UBound instead of Nothing.
                Return New String(-1) {}
            End If
            ' Wrapping the separator in a string array selects the overload that splits on the
            ' whole string rather than on each of its characters, so "a::b" with "::" gives
            ' {"a","b"}. If the separator is Nothing or empty, .NET falls back to splitting on
            ' whitespace.
            Dim seps() As String = New String() {separator}
            ' Only the value 1 selects RemoveEmptyEntries, and any other integer falls back to
            ' None. For "a,,b" with ",", option 0 gives three items with an empty middle one, and
            ' option 1 gives two.
            Dim opt As StringSplitOptions = If(options = 1,
                                           StringSplitOptions.RemoveEmptyEntries,
                                           StringSplitOptions.None)
            ' The String() is returned boxed as Object so COM clients receive a zero-based
            ' SAFEARRAY of strings.
            Return text.Split(seps, opt)
        End Function

        ''' <summary>
        ''' 返回拆分后的元素个数
        ''' </summary>
        ''' <param name="text">要拆分的源字符串</param>
        ''' <param name="separator">分隔符，默认为 ","</param>
        ''' <param name="options">拆分选项：0 = None，1 = RemoveEmptyEntries</param>
        ''' <returns>拆分后的元素个数，空字符串返回 0</returns>
        Public Function SplitCount(text As String,
                                   Optional separator As String = ",",
                                   Optional options As Integer = 0) _
        As Integer Implements IStringCOM.SplitCount

            ' Empty or Nothing text counts as 0, although .NET would split "" into one empty
            ' element; this keeps the count consistent with Split's empty array.
            If String.IsNullOrEmpty(text) Then Return 0
            Dim seps() As String = New String() {separator}
            Dim opt As StringSplitOptions = If(options = 1,
                                           StringSplitOptions.RemoveEmptyEntries,
                                           StringSplitOptions.None)
            ' Uses the same separator wrapping and option mapping as Split, so for non-empty text
            ' and the same arguments the count equals the length of Split's result.
            Dim parts() As String = text.Split(seps, opt)
            ' For example "a,b,," with "," gives 4 under option 0 and 2 under option 1.
            Return parts.Length
        End Function

        ''' <summary>
        ''' 按指定前后缀包裹每个拆分后的片段，再重新连接（不改变分隔符的数量）
        ''' 例如：SplitWrap("a,b,c", ",", "'", "'", ",")
        ''' </summary>
        ''' <param name="text">源字符串</param>
        ''' <param name="separator">拆分用分隔符，默认为 ","</param>
        ''' <param name="prefix">每个片段的前缀，默认为空</param>
        ''' <param name="suffix">每个片段的后缀，默认为空</param>
        ''' <param name="joinSeparator">重新拼接用的分隔符，默认为空（空时使用 separator）</param>
        ''' <param name="options">拆分选项：0 = None，1 = RemoveEmptyEntries</param>
        ''' <returns>处理后的字符串</returns>
        Public Function SplitWrap(text As String,
                                  Optional separator As String = ",",
                                  Optional prefix As String = "",
                                  Optional suffix As String = "",
                                  Optional joinSeparator As String = "",
                                  Optional options As Integer = 0) _
        As String Implements IStringCOM.SplitWrap

            ' Nothing stays Nothing and "" stays "", because the input is handed back untouched.
            If String.IsNullOrEmpty(text) Then Return text
            Dim seps() As String = New String() {separator}
            Dim opt As StringSplitOptions = If(options = 1,
                                           StringSplitOptions.RemoveEmptyEntries,
                                           StringSplitOptions.None)
            Dim parts() As String = text.Split(seps, opt)
            ' An empty result is only possible with RemoveEmptyEntries on text made purely of
            ' separators, such as ",,,"; the original text is then returned rather than "".
            If parts.Length = 0 Then Return text
            Dim i As Integer
            ' Every piece is wrapped, empty ones included, so the number of separators in the
            ' output matches the number of pieces minus one.
            For i = 0 To parts.Length - 1
                parts(i) = prefix & parts(i) & suffix
            Next i

            ' An empty joinSeparator falls back to the split separator, so the pieces cannot be
            ' joined with nothing between them. SplitWrap("a,b,c", ",", "'", "'") gives
            ' 'a','b','c', and passing ";" as joinSeparator gives 'a';'b';'c'.
            Dim joinSep As String =
                If(String.IsNullOrEmpty(joinSeparator), separator, joinSeparator)
            Return String.Join(joinSep, parts)
        End Function

        ''' <summary>
        ''' 将一维数组合并为单个字符串，使用指定的分隔符连接元素。
        ''' </summary>
        ''' <param name="separator">用于连接的分隔符。</param>
        ''' <param name="values">要连接的一维数组。</param>
        ''' <returns>连接后的字符串，元素之间用分隔符隔开。</returns>
        Public Function Join(separator As String, values As Object) As String Implements IStringCOM.Join

            'Split 的逆函数。将一维数组的所有元素
            '通过 separator 连接成一个单一的文本字符串。

            ' 1. 参数校验与空数组处理
            If values Is Nothing Then Return ""

            ' 2. 转换为数组
            Dim arr As Array = TryCast(values, Array)

            ' 3. 处理单个非数组值的情况
            ' (即使传入单个 String，String.Join 也会将其视为 IEnumerable(Of Char) 导致拆分字符，
            ' 因此如果不是数组，我们应将其视为单个元素)
            If arr IsNot Nothing Then
                ' VBA 数组支持自定义边界，需手动转为 String 列表，逐项取字符串并统一 null -> 空字符串（与 Nothing/Missing 处理一致）
                Dim items As New List(Of String)
                ' The bounds come from dimension 0 instead of assuming 0 to Length-1, so a VBA
                ' array declared 1 To 3 is read completely. A non-array value skips this branch
                ' and becomes the only element, so Join("-", 42) returns "42" and the separator is
                ' unused.
                Dim lower As Integer = arr.GetLowerBound(0)
                Dim upper As Integer = arr.GetUpperBound(0)
                For j As Integer = lower To upper
                    ' GetValue with a single index reads the element at the array's own index,
                    ' whatever the lower bound is.
                    Dim item As Object = arr.GetValue(j)
                    ' Nothing elements become "" instead of being dropped, so positions are kept:
                    ' {"a", Nothing, "c"} joined with "-" gives "a--c".
                    Dim str As String = If(item Is Nothing, "", item.ToString())
                    items.Add(str)
                Next
                ' An array with upper bound below lower bound produces an empty list, and
                ' String.Join then returns "".
                Return String.Join(separator, items)
            Else
                ' 如果传入的不是数组，当作只有一个元素的数组处理
                ' 使用 New String() {...} 包含它
                Return String.Join(separator, New String() {values.ToString()})
            End If

        End Function

        ''' <summary>
        ''' 将两个一维数组按一一对应拼接为一个字符串，例如 key1=value1、key2=value2。
        ''' Split(result, sep) 后再 Split(pair, keyValueSeparator) 即可恢复 keys 和 values。
        ''' </summary>
        ''' <param name="keys">键数组（一维，0 到 n-1）。</param>
        ''' <param name="values">值数组（一维，长度不小于 keys）。</param>
        ''' <param name="keyValueSeparator">每对键值之间的连接符，默认为制表符（Chr(9)），与 Split 的拆分符一致，便于逆解析。</param>
        ''' <param name="pairSeparator">键值对之间的分隔符，默认为换行（Chr(10)）。</param>
        ''' <returns>拼接后的字符串；若 keys 或 values 为空或无元素则返回空字符串；仅按 keys 个数与 values 对应位置一一拼接。</returns>
        Public Function JoinPairs(keys As Object,
                                  values As Object,
                                  Optional keyValueSeparator As String = vbTab,
                                  Optional pairSeparator As String = vbLf) As String Implements IStringCOM.JoinPairs

            ' 1. 空值或非数组处理
            If keys Is Nothing OrElse values Is Nothing Then Return ""
            ' TryCast yields Nothing for a scalar, which the checks below turn into an
            ' ArgumentException rather than an empty result.
            Dim arrKeys As Array = TryCast(keys, Array)
            Dim arrValues As Array = TryCast(values, Array)
            ' Rank must be 1 because the loop below reads elements with a single index, which only
            ' works on one-dimensional arrays.
            If arrKeys Is Nothing OrElse arrKeys.Rank <> 1 Then
                Throw New ArgumentException("keys must be a 1-dimensional array")
            End If
            If arrValues Is Nothing OrElse arrValues.Rank <> 1 Then
                Throw New ArgumentException("values must be a 1-dimensional array")
            End If

            ' GetLength counts elements independently of the lower bound, so arrays declared 0 To
            ' 2 and 1 To 3 both count as 3.
            Dim countKeys As Integer = arrKeys.GetLength(0)
            Dim countValues As Integer = arrValues.GetLength(0)
            ' Pairs are cut to the shorter array, so any extra keys or extra values are ignored.
            ' With 3 keys and 2 values, two pairs are produced.
            Dim count As Integer = Math.Min(countKeys, countValues)
            If count = 0 Then Return ""

            ' 2. 按一一对应拼接为 key=value 字符串
            Dim pairs As New List(Of String)(count)
            ' Each array's own lower bound is added to the shared offset, so keys declared 1 To 3
            ' pair by position with values declared 0 To 2.
            Dim keysLower As Integer = arrKeys.GetLowerBound(0)
            Dim valuesLower As Integer = arrValues.GetLowerBound(0)
            For i As Integer = 0 To count - 1
                Dim k As Object = arrKeys.GetValue(keysLower + i)
                Dim v As Object = arrValues.GetValue(valuesLower + i)
                Dim keyStr As String = If(k Is Nothing, "", k.ToString())
                Dim valStr As String = If(v Is Nothing, "", v.ToString())
                ' Keys and values are not escaped, so splitting the result back recovers them only
                ' when none contains either separator. With keys {"a","b"}, values {1,2} and the
                ' defaults, the result is a, tab, 1, line feed, b, tab, 2.
                pairs.Add(keyStr & keyValueSeparator & valStr)
            Next

            ' 3. 使用 pairSeparator 连接成一个字符串，便于 Split(result, sep) 再 Split(pair, keyValueSeparator) 逆解析
            Return String.Join(pairSeparator, pairs)
        End Function

        ''' <summary> 去除首尾任意指定字符（不仅仅是空格） </summary>
        Public Function TrimAdvanced(text As String, Optional charsToTrim As String = "") As String Implements IStringCOM.TrimAdvanced
            ' Nothing is returned as Nothing and "" as "".
            If String.IsNullOrEmpty(text) Then Return text
            ' An empty trim set means ordinary Trim, which removes all leading and trailing
            ' Unicode whitespace.
            If String.IsNullOrEmpty(charsToTrim) Then Return text.Trim()
            ' Each character of charsToTrim is trimmed on its own, not as a substring, so
            ' TrimAdvanced("xyHelloyx", "xy") and TrimAdvanced("xyHelloyx", "yx") both give
            ' "Hello".
            Return text.Trim(charsToTrim.ToCharArray())
        End Function

        ''' <summary> 去除首端任意指定字符 </summary>
        Public Function TrimStartAdvanced(text As String, Optional charsToTrim As String = "") As String Implements IStringCOM.TrimStartAdvanced
            If String.IsNullOrEmpty(text) Then Return text
            ' An empty trim set removes only leading whitespace.
            If String.IsNullOrEmpty(charsToTrim) Then Return text.TrimStart()
            ' Characters are trimmed individually from the start: TrimStartAdvanced("00120", "0")
            ' gives "120".
            Return text.TrimStart(charsToTrim.ToCharArray())
        End Function

        ''' <summary> 去除尾端任意指定字符 </summary>
        Public Function TrimEndAdvanced(text As String, Optional charsToTrim As String = "") As String Implements IStringCOM.TrimEndAdvanced
            If String.IsNullOrEmpty(text) Then Return text
            ' An empty trim set removes only trailing whitespace.
            If String.IsNullOrEmpty(charsToTrim) Then Return text.TrimEnd()
            ' Characters are trimmed individually from the end: TrimEndAdvanced("1.500", "0")
            ' gives "1.5".
            Return text.TrimEnd(charsToTrim.ToCharArray())
        End Function

        ''' <summary> 从指定位置截取指定长度 </summary>
        Public Function Substring(text As String, startIndex As Integer, Optional length As Integer = -1) As String Implements IStringCOM.Substring
            ' Unlike the Trim methods, Nothing returns "" here.
            If String.IsNullOrEmpty(text) Then Return ""
            ' A negative start is clamped to 0 rather than rejected, so Substring("abc", -5, 2)
            ' gives "ab".
            If startIndex < 0 Then startIndex = 0
            ' A start at or past the end gives "" where String.Substring would throw.
            If startIndex >= text.Length Then Return ""
            ' Any negative length, including the default -1, means "to the end of the text".
            If length < 0 Then Return text.Substring(startIndex)

            ' Length is clamped to the remaining characters: for "hello", start 3 and length 10,
            ' length becomes 5 - 3 = 2 and the result is "lo". A length of 0 gives "".
            If startIndex + length > text.Length Then
                length = text.Length - startIndex
            End If
            Return text.Substring(startIndex, length)
        End Function

        ''' <summary> 获取左侧指定长度的字符串 </summary>
        Public Function Left(text As String, length As Integer) As String Implements IStringCOM.Left
            ' A non-positive length or empty text gives "", never Nothing.
            If String.IsNullOrEmpty(text) OrElse length <= 0 Then Return ""
            ' Asking for more characters than exist returns the whole text, so Left("hi", 5) is
            ' "hi".
            If length >= text.Length Then Return text
            ' Left("hello", 2) gives "he".
            Return text.Substring(0, length)
        End Function

        ''' <summary> 获取右侧指定长度的字符串 </summary>
        Public Function Right(text As String, length As Integer) As String Implements IStringCOM.Right
            ' A non-positive length or empty text gives "".
            If String.IsNullOrEmpty(text) OrElse length <= 0 Then Return ""
            ' Asking for more characters than exist returns the whole text instead of throwing.
            If length >= text.Length Then Return text
            ' The start index is Length minus length: Right("hello", 3) starts at 5 - 3 = 2 and
            ' gives "llo".
            Return text.Substring(text.Length - length)
        End Function

        ''' <summary> 
        ''' 取指定范围内的字符（切片） 
        ''' 支持 Python 风格的负数索引和步长
        ''' </summary>
        ''' <param name="str">原始字符串</param>
        ''' <param name="startIndex">起始索引（0-based，支持负数）</param>
        ''' <param name="endIndex">结束索引（0-based，支持负数，不包含该位置）</param>
        ''' <param name="stepValue">步长（可选，默认为1，支持负数，不能为0）</param>
        ''' <returns>切片后的字符串</returns>
        Public Function Slice(str As String, startIndex As Integer, endIndex As Integer, Optional stepValue As Integer = 1) As String Implements IStringCOM.Slice
            ' The empty check comes before the step check, so Slice("", 0, 0, 0) returns ""
            ' without throwing.
            If str Is Nothing OrElse str.Length = 0 Then Return ""
            ' A zero step could never advance the loop, so it is rejected with an
            ' ArgumentException.
            If stepValue = 0 Then Throw New ArgumentException("步长(step)不能为0", NameOf(stepValue))

            Dim len As Integer = str.Length

            ' 处理负数索引
            Dim actualStart As Integer = startIndex
            Dim actualEnd As Integer = endIndex

            ' A negative start counts from the end: -2 on a length-5 string becomes 3, and
            ' anything below -5 clamps to 0.
            If actualStart < 0 Then
                actualStart = len + actualStart
                If actualStart < 0 Then actualStart = 0
            End If

            ' A negative end is mapped to len + end + 1, so -1 means the exclusive end equals the
            ' length. Slice("hello", 0, -1) gives "hello" and Slice("hello", 0, -2) gives "hell".
            If actualEnd < 0 Then
                actualEnd = len + actualEnd + 1 ' +1 因为 endIndex 不包含
                If actualEnd < 0 Then actualEnd = 0
            End If

            ' 确保不超出范围
            If actualStart > len Then actualStart = len
            ' For a backward step, a start at or past the end is moved to the last valid index so
            ' the loop can read it. Slice("hello", 10, 0, -1) moves start to 5, then to 4, and
            ' walks 4 down to 1, giving "olle"; index 0 is excluded because the end is exclusive.
            If stepValue < 0 AndAlso actualStart >= len Then actualStart = len - 1
            ' End is clamped to the length so the forward loop never reads past the last
            ' character.
            If actualEnd > len Then actualEnd = len

            ' 处理步长并构建字符
            Dim sb As New StringBuilder()

            ' A positive step walks from start toward end-1: Slice("abcdefg", 1, 6, 2) visits 1, 3
            ' and 5 and gives "bdf". If start is not below end, nothing is appended and ""
            ' results.
            If stepValue > 0 Then
                ' 正向步长
                If actualStart < actualEnd Then
                    For i As Integer = actualStart To actualEnd - 1 Step stepValue
                        sb.Append(str(i))
                    Next
                End If
            Else
                ' 负向步长
                If actualStart > actualEnd Then
                    ' A negative step walks from start down to end+1, so the end index is
                    ' excluded: Slice("abcdef", 4, 1, -1) visits 4, 3 and 2 and gives "edc". If
                    ' start is not above end, the result is "".
                    For i As Integer = actualStart To actualEnd + 1 Step stepValue
                        sb.Append(str(i))
                    Next
                End If
            End If

            Return sb.ToString()
        End Function

        ''' <summary> 
        ''' 设置指定总长并在左侧填充字符 
        ''' </summary>
        ''' <param name="text">原始字符串</param>
        ''' <param name="totalWidth">目标总长度</param>
        ''' <param name="paddingChar">填充字符（可选，默认为空格）</param>
        ''' <returns>填充后的字符串</returns>
        Public Function PadLeft(text As String, totalWidth As Integer, Optional paddingChar As String = " ") As String Implements IStringCOM.PadLeft
            ' Nothing or "" becomes "", so the result is pure padding: PadLeft(Nothing, 3, "0")
            ' gives "000".
            If String.IsNullOrEmpty(text) Then text = ""
            ' Only the first character of paddingChar is used, so "ab" pads with "a"; an empty or
            ' Nothing padding string falls back to a space.
            Dim padChar As Char = If(String.IsNullOrEmpty(paddingChar), " "c, paddingChar(0))
            ' PadLeft("42", 5, "0") gives "00042". A totalWidth not above the current length
            ' returns the text unchanged, and a negative totalWidth makes String.PadLeft throw
            ' ArgumentOutOfRangeException.
            Return text.PadLeft(totalWidth, padChar)
        End Function

        ''' <summary> 
        ''' 设置指定总长并在右侧填充字符 
        ''' </summary>
        ''' <param name="text">原始字符串</param>
        ''' <param name="totalWidth">目标总长度</param>
        ''' <param name="paddingChar">填充字符（可选，默认为空格）</param>
        ''' <returns>填充后的字符串</returns>
        Public Function PadRight(text As String, totalWidth As Integer, Optional paddingChar As String = " ") As String Implements IStringCOM.PadRight
            ' Nothing or "" becomes "", so the result is padding only.
            If String.IsNullOrEmpty(text) Then text = ""
            Dim padChar As Char = If(String.IsNullOrEmpty(paddingChar), " "c, paddingChar(0))
            ' PadRight("ab", 4, "*") gives "ab**". The same width rules as PadLeft apply.
            Return text.PadRight(totalWidth, padChar)
        End Function

        ''' <summary> 
        ''' 获取指定文本首次出现时的起始位置
        ''' </summary>
        ''' <param name="text">源字符串</param>
        ''' <param name="value">要查找的子串</param>
        ''' <param name="startIndex">开始查找的索引位置（可选，默认为0）</param>
        ''' <param name="comparisonType">比较类型（可选，默认为0：区分大小写）</param>
        ''' <returns>子串首次出现的索引位置，如果未找到返回-1</returns>
        Public Function IndexOf(text As String, value As String,
                               Optional startIndex As Integer = 0,
                               Optional comparisonType As Integer = 0) As Integer Implements IStringCOM.IndexOf
            ' An empty search value returns -1 here, whereas .NET would report a match at
            ' startIndex, so an empty needle is never found.
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(value) Then Return -1
            ' The integer is cast directly to the StringComparison enum: 0 is CurrentCulture
            ' (case-sensitive, culture-aware), 1 is CurrentCultureIgnoreCase, 4 is Ordinal and 5
            ' is OrdinalIgnoreCase. Values outside the enum make the .NET call throw
            ' ArgumentException.
            Dim comp As StringComparison = CType(comparisonType, StringComparison)
            If startIndex < 0 Then startIndex = 0
            ' A negative start was clamped to 0 above, and a start at or past the end finds
            ' nothing instead of throwing.
            If startIndex >= text.Length Then Return -1
            ' The result is an index into the whole text, not an offset from startIndex.
            Return text.IndexOf(value, startIndex, comp)
        End Function

        ''' <summary> 
        ''' 获取指定文本最后一次出现时的起始位置
        ''' </summary>
        ''' <param name="text">源字符串</param>
        ''' <param name="value">要查找的子串</param>
        ''' <param name="startIndex">开始查找的索引位置（可选，默认为-1，表示从末尾开始）</param>
        ''' <param name="comparisonType">比较类型（可选，默认为0：区分大小写）</param>
        ''' <returns>子串最后一次出现的索引位置，如果未找到返回-1</returns>
        Public Function LastIndexOf(text As String, value As String,
                           Optional startIndex As Integer = -1,
                           Optional comparisonType As Integer = 0) As Integer Implements IStringCOM.LastIndexOf
            ' An empty search value gives -1, as in IndexOf.
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(value) Then Return -1
            Dim comp As StringComparison = CType(comparisonType, StringComparison)
            ' Any out-of-range start, including the default -1, searches the whole string from its
            ' last character.
            If startIndex < 0 OrElse startIndex >= text.Length Then
                Return text.LastIndexOf(value, comp) ' 从末尾开始查找
            Else
                ' The backward search begins at startIndex, so the match must lie entirely within
                ' positions 0 through startIndex: in "abcabc" with "bc" and start 3, only "abca"
                ' is searched and 1 is returned.
                Return text.LastIndexOf(value, startIndex, comp)
            End If
        End Function

        ''' <summary> 
        ''' 判断是否包含指定值
        ''' </summary>
        ''' <param name="text">源字符串</param>
        ''' <param name="value">要检查的子串</param>
        ''' <param name="comparisonType">比较类型（可选，默认为0：区分大小写；1：忽略大小写）</param>
        ''' <returns>如果包含返回True，否则返回False</returns>
        Public Function Contains(text As String, value As String,
                                Optional comparisonType As Integer = 0) As Boolean Implements IStringCOM.Contains
            ' An empty value gives False, although .NET treats every string as containing "".
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(value) Then Return False
            Dim comp As StringComparison = CType(comparisonType, StringComparison)
            ' IndexOf is used instead of String.Contains so the cast comparison type can apply;
            ' with 1, "Hello" contains "hello".
            Return text.IndexOf(value, comp) >= 0
        End Function

        ''' <summary> 
        ''' 判断是否以指定子串开头
        ''' </summary>
        ''' <param name="text">源字符串</param>
        ''' <param name="value">要检查的前缀子串</param>
        ''' <param name="comparisonType">比较类型（可选，默认为0：区分大小写；1：忽略大小写）</param>
        ''' <returns>如果以指定子串开头返回True，否则返回False</returns>
        Public Function StartsWith(text As String, value As String,
                                  Optional comparisonType As Integer = 0) As Boolean Implements IStringCOM.StartsWith
            ' An empty prefix gives False, not the True that .NET would return.
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(value) Then Return False
            Dim comp As StringComparison = CType(comparisonType, StringComparison)
            ' With comparison 1, StartsWith("Report.xlsx", "REPORT", 1) is True.
            Return text.StartsWith(value, comp)
        End Function

        ''' <summary> 
        ''' 判断是否以指定子串结尾
        ''' </summary>
        ''' <param name="text">源字符串</param>
        ''' <param name="value">要检查的后缀子串</param>
        ''' <param name="comparisonType">比较类型（可选，默认为0：区分大小写；1：忽略大小写）</param>
        ''' <returns>如果以指定子串结尾返回True，否则返回False</returns>
        Public Function EndsWith(text As String, value As String,
                                Optional comparisonType As Integer = 0) As Boolean Implements IStringCOM.EndsWith
            ' An empty suffix gives False, matching StartsWith.
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(value) Then Return False
            Dim comp As StringComparison = CType(comparisonType, StringComparison)
            ' With comparison 1, EndsWith("Report.XLSX", ".xlsx", 1) is True.
            Return text.EndsWith(value, comp)
        End Function

        ''' <summary>
        ''' 确保文本以指定前缀开头，若已存在则不重复添加，并保持原有文本不变
        ''' </summary>
        ''' <param name="text">原始文本</param>
        ''' <param name="prefix">要确保存在的前缀</param>
        ''' <param name="comparisonType">比较类型（0：区分大小写；1：忽略大小写）</param>
        ''' <returns>保证以 prefix 开头的文本</returns>
        Public Function EnsureStartsWith(text As String, prefix As String,
                                         Optional comparisonType As Integer = 0) As String Implements IStringCOM.EnsureStartsWith
            ' An empty prefix leaves the text as is, so Nothing stays Nothing.
            If String.IsNullOrEmpty(prefix) Then Return text
            ' Empty text produces just the prefix rather than Nothing or "".
            If String.IsNullOrEmpty(text) Then Return prefix

            Dim comp As StringComparison = CType(comparisonType, StringComparison)
            If text.StartsWith(prefix, comp) Then
                Return text
            Else
                ' The prefix is prepended in the caller's casing.
                Return prefix & text
            End If
        End Function

        ''' <summary>
        ''' 确保文本以指定后缀结尾，若已存在则不重复添加，并保持原有文本不变
        ''' </summary>
        ''' <param name="text">原始文本</param>
        ''' <param name="suffix">要确保存在的后缀</param>
        ''' <param name="comparisonType">比较类型（0：区分大小写；1：忽略大小写）</param>
        ''' <returns>保证以 suffix 结尾的文本</returns>
        Public Function EnsureEndsWith(text As String, suffix As String,
                                       Optional comparisonType As Integer = 0) As String Implements IStringCOM.EnsureEndsWith
            ' An empty suffix leaves the text as is.
            If String.IsNullOrEmpty(suffix) Then Return text
            ' Empty text produces just the suffix.
            If String.IsNullOrEmpty(text) Then Return suffix

            Dim comp As StringComparison = CType(comparisonType, StringComparison)
            ' EnsureEndsWith("C:\dir", "\") gives "C:\dir\", and calling it again returns the same
            ' string.
            If text.EndsWith(suffix, comp) Then
                Return text
            Else
                ' The suffix is appended in the caller's casing.
                Return text & suffix
            End If
        End Function

        ''' <summary>
        ''' 确保文本以指定前缀开头、同时以指定后缀结尾，若已存在则不重复添加
        ''' </summary>
        ''' <param name="text">原始文本</param>
        ''' <param name="prefix">要确保存在的前缀</param>
        ''' <param name="suffix">要确保存在的后缀</param>
        ''' <param name="comparisonType">比较类型（0：区分大小写；1：忽略大小写）</param>
        ''' <returns>保证以 prefix 开头、以 suffix 结尾的文本</returns>
        Public Function EnsureSurrounded(text As String, prefix As String, suffix As String,
                                         Optional comparisonType As Integer = 0) As String Implements IStringCOM.EnsureSurrounded
            ' The prefix is applied first, so the suffix check sees the prefixed text. With "abc",
            ' "[" and "]" the result is "[abc]", and with "" the result is "[]".
            Dim result As String = EnsureStartsWith(text, prefix, comparisonType)
            ' Because the check runs on the prefixed text, the two can overlap: text "", prefix
            ' "ab" and suffix "b" give "ab", not "abb".
            result = EnsureEndsWith(result, suffix, comparisonType)
            Return result
        End Function

        ''' <summary> 
        ''' 判断是否包含指定的模式
        ''' </summary>
        ''' <param name="input">源字符串</param>
        ''' <param name="pattern">要匹配的模式</param>
        ''' <param name="matchMode">匹配模式（"Contains"、"StartsWith"、"EndsWith"、"Regex"、"Exact"）</param>
        ''' <returns>如果匹配返回True，否则返回False</returns>
        Public Function MatchesPattern(input As String, pattern As String,
                                       matchMode As String) As Boolean Implements IStringCOM.MatchesPattern
            ' Two empty values count as a match in every mode.
            If String.IsNullOrEmpty(input) AndAlso String.IsNullOrEmpty(pattern) Then Return True
            ' Empty input never matches a non-empty pattern, in any mode.
            If String.IsNullOrEmpty(input) Then Return False

            ' A Nothing mode falls back to Contains, and the mode is upper-cased and trimmed, so "
            ' regex " and "r" both pick the regex branch.
            Select Case (If(matchMode, "Contains").ToUpper().Trim())
                ' Every mode below ignores case ordinally.
                Case "CONTAINS", "C", "LIKE"
                    Return input.IndexOf(pattern, StringComparison.OrdinalIgnoreCase) >= 0

                Case "STARTSWITH", "S", "BEGIN"
                    Return input.StartsWith(pattern, StringComparison.OrdinalIgnoreCase)

                Case "ENDSWITH", "E", "END"
                    Return input.EndsWith(pattern, StringComparison.OrdinalIgnoreCase)

                ' The regex branch always adds IgnoreCase and does not take other RegexOptions.
                Case "REGEX", "R", "RE"
                    ' An invalid pattern or any other exception from the regex engine is turned
                    ' into False, unlike RegexIsMatch, which lets the exception through.
                    Try
                        Return Regex.IsMatch(input, pattern, RegexOptions.IgnoreCase)
                    Catch
                        Return False
                    End Try

                ' Exact means whole-string equality, ignoring case.
                Case "EXACT", "X", "="
                    Return String.Equals(input, pattern, StringComparison.OrdinalIgnoreCase)

                ' Unknown mode names behave like Contains instead of failing.
                Case Else
                    Return input.IndexOf(pattern, StringComparison.OrdinalIgnoreCase) >= 0
            End Select
        End Function

        ''' <summary>
        ''' 替换文本（支持区分大小写）
        ''' </summary>
        ''' <param name="text">源字符串</param>
        ''' <param name="oldValue">要查找的子串</param>
        ''' <param name="newValue">替换为的子串</param>
        ''' <param name="comparisonType">比较类型（可选，默认为0：区分大小写；1：忽略大小写）</param>
        ''' <returns>替换后的字符串</returns>
        Public Function Replace(text As String, oldValue As String, newValue As String,
                               Optional comparisonType As Integer = 0) As String Implements IStringCOM.Replace
            ' An empty oldValue returns the text untouched, where String.Replace would throw.
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(oldValue) Then Return text

            ' Comparison 0 uses String.Replace, which matches ordinally and is case-sensitive.
            ' This is narrower than IndexOf's 0, which is culture-aware.
            If comparisonType = 0 Then
                ' 默认模式：使用标准 Replace
                Return text.Replace(oldValue, newValue)
            Else
                ' 不区分大小写或其他比较类型：自定义实现
                ' 手动实现不区分大小写的替换
                Dim result As New System.Text.StringBuilder()
                ' Any other comparison value runs the manual scan below with the value cast to
                ' StringComparison, so 1 means CurrentCultureIgnoreCase and 5 means
                ' OrdinalIgnoreCase.
                Dim startIndex As Integer = 0
                Dim oldValueLength As Integer = oldValue.Length
                Dim comp As StringComparison = CType(comparisonType, StringComparison)

                ' Each pass copies the text between the previous match and the next one, then
                ' appends newValue. The search resumes after the match, so replaced text is never
                ' scanned again.
                Do
                    ' 查找下一个匹配位置
                    Dim matchIndex As Integer = text.IndexOf(oldValue, startIndex, comp)

                    ' Replace("Abcabc", "ABC", "x", 1) finds 0, then 3, then nothing at index 6,
                    ' and appends the empty remainder to give "xx".
                    If matchIndex < 0 Then
                        ' 没有更多匹配，添加剩余部分
                        result.Append(text.Substring(startIndex))
                        Exit Do
                    End If

                    ' 添加匹配之前的部分
                    result.Append(text.Substring(startIndex, matchIndex - startIndex))
                    ' 添加替换值
                    result.Append(newValue)
                    ' 移动到匹配之后
                    startIndex = matchIndex + oldValueLength
                Loop

                ' A text with no match is rebuilt unchanged from the single remainder copy.
                Return result.ToString()
            End If
        End Function

        ''' <summary>
        ''' 批量替换串（支持多对一、一对多、多对多）
        ''' </summary>
        ''' <param name="text">源字符串</param>
        ''' <param name="oldValues">要查找的子串集合（可以是字符串数组、逗号分隔的字符串或集合）</param>
        ''' <param name="newValues">替换为的子串集合（可以是字符串数组、逗号分隔的字符串或集合）</param>
        ''' <param name="comparisonType">比较类型（可选，默认为0：区分大小写；1：忽略大小写）</param>
        ''' <returns>替换后的字符串</returns>
        Public Function ReplaceBatch(text As String, oldValues As Object, newValues As Object,
                                Optional comparisonType As Integer = 0) As String Implements IStringCOM.ReplaceBatch
            ' Empty text is returned as is before either list is examined.
            If String.IsNullOrEmpty(text) Then Return text
            ' An omitted optional COM argument arrives as System.Reflection.Missing and is treated
            ' like Nothing: the text is returned unchanged.
            If oldValues Is Nothing OrElse TypeOf oldValues Is System.Reflection.Missing Then Return text
            If newValues Is Nothing OrElse TypeOf newValues Is System.Reflection.Missing Then Return text

            ' 将 oldValues 和 newValues 转换为列表
            Dim oldList As New List(Of String)
            Dim newList As New List(Of String)

            ' 处理 oldValues：支持字符串（逗号分隔）、数组、集合
            If TypeOf oldValues Is String Then
                ' String is tested before IEnumerable because a String is itself an IEnumerable of
                ' Char and would otherwise be split into single characters.
                Dim oldStr As String = CType(oldValues, String)
                If Not String.IsNullOrEmpty(oldStr) Then
                    ' The text is split on commas, empty pieces are dropped, and then each piece
                    ' is trimmed, so "a, b" gives {"a","b"}. A whitespace-only piece survives as
                    ' "", which Replace skips. A comma itself cannot be a search value in this
                    ' form.
                    oldList.AddRange(oldStr.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim()))
                End If
            ElseIf TypeOf oldValues Is Array Then
                ' Elements are read in storage order whatever the bounds or rank. Nothing elements
                ' are skipped, which shifts later positions, so a Nothing in only one list changes
                ' the pairing or the count.
                For Each item In CType(oldValues, Array)
                    If item IsNot Nothing Then
                        oldList.Add(Convert.ToString(item))
                    End If
                Next
            ElseIf TypeOf oldValues Is IEnumerable Then
                ' Any other enumerable, such as a collection, is read the same way. A value of any
                ' other type, such as a number, leaves the list empty and the text is returned
                ' unchanged.
                For Each item In CType(oldValues, IEnumerable)
                    If item IsNot Nothing Then
                        oldList.Add(Convert.ToString(item))
                    End If
                Next
            End If

            ' 处理 newValues：支持字符串（逗号分隔）、数组、集合
            If TypeOf newValues Is String Then
                Dim newStr As String = CType(newValues, String)
                ' An empty newValues string contributes no entries, so replacing with "" requires
                ' the array form; otherwise the counts below will not match.
                If Not String.IsNullOrEmpty(newStr) Then
                    newList.AddRange(newStr.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim()))
                End If
            ElseIf TypeOf newValues Is Array Then
                For Each item In CType(newValues, Array)
                    If item IsNot Nothing Then
                        newList.Add(Convert.ToString(item))
                    End If
                Next
            ElseIf TypeOf newValues Is IEnumerable Then
                For Each item In CType(newValues, IEnumerable)
                    If item IsNot Nothing Then
                        newList.Add(Convert.ToString(item))
                    End If
                Next
            End If

            ' 验证集合非空
            If oldList.Count = 0 Then Return text

            ' 验证一一对应
            If oldList.Count <> newList.Count Then
                ' Mismatched counts throw instead of pairing partially, so the caller learns about
                ' the mismatch before any replacement is made.
                Throw New ArgumentException(
                    $"批量替换失败：oldValues（{oldList.Count}个）与 newValues（{newList.Count}个）数量不一致，必须一一对应。")
            End If

            ' 执行批量替换：调用多次独立替换
            Dim result As String = text
            ' Replacements run one after another on the running result, so order matters: old
            ' {"a","b"} and new {"b","c"} turn "ab" into "bb" and then into "cc".
            For i As Integer = 0 To oldList.Count - 1
                ' Each pair goes through Replace, so the comparisonType rules there (ordinal for
                ' 0, cast enum otherwise, empty old value skipped) apply per pair.
                result = Replace(result, oldList(i), newList(i), comparisonType)
            Next i

            Return result
        End Function

        ''' <summary>
        ''' 批量替换 - 数组配对版本（兼容旧调用方式）
        ''' 使用二维数组，每行包含一对旧值和新值，用于多对多字符替换
        ''' </summary>
        ''' <param name="text">源字符串</param>
        ''' <param name="replacements">二维数组，格式为 {{旧值1, 新值1}, {旧值2, 新值2}, ...}</param>
        ''' <returns>替换后的字符串</returns>
        Public Function ReplaceAll(text As String, replacements As Object) As String Implements IStringCOM.ReplaceAll
            ' Empty text is returned as is.
            If String.IsNullOrEmpty(text) Then Return text
            If replacements Is Nothing Then Return text

            Dim result As String = text

            ' 处理二维数组
            Dim arr As Array = TryCast(replacements, Array)
            ' Only two-dimensional arrays are processed; any other shape, including
            ' one-dimensional arrays, returns the text unchanged.
            If arr IsNot Nothing AndAlso arr.Rank = 2 Then
                ' Rows follow dimension 0 with its own bounds, but columns are read at fixed
                ' indices 0 and 1, so the second dimension must contain both; a VBA column range
                ' of 1 To 2 makes GetValue throw.
                For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                    ' A Nothing old value becomes "", and String.Replace then throws
                    ' ArgumentException for that row.
                    Dim oldValue As String = If(arr.GetValue(i, 0) Is Nothing, "", arr.GetValue(i, 0).ToString())
                    Dim newValue As String = If(arr.GetValue(i, 1) Is Nothing, "", arr.GetValue(i, 1).ToString())
                    ' String.Replace matches ordinally and is case-sensitive, and later rows see
                    ' the output of earlier ones.
                    result = result.Replace(oldValue, newValue)
                Next
            End If

            Return result
        End Function

        ''' <summary> 删除指定范围的文本 </summary>
        Public Function Remove(text As String, startIndex As Integer, Optional count As Integer = -1) As String Implements IStringCOM.Remove
            ' A start outside the text returns it unchanged instead of throwing.
            If String.IsNullOrEmpty(text) OrElse startIndex < 0 OrElse startIndex >= text.Length Then Return text

            If count < 0 Then
                ' A negative count removes everything from startIndex on: Remove("hello", 2) gives
                ' "he".
                Return text.Remove(startIndex)
            Else
                ' The count is clamped to the characters left: Remove("hello", 3, 10) removes 5 -
                ' 3 = 2 characters and gives "hel".
                Return text.Remove(startIndex, Math.Min(count, text.Length - startIndex))
            End If
        End Function

        ''' <summary>
        ''' 在指定位置插入文本
        ''' </summary>
        Public Function Insert(text As String, startIndex As Integer, value As String) As String Implements IStringCOM.Insert
            ' With empty text the value itself is the result, which may be Nothing.
            If String.IsNullOrEmpty(text) Then Return value
            If String.IsNullOrEmpty(value) Then Return text
            ' Out-of-range positions are clamped rather than rejected.
            If startIndex < 0 Then startIndex = 0
            If startIndex > text.Length Then startIndex = text.Length
            ' After clamping, Insert("abc", 99, "x") appends to give "abcx", and a negative start
            ' prepends.
            Return text.Insert(startIndex, value)
        End Function

        ''' <summary> 判断是否符合正则表达式 </summary>
        Public Function RegexIsMatch(text As String, pattern As String,
                                     Optional options As Integer = 0) As Boolean Implements IStringCOM.RegexIsMatch
            ' An empty pattern returns False here, although an empty regex would match any text.
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(pattern) Then Return False
            ' The integer is cast straight to RegexOptions, so flags add up: 1 is IgnoreCase, 2 is
            ' Multiline and 3 is both.
            Dim regexOptions As RegexOptions = CType(options, RegexOptions)
            ' An invalid pattern throws ArgumentException from Regex, unlike MatchesPattern, which
            ' returns False.
            Return Regex.IsMatch(text, pattern, regexOptions)
        End Function

        ''' <summary> 获取第一个匹配的文本 </summary>
        Public Function RegexMatch(text As String, pattern As String,
                                   Optional groupIndex As Integer = 0,
                                   Optional options As Integer = 0) As String Implements IStringCOM.RegexMatch
            ' Empty text or pattern gives "".
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(pattern) Then Return ""
            Dim regexOptions As RegexOptions = CType(options, RegexOptions)
            Dim match As Match = Regex.Match(text, pattern, regexOptions)

            ' No match returns "", the same value as a match on an empty string or an empty group.
            If Not match.Success Then Return ""
            If groupIndex = 0 Then Return match.Value
            ' Valid group numbers are 1 through Groups.Count - 1. Negative or larger numbers give
            ' "", and a group that did not take part in the match also gives "". "(\d+)-(\d+)" on
            ' "10-20" with group 2 gives "20".
            If groupIndex > 0 AndAlso groupIndex <= match.Groups.Count - 1 Then
                Return match.Groups(groupIndex).Value
            End If
            Return ""
        End Function


        ''' <summary>
        ''' Collects the full text of every non-overlapping match, ignoring capture groups, into a
        ''' zero-based string array for COM callers.
        ''' </summary>
        Public Function RegexMatches(text As String, pattern As String,
                                     Optional options As Integer = 0) As Object Implements IStringCOM.RegexMatches
            ' Empty text or pattern yields an empty array rather than an error.
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(pattern) Then
                Return New String(-1) {}
            End If

            Dim regexOptions As RegexOptions = CType(options, RegexOptions)
            Dim matches As MatchCollection = Regex.Matches(text, pattern, regexOptions)

            Dim result As New List(Of String)

            ' Only whole-match values are kept; "\d+" on "a1b22" yields {"1","22"}.
            For Each m As Match In matches
                result.Add(m.Value)
            Next

            ' No matches yields an empty array, since ToArray on an empty list gives length 0.
            Return result.ToArray()
        End Function
        ''' <summary> 按照匹配的文本替换 </summary>
        Public Function RegexReplace(text As String, pattern As String,
                                     replacement As String,
                                     Optional options As Integer = 0) As String Implements IStringCOM.RegexReplace
            ' An empty pattern leaves the text unchanged.
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(pattern) Then Return text

            Dim regexOptions As RegexOptions = CType(options, RegexOptions)
            ' The replacement string supports .NET substitutions such as $1, ${name} and $$ for a
            ' literal dollar sign.
            Return Regex.Replace(text, pattern, replacement, regexOptions)
        End Function

        ''' <summary>
        ''' 使用正则表达式拆分字符串
        ''' </summary>
        ''' <param name="text">要拆分的源字符串</param>
        ''' <param name="pattern">正则表达式模式</param>
        ''' <param name="options">正则表达式选项（可选）</param>
        ''' <returns>拆分后的数组</returns>
        Public Function RegexSplit(text As String, pattern As String,
                                   Optional options As Integer = 0) As Object Implements IStringCOM.RegexSplit
            ' Empty text gives an empty array, matching Split.
            If String.IsNullOrEmpty(text) Then Return New String(-1) {}
            ' An empty pattern returns a one-element array holding the whole text instead of
            ' splitting between characters.
            If String.IsNullOrEmpty(pattern) Then Return New String() {text}

            Dim regexOptions As RegexOptions = CType(options, RegexOptions)
            ' Capture groups in the pattern are included in the result: "a1b2c" split on "\d"
            ' gives {"a","b","c"}, and split on "(\d)" gives {"a","1","b","2","c"}.
            Return Regex.Split(text, pattern, regexOptions)
        End Function

        ''' <summary> 转义正则表达式特殊字符 </summary>
        Public Function RegexEscape(text As String) As String Implements IStringCOM.RegexEscape
            If String.IsNullOrEmpty(text) Then Return ""
            ' Escaping makes a literal usable as a pattern in the other Regex methods: "a.b"
            ' becomes "a\.b", so it no longer matches "axb".
            Return Regex.Escape(text)
        End Function

        ''' <summary>
        ''' 将源字符串转成大写（支持指定区域性）
        ''' </summary>
        ''' <param name="text">想进行大小转换的对象</param>
        ''' <param name="cultureName">区域性名称（如 "zh-CN"、"en-US"），为空则使用当前区域设置</param>
        ''' <returns></returns>
        Public Function ToUpper(text As String, Optional cultureName As String = "") As String Implements IStringCOM.ToUpper
            ' Nothing stays Nothing and "" stays "".
            If String.IsNullOrEmpty(text) Then Return text
            ' 无区域性参数：使用当前区域设置转换
            If String.IsNullOrEmpty(cultureName) Then
                ' Without a culture name the thread's current culture decides special cases, so
                ' the result can differ between machines.
                Return text.ToUpper()
            Else
                ' 指定区域性参数：按特定语言规则转换
                Dim culture As New CultureInfo(cultureName)
                ' The culture is built from the name just above, and an unknown name throws
                ' CultureNotFoundException there. Under "tr-TR", "i" upper-cases to a dotted
                ' capital I.
                Return text.ToUpper(culture)
            End If
        End Function

        ''' <summary>
        ''' 将源字符串转成小写（支持指定区域性）
        ''' </summary>
        ''' <param name="text">想进行大小转换的对象</param>
        ''' <param name="cultureName">区域性名称（如 "zh-CN"、"en-US"），为空则使用当前区域设置</param>
        ''' <returns></returns>
        Public Function ToLower(text As String, Optional cultureName As String = "") As String Implements IStringCOM.ToLower
            ' Nothing stays Nothing and "" stays "".
            If String.IsNullOrEmpty(text) Then Return text

            If String.IsNullOrEmpty(cultureName) Then
                ' The thread's current culture decides special cases.
                Return text.ToLower()
            Else
                Dim culture As New CultureInfo(cultureName)
                ' An unknown culture name throws CultureNotFoundException when the culture is
                ' constructed.
                Return text.ToLower(culture)
            End If
        End Function

        ''' <summary>
        ''' 将源字符串转成标题格式文本（按单词首字母大写，其余小写，支持指定区域性）
        ''' </summary>
        ''' <param name="text">想进行大小转换的对象</param>
        ''' <param name="cultureName">区域性名称（如 "zh-CN"、"en-US"），为空则使用当前区域设置</param>
        ''' <returns></returns>
        Public Function ToTitleCase(text As String, Optional cultureName As String = "") As String Implements IStringCOM.ToTitleCase
            If String.IsNullOrEmpty(text) Then Return text
            ' An unknown culture name throws CultureNotFoundException, and an empty name uses the
            ' current culture.
            Dim culture As CultureInfo = If(String.IsNullOrEmpty(cultureName),
            CultureInfo.CurrentCulture,
            New CultureInfo(cultureName))
            Dim textInfo As TextInfo = culture.TextInfo
            ' The text is lower-cased first because TextInfo.ToTitleCase leaves all-uppercase
            ' words alone; this way "HELLO WORLD" becomes "Hello World". The lower-casing uses the
            ' current culture, not the chosen one.
            Return textInfo.ToTitleCase(text.ToLower())
        End Function

        ''' <summary> 去除多余的空白字符（保留一个空格） </summary>
        Public Function NormalizeWhitespace(text As String) As String Implements IStringCOM.NormalizeWhitespace
            ' Any run of whitespace, including tabs and line breaks, becomes one space and the
            ' ends are trimmed, so "  a\t\n b  " gives "a b". Line breaks are therefore not kept.
            If String.IsNullOrEmpty(text) Then Return text

            ' 将多个连续空白字符替换为单个空格
            Dim result As String = Regex.Replace(text, "\s+", " ")
            ' 去除首尾空格
            Return result.Trim()
        End Function

        ''' <summary> 删除可能存在的语言修饰符 </summary>
        Public Function RemoveDiacritics(text As String) As String Implements IStringCOM.RemoveDiacritics
            ' Nothing stays Nothing and "" stays "".
            If String.IsNullOrEmpty(text) Then Return text

            ' 将文本分解为标准形式
            Dim normalizedString As String = text.Normalize(NormalizationForm.FormD)
            ' FormD has split precomposed letters into a base letter plus combining marks, for
            ' example "é" into "e" and a combining acute accent.
            Dim stringBuilder As New System.Text.StringBuilder()

            ' 过滤掉变音符号
            For Each c As Char In normalizedString
                ' Marks are identified by Unicode category, not by a fixed list of characters.
                Dim unicodeCategory As UnicodeCategory = CharUnicodeInfo.GetUnicodeCategory(c)
                ' 如果不是变音符号，则保留
                If unicodeCategory <> UnicodeCategory.NonSpacingMark Then
                    ' Only NonSpacingMark characters are dropped, so "Café" becomes "Cafe", while
                    ' letters with no canonical decomposition, such as "ø", are kept as they are.
                    stringBuilder.Append(c)
                End If
            Next

            ' 重新组合为标准形式
            Return stringBuilder.ToString().Normalize(NormalizationForm.FormC)
        End Function

        ''' <summary> 反转指定文本顺序 </summary>
        Public Function Reverse(text As String) As String Implements IStringCOM.Reverse
            ' Nothing stays Nothing and "" stays "".
            If String.IsNullOrEmpty(text) Then Return text

            Dim charArray() As Char = text.ToCharArray()
            ' The reversal works on UTF-16 code units one by one, so a character stored as a
            ' surrogate pair, or a letter with a combining mark, comes out in reversed unit order.
            Array.Reverse(charArray)
            Return New String(charArray)
        End Function

        ''' <summary>
        ''' 重复文本指定次数，可使用分隔符连接
        ''' </summary>
        ''' <param name="text">要重复的文本</param>
        ''' <param name="count">重复次数</param>
        ''' <param name="separator">分隔符（可选，默认为空）</param>
        ''' <returns>重复后的字符串</returns>
        Public Function Repeat(text As String, count As Integer,
                               Optional separator As String = "") As String Implements IStringCOM.Repeat
            ' Empty text or a non-positive count gives "", never Nothing.
            If String.IsNullOrEmpty(text) OrElse count <= 0 Then Return ""
            ' A single copy returns the original string without building a new one.
            If count = 1 Then Return text

            ' With no separator the exact final length is known, so the builder is sized once up
            ' front.
            If String.IsNullOrEmpty(separator) Then
                ' 无分隔符：优化使用 StringBuilder
                Dim sb As New StringBuilder(text.Length * count)
                For i As Integer = 1 To count
                    sb.Append(text)
                Next
                Return sb.ToString()
            Else
                ' 有分隔符：手动构建
                Dim sb As New StringBuilder((text.Length + separator.Length) * count)
                ' The separator goes only between copies, never at the ends: Repeat("ab", 3, "-")
                ' gives "ab-ab-ab".
                For i As Integer = 1 To count
                    If i > 1 Then sb.Append(separator)
                    sb.Append(text)
                Next
                Return sb.ToString()
            End If
        End Function


        ''' <summary>
        ''' 对字符串进行URL编码（支持指定编码格式）
        ''' </summary>
        ''' <param name="text">要编码的字符串</param>
        ''' <param name="encodingName">编码名称（可选，默认为UTF-8）</param>
        ''' <returns>URL编码后的字符串</returns>
        Public Function UrlEncode(text As String, Optional encodingName As String = "UTF-8") As String Implements IStringCOM.UrlEncode
            ' Empty input gives "", not Nothing.
            If String.IsNullOrEmpty(text) Then Return ""

            ' 如果未指定编码或指定UTF-8，使用内置方法
            If String.IsNullOrEmpty(encodingName) OrElse encodingName.ToUpper() = "UTF-8" Then
                ' The built-in encoder writes a space as "+" and uses uppercase hex; the manual
                ' path below writes a space as "%20" instead.
                Return System.Net.WebUtility.UrlEncode(text)
            End If

            Try
                ' An unknown encoding name throws here and is caught below, which falls back to
                ' the UTF-8 encoder.
                Dim encoding As Encoding = Encoding.GetEncoding(encodingName)
                Dim bytes() As Byte = encoding.GetBytes(text)

                ' 手动进行URL编码
                Dim result As New System.Text.StringBuilder
                For Each b As Byte In bytes
                    ' Only ASCII letters, digits and the four unreserved marks (the unreserved set
                    ' of the URI standard) are kept; every other byte, including each byte of a
                    ' multi-byte character, is percent-encoded.
                    If (b >= 48 AndAlso b <= 57) OrElse ' 0-9
                   (b >= 65 AndAlso b <= 90) OrElse ' A-Z
                   (b >= 97 AndAlso b <= 122) OrElse ' a-z
                   b = 45 OrElse b = 46 OrElse b = 95 OrElse b = 126 Then ' -._~
                        ' Bytes in the kept set are ASCII, so each maps directly to the character
                        ' with that code.
                        result.Append(ChrW(b))
                    Else
                        ' Each other byte becomes "%" plus two uppercase hex digits, so "a b"
                        ' gives "a%20b".
                        result.Append("%" & b.ToString("X2"))
                    End If
                Next

                Return result.ToString()
            Catch
                ' 编码失败时回退到默认UTF-8
                Return System.Net.WebUtility.UrlEncode(text)
            End Try
        End Function

        ''' <summary>
        ''' 对字符串进行URL解码（支持指定编码格式）
        ''' </summary>
        ''' <param name="text">要解码的字符串</param>
        ''' <param name="encodingName">编码名称（可选，默认为UTF-8）</param>
        ''' <returns>URL解码后的字符串</returns>
        Public Function UrlDecode(text As String, Optional encodingName As String = "UTF-8") As String Implements IStringCOM.UrlDecode
            ' Empty input gives "".
            If String.IsNullOrEmpty(text) Then Return ""

            ' 如果未指定编码或指定UTF-8，使用内置方法
            If String.IsNullOrEmpty(encodingName) OrElse encodingName.ToUpper() = "UTF-8" Then
                ' The built-in decoder also turns "+" into a space.
                Return System.Net.WebUtility.UrlDecode(text)
            End If

            ' 其他字符集：先按 URL 规则分解为字节，再按指定编码解码
            Try
                Dim encoding As Encoding = Encoding.GetEncoding(encodingName)
                ' The text is first turned into bytes with the target encoding; percent escapes
                ' and ASCII letters map to single bytes in ASCII-compatible encodings, so the
                ' escapes survive this step intact.
                Dim raw() As Byte = encoding.GetBytes(text)
                ' UrlDecodeToBytes turns each %XX into its raw byte and "+" into a space, so
                ' multi-byte sequences are reassembled before the decoding below.
                Dim bytes() As Byte = System.Net.WebUtility.UrlDecodeToBytes(raw, 0, raw.Length)

                ' 用指定编码解码
                Return encoding.GetString(bytes)
            Catch
                ' 解码失败时回退到默认UTF-8
                Return System.Net.WebUtility.UrlDecode(text)
            End Try
        End Function

        ''' <summary>
        ''' 对字符串进行HTML编码（将特殊HTML字符转换为HTML实体）
        ''' </summary>
        ''' <param name="text">要编码的字符串</param>
        ''' <returns>HTML编码后的字符串</returns>
        Public Function HtmlEncode(text As String) As String Implements IStringCOM.HtmlEncode
            ' Empty input gives "". WebUtility turns characters such as <, >, &, and quotes into
            ' entities, so "<b>" becomes "&lt;b&gt;".
            If String.IsNullOrEmpty(text) Then Return ""
            Return System.Net.WebUtility.HtmlEncode(text)
        End Function

        ''' <summary>
        ''' 对字符串进行HTML解码（将HTML实体转换回原始字符）
        ''' </summary>
        ''' <param name="text">要解码的字符串</param>
        ''' <returns>HTML解码后的字符串</returns>
        Public Function HtmlDecode(text As String) As String Implements IStringCOM.HtmlDecode
            If String.IsNullOrEmpty(text) Then Return ""
            ' Named and numeric entities are turned back into characters; unknown entities are
            ' left as written.
            Return System.Net.WebUtility.HtmlDecode(text)
        End Function

        ''' <summary>
        ''' 对字符串进行Base64编码（支持指定编码格式）
        ''' </summary>
        ''' <param name="text">要编码的字符串</param>
        ''' <param name="encodingName">编码名称（可选，默认为UTF-8）</param>
        ''' <returns>Base64编码后的字符串</returns>
        Public Function Base64Encode(text As String, Optional encodingName As String = "UTF-8") As String Implements IStringCOM.Base64Encode
            ' Empty input gives "" rather than the encoding of an empty string.
            If String.IsNullOrEmpty(text) Then Return ""

            ' An unknown encoding name throws from GetEncoding here, since this method has no
            ' handler, unlike Base64Decode.
            Dim encoding As Encoding = If(String.IsNullOrEmpty(encodingName),
                                          Encoding.UTF8,
                                          Encoding.GetEncoding(encodingName))
            Dim bytes() As Byte = encoding.GetBytes(text)
            ' With UTF-8, "abc" becomes the bytes of its three letters and encodes to "YWJj". The
            ' same text under another encoding can give different output.
            Return Convert.ToBase64String(bytes)
        End Function

        ''' <summary>
        ''' 对字符串进行Base64解码（支持指定编码格式）
        ''' </summary>
        ''' <param name="text">要解码的字符串</param>
        ''' <param name="encodingName">编码名称（可选，默认为UTF-8）</param>
        ''' <returns>Base64解码后的字符串</returns>
        Public Function Base64Decode(text As String, Optional encodingName As String = "UTF-8") As String Implements IStringCOM.Base64Decode
            ' Empty input gives "".
            If String.IsNullOrEmpty(text) Then Return ""

            ' Malformed Base64 and unknown encoding names both end in the handler and return "",
            ' so "" can mean either failure or empty input.
            Try
                Dim encoding As Encoding = If(String.IsNullOrEmpty(encodingName),
                                              Encoding.UTF8,
                                              Encoding.GetEncoding(encodingName))
                Dim bytes() As Byte = Convert.FromBase64String(text)
                ' The bytes must be decoded with the same encoding used by Base64Encode, or
                ' non-ASCII text comes back altered.
                Return encoding.GetString(bytes)
            Catch
                Return ""
            End Try
        End Function

        ''' <summary> 内部方法：计算哈希值 </summary>
        Private Function ComputeHash(text As String, algorithm As HashAlgorithm) As String
            ' Empty text returns "" instead of the digest of an empty input, so MD5Hash("") is "".
            If String.IsNullOrEmpty(text) OrElse algorithm Is Nothing Then Return ""

            ' Text is always hashed as UTF-8, whatever encoding other methods in this class were
            ' given, so digests of non-ASCII text match other UTF-8 tools.
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(text)
            Dim hashBytes() As Byte = algorithm.ComputeHash(bytes)

            Dim sb As New StringBuilder()
            For Each b As Byte In hashBytes
                ' Each byte becomes two lowercase hex digits, so MD5 gives 32 characters, SHA1
                ' gives 40 and SHA256 gives 64.
                sb.Append(b.ToString("x2"))
            Next

            Return sb.ToString()
        End Function

        ''' <summary> 生成MD5哈希值 </summary>
        Public Function MD5Hash(text As String) As String Implements IStringCOM.MD5Hash
            ' A new algorithm instance is created per call and disposed by Using after ComputeHash
            ' returns, so no hash state is shared between calls.
            Using md5 As MD5 = System.Security.Cryptography.MD5.Create()
                Return ComputeHash(text, md5)
            End Using
        End Function

        ''' <summary> 生成SHA1哈希值 </summary>
        Public Function SHA1Hash(text As String) As String Implements IStringCOM.SHA1Hash
            ' Same pattern as MD5Hash: a new instance per call, disposed after the digest is read.
            Using sha1 As SHA1 = System.Security.Cryptography.SHA1.Create()
                Return ComputeHash(text, sha1)
            End Using
        End Function

        ''' <summary> 生成SHA256哈希值 </summary>
        Public Function SHA256Hash(text As String) As String Implements IStringCOM.SHA256Hash
            ' Same pattern as MD5Hash: a new instance per call, disposed after the digest is read.
            Using sha256 As SHA256 = System.Security.Cryptography.SHA256.Create()
                Return ComputeHash(text, sha256)
            End Using
        End Function

        ''' <summary> 获取文件的名称 </summary>
        Public Function GetFileName(path As String) As String Implements IStringCOM.GetFileName
            ' Empty input gives "" instead of reaching Path.
            If String.IsNullOrEmpty(path) Then Return ""
            ' "C:\dir\a.txt" gives "a.txt", and a path ending in a separator gives "".
            Return System.IO.Path.GetFileName(path)
        End Function

        ''' <summary> 获取文件的名称（不包含扩展名） </summary>
        Public Function GetFileNameWithoutExtension(path As String) As String Implements IStringCOM.GetFileNameWithoutExtension
            If String.IsNullOrEmpty(path) Then Return ""
            ' Only the last extension is removed: "archive.tar.gz" gives "archive.tar".
            Return System.IO.Path.GetFileNameWithoutExtension(path)
        End Function

        ''' <summary> 获取文件的扩展名 </summary>
        Public Function GetExtension(path As String) As String Implements IStringCOM.GetExtension
            If String.IsNullOrEmpty(path) Then Return ""
            ' The result keeps the leading dot, as in ".txt", and is "" when there is no
            ' extension.
            Return System.IO.Path.GetExtension(path)
        End Function

        ''' <summary> 获取文件所在的目录 </summary>
        Public Function GetDirectoryName(path As String) As String Implements IStringCOM.GetDirectoryName
            If String.IsNullOrEmpty(path) Then Return ""
            ' Path.GetDirectoryName returns Nothing for a root such as "C:\", so callers may
            ' receive Nothing even though empty input gives "".
            Return System.IO.Path.GetDirectoryName(path)
        End Function

        ''' <summary> 获取文件的完整路径 </summary>
        Public Function GetFullPath(path As String) As String Implements IStringCOM.GetFullPath
            If String.IsNullOrEmpty(path) Then Return ""
            ' Relative paths are resolved against the process's current directory; the file does
            ' not need to exist.
            Return System.IO.Path.GetFullPath(path)
        End Function

        ''' <summary> 拼接两个路径 </summary>
        Public Function CombinePath(path1 As String, path2 As String) As String Implements IStringCOM.CombinePath
            ' If either part is empty, the other is returned as it is, Nothing included.
            If String.IsNullOrEmpty(path1) Then Return path2
            If String.IsNullOrEmpty(path2) Then Return path1
            ' Path.Combine discards path1 when path2 is rooted, so CombinePath("C:\a", "D:\b")
            ' gives "D:\b".
            Return System.IO.Path.Combine(path1, path2)
        End Function

        ''' <summary> 将文件的扩展名更换为指定的扩展名 </summary>
        Public Function ChangeExtension(path As String, extension As String) As String Implements IStringCOM.ChangeExtension
            If String.IsNullOrEmpty(path) Then Return ""
            ' ChangeExtension("a.txt", "csv") gives "a.csv", and a Nothing extension removes the
            ' extension along with its dot.
            Return System.IO.Path.ChangeExtension(path, extension)
        End Function

        ''' <summary> 检查文件是否有扩展名 </summary>
        Public Function PathHasExtension(path As String) As Boolean Implements IStringCOM.PathHasExtension
            If String.IsNullOrEmpty(path) Then Return False
            ' A name ending in a bare dot, such as "file.", has no extension.
            Return System.IO.Path.HasExtension(path)
        End Function

        ''' <summary> 检查路径是否包含根目录 </summary>
        Public Function IsPathRooted(path As String) As Boolean Implements IStringCOM.IsPathRooted
            If String.IsNullOrEmpty(path) Then Return False
            ' A path starting with a separator, such as "\dir", counts as rooted even without a
            ' drive letter.
            Return System.IO.Path.IsPathRooted(path)
        End Function

        ''' <summary>
        ''' 按指定格式格式化数字
        ''' </summary>
        ''' <param name="value">要格式化的数字</param>
        ''' <param name="decimalPlaces">保留的小数位数（可选，默认为2）</param>
        ''' <param name="cultureName">区域性名称（可选，默认为当前区域性）</param>
        ''' <returns>格式化后的数字字符串</returns>
        Public Function FormatNumber(value As Double,
                                    Optional decimalPlaces As Integer = 2,
                                    Optional cultureName As String = "") As String Implements IStringCOM.FormatNumber
            ' An unknown culture name throws CultureNotFoundException, and an empty name uses the
            ' current culture.
            Dim culture As CultureInfo = If(String.IsNullOrEmpty(cultureName),
                                            CultureInfo.CurrentCulture,
                                            New CultureInfo(cultureName))
            ' The "N" format rounds and adds group separators: 1234.567 with 2 places under
            ' "en-US" gives "1,234.57", while cultures with a comma decimal separator swap the
            ' marks.
            Return value.ToString("N" & decimalPlaces.ToString(), culture)
        End Function


        ''' <summary>
        ''' 按指定格式格式化日期
        ''' </summary>
        ''' <param name="dateValue">要格式化的日期</param>
        ''' <param name="format">格式字符串（可选，默认为标准日期格式）</param>
        ''' <param name="cultureName">区域性名称（可选，默认为当前区域性）</param>
        ''' <returns>格式化后的日期字符串</returns>
        Public Function FormatDate(dateValue As Date,
                                   Optional format As String = "yyyy-MM-dd",
                                   Optional cultureName As String = "") As String Implements IStringCOM.FormatDate
            ' An unknown culture name throws CultureNotFoundException.
            Dim culture As CultureInfo = If(String.IsNullOrEmpty(cultureName),
                                            CultureInfo.CurrentCulture,
                                            New CultureInfo(cultureName))
            ' Passing "" as format falls back to the general "G" pattern. In custom formats, "/"
            ' and ":" are replaced by the culture's separators, and month and day names come from
            ' the culture.
            Return dateValue.ToString(format, culture)
        End Function

        ''' <summary>
        ''' 解析日期字符串为 DateTime（支持格式提示）
        ''' </summary>
        ''' <param name="text">要解析的日期字符串</param>
        ''' <param name="format">格式字符串（可选，空值时自动识别）</param>
        ''' <param name="cultureName">区域性名称（可选，默认为当前区域性）</param>
        ''' <returns>解析后的 DateTime，失败返回 DateTime.MinValue</returns>
        Public Function ParseDate(text As String,
                                 Optional format As String = "",
                                 Optional cultureName As String = "") As Date Implements IStringCOM.ParseDate
            ' Date.MinValue is the failure value, so a caller cannot tell a genuine minimum date
            ' from a failed parse.
            If String.IsNullOrEmpty(text) Then Return Date.MinValue

            ' An unknown culture name throws instead of returning the failure value.
            Dim culture As CultureInfo = If(String.IsNullOrEmpty(cultureName),
                                            CultureInfo.CurrentCulture,
                                            New CultureInfo(cultureName))

            ' 如果没有指定格式，使用自动解析
            If String.IsNullOrEmpty(format) Then
                Dim result As DateTime
                ' Without a format, any pattern the culture accepts is tried, so day and month
                ' order follows the culture.
                If DateTime.TryParse(text, culture, DateTimeStyles.None, result) Then
                    Return result
                End If
            Else
                ' 使用指定格式进行精确解析
                Dim result As DateTime
                ' Exact parsing requires the whole text to match the format, with no extra
                ' whitespace allowed under DateTimeStyles.None.
                If DateTime.TryParseExact(text, format, culture, DateTimeStyles.None, result) Then
                    Return result
                End If
            End If

            ' Both parse paths fall through to this line on failure.
            Return Date.MinValue
        End Function

        ''' <summary> 解析文本是否为数字 </summary>
        Public Function IsNumeric(text As String) As Boolean Implements IStringCOM.IsNumeric
            If String.IsNullOrEmpty(text) Then Return False
            Dim result As Double
            ' Invariant culture with NumberStyles.Any accepts surrounding spaces, signs,
            ' parentheses, exponents and "," as a group separator, so "1,000" and "(5)" are
            ' numeric, while "1,5" is read as fifteen rather than one and a half.
            Return Double.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, result)
        End Function

        ''' <summary> 解析文本是否为日期 </summary>
        Public Function IsDate(text As String) As Boolean Implements IStringCOM.IsDate
            If String.IsNullOrEmpty(text) Then Return False
            Dim result As DateTime
            ' Dates are parsed with the current culture, unlike IsNumeric, so the same text can
            ' pass on one machine and fail on another.
            Return DateTime.TryParse(text, result)
        End Function

        ''' <summary>
        ''' 判断是否为单值（支持标量、日期，或可选的分隔符多值字符串）
        ''' </summary>
        ''' <param name="args">要判断的值</param>
        ''' <param name="treatDelimitedAsMulti">为 True 时，包含逗号/竖线分隔的字符串判为非单值</param>
        ''' <returns>单值返回 True，否则返回 False</returns>
        Public Function IsSingleValue(args As Object,
                                      Optional treatDelimitedAsMulti As Boolean = False) As Boolean Implements IStringCOM.IsSingleValue
            ' Nothing is never a single value.
            If args Is Nothing Then Return False
            ' A String is a single value unless the flag is set and the text holds a delimiter. An
            ' empty string therefore counts as single.
            If TypeOf args Is String Then
                If treatDelimitedAsMulti Then
                    Dim s As String = CType(args, String)
                    ' ASCII and full-width commas and vertical bars all count as delimiters, so
                    ' "a|b" is not single when the flag is set.
                    If s.Contains(",") OrElse s.Contains("，") OrElse s.Contains("|") OrElse s.Contains("｜") Then
                        Return False
                    End If
                End If
                Return True
            End If
            ' Any value type, such as a number, Date or Boolean, is single; arrays and other
            ' reference objects are not.
            Return TypeOf args Is ValueType
        End Function

        ''' <summary>
        ''' 尝试将字符串转换为 Double
        ''' </summary>
        ''' <param name="text">要解析的字符串</param>
        ''' <param name="result">解析结果（引用参数）</param>
        ''' <returns>解析成功返回 True，失败返回 False</returns>
        Public Function TryParseDouble(text As String, ByRef result As Double) As Boolean Implements IStringCOM.TryParseDouble
            If String.IsNullOrEmpty(text) Then
                ' The ByRef result is reset to 0 so a COM caller never keeps a stale value after
                ' failure.
                result = 0
                Return False
            End If

            ' Uses invariant culture and NumberStyles.Any, like IsNumeric, so "." is always the
            ' decimal mark. On failure TryParse itself sets result to 0.
            Return Double.TryParse(text,
                                System.Globalization.NumberStyles.Any,
                                System.Globalization.CultureInfo.InvariantCulture,
                                result)
        End Function

        ''' <summary>
        ''' 尝试将字符串转换为 Integer
        ''' </summary>
        ''' <param name="text">要解析的字符串</param>
        ''' <param name="result">解析结果（引用参数）</param>
        ''' <returns>解析成功返回 True，失败返回 False</returns>
        Public Function TryParseInt(text As String, ByRef result As Integer) As Boolean Implements IStringCOM.TryParseInt
            If String.IsNullOrEmpty(text) Then
                result = 0
                Return False
            End If

            ' This overload uses the current culture and integer-only styles, so "1,000" and "1.5"
            ' fail here even though TryParseDouble accepts them.
            Return Integer.TryParse(text, result)
        End Function

        ''' <summary>
        ''' 获取文本中的单词数（按正则 \w+ 匹配）
        ''' </summary>
        ''' <param name="text">要统计的文本</param>
        ''' <returns>单词数</returns>
        Public Function WordCount(text As String) As Integer Implements IStringCOM.WordCount
            ' Whitespace-only text counts as no words.
            If String.IsNullOrWhiteSpace(text) Then Return 0

            ' 统计单词：按空格、标点分隔
            Dim englishWordCount As Integer = 0
            ' \w covers letters, digits and underscore in any script, so "foo_bar 42" counts 2,
            ' "it's" counts 2, and a CJK run without spaces counts as 1.
            Dim matches As System.Text.RegularExpressions.MatchCollection =
                Regex.Matches(text, "\b\w+\b")
            englishWordCount = matches.Count

            Return englishWordCount
        End Function

        ''' <summary>
        ''' 计算文本中的行数
        ''' </summary>
        ''' <param name="text">要统计的文本</param>
        ''' <returns>行数</returns>
        Public Function LineCount(text As String) As Integer Implements IStringCOM.LineCount
            ' Empty text has zero lines, although splitting it would give one element.
            If String.IsNullOrEmpty(text) Then Return 0

            ' 处理不同的换行符：\r\n（Windows）、\r（Mac旧版）、\n（Unix）
            Dim lines() As String = text.Split(
                {vbCrLf, vbCr, vbLf},
                StringSplitOptions.None)

            ' The split above lists vbCrLf first, so a CR-LF pair counts as one break. "a\r\nb"
            ' gives 2, and "a\nb\n" gives 3 because the trailing break leaves an empty last piece.
            Return lines.Length
        End Function

        ''' <summary>
        ''' 计算子串在文本中出现的次数
        ''' </summary>
        ''' <param name="text">要搜索的文本</param>
        ''' <param name="substring">要查找的子串</param>
        ''' <param name="comparisonType">比较类型（可选，默认为0：区分大小写；1：忽略大小写）</param>
        ''' <returns>子串出现的次数</returns>
        Public Function CountSubstring(text As String,
                           substring As String,
                           Optional comparisonType As Integer = 0) As Integer Implements IStringCOM.CountSubstring
            ' An empty text or substring counts 0 occurrences.
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(substring) Then Return 0

            ' Only 1 ignores case; every other value, 0 included, means Ordinal. This differs from
            ' the other methods, which cast the integer to StringComparison.
            Dim comparison As StringComparison =
                If(comparisonType = 1, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)

            Dim count As Integer = 0
            Dim startIndex As Integer = 0

            ' Matching resumes after each occurrence, so matches never overlap: "aaaa" with "aa"
            ' counts 2, at positions 0 and 2.
            Do
                startIndex = text.IndexOf(substring, startIndex, comparison)
                If startIndex < 0 Then Exit Do
                count += 1
                startIndex += substring.Length
            Loop

            Return count
        End Function

        ''' <summary>
        ''' 获取文本中的所有单词（按正则 \w+ 匹配）
        ''' </summary>
        ''' <param name="text">源字符串</param>
        ''' <returns>包含所有单词的数组</returns>
        Public Function GetWords(text As String) As Object Implements IStringCOM.GetWords
            ' Whitespace-only text gives an empty array.
            If String.IsNullOrWhiteSpace(text) Then Return New String(-1) {}

            ' 提取单词
            Dim matches As System.Text.RegularExpressions.MatchCollection =
                Regex.Matches(text, "\b\w+\b")

            Dim resultList As New List(Of String)
            For Each match As System.Text.RegularExpressions.Match In matches
                resultList.Add(match.Value)
            Next

            ' Uses the same pattern as WordCount, so the array length equals WordCount for the
            ' same text.
            Return resultList.ToArray()
        End Function

        ''' <summary>
        ''' 按行分割文本，返回一个包含每行内容的数组
        ''' </summary>
        ''' <param name="text">源字符串</param>
        ''' <param name="removeEmpty">是否移除空行（默认为False，保留空行）</param>
        ''' <returns>包含每行内容的数组</returns>
        Public Function GetLines(text As String, Optional removeEmpty As Boolean = False) As Object Implements IStringCOM.GetLines
            ' Empty text gives an empty array, not one empty line.
            If String.IsNullOrEmpty(text) Then Return New String(-1) {}

            ' 处理不同的换行符：\r\n（Windows）、\r（Mac旧版）、\n（Unix）
            Dim options As StringSplitOptions =
                If(removeEmpty, StringSplitOptions.RemoveEmptyEntries, StringSplitOptions.None)

            ' Uses the same separators as LineCount, so with removeEmpty False the array length
            ' equals LineCount. RemoveEmptyEntries drops only zero-length lines; lines of spaces
            ' are kept.
            Return text.Split(
                {vbCrLf, vbCr, vbLf},
                options)
        End Function

        ''' <summary>
        ''' 计算两个字符串之间的Levenshtein距离
        ''' </summary>
        ''' <param name="text1">第一个字符串</param>
        ''' <param name="text2">第二个字符串</param>
        ''' <returns>将text1转换为text2所需的最小编辑次数</returns>
        Public Function DistanceLevenshtein(text1 As String, text2 As String) As Integer Implements IStringCOM.DistanceLevenshtein
            ' 边界检查
            If String.IsNullOrEmpty(text1) Then Return If(String.IsNullOrEmpty(text2), 0, text2.Length)
            ' Either side empty makes the distance the other side's length, since every character
            ' must be inserted.
            If String.IsNullOrEmpty(text2) Then Return text1.Length

            ' The table declared next uses VB's inclusive bounds, so it has (len1 + 1) by (len2 +
            ' 1) cells; cell (i, j) holds the distance between the first i characters of text1 and
            ' the first j of text2.
            Dim len1 As Integer = text1.Length
            Dim len2 As Integer = text2.Length

            ' 创建DP表
            Dim dp(len1, len2) As Integer

            ' 初始化第一行和第一列
            For i As Integer = 0 To len1
                ' Turning i characters into nothing takes i deletions.
                dp(i, 0) = i
            Next

            For j As Integer = 0 To len2
                ' Building j characters from nothing takes j insertions.
                dp(0, j) = j
            Next

            ' 填充DP表
            For i As Integer = 1 To len1
                ' Rows are filled in order so each cell's upper, left and diagonal neighbours are
                ' already final. Characters are compared exactly, so case differences cost 1.
                For j As Integer = 1 To len2
                    ' 字符相同时成本为0，不同时为1
                    Dim cost As Integer = If(text1(i - 1) = text2(j - 1), 0, 1)

                    ' Each cell takes the cheapest of deleting, inserting or substituting;
                    ' "kitten" and "sitting" end with 3 in the last cell.
                    dp(i, j) = Math.Min(
                        Math.Min(dp(i - 1, j) + 1,      ' 删除
                                 dp(i, j - 1) + 1),     ' 插入
                        dp(i - 1, j - 1) + cost)        ' 替换
                Next
            Next

            ' The bottom-right cell covers both whole strings.
            Return dp(len1, len2)
        End Function

        ''' <summary>
        ''' 计算两个字符串之间的相似度（Levenshtein距离标准化为0-1之间的值）
        ''' </summary>
        ''' <param name="text1">第一个字符串</param>
        ''' <param name="text2">第二个字符串</param>
        ''' <returns>相似度，值范围0-1，1表示完全相同</returns>
        Public Function Similarity(text1 As String, text2 As String) As Double Implements IStringCOM.Similarity
            ' Two empty inputs are identical.
            If String.IsNullOrEmpty(text1) AndAlso String.IsNullOrEmpty(text2) Then Return 1.0
            ' One empty side shares nothing with the other, so the result is 0.
            If String.IsNullOrEmpty(text1) OrElse String.IsNullOrEmpty(text2) Then Return 0.0

            ' The distance comes from DistanceLevenshtein, so the same exact, case-sensitive
            ' character comparison applies.
            Dim distance As Integer = DistanceLevenshtein(text1, text2)
            ' The distance can never exceed the longer length, so the ratio stays between 0 and 1.
            Dim maxLength As Integer = Math.Max(text1.Length, text2.Length)

            If maxLength = 0 Then Return 1.0

            ' "kitten" and "sitting" have distance 3 and longer length 7, giving 1 - 3/7, about
            ' 0.571.
            Return 1.0 - (CDbl(distance) / maxLength)
        End Function

        ''' <summary>
        ''' 使用模板格式化字符串，支持变量替换
        ''' </summary>
        ''' <param name="template">模板字符串，使用{key}表示变量</param>
        ''' <param name="values">包含变量值的二维数组，每行包含一个变量名和对应的值</param>
        ''' <returns>格式化后的字符串</returns>
        Public Function FormatTemplate(template As String, values As Object) As String Implements IStringCOM.FormatTemplate
            ' An empty template gives "" even when values are supplied.
            If String.IsNullOrEmpty(template) Then Return ""
            ' Missing values return the template with its placeholders unreplaced.
            If values Is Nothing Then Return template

            Dim result As String = template

            ' 处理二维数组
            Dim arr As Array = TryCast(values, Array)
            ' Only two-dimensional arrays are processed; any other shape leaves the template
            ' unchanged.
            If arr IsNot Nothing AndAlso arr.Rank = 2 Then
                ' Rows follow dimension 0's bounds, while the name and value columns are read at
                ' fixed indices 0 and 1, so the second dimension must contain both.
                For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                    Dim varName As String = If(arr.GetValue(i, 0) Is Nothing, "", arr.GetValue(i, 0).ToString())
                    Dim varValue As String = If(arr.GetValue(i, 1) Is Nothing, "", arr.GetValue(i, 1).ToString())

                    ' An empty name is skipped so a literal "{}" in the template is not replaced.
                    If Not String.IsNullOrEmpty(varName) Then
                        ' Placeholders match ordinally and case-sensitively, and every occurrence
                        ' is replaced. Rows run in order, so a value that contains "{x}" can be
                        ' replaced by a later row. "Hello {who}" with {{"who","World"}} gives
                        ' "Hello World".
                        result = result.Replace("{" & varName & "}", varValue)
                    End If
                Next
            End If

            Return result
        End Function

        ''' <summary>
        ''' 将字符串按字符数平均分割，返回一个包含各段的数组
        ''' </summary>
        ''' <param name="text">源字符串</param>
        ''' <param name="charsPerSegment">每段的字符数，默认为1</param>
        ''' <returns>包含分割后各段的数组</returns>
        Public Function SplitByLength(text As String, Optional charsPerSegment As Integer = 1) As Object Implements IStringCOM.SplitByLength
            ' Empty text gives an empty array.
            If String.IsNullOrEmpty(text) Then Return New String(-1) {}
            ' A segment size below 1 is raised to 1, so each character becomes its own segment.
            If charsPerSegment < 1 Then charsPerSegment = 1

            Dim textLength As Integer = text.Length
            ' Integer ceiling division: 10 characters in segments of 3 gives (10 + 2) \ 3 = 4
            ' segments.
            Dim segmentCount As Integer = (textLength + charsPerSegment - 1) \ charsPerSegment

            ' VB sizes the array by its upper bound, so segmentCount - 1 yields exactly
            ' segmentCount slots.
            Dim result(segmentCount - 1) As String

            For i As Integer = 0 To segmentCount - 1
                Dim startIdx As Integer = i * charsPerSegment
                ' Only the last segment can be shorter: in the example above, i = 3 starts at 9
                ' and takes Min(3, 1) = 1 character.
                Dim length As Integer = Math.Min(charsPerSegment, textLength - startIdx)
                result(i) = text.Substring(startIdx, length)
            Next

            ' The array is returned boxed for COM, zero-based like the other array results.
            Return result
        End Function

    End Class
End Namespace
