' Read-side helpers for the wrapped range. They fetch its cell values once through
' GetMergedValue(False) and reshape them into ListCOM rows or columns, DictionaryCOM key/value
' pairs, JSON text or a DataFrameCOM. They also read single font, interior, alignment, formula and
' address properties from _range. Each method either checks the range through EnsureRange (some
' only when _range is Nothing) or delegates to one that does, and answers with an empty or zero
' default when that check fails. Value-based methods treat a non-array value as one cell and
' otherwise walk a two-dimensional array from its own lower bounds. Failures are caught inside the
' methods, where some log to the console and the rest return their default silently, while
' AutoFilter and AutoFilterOff are the only members that act on the range and both return Me for
' chaining.
Imports System.Runtime.InteropServices
Imports System.Text
Imports VelreDex.DataFrameCOM
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM

Namespace RangeCOM
    Partial Public Class RangeCOM
        Implements IRangeCOM

        ' ========== Data Retrieval ==========

        ''' <summary>
        ''' 將 Range 轉換為 ListCOM，每列作為一個子 ListCOM (以數組形式返回)
        ''' </summary>
        ''' <returns>包含行數據的 ListCOM (以數組形式存儲，第 N 列對應第 N 行的單元格值)</returns>
        Public Function ToListCOMByRows() As ListCOM.ListCOM Implements IRangeCOM.ToListCOMByRows
            ' The list is created before any check, so every exit returns a list rather than
            ' Nothing, including the early ones and the catch. An empty list therefore means no
            ' range, no value or an error before the first row.
            Dim result As New ListCOM.ListCOM()

            If Not EnsureRange() Then Return result

            Try
                Dim value = GetMergedValue(False)
                If value Is Nothing Then Return result

                ' A scalar (one cell) becomes one row holding one element, with DBNull turned into
                ' Nothing just as for array cells.
                If Not TypeOf value Is Array Then
                    ' 單個值
                    result.Add(New Object() {If(value Is DBNull.Value, Nothing, value)})
                    Return result
                End If

                Dim arr As Array = CType(value, Array)
                ' Bounds are read from the array instead of assumed. A 1-based array with rows
                ' 1..2 and columns 1..3 gives colCount = 3 - 1 + 1 = 3.
                Dim rowLower As Integer = arr.GetLowerBound(0)
                Dim rowUpper As Integer = arr.GetUpperBound(0)
                Dim colLower As Integer = arr.GetLowerBound(1)
                Dim colUpper As Integer = arr.GetUpperBound(1)

                Dim colCount As Integer = colUpper - colLower + 1

                For r As Integer = rowLower To rowUpper
                    ' Each row gets a fresh zero-based buffer. Subtracting colLower shifts the
                    ' array index down, so column 1 of a 1-based array lands in slot 0.
                    Dim rowArray(colCount - 1) As Object
                    For c As Integer = colLower To colUpper
                        Dim cellValue = arr.GetValue(r, c)
                        rowArray(c - colLower) = If(cellValue Is DBNull.Value, Nothing, cellValue)
                    Next
                    ' Rows are appended in ascending order, so the Nth item is the Nth row; the
                    ' 2x3 example yields two arrays of three values.
                    result.Add(rowArray)
                Next

            Catch ex As Exception
                ' Rows added before the error stay in the result, so the caller gets a partial
                ' list and only a console message.
                Console.WriteLine("[RangeCOM.ToListCOMByRows] 异常: " & ex.Message)
            End Try

            Return result
        End Function

        ''' <summary>
        ''' 將 Range 轉換為 ListCOM，每欄作為一個子 ListCOM (以數組形式返回)
        ''' </summary>
        ''' <returns>包含欄數據的 ListCOM (以數組形式存儲，第 N 行對應第 N 欄的單元格值)</returns>
        Public Function ToListCOMByColumns() As ListCOM.ListCOM Implements IRangeCOM.ToListCOMByColumns
            Dim result As New ListCOM.ListCOM()

            If Not EnsureRange() Then Return result

            Try
                Dim value = GetMergedValue(False)
                If value Is Nothing Then Return result

                If Not TypeOf value Is Array Then
                    ' Same single-cell shape as the row version: one entry holding one value.
                    result.Add(New Object() {If(value Is DBNull.Value, Nothing, value)})
                    Return result
                End If

                Dim arr As Array = CType(value, Array)
                Dim rowLower As Integer = arr.GetLowerBound(0)
                Dim rowUpper As Integer = arr.GetUpperBound(0)
                Dim colLower As Integer = arr.GetLowerBound(1)
                Dim colUpper As Integer = arr.GetUpperBound(1)

                ' This mirrors ToListCOMByRows with the loops swapped: the outer loop walks
                ' columns, and each buffer holds one column from top to bottom. Rows 1..3 give
                ' rowCount = 3.
                Dim rowCount As Integer = rowUpper - rowLower + 1

                For c As Integer = colLower To colUpper
                    Dim colArray(rowCount - 1) As Object
                    For r As Integer = rowLower To rowUpper
                        Dim cellValue = arr.GetValue(r, c)
                        ' Subtracting rowLower maps the first row of any base to slot 0.
                        colArray(r - rowLower) = If(cellValue Is DBNull.Value, Nothing, cellValue)
                    Next
                    ' A 2x3 array therefore yields three arrays of two values each.
                    result.Add(colArray)
                Next

            Catch ex As Exception
                Console.WriteLine("[RangeCOM.ToListCOMByColumns] 异常: " & ex.Message)
            End Try

            Return result
        End Function

        ''' <summary>
        ''' 將 Range 轉換為 DictionaryCOM，指定一列為鍵、一列為值
        ''' </summary>
        Public Function ToDictionaryCOM(keyColumn As Integer, valueColumn As Integer) As DictionaryCOM.DictionaryCOM Implements IRangeCOM.ToDictionaryCOM
            Dim dict As New DictionaryCOM.DictionaryCOM()

            If Not EnsureRange() Then Return dict

            Try
                Dim value = GetMergedValue(False)
                If value Is Nothing Then Return dict

                ' There is no scalar branch here. A non-array value fails this cast, and the catch
                ' returns the still-empty dictionary.
                Dim arr As Array = CType(value, Array)
                Dim rowLower As Integer = arr.GetLowerBound(0)
                Dim rowUpper As Integer = arr.GetUpperBound(0)
                Dim colLower As Integer = arr.GetLowerBound(1)
                Dim colUpper As Integer = arr.GetUpperBound(1)

                ' keyColumn and valueColumn are 1-based positions inside the range and are
                ' converted to array indexes. With colLower = 1, keyColumn = 2 gives keyCol = 2;
                ' with colLower = 0 it gives 1.
                Dim keyCol As Integer = keyColumn - 1 + colLower
                Dim valueCol As Integer = valueColumn - 1 + colLower

                ' 驗證列索引在範圍內
                If keyCol < colLower OrElse keyCol > colUpper OrElse valueCol < colLower OrElse valueCol > colUpper Then
                    ' A position out of range on either side returns an empty dictionary instead
                    ' of a partial one, e.g. valueColumn = 4 on a three-column range.
                    Return dict
                End If

                ' 逐行添加到字典
                For r As Integer = rowLower To rowUpper
                    Dim keyValue = arr.GetValue(r, keyCol)
                    Dim valueValue = arr.GetValue(r, valueCol)

                    ' Nothing keys and empty-string keys are skipped, and other keys are turned
                    ' into text with CStr, so 5 becomes "5". A key that CStr cannot convert
                    ' throws, and the catch ends the loop with the pairs added so far kept.
                    If keyValue IsNot Nothing AndAlso (Not TypeOf keyValue Is String OrElse Not String.IsNullOrEmpty(CStr(keyValue))) Then
                        ' Values are stored as read, without the DBNull-to-Nothing mapping used by
                        ' the list methods.
                        dict.Add(CStr(keyValue), valueValue, False)
                    End If
                Next

            Catch ex As Exception
                Console.WriteLine("[RangeCOM.ToDictionaryCOM] 异常: " & ex.Message)
            End Try

            Return dict
        End Function

        ''' <summary>
        ''' 將 Range 轉換為 DictionaryCOM，指定一行為鍵、一行為值（與列轉換相同邏輯，行列構造時轉置）
        ''' </summary>
        Public Function ToDictionaryCOMByRow(keyRow As Integer, valueRow As Integer) As DictionaryCOM.DictionaryCOM Implements IRangeCOM.ToDictionaryCOMByRow
            Dim dict As New DictionaryCOM.DictionaryCOM()

            If Not EnsureRange() Then Return dict

            Try
                Dim value = GetMergedValue(False)
                If value Is Nothing Then Return dict

                ' As in ToDictionaryCOM, a scalar value fails this cast and the empty dictionary
                ' comes back from the catch.
                Dim arr As Array = CType(value, Array)
                Dim rowLower As Integer = arr.GetLowerBound(0)
                Dim rowUpper As Integer = arr.GetUpperBound(0)
                Dim colLower As Integer = arr.GetLowerBound(1)
                Dim colUpper As Integer = arr.GetUpperBound(1)

                ' This is the same 1-based-to-array conversion as ToDictionaryCOM, applied to
                ' rows: keyRow = 1 with rowLower = 1 gives keyR = 1.
                Dim keyR As Integer = keyRow - 1 + rowLower
                Dim valueR As Integer = valueRow - 1 + rowLower

                ' 驗證行索引在範圍內
                If keyR < rowLower OrElse keyR > rowUpper OrElse valueR < rowLower OrElse valueR > rowUpper Then
                    ' Either row outside the bounds yields an empty dictionary.
                    Return dict
                End If

                ' 逐列添加到字典（keys 在 keyRow，values 在 valueRow）
                For col As Integer = colLower To colUpper
                    ' Each column contributes one pair, read from the key row and the value row of
                    ' that column. Key filtering and CStr conversion match ToDictionaryCOM.
                    Dim keyValue = arr.GetValue(keyR, col)
                    Dim valueValue = arr.GetValue(valueR, col)

                    If keyValue IsNot Nothing AndAlso (Not TypeOf keyValue Is String OrElse Not String.IsNullOrEmpty(CStr(keyValue))) Then
                        dict.Add(CStr(keyValue), valueValue, False)
                    End If
                Next

            Catch ex As Exception
                Console.WriteLine("[RangeCOM.ToDictionaryCOMByRow] 异常: " & ex.Message)
            End Try

            Return dict
        End Function

        ''' <summary>
        ''' 將 Range 轉換為 JSON 字符串
        ''' </summary>
        ''' <param name="hasHeader">第一行(或第一列，視orientation而定)是否是欄位名</param>
        ''' <param name="orientation">"row" (各行為一個對象) 或 "column" (各列為一個對象) - 默認為 "row"</param>
        ''' <returns>JSON 字符串</returns>
        Public Function ToJson(Optional hasHeader As Boolean = False, Optional orientation As String = "row") As String Implements IRangeCOM.ToJson
            ' Empty JSON array text is the fallback for a missing range, a Nothing value and any
            ' error.
            If Not EnsureRange() Then Return "[]"

            Try
                Dim value = GetMergedValue(False)
                If value Is Nothing Then Return "[]"

                ' A single value is returned as whatever ValueToJson gives for it, with no array
                ' brackets added here.
                If Not TypeOf value Is Array Then
                    ' 單個值
                    Return ValueToJson(value)
                End If

                Dim arr As Array = CType(value, Array)
                Dim rowLower As Integer = arr.GetLowerBound(0)
                Dim rowUpper As Integer = arr.GetUpperBound(0)
                Dim colLower As Integer = arr.GetLowerBound(1)
                Dim colUpper As Integer = arr.GetUpperBound(1)

                ' 標準化 orientation 參數
                Dim normalizedOrientation As String = If(orientation, "row").Trim().ToLower()
                If normalizedOrientation <> "row" AndAlso normalizedOrientation <> "column" Then
                    normalizedOrientation = "row"
                End If

                Dim result As New StringBuilder()

                ' Separators are written before every item except the first, which is why each
                ' loop compares its index with its starting value.
                If hasHeader Then
                    ' 有header：第一行/列是欄位名，其餘行/列是數據
                    result.Append("[")

                    If normalizedOrientation = "column" Then
                        ' 按列：第一列是欄位名，其餘列是數據
                        If colUpper - colLower < 1 Then Return "[]"

                        ' Each data column becomes one object whose keys come from the first
                        ' column, row by row. A range of 3 rows by 3 columns gives two objects of
                        ' three pairs each.
                        For c As Integer = colLower + 1 To colUpper
                            If c > colLower + 1 Then result.Append(",")
                            result.Append("{")

                            For r As Integer = rowLower To rowUpper
                                If r > rowLower Then result.Append(",")
                                ' The key is always read from colLower, the header column, while
                                ' the value comes from the current column c in the same row.
                                result.Append(KeyToJson(arr.GetValue(r, colLower))).Append(":").Append(ValueToJson(arr.GetValue(r, c)))
                            Next

                            result.Append("}")
                        Next
                    Else
                        ' 按行：第一行是欄位名，其餘行是數據
                        If rowUpper - rowLower < 1 Then Return "[]"

                        ' Each row after the header becomes one object. A range of 3 rows and 2
                        ' columns yields two objects, each keyed by the two header cells.
                        For r As Integer = rowLower + 1 To rowUpper
                            If r > rowLower + 1 Then result.Append(",")
                            result.Append("{")

                            For c As Integer = colLower To colUpper
                                If c > colLower Then result.Append(",")
                                ' The key always comes from rowLower, the header row, in the same
                                ' column as the value.
                                result.Append(KeyToJson(arr.GetValue(rowLower, c))).Append(":").Append(ValueToJson(arr.GetValue(r, c)))
                            Next

                            result.Append("}")
                        Next
                    End If

                    result.Append("]")
                Else
                    ' 無header：所有行/列都是數據
                    result.Append("[")

                    ' Without a header every cell is data, and the output is an array of arrays,
                    ' here one inner array per column.
                    If normalizedOrientation = "column" Then
                        ' 按列：每列一個數組
                        For c As Integer = colLower To colUpper
                            If c > colLower Then result.Append(",")
                            result.Append("[")

                            For r As Integer = rowLower To rowUpper
                                If r > rowLower Then result.Append(",")
                                result.Append(ValueToJson(arr.GetValue(r, c)))
                            Next

                            result.Append("]")
                        Next
                    Else
                        ' 按行：每行一個數組
                        For r As Integer = rowLower To rowUpper
                            If r > rowLower Then result.Append(",")
                            result.Append("[")

                            For c As Integer = colLower To colUpper
                                If c > colLower Then result.Append(",")
                                result.Append(ValueToJson(arr.GetValue(r, c)))
                            Next

                            result.Append("]")
                        Next
                    End If

                    result.Append("]")
                End If

                Return result.ToString()

            Catch
                ' Any failure, including one from KeyToJson or ValueToJson, discards the partial
                ' text and returns an empty array.
                Return "[]"
            End Try
        End Function

        ''' <summary>
        ''' 將 Range 轉換為 DataFrameCOM
        ''' </summary>
        Public Function ToDataFrameCOM(Optional hasHeader As Boolean = False) As DataFrameCOM.IDataFrameCOM Implements IRangeCOM.ToDataFrameCOM
            Dim df As New DataFrameCOM.DataFrameCOM()

            ' Unlike the list, dictionary and JSON methods, EnsureRange is only called when _range
            ' is Nothing; a set _range is used as is. Every getter below uses the same guard.
            If _range Is Nothing AndAlso Not EnsureRange() Then Return df

            Try
                Dim value = GetMergedValue(False)
                If value Is Nothing Then Return df

                ' CreateFromArray gets a two-dimensional array in both branches. A scalar is
                ' wrapped into a 1x1 zero-based array, with DBNull turned into Nothing.
                If Not TypeOf value Is Array Then
                    ' 單個值
                    Dim arr(0, 0) As Object
                    arr(0, 0) = If(value Is DBNull.Value, Nothing, value)
                    Return df.CreateFromArray(arr, Nothing, hasHeader)
                End If

                ' An array value is handed over unchanged, so DBNull cells are not mapped here and
                ' hasHeader is left to CreateFromArray.
                Return df.CreateFromArray(value, Nothing, hasHeader)

            Catch
                ' On any error the empty frame created at the start is returned.
                Return df
            End Try
        End Function

        ' ========== Font Properties ==========

        ''' <summary>
        ''' 獲取字體名稱
        ''' </summary>
        Public Function GetFontName() As String Implements IRangeCOM.GetFontName
            If _range Is Nothing AndAlso Not EnsureRange() Then Return ""

            Try
                ' The Font object is held in a local so it can be released after its one property
                ' is read.
                Dim font = _range.Font
                If font Is Nothing Then Return ""

                Dim name = font.Name
                ' The release runs only after the read succeeds; if reading Name throws, the catch
                ' returns an empty string.
                ReleaseComObjectInternal(font)
                ' A Nothing name maps to an empty string, the same value used for a missing range
                ' or an error, so callers cannot tell these cases apart.
                Return If(name IsNot Nothing, CStr(name), "")
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 獲取字體大小
        ''' </summary>
        Public Function GetFontSize() As Double Implements IRangeCOM.GetFontSize
            If _range Is Nothing AndAlso Not EnsureRange() Then Return 0

            Try
                Dim font = _range.Font
                If font Is Nothing Then Return 0

                Dim size = font.Size
                ReleaseComObjectInternal(font)
                Return If(size IsNot Nothing, Convert.ToDouble(size), 0)
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' 獲取字體是否加粗
        ''' </summary>
        Public Function GetFontBold() As Boolean Implements IRangeCOM.GetFontBold
            If _range Is Nothing AndAlso Not EnsureRange() Then Return False

            Try
                Dim font = _range.Font
                If font Is Nothing Then Return False

                Dim bold = font.Bold
                ReleaseComObjectInternal(font)
                ' Nothing and any value CBool rejects both end as False.
                Return If(bold IsNot Nothing, CBool(bold), False)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 獲取字體顏色 RGB 值
        ''' </summary>
        Public Function GetFontColor() As Integer Implements IRangeCOM.GetFontColor
            If _range Is Nothing AndAlso Not EnsureRange() Then Return 0

            Try
                Dim font = _range.Font
                If font Is Nothing Then Return 0

                Dim color = font.Color
                ReleaseComObjectInternal(font)
                ' And &HFFFFFF keeps only the low 24 bits, so the result lies in 0 to 16777215.
                ' For instance, 16777471 (16777216 + 255) becomes 255.
                Return If(color IsNot Nothing, Convert.ToInt32(color) And &HFFFFFF, 0)
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' 獲取背景色 RGB 值
        ''' </summary>
        Public Function GetInteriorColor() As Integer Implements IRangeCOM.GetInteriorColor
            If _range Is Nothing AndAlso Not EnsureRange() Then Return 0

            Try
                Dim interior = _range.Interior
                If interior Is Nothing Then Return 0

                Dim color = interior.Color
                ReleaseComObjectInternal(interior)
                ' This uses the same 24-bit mask as GetFontColor. Nothing or an error also gives
                ' 0, the same as a masked value of zero.
                Return If(color IsNot Nothing, Convert.ToInt32(color) And &HFFFFFF, 0)
            Catch
                Return 0
            End Try
        End Function

        ' ========== Alignment ==========

        ''' <summary>
        ''' 獲取水平對齐方式
        ''' </summary>
        Public Function GetHorizontalAlignment() As Integer Implements IRangeCOM.GetHorizontalAlignment
            If _range Is Nothing AndAlso Not EnsureRange() Then Return 0

            Try
                Dim alignment = _range.HorizontalAlignment
                If alignment Is Nothing Then Return 0
                ' The raw integer from the range is returned without translation; 0 stands for no
                ' range, a Nothing value or an error.
                Return Convert.ToInt32(alignment)
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' 獲取垂直對齐方式
        ''' </summary>
        Public Function GetVerticalAlignment() As Integer Implements IRangeCOM.GetVerticalAlignment
            If _range Is Nothing AndAlso Not EnsureRange() Then Return 0

            Try
                Dim alignment = _range.VerticalAlignment
                If alignment Is Nothing Then Return 0
                ' As with the horizontal value, the number is passed through and 0 is the fallback
                ' for every failure.
                Return Convert.ToInt32(alignment)
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' 獲取是否自動換行
        ''' </summary>
        Public Function GetWrapText() As Boolean Implements IRangeCOM.GetWrapText
            If _range Is Nothing AndAlso Not EnsureRange() Then Return False

            Try
                Dim result = _range.WrapText
                If result Is Nothing Then Return False
                ' Nothing, or a value CBool cannot convert, ends as False, the same as an unset
                ' property.
                Return CBool(result)
            Catch
                Return False
            End Try
        End Function

        ' ========== Address ==========

        ''' <summary>
        ''' 檢查單元格是否包含公式而不是數值
        ''' </summary>
        ''' <returns>True 如果單元格包含公式，False 如果包含數值或為空</returns>
        Public Function HasFormula() As Boolean Implements IRangeCOM.HasFormula
            If _range Is Nothing AndAlso Not EnsureRange() Then Return False

            Try
                Dim result = _range.HasFormula
                If result Is Nothing Then Return False
                ' A Nothing result or a value CBool rejects falls to False, so False does not
                ' prove the range has no formula.
                Return CBool(result)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 取得 Range 在指定 Worksheet 中的地址
        ''' </summary>
        ''' <param name="rowAbsolute">列是否使用絕對地址 ($1)</param>
        ''' <param name="columnAbsolute">欄是否使用絕對地址 ($A)</param>
        ''' <param name="referenceStyle">引用格式 (1=A1 格式, 2=R1C1 格式)</param>
        ''' <param name="external">是否包含工作表名稱</param>
        ''' <returns>地址字符串，如 "A1" 或 "Sheet1!$A$1" </returns>
        Public Overloads Function GetAddressLocal(Optional rowAbsolute As Boolean = True,
                                 Optional columnAbsolute As Boolean = True,
                                 Optional referenceStyle As Integer = 1,
                                 Optional external As Boolean = False) As String Implements IRangeCOM.GetAddressLocal
            If _range Is Nothing AndAlso Not EnsureRange() Then Return ""

            Try
                ' Arguments are passed by position in the order rowAbsolute, columnAbsolute,
                ' referenceStyle, external, with Nothing as a fifth argument. The result goes
                ' through CStr, and an error gives an empty string.
                Return CStr(_range.AddressLocal(rowAbsolute, columnAbsolute, referenceStyle, external, Nothing))
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 取得 Range 在指定 Worksheet 中的完整路徑
        ''' </summary>
        ''' <param name="external">是否包含工作表名稱</param>
        ''' <param name="rowAbsolute">列是否使用絕對地址</param>
        ''' <param name="columnAbsolute">欄是否使用絕對地址</param>
        ''' <returns>Range 地址，如 "Sheet1!$A$1"</returns>
        Public Function GetRangePath(Optional external As Boolean = True,
                                Optional rowAbsolute As Boolean = False,
                                Optional columnAbsolute As Boolean = False) As String Implements IRangeCOM.GetRangePath
            ' Only the defaults differ from GetAddressLocal: external is on, row and column are
            ' relative, and the style is fixed at 1. Calling it with no arguments therefore asks
            ' for a relative A1 address that includes the external part.
            Return GetAddressLocal(rowAbsolute, columnAbsolute, 1, external)
        End Function

        ' ========== Filtering ==========

        ''' <summary>
        ''' 設置自動篩選
        ''' </summary>
        ''' <param name="field">篩選的列號 (從 1 開始)</param>
        ''' <param name="criteria1">篩選條件 1 (可選)</param>
        ''' <param name="operator2">篩選操作符 (可選，0/1/2/3/4/5/6/7)</param>
        ''' <param name="criteria2">篩選條件 2 (可選，用於雙條件篩選)</param>
        ''' <param name="visibleDropDown">是否顯示下拉箭頭 (默認 True)</param>
        ''' <returns>返回 Range 對象以支持鏈式調用</returns>
        Public Function AutoFilter(Optional field As Integer = 1,
                                   Optional criteria1 As Object = Nothing,
                                   Optional operator2 As Integer = 0,
                                   Optional criteria2 As Object = Nothing,
                                   Optional visibleDropDown As Boolean = True) As RangeCOM Implements IRangeCOM.AutoFilter
            ' This method always calls EnsureRange, even when _range is already set, unlike the
            ' getters.
            If Not EnsureRange() Then Return Me

            Try
                ' 構建參數列表
                Dim params As New System.Collections.Generic.List(Of Object)()
                ' field is always the first argument and is passed unchecked, including 0 or
                ' numbers past the last column.
                params.Add(field)

                ' criteria1 decides whether any criteria are sent. When it is Nothing, operator2
                ' and criteria2 are ignored and slots two to four are later filled with Missing.
                If criteria1 IsNot Nothing Then
                    ' 處理字符串條件：空字符串視為清除篩選
                    Dim norm1 As String = ""
                    ' An empty string is sent as Nothing; any other value, such as a number or a
                    ' date, passes through as given.
                    If TypeOf criteria1 Is String Then norm1 = CStr(criteria1)
                    params.Add(If(TypeOf criteria1 Is String AndAlso norm1 = "", Nothing, criteria1))
                    ' operator2 = 0 means no operator is sent, and criteria2 is then dropped even
                    ' if given. With an operator but no criteria2, the fourth slot is later filled
                    ' with Missing.
                    If operator2 <> 0 Then
                        params.Add(operator2)
                        If criteria2 IsNot Nothing Then
                            params.Add(criteria2)
                        End If
                    End If
                End If

                ' Skipped arguments are passed as Missing so visibleDropDown stays in the fifth
                ' (VisibleDropDown) slot.
                Do While params.Count < 4
                    params.Add(Type.Missing)
                Loop
                ' For field 2, criteria1 "x", operator2 2 and criteria2 "y", the list is {2, "x",
                ' 2, "y", visibleDropDown}. With only field given it is {field, Missing, Missing,
                ' Missing, visibleDropDown}.
                params.Add(visibleDropDown)

                ' 呼叫 AutoFilter 方法 (不丟出錯誤). CallByName spreads the list, one entry to each
                ' AutoFilter argument.
                CallByName(_range, "AutoFilter", CallType.Method, params.ToArray())

            Catch ex As Exception
                ' Errors from the call are logged and swallowed, so a failed filter still returns
                ' Me and the chain continues.
                Console.WriteLine("[RangeCOM.AutoFilter] 异常: " & ex.Message)
            End Try

            Return Me
        End Function

        ''' <summary>
        ''' 顯示所有行（關閉自動篩選）
        ''' </summary>
        ''' <returns>返回 Range 對象以支持鏈式調用</returns>
        Public Function AutoFilterOff() As RangeCOM Implements IRangeCOM.AutoFilterOff
            If _range Is Nothing AndAlso Not EnsureRange() Then Return Me

            Try
                ' A single Nothing argument is passed, with no field or criteria, unlike the five
                ' arguments AutoFilter always sends.
                _range.AutoFilter(Nothing)
            Catch ex As Exception
                ' As in AutoFilter, the exception is only logged and Me is still returned.
                Console.WriteLine("[RangeCOM.AutoFilterOff] 异常: " & ex.Message)
            End Try

            Return Me
        End Function

    End Class
End Namespace
