' Helpers of the ArrayCOM class that move tabular data between two-dimensional arrays, jagged
' arrays, ListCOM rows, JSON text and DictionaryCOM. FillRange copies a source into a rectangle of
' an existing target array. Convert2DToJson turns a grid into a JSON array of row objects: it
' takes titles from the first row or from the titles argument, maps each title to a server field
' name through keyMapping or the FieldMapping alias table, and can add name and English columns
' through CustomsParameterConverter. ConvertJaggedArrayToJson reshapes its input with
' ConvertJaggedArrayTo2D and then calls Convert2DToJson. ToDictFromAdjacent reads label/value
' pairs, and ResolveColumnRef turns a number, a column letter or a header title into a column
' number.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Text
Imports System.Net.Sockets
Imports System.IO.Ports
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports VelreDex.ListCOM

Namespace ArrayCOM

    Partial Public Class ArrayCOM
        Implements IArrayCOM


        '==================== 私有方法 ====================
        Private Function FillRange(target As Array, rowStart As Integer, rowEnd As Integer,
            colStart As Integer, colEnd As Integer, sourceArray As Object) As Array
            ' Writes into target in place and returns the same array; rowStart..rowEnd and
            ' colStart..colEnd are inclusive target indexes. The copy is clipped to the smaller of
            ' the two shapes, so extra source cells are dropped and uncovered target cells keep
            ' their values. Example: a target range of rows 2..4 and columns 1..2, with a 5x1
            ' source, copies only 3 rows and 1 column.
            Dim targetRows As Integer = rowEnd - rowStart + 1
            Dim targetCols As Integer = colEnd - colStart + 1

            ' 优先处理标准 System.Array
            Dim arr As Array = TryCast(sourceArray, Array)
            ' Arrays of any other rank are not handled here; they fall through to the ListCOM test
            ' and end in the ArgumentException.
            If arr IsNot Nothing Then
                ' ===== 二维数组 =====
                If arr.Rank = 2 Then
                    ' Source cells are read relative to the source's own lower bounds, so both
                    ' 0-based and 1-based arrays line up with rowStart/colStart.
                    Dim sLowerRow As Integer = arr.GetLowerBound(0)
                    Dim sLowerCol As Integer = arr.GetLowerBound(1)
                    Dim sRows As Integer = arr.GetLength(0)
                    Dim sCols As Integer = arr.GetLength(1)
                    Dim fillRows As Integer = Math.Min(targetRows, sRows)
                    Dim fillCols As Integer = Math.Min(targetCols, sCols)

                    For dr As Integer = 0 To fillRows - 1
                        For dc As Integer = 0 To fillCols - 1
                            target.SetValue(arr.GetValue(sLowerRow + dr, sLowerCol + dc),
                                            rowStart + dr, colStart + dc)
                        Next
                    Next
                    Return target
                End If

                ' ===== 一维数组：按列铺到首行 =====
                If arr.Rank = 1 Then
                    ' A one-dimensional source fills only the first target row, left to right; the
                    ' other target rows are left untouched.
                    Dim sLower As Integer = arr.GetLowerBound(0)
                    Dim sCount As Integer = arr.GetLength(0)
                    Dim fillCols As Integer = Math.Min(targetCols, sCount)
                    For dc As Integer = 0 To fillCols - 1
                        target.SetValue(arr.GetValue(sLower + dc), rowStart, colStart + dc)
                    Next
                    Return target
                End If
            End If

            ' ===== ListCOM（老兼容：本 COM 库自己的容器类型）=====
            If TypeOf sourceArray Is ListCOM.ListCOM Then
                Dim src As ListCOM.ListCOM = DirectCast(sourceArray, ListCOM.ListCOM)
                ' Each ListCOM item is one row, indexed from 0. An item that is a 1-D array or a
                ' nested ListCOM fills that row; any other item leaves the row unchanged.
                Dim fillRows As Integer = Math.Min(targetRows, src.Count)
                For dr As Integer = 0 To fillRows - 1
                    Dim rowObj As Object = src(dr)
                    Dim rowArr As Array = TryCast(rowObj, Array)
                    If rowArr IsNot Nothing AndAlso rowArr.Rank = 1 Then
                        Dim sLower As Integer = rowArr.GetLowerBound(0)
                        Dim fillCols As Integer = Math.Min(targetCols, rowArr.GetLength(0))
                        For dc As Integer = 0 To fillCols - 1
                            target.SetValue(rowArr.GetValue(sLower + dc), rowStart + dr, colStart + dc)
                        Next
                    ElseIf TypeOf rowObj Is ListCOM.ListCOM Then
                        Dim strow As ListCOM.ListCOM = DirectCast(rowObj, ListCOM.ListCOM)
                        Dim fillCols As Integer = Math.Min(targetCols, strow.Count)
                        For dc As Integer = 0 To fillCols - 1
                            target.SetValue(strow(dc), rowStart + dr, colStart + dc)
                        Next
                    End If
                Next
                Return target
            End If

            ' 不支持的类型
            Throw New ArgumentException("sourceArray 不支持的类型，需为二维数组/一维数组/ListCOM")
        End Function

        '==================== 二维数组转 JSON ====================
        ''' <summary>
        ''' 把上传的二维数组按字段映射规则转成 JSON 数组（每行一个 JObject）。
        ''' extend=True 且使用主映射表时，同时输出扩展列（名称 / 英文）。
        ''' 参数校验失败或出错时返回空数组 "[]"（本方法不抛异常给调用方）。
        ''' </summary>
        Public Function Convert2DToJson(data As Object, Optional section As FieldMapping.DataSection = FieldMapping.DataSection.Domestic, Optional titles As Object = Nothing, Optional keyMapping As Object = Nothing, Optional isImport As Boolean = True, Optional extend As Boolean = True) As String Implements IArrayCOM.Convert2DToJson
            ' Every failure path returns "[]" instead of throwing. This includes a titles list
            ' shorter than the column count, because indexing titleArr past its end is caught by
            ' the outer Catch. Every output value is written as a string, and a null cell becomes
            ' "".
            Try
                ' ========== 1. 参数校验 ==========
                If data Is Nothing Then Return "[]"

                ' 尽量把任何二维数组（含 Variant 包装）归一到 Object(,)
                Dim src2D As Object(,) = Nothing
                ' Anything other than a 2-D array, such as a 1-D array or a scalar, produces "[]".
                If TypeOf data Is Object(,) Then
                    src2D = DirectCast(data, Object(,))
                ElseIf TypeOf data Is Array Then
                    ' 通用：按原下界复制为 Object 二维数组（经 Variant 传过来可能是任意基址）
                    Dim srcArr As Array = DirectCast(data, Array)
                    If srcArr.Rank <> 2 Then Return "[]"
                    Dim lr As Integer = srcArr.GetLowerBound(0)
                    Dim ur As Integer = srcArr.GetUpperBound(0)
                    Dim lc As Integer = srcArr.GetLowerBound(1)
                    Dim uc As Integer = srcArr.GetUpperBound(1)
                    ' The copy keeps the original lower bounds, so row and column indexes used
                    ' later are the same as in the caller's array.
                    Dim tmp As Array = Array.CreateInstance(GetType(Object), New Integer() {ur - lr + 1, uc - lc + 1}, New Integer() {lr, lc})
                    For r As Integer = lr To ur
                        For cI As Integer = lc To uc
                            tmp.SetValue(srcArr.GetValue(r, cI), r, cI)
                        Next
                    Next
                    '强制转，后续操作下标一致
                    src2D = DirectCast(tmp, Object(,))
                Else
                    Return "[]"
                End If

                ' From here on all indexing is relative to the actual bounds, so a 1-based Variant
                ' array and a 0-based .NET array give the same JSON.
                Dim startRow As Integer = src2D.GetLowerBound(0)
                Dim endRow As Integer = src2D.GetUpperBound(0)
                Dim startCol As Integer = src2D.GetLowerBound(1)
                Dim endCol As Integer = src2D.GetUpperBound(1)
                Dim colCount As Integer = endCol - startCol + 1
                If colCount <= 0 Then Return "[]"

                ' ========== 2. 解析标题行 ==========
                Dim titleArr As String() = Nothing
                Dim dataStartRow As Integer = startRow
                ' Without titles, the first row is the header and data starts on the next row.
                ' With titles, every row, including the first, is data.
                If titles Is Nothing Then
                    ReDim titleArr(colCount - 1)
                    For ci As Integer = 0 To colCount - 1
                        titleArr(ci) = (If(src2D(startRow, startCol + ci)?.ToString(), "")).Trim()
                    Next
                    dataStartRow = startRow + 1
                Else
                    ' Titles longer than colCount are ignored beyond colCount. A titles value of
                    ' an unsupported type makes ParseTitles return Nothing, which gives "[]".
                    titleArr = ParseTitles(titles, colCount)
                    If titleArr Is Nothing Then Return "[]"
                    dataStartRow = startRow
                End If

                ' Example: a one-row grid with no titles has only a header, so dataStartRow =
                ' startRow + 1 > endRow and the result is "[]".
                If dataStartRow > endRow Then Return "[]"

                ' 标题带 "*" 前缀（必填标记）时去掉前缀
                For ti As Integer = 0 To colCount - 1
                    ' Only one leading "*" is removed, and the rest is trimmed, so "* Name"
                    ' becomes "Name". An empty title afterwards makes the column skipped.
                    If titleArr(ti) IsNot Nothing AndAlso titleArr(ti).StartsWith("*") Then
                        titleArr(ti) = titleArr(ti).Substring(1).Trim()
                    End If
                Next

                ' ========== 3. 解析 keyMapping 或 准备主映射表 ==========
                Dim useKeyMapping As Boolean = (keyMapping IsNot Nothing)
                Dim serverMap As Dictionary(Of String, String) = Nothing  ' "标题名" -> "server字段名"
                Dim fm As FieldMapping = Nothing
                Dim cpc As CDPWebSocket.CustomsParameterConverter = Nothing
                Dim paramsDict As Object(,) = Nothing  ' customs_params 数据

                ' A keyMapping that parses to an empty map is still used; every title then becomes
                ' its own field name, and the extended columns are never produced.
                If useKeyMapping Then
                    serverMap = ParseKeyMapping(keyMapping)
                Else
                    fm = New FieldMapping()
                    ' Keys of the alias table are title names and values are server field names.
                    ' The lookup ignores case, and a later key that differs only in case
                    ' overwrites an earlier one.
                    Dim mapAlias As DictionaryCOM.DictionaryCOM = fm.GetFieldMapWithAlias(section, isImport)
                    serverMap = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    If mapAlias IsNot Nothing Then
                        Dim keys() As Object = DirectCast(mapAlias.Keys(False), Object())
                        If keys IsNot Nothing Then
                            For Each k As Object In keys
                                If k IsNot Nothing Then
                                    serverMap(k.ToString()) = If(mapAlias(k)?.ToString(), "")
                                End If
                            Next
                        End If
                    End If

                    ' A failure while fetching customs_params is swallowed; paramsDict then stays
                    ' Nothing and is still passed to the converter.
                    If extend Then
                        cpc = New CDPWebSocket.CustomsParameterConverter()
                        Try
                            Dim paramSync As New CDPWebSocket.CloudTableSync("customs_params")
                            Dim pd As Object = paramSync.GetData(Nothing)
                            If pd IsNot Nothing AndAlso TypeOf pd Is Object(,) Then paramsDict = DirectCast(pd, Object(,))
                        Catch
                        End Try
                    End If
                End If

                ' ========== 4. 逐行构建 JSON 数组 ==========
                Dim arr As New JArray()
                ' Extended columns need all four conditions; any keyMapping argument turns them
                ' off even when extend is True.
                Dim wantExtend As Boolean = (extend AndAlso (Not useKeyMapping) AndAlso cpc IsNot Nothing AndAlso fm IsNot Nothing)

                Dim rowIndex As Integer = dataStartRow
                Do While rowIndex <= endRow
                    Dim rowObj As New JObject()
                    Dim ci As Integer = 0
                    Do While ci <= colCount - 1
                        Dim titleName As String = titleArr(ci)
                        If String.IsNullOrEmpty(titleName) Then
                            ci = ci + 1
                            Continue Do
                        End If

                        ' A null cell becomes an empty string, so every title column is present in
                        ' every row object.
                        Dim rawValue As String = (If(src2D(rowIndex, startCol + ci)?.ToString(), ""))

                        Dim serverName As String = Nothing
                        ' An unmapped title is used as the JSON key unchanged. Two columns that
                        ' map to the same key leave only the later column's value.
                        If serverMap IsNot Nothing AndAlso serverMap.TryGetValue(titleName, serverName) Then
                            ' 映射命中
                        Else
                            serverName = titleName
                        End If

                        rowObj(serverName) = New JValue(rawValue)

                        ' ---- 扩展列（名称 / 英文）：仅当使用主映射表且 extend=True ----
                        If wantExtend Then
                            ' A column gets extended output only when the map also holds a title
                            ' formed by appending "代码" to this title with a non-empty server name.
                            ' The parameter type must also be an integer value.
                            Dim codeColName As String = titleName & "代码"
                            Dim codeServerName As String = Nothing
                            If serverMap.TryGetValue(codeColName, codeServerName) AndAlso Not String.IsNullOrEmpty(codeServerName) Then
                                Dim pt As Object = fm.GetParamType(section, titleName)
                                If pt IsNot Nothing AndAlso (TypeOf pt Is Integer OrElse TypeOf pt Is Long OrElse TypeOf pt Is Short) Then
                                    Dim ptInt As Integer = CInt(pt)
                                    Try
                                        ' A non-empty name replaces the raw value under
                                        ' serverName; an empty or failed conversion keeps the raw
                                        ' value.
                                        Dim nameVal As Object = cpc.Convert(rawValue, ptInt, "名称", "自动", True, True, False, 0, paramsDict, True)
                                        If nameVal IsNot Nothing AndAlso nameVal.ToString() <> "" Then
                                            rowObj(serverName) = New JValue(nameVal.ToString())
                                        End If
                                    Catch
                                    End Try
                                    Try
                                        ' The English value goes to the companion code field. If
                                        ' the grid also has that "代码" column, the column that
                                        ' comes later in the row decides the final value, since
                                        ' assignment overwrites.
                                        Dim engVal As Object = cpc.Convert(rawValue, ptInt, "英文", "自动", True, True, False, 0, paramsDict, True)
                                        If engVal IsNot Nothing Then rowObj(codeServerName) = New JValue(engVal.ToString())
                                    Catch
                                    End Try
                                End If
                            End If
                        End If

                        ci = ci + 1
                    Loop

                    ' A row whose titles are all empty still adds an empty object, so the output
                    ' has one element per data row.
                    arr.Add(rowObj)
                    rowIndex = rowIndex + 1
                Loop

                Return arr.ToString(Formatting.None)

            Catch ex As Exception
                Return "[]"
            End Try
        End Function

        ''' <summary>
        ''' 把交错数组转为二维数组（byRows=True 按行 / False 按列），再走 Convert2DToJson。
        ''' </summary>
        Public Function ConvertJaggedArrayToJson(arrayOfArrays As Object, Optional byRows As Boolean = True, Optional section As FieldMapping.DataSection = FieldMapping.DataSection.Domestic, Optional titles As Object = Nothing, Optional keyMapping As Object = Nothing, Optional isImport As Boolean = True, Optional extend As Boolean = True) As String Implements IArrayCOM.ConvertJaggedArrayToJson
            ' byRows chooses whether each inner array becomes a row or a column of the grid; all
            ' Convert2DToJson arguments are passed through unchanged.
            Try
                ' 先把交错数组转回二维数组，再执行转换逻辑
                Dim normalized As Object = ConvertJaggedArrayTo2D(arrayOfArrays, byRows)
                Return Convert2DToJson(normalized, section, titles, keyMapping, isImport, extend)
            Catch ex As Exception
                Return "[]"
            End Try
        End Function

        ''' <summary>
        ''' 解析标题参数为字符串数组
        ''' </summary>
        Private Function ParseTitles(titles As Object, expectedCount As Integer) As String()
            ' A ListCOM or 1-D array gives one title per item. A 2-D array gives its first row.
            ' Null items become "" and all titles are trimmed. Any other type, or an error,
            ' returns Nothing.
            Try
                If TypeOf titles Is ListCOM.ListCOM Then
                    Dim lc As ListCOM.ListCOM = DirectCast(titles, ListCOM.ListCOM)
                    Dim arr(lc.Count - 1) As String
                    For i As Integer = 0 To lc.Count - 1
                        arr(i) = (If(lc(i)?.ToString(), "")).Trim()
                    Next
                    Return arr
                End If

                If TypeOf titles Is Array Then
                    Dim arr As Array = DirectCast(titles, Array)
                    If arr.Rank = 1 Then
                        Dim result(arr.Length - 1) As String
                        For i As Integer = 0 To arr.Length - 1
                            result(i) = (If(arr.GetValue(arr.GetLowerBound(0) + i)?.ToString(), "")).Trim()
                        Next
                        Return result
                    ElseIf arr.Rank = 2 Then
                        ' 二维数组，取第一行
                        Dim lr As Integer = arr.GetLowerBound(0)
                        Dim lc As Integer = arr.GetLowerBound(1)
                        Dim colCnt As Integer = arr.GetUpperBound(1) - lc + 1
                        Dim result(colCnt - 1) As String
                        For c As Integer = 0 To colCnt - 1
                            result(c) = (If(arr.GetValue(lr, lc + c)?.ToString(), "")).Trim()
                        Next
                        Return result
                    End If
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 解析 keyMapping 为字典
        ''' </summary>
        Private Function ParseKeyMapping(keyMapping As Object) As Dictionary(Of String, String)
            ' The map ignores case, so keys that differ only in case collapse to the last one
            ' read. Any error returns whatever entries were added before it.
            Dim map As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Try
                ' 1) DictionaryCOM
                If TypeOf keyMapping Is DictionaryCOM.DictionaryCOM Then
                    Dim dc As DictionaryCOM.DictionaryCOM = DirectCast(keyMapping, DictionaryCOM.DictionaryCOM)
                    Dim keys() As Object = DirectCast(dc.Keys(False), Object())
                    If keys IsNot Nothing Then
                        For Each k As Object In keys
                            If k IsNot Nothing Then
                                map(k.ToString()) = If(dc(k)?.ToString(), "")
                            End If
                        Next
                    End If
                    Return map
                End If

                ' 2) JSON 字符串
                If TypeOf keyMapping Is String Then
                    Dim jsonStr As String = DirectCast(keyMapping, String).Trim()
                    ' A string that does not start with "{" yields an empty map. Non-string JSON
                    ' values are stored as their JSON text.
                    If jsonStr.StartsWith("{") Then
                        Dim jo As JObject = JObject.Parse(jsonStr)
                        For Each prop In jo
                            map(prop.Key) = If(prop.Value?.ToString(), "")
                        Next
                    End If
                    Return map
                End If

                ' 3) 其他集合类型（后期绑定 Keys / Item）
                Try
                    ' Late-bound fallback for collections that expose Keys and a parameterised
                    ' Item; if either call fails, the map stays as built so far.
                    Dim keysObj As Object = CallByName(keyMapping, "Keys", CallType.Get)
                    If keysObj IsNot Nothing AndAlso TypeOf keysObj Is IEnumerable Then
                        For Each k As Object In DirectCast(keysObj, IEnumerable)
                            Dim keyText As String = k.ToString()
                            Dim kv As Object = CallByName(keyMapping, "Item", CallType.Get, k)
                            map(keyText) = If(kv?.ToString(), "")
                        Next
                    End If
                Catch
                End Try

            Catch ex As Exception
            End Try
            Return map
        End Function

        ''' <summary>
        ''' 从标签/值相邻的单元格生成字典。
        ''' layout："right" 表示左标签右值（每行两列一组），"bottom" 表示上标签下值（两行一组）。
        ''' 标签为空的单元格跳过。
        ''' </summary>
        Public Function ToDictFromAdjacent(arr As Object, Optional layout As String = "right") As DictionaryCOM.DictionaryCOM Implements IArrayCOM.ToDictFromAdjacent
            ' Always returns a dictionary; invalid input gives an empty one, and an error partway
            ' keeps the pairs added before it.
            Dim d As New DictionaryCOM.DictionaryCOM()
            Try
                If arr Is Nothing Then Return d
                If Not TypeOf arr Is Array Then Return d
                Dim a As Array = DirectCast(arr, Array)
                If a.Rank <> 2 Then Return d
                Dim lr As Integer = a.GetLowerBound(0)
                Dim ur As Integer = a.GetUpperBound(0)
                Dim lc As Integer = a.GetLowerBound(1)
                Dim uc As Integer = a.GetUpperBound(1)
                Dim rows As Integer = ur - lr + 1
                Dim cols As Integer = uc - lc + 1
                Dim lay As String = (If(layout, "")).Trim().ToLowerInvariant()
                If lay <> "right" AndAlso lay <> "bottom" Then Return d
                ' The right layout needs at least two columns and the bottom layout at least two
                ' rows. Anything smaller returns an empty dictionary.
                If (lay = "right" AndAlso cols < 2) OrElse (lay = "bottom" AndAlso rows < 2) Then Return d

                ' Example with layout "right" and columns A..E: pairs are (A,B) and (C,D). Column
                ' E has no value column, so it is ignored.
                If lay = "right" Then
                    ' 每行按 标签,值 两列一组
                    For r As Integer = lr To ur
                        Dim c As Integer = lc
                        ' An empty label skips its whole pair, so the value cell beside it is
                        ' never read.
                        Do While c + 1 <= uc
                            Dim kObj As Object = a.GetValue(r, c)
                            Dim k As String = (If(kObj, "")).ToString().Trim()
                            If String.IsNullOrEmpty(k) Then
                                c = c + 2
                                Continue Do
                            End If
                            Dim vObj As Object = a.GetValue(r, c + 1)
                            d.Add(k, vObj, True)
                            c = c + 2
                        Loop
                    Next
                ElseIf lay = "bottom" Then
                    Dim r As Integer = lr
                    ' Rows are taken two at a time as label row and value row. With an odd row
                    ' count, the last row is ignored.
                    Do While r + 1 <= ur
                        For c As Integer = lc To uc
                            Dim kObj As Object = a.GetValue(r, c)
                            Dim k As String = (If(kObj, "")).ToString().Trim()
                            If String.IsNullOrEmpty(k) Then Continue For
                            Dim vObj As Object = a.GetValue(r + 1, c)
                            d.Add(k, vObj, True)
                        Next
                        r = r + 2
                    Loop
                End If
            Catch
            End Try
            Return d
        End Function

        ''' <summary>
        ''' 把调用方传入的列参考解析为列号。
        ''' 接受：
        '''   - 整数类型 : 直接返回（调用方自己负责基数一致）
        '''   - String  : 纯数字 → 直接返回该数字；
        '''              列字母（A、B、Z、AA ...）→ 转为 1 基列号；
        '''              其他 → 在 arr 第一行按标题名精确匹配（不区分大小写），返回 1 基列号
        '''   - 其他类型: 尝试 Convert.ToInt32
        ''' 失败返回 0。
        ''' </summary>
        Public Function ResolveColumnRef(arr As Object, colRef As Object) As Integer Implements IArrayCOM.ResolveColumnRef
            ' Numbers are returned without range checks, so 0 or a negative value comes back as
            ' given. Unparsable input returns 0.
            If colRef Is Nothing Then Return 0
            Try
                ' 整型：直接返回（调用方已约定好基数）
                If TypeOf colRef Is Integer OrElse TypeOf colRef Is Long OrElse TypeOf colRef Is Short Then
                    Return CInt(colRef)
                End If

                ' 字符串：可能是纯数字、列字母、或列标题名
                If TypeOf colRef Is String Then
                    Dim s As String = CStr(colRef).Trim()
                    If String.IsNullOrEmpty(s) Then Return 0

                    ' 1) 纯数字
                    Dim n As Integer
                    ' Numeric text is tested first, so "12" means column 12 even if a header named
                    ' "12" exists.
                    If Integer.TryParse(s, n) Then Return n

                    ' 2) 列字母（A、Z、AA ...）
                    If System.Text.RegularExpressions.Regex.IsMatch(s, "^[A-Za-z]{1,3}$") Then
                        ' Any text of one to three ASCII letters is read as a column letter, never
                        ' as a title. For example, "Qty" gives 17*676 + 20*26 + 25 = 12037, which
                        ' is within the 16384 cap.
                        Return ColumnLetterToIndexInternal(s.ToUpper())
                    End If

                    ' 3) 列标题名：在 arr 第一行精确匹配
                    Dim a As Array = TryCast(arr, Array)
                    If a Is Nothing Then Return 0
                    ' Only a 2-D arr is searched; for a 1-D array or no array the result is 0.
                    ' Titles are compared without trimming, apart from the trimmed colRef.
                    If a.Rank = 2 Then
                        Dim lc0 As Integer = a.GetLowerBound(1)
                        Dim uc0 As Integer = a.GetUpperBound(1)
                        Dim lr0 As Integer = a.GetLowerBound(0)
                        For c As Integer = lc0 To uc0
                            Dim cell As Object = a.GetValue(lr0, c)
                            If cell IsNot Nothing AndAlso Not IsDBNull(cell) Then
                                If String.Equals(cell.ToString(), s, StringComparison.OrdinalIgnoreCase) Then
                                    ' The result counts from the first column regardless of lower
                                    ' bound. A match in the third column gives 3 whether that
                                    ' column's index is 2 or 3.
                                    Return c - lc0 + 1   ' 相对起始列的 1 基列号
                                End If
                            End If
                        Next
                    End If
                    Return 0
                End If

                ' 其他类型：尝试转换为整数
                Return System.Convert.ToInt32(colRef)
            Catch
                Return 0
            End Try
        End Function

        ' 列字母转 1 基列号（A=1），超过 16384 时截断
        Private Function ColumnLetterToIndexInternal(letter As String) As Integer
            ' The letters are read as base-26 digits with A=1. Any character outside A..Z returns
            ' 0, which is why the caller upper-cases first.
            If String.IsNullOrEmpty(letter) Then Return 0
            Dim idx As Integer = 0
            For Each ch As Char In letter
                If ch < "A"c OrElse ch > "Z"c Then Return 0
                ' Example: "AB" gives 1*26 + 2 = 28.
                idx = idx * 26 + (Asc(ch) - 64)
            Next
            ' The result is capped at 16384. For example, "ZZZ" would be 18278 and becomes 16384.
            If idx > 16384 Then Return 16384
            If idx < 1 Then Return 1
            Return idx
        End Function

    End Class

End Namespace
