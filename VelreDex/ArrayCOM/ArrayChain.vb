' Wraps a one- or two-dimensional array in a COM-visible fluent object whose transforming methods
' return a fresh ArrayChain around the result and leave the caller's instance as it was; Load,
' Reset and Sequence instead overwrite the current instance. SetData is the single place that
' stores data and caches its shape in the rank, row and column fields, and the methods branch on
' those cached values rather than re-inspecting the array. Most work is handed to one IArrayCOM
' helper shared by all instances, while row-level jobs such as removing blank rows, sampling,
' flattening, searching and JSON output walk the array here through GetValue with the array's own
' lower bounds. A step that fails returns a data-less chain carrying the error, and steps that
' start with CheckError hand that chain on unchanged, so LastError names the first failing step.
' Terminal methods such as To1D, To2D, Join, Sum, Contains and ToJson return plain values and
' mostly fall back to empty or zero results instead of raising.
Imports System.Runtime.InteropServices


Namespace ArrayCOM
    ''' <summary>
    ''' With ClassInterfaceType.None no class interface is generated, so COM clients reach the
    ''' object only through IArrayChain; the ProgId allows late-bound creation by name, and the
    ''' fixed Guid keeps the class identity stable across registrations.
    ''' </summary>
    <ComVisible(True)>
    <Guid("D4577FDF-E035-4C0B-968A-62BDA3799025")>
    <ClassInterface(ClassInterfaceType.None)>
    <ProgId("VelreDex.ArrayChain")>
    Public Class ArrayChain
        Implements IArrayChain

        ' ══════════════════════════════════════════════════════════════════════
        '  内部原始数据池
        '  链式修改方法不就地修改当前实例，而是返回包含新数据的新实例。
        ' ══════════════════════════════════════════════════════════════════════
        Private _data As Object
        ''' <summary>
        ''' _rank is 0 for no data or an unsupported rank, otherwise 1 or 2; _rows holds the element
        ''' count of a 1D array or the first-dimension length of a 2D array, and _cols is the
        ''' second-dimension length, kept at 0 for 1D. Apart from the public constructor's zeroing,
        ''' only SetData writes these three, so they describe _data as last set.
        ''' </summary>
        Private _rank As Integer
        Private _rows As Integer
        Private _cols As Integer
        ''' <summary>
        ''' Both SetError and CreateError format this as "[step] message", so the text always starts
        ''' with the name of the step that failed.
        ''' </summary>
        Private _lastError As String
        ''' <summary>
        ''' This is the flag CheckError reads; chain steps that find it set return the instance
        ''' unchanged instead of running.
        ''' </summary>
        Private _hasError As Boolean

        ' 单一实例核心对象复用，减少大循环中的创建/销毁开销
        Private Shared _arrayCom As IArrayCOM

        ' ══════════════════════════════════════════════════════════════════════
        '  构造函数
        ' ══════════════════════════════════════════════════════════════════════
        Public Sub New()
            ' Both constructors call InitializeArrayCOM before anything else, so the shared helper
            ' exists before SetData or any operation touches it.
            InitializeArrayCOM()
            _data = Nothing
            _rank = 0
            _rows = 0
            _cols = 0
            _lastError = ""
            _hasError = False
        End Sub

        ''' <summary>
        ''' Used by From and CloneWithData: the shape fields and any unsupported-rank error come
        ''' from SetData, while the error fields otherwise keep their type defaults.
        ''' </summary>
        Private Sub New(ByVal data As Object)
            InitializeArrayCOM()
            SetData(data)
        End Sub

        ''' <summary>
        ''' The helper is Shared, so the first ArrayChain constructed creates it and all later
        ''' instances reuse that one object instead of building a new one for each chain step.
        ''' </summary>
        Private Sub InitializeArrayCOM()
            If _arrayCom Is Nothing Then _arrayCom = New ArrayCOM()
        End Sub

        ''' <summary>
        ''' Normalises any input into one of three shapes: no data (rank 0), a 1D array, or a 2D
        ''' array. Scalars are wrapped rather than rejected, so downstream methods can rely on _data
        ''' being either Nothing or an Array.
        ''' </summary>
        Private Sub SetData(ByVal data As Object)
            If data Is Nothing Then
                _data = Nothing
                _rank = 0
                _rows = 0
                _cols = 0
                Exit Sub
            End If

            ' TryCast rather than DirectCast lets non-array inputs, strings included, fall into
            ' the scalar branch instead of throwing.
            Dim arr As Array = TryCast(data, Array)
            If arr Is Nothing Then
                ' 标量包装为 1 个元素的一维数组
                _data = New Object(0) {data}
                ' Example: Load(42) gives Value = {42}, Rank 1, RowCount 1 and ColumnCount 0, so a
                ' single value flows through the 1D code paths like a one-element list.
                _rank = 1
                _rows = 1
                _cols = 0
                Exit Sub
            End If

            ' The array is stored by reference, not copied, so changes the caller later makes to
            ' the same array show through Value. Because the assignment comes before the rank
            ' test, an unsupported array is still held here even though its shape fields are
            ' zeroed.
            _data = data
            _rank = arr.Rank
            If _rank = 1 Then
                ' Length rather than GetUpperBound keeps the count right for arrays whose lower
                ' bound is not 0.
                _rows = arr.Length
                _cols = 0
            ElseIf _rank = 2 Then
                _rows = arr.GetLength(0)
                _cols = arr.GetLength(1)
            Else
                ' Ranks above 2 leave the shape at zero, so IsEmpty reports True and most methods
                ' take their rank-0 fallbacks, while SetError marks the instance so that chain
                ' steps pass it straight through.
                _rank = 0
                _rows = 0
                _cols = 0
                SetError("SetData", "不支持的数组维度（仅支持1D或2D）")
            End If
        End Sub

        ' ══════════════════════════════════════════════════════════════════════
        '  属性
        ' ══════════════════════════════════════════════════════════════════════
        Public ReadOnly Property Value As Object Implements IArrayChain.Value
            Get
                ' Returns the stored array itself; for a scalar input this is the one-element
                ' wrapper SetData built, not the original value.
                Return _data
            End Get
        End Property

        Public ReadOnly Property Rank As Integer Implements IArrayChain.Rank
            Get
                Return _rank
            End Get
        End Property

        Public ReadOnly Property RowCount As Integer Implements IArrayChain.RowCount
            Get
                Return _rows
            End Get
        End Property

        Public ReadOnly Property ColumnCount As Integer Implements IArrayChain.ColumnCount
            Get
                Return _cols
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean Implements IArrayChain.IsEmpty
            Get
                ' Only the row count is tested, so a 2D array with rows but zero columns still
                ' counts as non-empty, while a 1D array of length 0 or a 0×0 result counts as
                ' empty.
                Return _data Is Nothing OrElse _rows = 0
            End Get
        End Property

        Public ReadOnly Property LastError As String Implements IArrayChain.LastError
            Get
                Return _lastError
            End Get
        End Property

        Public ReadOnly Property HasError As Boolean Implements IArrayChain.HasError
            Get
                Return _hasError
            End Get
        End Property

        ' ══════════════════════════════════════════════════════════════════════
        '  From / Load / Reset
        '  这是 ArrayChain 成为链式上下文的入口。
        ' ══════════════════════════════════════════════════════════════════════
        Public Function From(ByVal data As Object) As IArrayChain Implements IArrayChain.From
            ' From ignores this instance's data and error state entirely and starts a new chain,
            ' so one ArrayChain can serve as a factory for several independent chains.
            Return New ArrayChain(data)
        End Function

        ''' <summary>
        ''' Unlike the chain steps, Load overwrites this instance in place and returns it; the error
        ''' fields are cleared after SetData, so a previously failed chain becomes usable again.
        ''' </summary>
        Public Function Load(ByVal data As Object) As IArrayChain Implements IArrayChain.Load
            SetData(data)
            _hasError = False
            _lastError = ""
            Return Me
        End Function

        ''' <summary>
        ''' Behaves exactly like Load: the same in-place SetData, the same clearing of the error
        ''' fields and the same instance returned.
        ''' </summary>
        Public Function Reset(ByVal data As Object) As IArrayChain Implements IArrayChain.Reset
            SetData(data)
            _hasError = False
            _lastError = ""
            Return Me
        End Function

        ' For internal use only: create a new chain from the given data

        Private Function CloneWithData(ByVal newData As Object) As ArrayChain
            ' Successful transforms end here: the private constructor runs SetData on the new
            ' value, so the returned chain's rank, rows and columns are recomputed from the result
            ' rather than copied from this instance.
            Return New ArrayChain(newData)
        End Function

        ''' <summary>
        ''' Builds a new empty chain (rank 0, no data) with the error set and leaves this instance
        ''' intact. For example CreateError("Filter", "x") yields LastError "[Filter] x", HasError
        ''' True and Count 0.
        ''' </summary>
        Private Function CreateError(ByVal stepName As String, ByVal message As String) As ArrayChain
            Dim err As New ArrayChain()
            err._hasError = True
            err._lastError = String.Format("[{0}] {1}", stepName, message)
            Return err
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  链式修改方法
        ' ══════════════════════════════════════════════════════════════════════
        Private Function ResolveInsertIndex(ByVal index As Integer, ByVal currentCount As Integer) As Integer
            ' Maps a user index to the 1-based position handed to the helper's
            ' InsertRows/InsertColumns, keeping -1 as the append marker. With currentCount = 5: -1
            ' or any value of 6 or more gives -1; 0 gives 1; 3 stays 3; -2 gives Max(1, 5 - 2 + 2)
            ' = 5; -10 gives Max(1, -3) = 1, so large negative offsets clamp to the first
            ' position.
            Dim insertIndex As Integer
            If index = -1 OrElse index >= currentCount + 1 Then
                insertIndex = -1 ' -1 表示插入到末尾
            ElseIf index = 0 Then
                insertIndex = 1
            ElseIf index < 0 Then
                insertIndex = Math.Max(1, currentCount + index + 2)
            Else
                insertIndex = index
            End If

            Return insertIndex

        End Function

        ' --- 0. Filter ---
        Public Function Filter(Optional ByVal column As Object = 1,
                                Optional ByVal pattern As String = "") As IArrayChain Implements IArrayChain.Filter
            ' A chain already in error is handed back as is, and an empty pattern skips the helper
            ' and returns a new chain over the same data array.
            If CheckError() Then Return Me
            If String.IsNullOrEmpty(pattern) Then Return CloneWithData(_data)

            Try
                If _rank = 1 Then
                    Return CloneWithData(_arrayCom.Filter1D(_data, pattern))
                ElseIf _rank = 2 Then
                    ' Only the 2D branch needs a column; ResolveColumn returns a number below 1
                    ' when the reference can't be resolved, and that is reported as an error chain
                    ' rather than passed to the helper.
                    Dim colIdx As Integer = ResolveColumn(column)
                    If colIdx < 1 Then Return CreateError("Filter", "无法解析列引用")
                    Return CloneWithData(_arrayCom.Filter2D(_data, colIdx, pattern))
                End If
            Catch ex As Exception
                Return CreateError("Filter", ex.Message)
            End Try
            ' Reached only for rank 0, where nothing is filtered and this same instance is
            ' returned.
            Return Me
        End Function

        ' --- 1. Sort ---
        Public Function Sort(Optional ByVal columnSpec As String = "",
                              Optional ByVal sortType As String = "ta") As IArrayChain Implements IArrayChain.Sort
            ' For 1D data columnSpec is ignored and only sortType is used; for 2D a blank spec
            ' defaults to column "1".
            If CheckError() Then Return Me
            Try
                If _rank = 1 Then
                    Return CloneWithData(_arrayCom.Sort1D(_data, sortType))
                ElseIf _rank = 2 Then
                    If String.IsNullOrWhiteSpace(columnSpec) Then columnSpec = "1"
                    ' A spec containing a colon goes to Sort2DAdvanced, which receives no
                    ' sortType, so the sortType argument has no effect on that path.
                    If columnSpec.Contains(":") Then
                        Return CloneWithData(_arrayCom.Sort2DAdvanced(_data, columnSpec))
                    End If
                    Return CloneWithData(_arrayCom.Sort2D(_data, columnSpec, sortType))
                End If
            Catch ex As Exception
                Return CreateError("Sort", ex.Message)
            End Try
            Return Me
        End Function

        ' --- 2. TrimAll ---
        Public Function TrimAll() As IArrayChain Implements IArrayChain.TrimAll
            If CheckError() Then Return Me
            Try
                ' There is no rank check here, so whatever _data holds, including Nothing for an
                ' empty chain, is passed straight to the helper; any exception it raises becomes
                ' an error chain.
                Return CloneWithData(_arrayCom.TrimAll(_data))
            Catch ex As Exception
                Return CreateError("TrimAll", ex.Message)
            End Try
        End Function

        ' --- 3. RemoveEmptyRows ---
        Public Function RemoveEmptyRows() As IArrayChain Implements IArrayChain.RemoveEmptyRows
            If CheckError() Then Return Me
            Try
                ' Surviving rows are first collected as zero-based Object() rows in a list,
                ' because the final row count is unknown until every row has been tested.
                If _rank = 2 Then
                    Dim src As Array = DirectCast(_data, Array)
                    Dim rowLB As Integer = src.GetLowerBound(0)
                    Dim colLB As Integer = src.GetLowerBound(1)
                    Dim rowCount As Integer = src.GetLength(0)
                    Dim colCount As Integer = src.GetLength(1)

                    Dim validRows As New List(Of Object())
                    For i As Integer = 0 To rowCount - 1
                        ' A cell counts as blank when it is Nothing, DBNull, or a String of only
                        ' whitespace; any other value, including 0 or False, makes the row
                        ' non-empty. Example: a row {"", "  ", DBNull} is removed, while a row
                        ' {"", 0} is kept.
                        Dim isEmptyRow As Boolean = True
                        For j As Integer = 0 To colCount - 1
                            Dim val As Object = src.GetValue(rowLB + i, colLB + j)
                            If val IsNot Nothing AndAlso Not IsDBNull(val) Then
                                ' Continue For here advances the inner column loop, so a
                                ' whitespace string is skipped and the next cell is tested instead
                                ' of ending the scan of that row.
                                If TypeOf val Is String AndAlso String.IsNullOrWhiteSpace(CStr(val)) Then
                                    Continue For
                                End If
                                isEmptyRow = False
                                Exit For
                            End If
                        Next
                        If Not isEmptyRow Then
                            Dim row(colCount - 1) As Object
                            For j As Integer = 0 To colCount - 1
                                row(j) = src.GetValue(rowLB + i, colLB + j)
                            Next
                            validRows.Add(row)
                        End If
                    Next

                    Dim result As Object
                    If validRows.Count = 0 Then
                        ' When every row is blank the result is a 0×0 array with lower bounds 1,
                        ' so the new chain has rank 2 but IsEmpty True; the source column count is
                        ' not kept in that case.
                        result = Array.CreateInstance(GetType(Object), New Integer() {0, 0}, New Integer() {1, 1})
                    Else
                        ' The output is rebuilt with lower bounds 1 in both dimensions whatever
                        ' the source's bounds were, so row i of the result is the i-th surviving
                        ' row.
                        Dim arr As Array = Array.CreateInstance(GetType(Object),
                            New Integer() {validRows.Count, colCount},
                            New Integer() {1, 1})
                        For i As Integer = 0 To validRows.Count - 1
                            For j As Integer = 0 To colCount - 1
                                arr.SetValue(validRows(i)(j), i + 1, j + 1)
                            Next
                        Next
                        result = arr
                    End If
                    Return CloneWithData(result)
                Else
                    ' 1D and rank-0 chains come back as this same instance, not as a copy.
                    Return Me
                End If
            Catch ex As Exception
                Return CreateError("RemoveEmptyRows", ex.Message)
            End Try
        End Function

        ' --- 4. Shuffle ---
        Public Function Shuffle() As IArrayChain Implements IArrayChain.Shuffle
            If CheckError() Then Return Me
            Try
                If _rank = 1 Then
                    ' 1D data is shuffled element by element and 2D data by whole rows, so each
                    ' row's cells stay together; rank 0 falls through and returns this instance.
                    Return CloneWithData(_arrayCom.Shuffle1D(_data))
                ElseIf _rank = 2 Then
                    Return CloneWithData(_arrayCom.Shuffle2DRows(_data))
                End If
            Catch ex As Exception
                Return CreateError("Shuffle", ex.Message)
            End Try
            Return Me
        End Function

        ' --- 5. Sample ---
        Public Function Sample(ByVal size As Integer) As IArrayChain Implements IArrayChain.Sample
            If CheckError() Then Return Me
            Try
                If _rank = 1 Then
                    Return CloneWithData(_arrayCom.Sample1D(_data, size, False))
                ElseIf _rank = 2 Then
                    Dim src As Array = DirectCast(_data, Array)
                    Dim totalRows As Integer = src.GetLength(0)
                    ' Row positions 0 to n-1 are shuffled with a Fisher–Yates pass and the first
                    ' size of them are taken, which picks rows without repetition. Example: 4 rows
                    ' and size 2 might leave allIndices as {2,0,3,1}, giving source rows 3 and 1
                    ' (counted from 1) in that order.
                    Dim allIndices(totalRows - 1) As Integer
                    For i As Integer = 0 To totalRows - 1 : allIndices(i) = i : Next
                    ' A new Random is created on each call with no seed argument, so a sample
                    ' cannot be reproduced from a seed.
                    Dim rng As New Random()
                    For i As Integer = totalRows - 1 To 1 Step -1
                        Dim j As Integer = rng.Next(0, i + 1)
                        Dim tmp As Integer = allIndices(i)
                        allIndices(i) = allIndices(j)
                        allIndices(j) = tmp
                    Next
                    ' A size larger than the row count is capped at the row count; size 0 gives a
                    ' 0-row result with the original column count, and a negative size makes
                    ' CreateInstance throw, which the Catch turns into an error chain.
                    Dim pickCount As Integer = Math.Min(size, totalRows)
                    Dim rowLB As Integer = src.GetLowerBound(0)
                    Dim colLB As Integer = src.GetLowerBound(1)
                    Dim colCount As Integer = src.GetLength(1)
                    Dim result As Array = Array.CreateInstance(GetType(Object),
                        New Integer() {pickCount, colCount},
                        New Integer() {1, 1})
                    For i As Integer = 0 To pickCount - 1
                        For j As Integer = 0 To colCount - 1
                            result.SetValue(src.GetValue(rowLB + allIndices(i), colLB + j), i + 1, j + 1)
                        Next
                    Next
                    Return CloneWithData(result)
                End If
            Catch ex As Exception
                Return CreateError("Sample", ex.Message)
            End Try
            Return Me
        End Function

        ' --- 6. Distinct ---
        Public Function Distinct(Optional ByVal column As Object = 1) As IArrayChain Implements IArrayChain.Distinct
            If CheckError() Then Return Me
            Try
                If _rank = 1 Then
                    ' 1D and 2D go to separate helpers; for 2D the column argument is passed on
                    ' unresolved, unlike Filter and GetColumn, which resolve it here first.
                    Return CloneWithData(_arrayCom.Distinct1D(_data, False))
                ElseIf _rank = 2 Then
                    Return CloneWithData(_arrayCom.Distinct2D(_data, column, False))
                End If
            Catch ex As Exception
                Return CreateError("Distinct", ex.Message)
            End Try
            Return Me
        End Function

        ' --- 7. Replace ---
        Public Function Replace(ByVal oldValue As Object, ByVal newValue As Object) As IArrayChain Implements IArrayChain.Replace
            If CheckError() Then Return Me
            Try
                ' No rank branch: 1D, 2D and rank-0 data all go to ReplaceInArray with the same
                ' fixed True flag.
                Return CloneWithData(_arrayCom.ReplaceInArray(_data, oldValue, newValue, True))
            Catch ex As Exception
                Return CreateError("Replace", ex.Message)
            End Try
        End Function

        ' --- 8. GetColumn ---
        Public Function GetColumn(Optional ByVal index As Object = 1) As IArrayChain Implements IArrayChain.GetColumn
            If CheckError() Then Return Me
            Try
                If _rank = 2 Then
                    ' The resolved index is 1-based; a 1D or empty chain gets an error chain here
                    ' instead of the unchanged result that Filter or Sort give.
                    Dim colIdx As Integer = ResolveColumn(index)
                    If colIdx < 1 Then Return CreateError("GetColumn", "无法解析列引用")
                    Return CloneWithData(_arrayCom.GetColumn(_data, colIdx, True, 0))
                End If
                Return CreateError("GetColumn", "仅适用于二维数组")
            Catch ex As Exception
                Return CreateError("GetColumn", ex.Message)
            End Try
        End Function

        ' --- 9. GetRow ---
        Public Function GetRow(Optional ByVal index As Integer = 1) As IArrayChain Implements IArrayChain.GetRow
            If CheckError() Then Return Me
            Try
                If _rank = 2 Then
                    ' The row index goes to the helper without a range check, so any range failure
                    ' the helper raises becomes the error chain's message.
                    Return CloneWithData(_arrayCom.GetRow(_data, index, True, 0))
                End If
                Return CreateError("GetRow", "仅适用于二维数组")
            Catch ex As Exception
                Return CreateError("GetRow", ex.Message)
            End Try
        End Function

        ' --- 10. Transpose ---
        Public Function Transpose() As IArrayChain Implements IArrayChain.Transpose
            If CheckError() Then Return Me
            Try
                If _rank = 2 Then
                    ' Only 2D data can be transposed; a 1D chain yields an error chain rather than
                    ' a single-row or single-column result.
                    Return CloneWithData(_arrayCom.Transpose2D(_data))
                End If
                Return CreateError("Transpose", "仅适用于二维数组")
            Catch ex As Exception
                Return CreateError("Transpose", ex.Message)
            End Try
        End Function

        ' --- 11. Flatten ---
        Public Function Flatten() As IArrayChain Implements IArrayChain.Flatten
            If CheckError() Then Return Me
            Try
                If _rank = 2 Then
                    ' Cells are read row by row into a zero-based 1D array using the source's own
                    ' lower bounds. Example: a 2×3 array [[a,b,c],[d,e,f]] becomes {a,b,c,d,e,f};
                    ' a 1D chain falls through and is returned unchanged.
                    Dim arr As Array = DirectCast(_data, Array)
                    Dim rowLB As Integer = arr.GetLowerBound(0)
                    Dim colLB As Integer = arr.GetLowerBound(1)
                    Dim rowCount As Integer = arr.GetLength(0)
                    Dim colCount As Integer = arr.GetLength(1)
                    Dim result(rowCount * colCount - 1) As Object
                    Dim idx As Integer = 0
                    For i As Integer = 0 To rowCount - 1
                        For j As Integer = 0 To colCount - 1
                            result(idx) = arr.GetValue(rowLB + i, colLB + j)
                            idx += 1
                        Next
                    Next
                    Return CloneWithData(result)
                End If
            Catch ex As Exception
                Return CreateError("Flatten", ex.Message)
            End Try
            Return Me
        End Function

        ' --- 12. AddColumn ---
        Public Function AddColumn(Optional ByVal data As Object = Nothing,
                                  Optional ByVal index As Integer = -1) As IArrayChain Implements IArrayChain.AddColumn
            If CheckError() Then Return Me
            Try
                ' The data argument is normalised into an Array: an array is used directly, a
                ' ListCOM is copied through its indexer from 0 to Count-1, and any other
                ' non-Nothing value becomes a one-element array; Nothing leaves arr as Nothing.
                Dim arr As Array = TryCast(data, Array)
                If arr Is Nothing AndAlso TypeOf data Is VelreDex.ListCOM.ListCOM Then
                    Dim lst As VelreDex.ListCOM.ListCOM = DirectCast(data, VelreDex.ListCOM.ListCOM)
                    Dim tempArr(lst.Count - 1) As Object
                    For i As Integer = 0 To tempArr.Length - 1
                        tempArr(i) = lst(i)
                    Next
                    arr = tempArr
                End If
                If arr Is Nothing AndAlso data IsNot Nothing Then
                    arr = New Object(0) {data}
                End If
                Dim result As Object = Nothing
                ' With no data yet, the new column becomes the whole table: an n×1 array with
                ' lower bounds 1, where n is the number of values, or a single empty cell when
                ' data is Nothing.
                If _rank = 0 Then
                    Dim vLen As Integer = If(arr IsNot Nothing, arr.Length, 1)
                    Dim newArr As Array = Array.CreateInstance(GetType(Object),
                        New Integer() {vLen, 1},
                        New Integer() {1, 1})
                    If arr IsNot Nothing Then
                        For i As Integer = 0 To arr.Length - 1
                            newArr.SetValue(arr.GetValue(arr.GetLowerBound(0) + i), i + 1, 1)
                        Next
                    End If
                    result = newArr
                ElseIf _rank = 1 Then
                    ' 1D data becomes column 1 and the new values column 2, with the shorter side
                    ' padded with Nothing. Example: current {a,b,c} and data {1,2} give a 3×2
                    ' array (a,1),(b,2),(c,Nothing); the index argument plays no part here.
                    Dim src As Array = DirectCast(_data, Array)
                    Dim lb As Integer = src.GetLowerBound(0)
                    Dim vLen As Integer = If(arr IsNot Nothing, arr.Length, 0)
                    Dim vLB As Integer = If(arr IsNot Nothing, arr.GetLowerBound(0), 0)
                    Dim maxRows As Integer = Math.Max(src.Length, vLen)
                    Dim newArr As Array = Array.CreateInstance(GetType(Object),
                        New Integer() {maxRows, 2},
                        New Integer() {1, 1})
                    For i As Integer = 0 To maxRows - 1
                        If i < src.Length Then newArr.SetValue(src.GetValue(lb + i), i + 1, 1)
                        If i < vLen Then newArr.SetValue(arr.GetValue(vLB + i), i + 1, 2)
                    Next
                    result = newArr
                ElseIf _rank = 2 Then
                    ' For 2D the index is mapped through ResolveInsertIndex against the column
                    ' count, and the original data argument is what InsertColumns receives as the
                    ' fill value.
                    Dim insertIdx As Integer = ResolveInsertIndex(index, _cols)
                    Dim val As Object = If(data, Nothing)
                    result = _arrayCom.InsertColumns(_data, insertIdx, 1, val)
                End If
                ' If the helper returns Nothing, this instance is returned unchanged rather than
                ' an empty chain.
                If result IsNot Nothing Then Return CloneWithData(result)
            Catch ex As Exception
                Return CreateError("AddColumn", ex.Message)
            End Try
            Return Me
        End Function

        ' --- 13. AddRow ---
        Public Function AddRow(Optional ByVal data As Object = Nothing,
                               Optional ByVal index As Integer = -1) As IArrayChain Implements IArrayChain.AddRow
            If CheckError() Then Return Me
            Try
                ' Data is normalised exactly as in AddColumn; there is no rank-0 branch here, so
                ' adding a row to an empty chain returns this instance unchanged.
                Dim arr As Array = TryCast(data, Array)
                If arr Is Nothing AndAlso TypeOf data Is VelreDex.ListCOM.ListCOM Then
                    Dim lst As VelreDex.ListCOM.ListCOM = DirectCast(data, VelreDex.ListCOM.ListCOM)
                    Dim tempArr(lst.Count - 1) As Object
                    For i As Integer = 0 To tempArr.Length - 1
                        tempArr(i) = lst(i)
                    Next
                    arr = tempArr
                End If
                If arr Is Nothing AndAlso data IsNot Nothing Then
                    arr = New Object(0) {data}
                End If
                Dim result As Object = Nothing
                If _rank = 1 Then
                    Dim src As Array = DirectCast(_data, Array)
                    Dim srcLB As Integer = src.GetLowerBound(0)
                    ' Nothing still reserves one slot (vLen = 1), so AddRow() on 1D data inserts a
                    ' single empty element.
                    Dim vLen As Integer = If(arr IsNot Nothing, arr.Length, 1)
                    Dim vLB As Integer = If(arr IsNot Nothing, arr.GetLowerBound(0), 0)
                    Dim insertPos As Integer
                    ' insertPos is a zero-based position in the new array. With 4 elements: -1, or
                    ' 5 and above, give 4 (append); 0 and 1 give 0 (front); 2 gives 1; -2 gives
                    ' Max(0, 4 - 2 + 1) = 3, just before the last element. Example: {a,b,c,d} with
                    ' index 2 and data "x" becomes {a,x,b,c,d}.
                    If index = -1 OrElse index >= src.Length + 1 Then
                        insertPos = src.Length
                    ElseIf index = 0 Then
                        insertPos = 0
                    ElseIf index < 0 Then
                        insertPos = Math.Max(0, src.Length + index + 1)
                    Else
                        insertPos = index - 1
                    End If
                    ' The new 1D array is zero-based whatever the source's lower bound was; the
                    ' two Array.Copy calls move the elements before and after insertPos, the later
                    ' ones shifted right by vLen.
                    Dim newArr(src.Length + vLen - 1) As Object
                    Array.Copy(src, srcLB, newArr, 0, insertPos)
                    If arr IsNot Nothing Then
                        For i As Integer = 0 To vLen - 1
                            newArr(insertPos + i) = arr.GetValue(vLB + i)
                        Next
                    End If
                    Array.Copy(src, srcLB + insertPos, newArr, insertPos + vLen, src.Length - insertPos)
                    result = newArr
                ElseIf _rank = 2 Then
                    ' 2D rows use the same 1-based mapping as AddColumn, now measured against the
                    ' row count, with -1 meaning append.
                    Dim insertIdx As Integer = ResolveInsertIndex(index, _rows)
                    Dim val As Object = If(data, Nothing)
                    result = _arrayCom.InsertRows(_data, insertIdx, 1, val)
                End If
                If result IsNot Nothing Then Return CloneWithData(result)
            Catch ex As Exception
                Return CreateError("AddRow", ex.Message)
            End Try
            Return Me
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  移除 / 切片
        ' ══════════════════════════════════════════════════════════════════════
        Public Function RemoveColumn(Optional ByVal index As Object = 1) As IArrayChain Implements IArrayChain.RemoveColumn
            ' The column is resolved here, so any reference ResolveColumnRef accepts works the
            ' same way as in GetColumn; a 1D chain gets an error chain.
            If CheckError() Then Return Me
            Try
                If _rank = 2 Then
                    Dim colIdx As Integer = ResolveColumn(index)
                    If colIdx < 1 Then Return CreateError("RemoveColumn", "无法解析列引用")
                    Return CloneWithData(_arrayCom.RemoveColumn(_data, colIdx))
                End If
                Return CreateError("RemoveColumn", "仅适用于二维数组")
            Catch ex As Exception
                Return CreateError("RemoveColumn", ex.Message)
            End Try
        End Function

        Public Function RemoveRow(Optional ByVal index As Integer = 1) As IArrayChain Implements IArrayChain.RemoveRow
            If CheckError() Then Return Me
            Try
                ' The lower-bound check runs before the rank branch, so RemoveRow(0) fails even on
                ' an empty chain; the index counts from 1 for both 1D and 2D.
                If index < 1 Then Return CreateError("RemoveRow", "索引必须大于等于1")
                If _rank = 2 Then
                    If index > _rows Then Return CreateError("RemoveRow", $"索引 {index} 超出行数 {_rows}")
                    Return CloneWithData(_arrayCom.RemoveRow(_data, index))
                ElseIf _rank = 1 Then
                    Dim src As Array = DirectCast(_data, Array)
                    If index > src.Length Then Return CreateError("RemoveRow", $"索引 {index} 超出元素数 {src.Length}")
                    ' Removing the only element gives an empty zero-based Object() rather than
                    ' Nothing, so the chain stays rank 1 with zero rows.
                    If src.Length < 2 Then Return CloneWithData(New Object() {})
                    Dim lb As Integer = src.GetLowerBound(0)
                    Dim result(src.Length - 2) As Object
                    ' Example: {a,b,c,d} with index 2 copies a, then c and d starting from lb + 2,
                    ' giving {a,c,d}.
                    Array.Copy(src, lb, result, 0, index - 1)
                    Array.Copy(src, lb + index, result, index - 1, src.Length - index)
                    Return CloneWithData(result)
                End If
            Catch ex As Exception
                Return CreateError("RemoveRow", ex.Message)
            End Try
            Return Me
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  出口方法
        ' ══════════════════════════════════════════════════════════════════════
        Public Function To1D() As Object Implements IArrayChain.To1D
            ' An error chain yields an empty Object() here rather than raising.
            If _hasError Then Return New Object() {}
            ' 1D data is returned as the stored array itself, not a copy, and keeps its original
            ' lower bound.
            If _rank = 1 Then Return _data
            If _rank = 2 Then
                Dim arr As Array = DirectCast(_data, Array)
                Dim rowLB As Integer = arr.GetLowerBound(0)
                Dim colLB As Integer = arr.GetLowerBound(1)
                Dim rowCount As Integer = arr.GetLength(0)
                Dim colCount As Integer = arr.GetLength(1)
                ' 2D data is flattened row by row exactly as Flatten does, into a zero-based array
                ' of rows × columns elements.
                Dim result(rowCount * colCount - 1) As Object
                Dim idx As Integer = 0
                For i As Integer = 0 To rowCount - 1
                    For j As Integer = 0 To colCount - 1
                        result(idx) = arr.GetValue(rowLB + i, colLB + j)
                        idx += 1
                    Next
                Next
                Return result
            End If
            Return New Object() {}
        End Function


        Public Function To2D() As Object(,) Implements IArrayChain.To2D
            If _hasError Then Return New Object(-1, -1) {}
            ' An Object(,) is returned as stored, bounds included; 2D arrays of other element
            ' types, such as Integer(,), are converted through ArrayVbaToNet.
            If _rank = 2 Then Return If(TryCast(_data, Object(,)), _arrayCom.ArrayVbaToNet(_data))
            If _rank = 1 Then
                Dim arr As Array = DirectCast(_data, Array)
                Dim lb As Integer = arr.GetLowerBound(0)
                ' 1D data becomes a zero-based n×1 column; a rank-0 or error chain gives an empty
                ' 0×0 array rather than Nothing.
                Dim result(arr.Length - 1, 0) As Object
                For i As Integer = 0 To arr.Length - 1
                    result(i, 0) = arr.GetValue(lb + i)
                Next
                Return result
            End If
            Return New Object(-1, -1) {}
        End Function

        Public Function ToJagged() As Object() Implements IArrayChain.ToJagged
            If _hasError Then Return New Object() {}
            ' 2D conversion is delegated, while 1D data is not split but wrapped as the single
            ' element of the outer array.
            If _rank = 2 Then Return _arrayCom.Convert2DToJaggedArray(_data, False)
            If _rank = 1 Then Return New Object() {_data}
            Return New Object() {}
        End Function

        Public Function Sum(ByVal column As Object) As Double Implements IArrayChain.Sum
            Try
                ' Aggregates don't test HasError, but an error chain has rank 0 and so reaches the
                ' 0.0 default; exceptions are swallowed too, so 0 can mean a real sum, an
                ' unresolved column or a failure. For 2D the column is extracted as 1D through
                ' GetColumn and then summed like 1D data.
                If _rank = 1 Then Return _arrayCom.Sum1D(_data)
                If _rank = 2 Then
                    Dim colIdx As Integer = ResolveColumn(column)
                    If colIdx < 1 Then Return 0
                    Dim colData As Object = _arrayCom.GetColumn(_data, colIdx, True, 0)
                    Return _arrayCom.Sum1D(colData)
                End If
            Catch ex As Exception
                Return 0.0
            End Try
            Return 0.0
        End Function

        Public Function Average(ByVal column As Object) As Double Implements IArrayChain.Average
            Try
                If _rank = 1 Then Return _arrayCom.Average1D(_data)
                If _rank = 2 Then
                    Dim colIdx As Integer = ResolveColumn(column)
                    If colIdx < 1 Then Return 0
                    Dim colData As Object = _arrayCom.GetColumn(_data, colIdx, True, 0)
                    Return _arrayCom.Average1D(colData)
                End If
            Catch ex As Exception
                Return 0.0
            End Try
            Return 0.0
        End Function

        Public Function Max(ByVal column As Object) As Object Implements IArrayChain.Max
            Try
                ' Max and Min return Nothing rather than 0 for an unresolved column, a rank-0
                ' chain or an exception.
                If _rank = 1 Then Return _arrayCom.Max1D(_data)
                If _rank = 2 Then
                    Dim colIdx As Integer = ResolveColumn(column)
                    If colIdx < 1 Then Return Nothing
                    Dim colData As Object = _arrayCom.GetColumn(_data, colIdx, True, 0)
                    Return _arrayCom.Max1D(colData)
                End If
            Catch ex As Exception
                Return Nothing
            End Try
            Return Nothing
        End Function

        Public Function Min(ByVal column As Object) As Object Implements IArrayChain.Min
            Try
                If _rank = 1 Then Return _arrayCom.Min1D(_data)
                If _rank = 2 Then
                    Dim colIdx As Integer = ResolveColumn(column)
                    If colIdx < 1 Then Return Nothing
                    Dim colData As Object = _arrayCom.GetColumn(_data, colIdx, True, 0)
                    Return _arrayCom.Min1D(colData)
                End If
            Catch ex As Exception
                Return Nothing
            End Try
            Return Nothing
        End Function

        Public Function Count() As Integer Implements IArrayChain.Count
            If _hasError Then Return 0
            ' Returns the row count for 2D and the element count for 1D, not the number of cells;
            ' a wrapped scalar counts as 1.
            Return _rows
        End Function

        Public Function IndexOf(ByVal value As Object) As Integer Implements IArrayChain.IndexOf
            ' 二维：返回第一次出现的行号（1起）
            Try
                If _rank = 1 Then
                    Return _arrayCom.IndexOf(_data, value, -1)
                End If
                If _rank = 2 Then
                    Dim arr As Array = DirectCast(_data, Array)
                    Dim rowLB As Integer = arr.GetLowerBound(0)
                    Dim colLB As Integer = arr.GetLowerBound(1)
                    Dim colCount As Integer = arr.GetLength(1)
                    For i As Integer = 0 To _rows - 1
                        For j As Integer = 0 To colCount - 1
                            ' Cells are compared with Object.Equals, so types must match:
                            ' searching for Integer 1 finds an Integer 1 but not the String "1" or
                            ' a Double 1.0, unlike Contains and the Find methods, which compare
                            ' ToString text.
                            If Object.Equals(arr.GetValue(rowLB + i, colLB + j), value) Then
                                ' The result counts rows from 1 whatever the array's lower bound,
                                ' and the scan is row-major, so a match in any column of a row
                                ' reports that row.
                                Return i + 1
                            End If
                        Next
                    Next
                End If
            Catch ex As Exception
                Return -1
            End Try
            Return -1
        End Function

        Public Function DebugDump(Optional ByVal label As String = "[ArrayChain]") As IArrayChain Implements IArrayChain.DebugDump
            Try
                If _hasError Then
                End If
            Catch ex As Exception
                ' silent
            End Try
            Return Me
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  条件分支
        '  根据 condition 的值，决定是否执行 action。
        '  支持的 action 值：
        '  - sort: 按第1个参数（列）和第2个参数（排序类型）排序
        '  - filter: 过滤行，保留指定行
        '  - slice: 按索引切片
        '  - shuffle: 随机打乱行顺序
        '  - trimall: 剪裁空白字符
        '  - removeemptyrows: 移除空行
        '  - distinct: 去重
        '  - sample: 随机抽样
        '  - transpose: 转置
        '  - flatten: 展平
        '  - getColumn: 获取指定列
        ' ══════════════════════════════════════════════════════════════════════

        Public Function IfThen(ByVal condition As Boolean, ByVal action As String,
                               ByVal ParamArray args() As Object) As IArrayChain Implements IArrayChain.IfThen
            ' A false condition returns a new chain over the same data, so both outcomes yield a
            ' new instance.
            If CheckError() Then Return Me
            If Not condition Then Return CloneWithData(_data)

            Try
                ' action is lower-cased before matching, so "getColumn" and "GETCOLUMN" both
                ' select GetColumn; a Nothing action throws here and is caught below as an error
                ' chain.
                Select Case action.ToLower()
                    Case "sort"
                        ' Arguments are taken by position from args and converted with CStr or
                        ' CInt; when too few are supplied the case falls out of the Select and the
                        ' unchanged copy at the end is returned instead of an error.
                        If args.Length >= 2 Then Return Sort(CStr(args(0)), CStr(args(1)))
                    Case "filter"
                        If args.Length >= 2 Then Return Filter(args(0), CStr(args(1)))
                    Case "slice"
                        If args.Length >= 1 Then
                            Dim rowIndices As String = CStr(args(0))
                            Dim colIndices As String = If(args.Length >= 2, CStr(args(1)), "")
                            Return SliceByIndices(rowIndices, colIndices)
                        End If
                    Case "shuffle"
                        Return Shuffle()
                    Case "trimall"
                        Return TrimAll()
                    Case "removeemptyrows"
                        Return RemoveEmptyRows()
                    Case "distinct"
                        If args.Length >= 1 Then Return Distinct(args(0))
                    Case "sample"
                        If args.Length >= 1 Then Return Sample(CInt(args(0)))
                    Case "transpose"
                        Return Transpose()
                    Case "flatten"
                        Return Flatten()
                    Case "getcolumn"
                        If args.Length >= 1 Then Return GetColumn(args(0))
                End Select

            Catch ex As Exception
                ' Only failures in the dispatch itself, such as a CStr or CInt conversion, are
                ' labelled "IfThen-" plus the action; the called methods catch their own errors
                ' and name themselves.
                Return CreateError("IfThen-" & action, ex.Message)
            End Try
            ' Reached for unknown actions and for known ones missing their required arguments.
            Return CloneWithData(_data)
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  条件分支短路
        ' ══════════════════════════════════════════════════════════════════════
        Public Function IfEmpty(ByVal defaultValue As Object) As IArrayChain Implements IArrayChain.IfEmpty
            If CheckError() Then Return Me
            ' defaultValue goes through SetData in the new chain, so a scalar default becomes a
            ' one-element 1D array; a non-empty chain is returned as this same instance.
            If IsEmpty Then Return CloneWithData(defaultValue)
            Return Me
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  元素获取
        ' ══════════════════════════════════════════════════════════════════════
        Public Function Head(Optional ByVal n As Integer = 5) As IArrayChain Implements IArrayChain.Head
            If CheckError() Then Return Me
            ' A zero or negative n is replaced by 5 rather than producing an empty result; Tail
            ' applies the same rule.
            If n <= 0 Then n = 5
            Try
                Return CloneWithData(_arrayCom.Head(_data, n))
            Catch ex As Exception
                Return CreateError("Head", ex.Message)
            End Try
        End Function

        Public Function Tail(Optional ByVal n As Integer = 5) As IArrayChain Implements IArrayChain.Tail
            If CheckError() Then Return Me
            If n <= 0 Then n = 5
            Try
                Return CloneWithData(_arrayCom.Tail(_data, n))
            Catch ex As Exception
                Return CreateError("Tail", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  反转数据
        ' ══════════════════════════════════════════════════════════════════════
        Public Function Reverse() As IArrayChain Implements IArrayChain.Reverse

            If CheckError() Then Return Me
            Try
                ' 1D and 2D use separate helpers; rank 0 falls through and returns this instance.
                If _rank = 1 Then Return CloneWithData(_arrayCom.Reverse1D(_data))
                If _rank = 2 Then Return CloneWithData(_arrayCom.Reverse2D(_data))
            Catch ex As Exception
                Return CreateError("Reverse", ex.Message)
            End Try
            Return Me
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  切片
        ' ══════════════════════════════════════════════════════════════════════

        Public Function SliceByIndices(ByVal rowIndices As String,
                                Optional ByVal colIndices As String = "") As IArrayChain Implements IArrayChain.SliceByIndices
            If CheckError() Then Return Me
            Try
                If _rank = 1 Then
                    ' rowIndices, and for 2D colIndices, go to the helper as strings;
                    ' ParseIndicesArg is not used on this path, so its relative-index rules don't
                    ' apply here.
                    Return CloneWithData(_arrayCom.Slice1DByIndices(_data, rowIndices))
                End If
                If _rank = 2 Then
                    Return CloneWithData(_arrayCom.Slice2DByIndices(_data, rowIndices, colIndices))
                End If
            Catch ex As Exception
                Return CreateError("SliceByIndices", ex.Message)
            End Try
            Return Me
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  Range切片
        ' ══════════════════════════════════════════════════════════════════════
        Public Function Range2D(ByVal address As String) As IArrayChain Implements IArrayChain.Range2D
            If CheckError() Then Return Me
            Try
                If _rank = 2 Then
                    ' The address string is interpreted by the helper, and the third argument is
                    ' always Nothing.
                    Return CloneWithData(_arrayCom.Range2D(_data, address, Nothing))
                End If
                Return CreateError("Range2D", "仅适用于二维数组")
            Catch ex As Exception
                Return CreateError("Range2D", ex.Message)
            End Try
        End Function


        ' ══════════════════════════════════════════════════════════════════════
        '  连接
        ' ══════════════════════════════════════════════════════════════════════
        Public Function Concat(ByVal other As Object) As IArrayChain Implements IArrayChain.Concat
            If CheckError() Then Return Me
            Try
                ' Both sides must be 2D; other is accepted either as another ArrayChain, whose
                ' stored data is read directly, or as an Object(,).
                If Not _rank = 2 Then
                    Return CreateError("Concat", "仅适用于二维数组")
                End If
                Dim otherArr As Object(,) = Nothing
                If TypeOf other Is ArrayChain Then
                    Dim otherChain As ArrayChain = DirectCast(other, ArrayChain)
                    If Not otherChain._rank = 2 Then
                        Return CreateError("Concat", "对方必须也是二维数组")
                    End If
                    ' DirectCast to Object(,) works for object arrays and reference-typed 2D
                    ' arrays through array covariance; other element types throw
                    ' InvalidCastException, which the Catch turns into an error chain.
                    otherArr = DirectCast(otherChain._data, Object(,))
                Else
                    otherArr = TryCast(other, Object(,))
                    If otherArr Is Nothing Then
                        Return CreateError("Concat", "对方必须是二维数组")
                    End If
                End If
                ' The third argument to the helper is always an empty string.
                Return CloneWithData(_arrayCom.Concat2DArrayVertical(DirectCast(_data, Object(,)), otherArr, ""))
            Catch ex As Exception
                Return CreateError("Concat", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  横向连接
        ' ══════════════════════════════════════════════════════════════════════

        Public Function ConcatH(ByVal other As Object) As IArrayChain Implements IArrayChain.ConcatH
            If CheckError() Then Return Me
            Try
                If Not _rank = 2 Then
                    Return CreateError("ConcatH", "仅适用于二维数组")
                End If
                Dim otherArr As Object(,) = Nothing
                If TypeOf other Is ArrayChain Then
                    Dim otherChain As ArrayChain = DirectCast(other, ArrayChain)
                    If Not otherChain._rank = 2 Then
                        Return CreateError("ConcatH", "对方必须也是二维数组")
                    End If
                    otherArr = DirectCast(otherChain._data, Object(,))
                Else
                    otherArr = TryCast(other, Object(,))
                    If otherArr Is Nothing Then
                        Return CreateError("ConcatH", "对方必须是二维数组")
                    End If
                End If
                ' Argument handling mirrors Concat exactly; only the horizontal helper is called
                ' instead of the vertical one.
                Return CloneWithData(_arrayCom.Concat2DArrayHorizontal(DirectCast(_data, Object(,)), otherArr, ""))
            Catch ex As Exception
                Return CreateError("ConcatH", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  拼接 / 连接（字符串合并）
        ' ══════════════════════════════════════════════════════════════════════
        Public Function Join(Optional ByVal separator As String = ",") As String Implements IArrayChain.Join
            Try
                If _hasError Then Return ""
                If _rank = 1 Then
                    ' For 1D the separator joins elements; for 2D it separates columns and rows
                    ' are separated by CR+LF, while Join2D lets the caller choose the row
                    ' separator.
                    Return _arrayCom.Join1DArray(_data, separator)
                End If
                If _rank = 2 Then
                    Return _arrayCom.Join2DArray(_data, separator, vbCrLf)
                End If
            Catch ex As Exception
                Return ""
            End Try
            Return ""
        End Function

        Public Function Join2D(Optional ByVal colSep As String = ",",
                               Optional ByVal rowSep As String = vbCrLf) As String Implements IArrayChain.Join2D
            Try
                If _hasError Then Return ""
                If _rank = 2 Then
                    ' Unlike Join, Join2D returns an empty string for 1D data rather than joining
                    ' it.
                    Return _arrayCom.Join2DArray(_data, colSep, rowSep)
                End If
            Catch ex As Exception
                Return ""
            End Try
            Return ""
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  查找 / 判断
        ' ══════════════════════════════════════════════════════════════════════

        Public Function Contains(ByVal value As Object) As Boolean Implements IArrayChain.Contains
            Try
                ' 1D uses the helper's ExistsValue; 2D compares text here, matching when a cell's
                ' ToString equals the value's ToString. Example: value 5 matches cells 5, "5" and
                ' 5.0; Nothing and DBNull cells never match, and a Nothing value is compared as
                ' "", so it matches only empty strings.
                If _rank = 1 Then Return _arrayCom.ExistsValue(_data, value)
                If _rank = 2 Then
                    Dim arr As Array = DirectCast(_data, Array)
                    Dim rowLB As Integer = arr.GetLowerBound(0)
                    Dim colLB As Integer = arr.GetLowerBound(1)
                    For i As Integer = 0 To _rows - 1
                        For j As Integer = 0 To _cols - 1
                            Dim cellVal As Object = arr.GetValue(rowLB + i, colLB + j)
                            If cellVal IsNot Nothing AndAlso Not IsDBNull(cellVal) AndAlso
                               Object.Equals(cellVal.ToString(), If(value Is Nothing, "", value.ToString())) Then
                                Return True
                            End If
                        Next
                    Next
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        Public Function FindFirst(ByVal value As Object) As Object Implements IArrayChain.FindFirst
            Try
                If _rank = 1 Then
                    ' For 2D the first matching row is returned whole as a zero-based Object() of
                    ' _cols cells, using the same text comparison as Contains; no match or a
                    ' failure gives Nothing.
                    Return _arrayCom.FindFirst(_data, value)
                End If
                If _rank = 2 Then
                    Dim arr As Array = DirectCast(_data, Array)
                    Dim rowLB As Integer = arr.GetLowerBound(0)
                    Dim colLB As Integer = arr.GetLowerBound(1)
                    For i As Integer = 0 To _rows - 1
                        For j As Integer = 0 To _cols - 1
                            Dim cellVal As Object = arr.GetValue(rowLB + i, colLB + j)
                            If cellVal IsNot Nothing AndAlso Not IsDBNull(cellVal) AndAlso
                               Object.Equals(cellVal.ToString(), If(value Is Nothing, "", value.ToString())) Then
                                Dim rowData(_cols - 1) As Object
                                For k As Integer = 0 To _cols - 1
                                    rowData(k) = arr.GetValue(rowLB + i, colLB + k)
                                Next
                                Return rowData
                            End If
                        Next
                    Next
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Public Function FindLast(ByVal value As Object) As Object Implements IArrayChain.FindLast
            Try
                If _rank = 1 Then
                    Return _arrayCom.FindLast(_data, value)
                End If
                If _rank = 2 Then
                    Dim arr As Array = DirectCast(_data, Array)
                    Dim rowLB As Integer = arr.GetLowerBound(0)
                    Dim colLB As Integer = arr.GetLowerBound(1)
                    ' The scan runs from the last row and last column backwards, so the row
                    ' returned is the last row containing a match; the row itself is still copied
                    ' left to right.
                    For i As Integer = _rows - 1 To 0 Step -1
                        For j As Integer = _cols - 1 To 0 Step -1
                            Dim cellVal As Object = arr.GetValue(rowLB + i, colLB + j)
                            If cellVal IsNot Nothing AndAlso Not IsDBNull(cellVal) AndAlso
                               Object.Equals(cellVal.ToString(), If(value Is Nothing, "", value.ToString())) Then
                                Dim rowData(_cols - 1) As Object
                                For k As Integer = 0 To _cols - 1
                                    rowData(k) = arr.GetValue(rowLB + i, colLB + k)
                                Next
                                Return rowData
                            End If
                        Next
                    Next
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Public Function FindAll(ByVal value As Object) As IArrayChain Implements IArrayChain.FindAll
            If CheckError() Then Return Me
            Try
                If _rank = 1 Then
                    ' Unlike FindFirst and FindLast this returns a chain: matching rows keep their
                    ' original order and column count in a new 2D array with lower bounds 1.
                    Return CloneWithData(_arrayCom.FindAllMatches(_data, value))
                End If
                If _rank = 2 Then
                    Dim arr As Array = DirectCast(_data, Array)
                    Dim rowLB As Integer = arr.GetLowerBound(0)
                    Dim colLB As Integer = arr.GetLowerBound(1)
                    Dim matchedRows As New List(Of Object())
                    For i As Integer = 0 To _rows - 1
                        ' A row is kept as soon as any one cell matches; its remaining cells are
                        ' not examined.
                        Dim rowMatched As Boolean = False
                        For j As Integer = 0 To _cols - 1
                            Dim cellVal As Object = arr.GetValue(rowLB + i, colLB + j)
                            If cellVal IsNot Nothing AndAlso Not IsDBNull(cellVal) AndAlso
                               Object.Equals(cellVal.ToString(), If(value Is Nothing, "", value.ToString())) Then
                                rowMatched = True
                                Exit For
                            End If
                        Next
                        If rowMatched Then
                            Dim rowData(_cols - 1) As Object
                            For k As Integer = 0 To _cols - 1
                                rowData(k) = arr.GetValue(rowLB + i, colLB + k)
                            Next
                            matchedRows.Add(rowData)
                        End If
                    Next
                    Dim result As Object
                    If matchedRows.Count = 0 Then
                        ' No matches gives a 0×0 array with lower bounds 1, keeping the chain at
                        ' rank 2 but empty.
                        result = Array.CreateInstance(GetType(Object), New Integer() {0, 0}, New Integer() {1, 1})
                    Else
                        Dim resArr As Array = Array.CreateInstance(GetType(Object),
                            New Integer() {matchedRows.Count, _cols}, New Integer() {1, 1})
                        For i As Integer = 0 To matchedRows.Count - 1
                            For j As Integer = 0 To _cols - 1
                                resArr.SetValue(matchedRows(i)(j), i + 1, j + 1)
                            Next
                        Next
                        result = resArr
                    End If
                    Return CloneWithData(result)
                End If
            Catch ex As Exception
                Return CreateError("FindAll", ex.Message)
            End Try
            Return Me
        End Function

        Public Function FindIndex(ByVal predicate As String,
                                  Optional ByVal startIndex As Integer = 0) As Integer Implements IArrayChain.FindIndex
            Try
                ' Predicate search exists only for 1D; a 2D chain, a rank-0 chain or a helper
                ' exception all give -1.
                If _rank = 1 Then Return _arrayCom.FindIndex(_data, predicate, startIndex)
            Catch ex As Exception
            End Try
            Return -1
        End Function

        Public Function FindAllIndices(ByVal predicate As String) As Object Implements IArrayChain.FindAllIndices
            Try
                ' Anything but 1D data, or a helper exception, gives an empty Integer().
                If _rank = 1 Then Return _arrayCom.FindAllIndices(_data, predicate)
            Catch ex As Exception
            End Try
            Return New Integer() {}
        End Function

        Public Function BinarySearch(ByVal value As Object) As Integer Implements IArrayChain.BinarySearch
            Try
                ' Only 1D data is searched; other ranks and any exception give -1.
                If _rank = 1 Then Return _arrayCom.BinarySearch1D(_data, value)
            Catch ex As Exception
            End Try
            Return -1
        End Function


        ' ══════════════════════════════════════════════════════════════════════
        '  集合操作
        ' ══════════════════════════════════════════════════════════════════════

        Public Function Intersect(ByVal other As Object) As IArrayChain Implements IArrayChain.Intersect
            If CheckError() Then Return Me
            Try
                If _rank = 1 Then
                    ' Set operations here take only 1D data; other is passed on untouched and both
                    ' flag arguments are fixed to False, as in Except and Union.
                    Return CloneWithData(_arrayCom.Intersect1D(_data, other, False, False))
                End If
                Return CreateError("Intersect", "仅适用于一维数组")
            Catch ex As Exception
                Return CreateError("Intersect", ex.Message)
            End Try
        End Function

        Public Function Except(ByVal other As Object) As IArrayChain Implements IArrayChain.Except
            If CheckError() Then Return Me
            Try
                If _rank = 1 Then
                    Return CloneWithData(_arrayCom.Except1D(_data, other, False, False))
                End If
                Return CreateError("Except", "仅适用于一维数组")
            Catch ex As Exception
                Return CreateError("Except", ex.Message)
            End Try
        End Function


        Public Function Union(ByVal other As Object) As IArrayChain Implements IArrayChain.Union
            If CheckError() Then Return Me
            Try
                If _rank = 1 Then
                    Return CloneWithData(_arrayCom.Union1D(_data, other, False, False))
                End If
                Return CreateError("Union", "仅适用于一维数组")
            Catch ex As Exception
                Return CreateError("Union", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  比较方法
        ' ══════════════════════════════════════════════════════════════════════

        Public Function EqualsTo(ByVal other As Object, Optional ByVal ignoreCase As Boolean = False) As Boolean Implements IArrayChain.EqualsTo
            Try
                ' The stored data is compared with other as given, with no rank or error check;
                ' any exception reads as not equal.
                Return _arrayCom.ArrayEquals(_data, other, ignoreCase)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  映射
        ' ══════════════════════════════════════════════════════════════════════
        Public Function Map(ByVal mode As Integer, ByVal param As Object,
                            Optional ByVal val As Object = Nothing,
                            Optional ByVal keyColumn As Object = 1) As IArrayChain Implements IArrayChain.Map
            If CheckError() Then Return Me
            Try
                If _rank = 1 Then
                    ' 1D data is mapped directly; for 2D the key column is resolved first and
                    ' passed to Map2D together with mode, param and val.
                    Return CloneWithData(_arrayCom.Map(_data, mode, param, val))
                ElseIf _rank = 2 Then
                    Dim keyColIdx As Integer = ResolveColumn(keyColumn)
                    If keyColIdx < 1 Then Return CreateError("Map", "无法解析列引用")
                    Return CloneWithData(_arrayCom.Map2D(_data, mode, param, keyColIdx, val))
                End If
            Catch ex As Exception
                Return CreateError("Map", ex.Message)
            End Try
            Return Me
        End Function


        ' ══════════════════════════════════════════════════════════════════════
        '  类型转换方法（ConvertType）
        ' ══════════════════════════════════════════════════════════════════════

        Public Function ConvertType(ByVal typeName As String,
                                    Optional ByVal columnIndex As Object = -1,
                                    Optional ByVal dateFormat As String = "") As IArrayChain Implements IArrayChain.ConvertType
            If CheckError() Then Return Me
            Try
                Dim colIndex As Integer
                ' Integer, Long and Short values are taken as plain column numbers without
                ' resolution, so the default -1 stays -1; any other type, including Byte or
                ' Double, goes through ResolveColumn.
                If TypeOf columnIndex Is Integer OrElse TypeOf columnIndex Is Long OrElse TypeOf columnIndex Is Short Then
                    colIndex = CInt(columnIndex)
                Else
                    colIndex = ResolveColumn(columnIndex)
                End If

                ' For 2D a column below 1 means all columns: the helper is called once per column,
                ' each call working on the previous call's output. Example: with 3 columns
                ' ConvertArrayType runs on column 1, then on that result for column 2, then for
                ' column 3.
                If _rank = 2 AndAlso colIndex < 1 Then

                    Dim result As Object = _data
                    Dim colCount As Integer = DirectCast(_data, Array).GetLength(1)
                    For i As Integer = 1 To colCount
                        result = _arrayCom.ConvertArrayType(result, typeName, i, dateFormat, True, True)
                    Next
                    Return CloneWithData(result)
                End If

                ' Otherwise one call converts a single column of 2D data, or 1D data with the 2D
                ' flag False.
                Return CloneWithData(_arrayCom.ConvertArrayType(_data, typeName, colIndex, dateFormat, _rank = 2, True))
            Catch ex As Exception
                Return CreateError("ConvertType", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  设置元素
        ' ══════════════════════════════════════════════════════════════════════
        Public Function SetColumn(ByVal index As Object, ByVal data As Object) As IArrayChain Implements IArrayChain.SetColumn
            If CheckError() Then Return Me
            Try
                If _rank = 2 Then
                    Dim colIdx As Integer = ResolveColumn(index)
                    If colIdx < 1 Then Return CreateError("SetColumn", "无法解析列引用")
                    ' The column reference is resolved here, while SetRow passes its integer index
                    ' to the helper unchanged.
                    Return CloneWithData(_arrayCom.SetColumn(_data, colIdx, data))
                End If
                Return CreateError("SetColumn", "仅适用于二维数组")
            Catch ex As Exception
                Return CreateError("SetColumn", ex.Message)
            End Try
        End Function

        Public Function SetRow(ByVal index As Integer, ByVal data As Object) As IArrayChain Implements IArrayChain.SetRow
            If CheckError() Then Return Me
            Try
                If _rank = 2 Then
                    Return CloneWithData(_arrayCom.SetRow(_data, index, data))
                End If
                Return CreateError("SetRow", "仅适用于二维数组")
            Catch ex As Exception
                Return CreateError("SetRow", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  数组信息
        '  获取数组的维度、行数、列数、数据类型等信息
        ' ══════════════════════════════════════════════════════════════════════
        Public Function GetInfo() As Object Implements IArrayChain.GetInfo
            Try
                ' Any exception from the helper gives Nothing.
                Return _arrayCom.GetArrayInfo(_data)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  数列生成
        '  生成数列，返回一维数组
        ' ══════════════════════════════════════════════════════════════════════
        Public Function Sequence(ByVal startNum As Double, ByVal endNum As Double,
                                Optional ByVal stepValue As Double = 1) As IArrayChain Implements IArrayChain.Sequence
            Try
                ' Sequence replaces this instance's data in place and returns Me, unlike the chain
                ' steps; it does not check the error flag first, and a successful call clears any
                ' earlier error.
                Dim result As Object = _arrayCom.GenerateSequence(startNum, endNum, stepValue)
                SetData(result)
                _hasError = False
                _lastError = ""
            Catch ex As Exception
                ' On failure the error is recorded on this same instance and its existing data is
                ' kept, since SetData was never reached.
                SetError("Sequence", ex.Message)
            End Try
            Return Me
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  正则过滤
        '  按指定列对行进行正则过滤，保留匹配行
        '  仅适用于二维数组
        ' ══════════════════════════════════════════════════════════════════════
        Public Function RegexFilter(ByVal pattern As String,
                                    Optional ByVal keyColumn As Object = 1,
                                    Optional ByVal returnOriginal As Boolean = False,
                                    Optional ByVal emptyValue As Object = Nothing) As IArrayChain Implements IArrayChain.RegexFilter
            If CheckError() Then Return Me
            Try
                If _rank = 2 Then
                    ' An empty pattern returns an unchanged copy before the key column is
                    ' resolved, so an unresolvable column paired with an empty pattern is not
                    ' reported.
                    If String.IsNullOrEmpty(pattern) Then Return CloneWithData(_data)
                    Dim keyColIdx As Integer = ResolveColumn(keyColumn)
                    If keyColIdx < 1 Then Return CreateError("RegexFilter", "无法解析列引用")
                    Return CloneWithData(_arrayCom.Filter2DByRegex(_data, pattern, keyColIdx, returnOriginal, emptyValue))
                Else
                    Return CreateError("RegexFilter", "仅适用于二维数组")
                End If
            Catch ex As Exception
                Return CreateError("RegexFilter", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  条件筛选（高级 Filter）
        ' ══════════════════════════════════════════════════════════════════════
        Public Function Where(ByVal colSpec As Object,
                                Optional ByVal op As String = "=",
                                Optional ByVal value As Object = Nothing,
                                Optional ByVal takeNot As Boolean = False,
                                Optional ByVal includeHeader As Boolean = False,
                                Optional ByVal addRowIndex As Boolean = False) As IArrayChain Implements IArrayChain.Where
            If CheckError() Then Return Me
            Try
                If _rank = 2 Then
                    Dim result As Object = _arrayCom.Filter2DAdvanced(
                    _data, colSpec, op, value, takeNot, includeHeader, addRowIndex, False)
                    ' A Nothing result from the helper becomes a 0×0 array with lower bounds 1, so
                    ' the chain stays rank 2 and empty rather than dropping to rank 0; SetOp2D,
                    ' GroupBy and Pick do the same.
                    If result Is Nothing Then
                        Return CloneWithData(Array.CreateInstance(GetType(Object), New Integer() {0, 0}, New Integer() {1, 1}))
                    Else
                        Return CloneWithData(result)
                    End If
                End If
                Return CreateError("Where", "仅适用于二维数组")
            Catch ex As Exception
                Return CreateError("Where", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  集合操作方法
        ' ══════════════════════════════════════════════════════════════════════
        Public Function SetOp2D(ByVal op As String,
                              ByVal with_ As Object,
                              ByVal keyCols As Object,
                              Optional ByVal returnMode As String = "rows",
                              Optional ByVal ignoreCase As Boolean = False) As IArrayChain Implements IArrayChain.SetOp2D
            If CheckError() Then Return Me
            Try
                If Not _rank = 2 Then
                    Return CreateError("SetOp2D", "仅适用于二维数组")
                End If
                ' op, with_, keyCols, returnMode and ignoreCase go to the helper untouched; only
                ' the current rank is checked here.
                Dim result As Object = _arrayCom.SetOp(_data, op, with_, keyCols, returnMode, ignoreCase)
                If result Is Nothing Then
                    Return CloneWithData(Array.CreateInstance(GetType(Object), New Integer() {0, 0}, New Integer() {1, 1}))
                Else
                    Return CloneWithData(result)
                End If
            Catch ex As Exception
                Return CreateError("SetOp2D", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  分组统计（GroupBy 简版）
        ' ══════════════════════════════════════════════════════════════════════
        Public Function GroupBy(ByVal groupCol As Object, ByVal aggCol As Object,
                                Optional ByVal aggType As Object = 0) As IArrayChain Implements IArrayChain.GroupBy
            If CheckError() Then Return Me
            Try
                If Not _rank = 2 Then
                    Return CreateError("GroupBy", "仅适用于二维数组")
                End If
                ' The group and aggregate columns reach the helper unresolved; only aggType has a
                ' default here.
                Dim result As Object = _arrayCom.GroupBySimple(_data, groupCol, aggCol, aggType)
                If result Is Nothing Then
                    Return CloneWithData(Array.CreateInstance(GetType(Object), New Integer() {0, 0}, New Integer() {1, 1}))
                Else
                    Return CloneWithData(result)
                End If
            Catch ex As Exception
                Return CreateError("GroupBy", ex.Message)
            End Try
        End Function

        Public Function GroupByAdvanced(ByVal groupCols As Object, ByVal aggCols As Object, ByVal aggTypes As Object,
                                Optional ByVal addGrandTotal As Boolean = True) As IArrayChain Implements IArrayChain.GroupByAdvanced
            If CheckError() Then Return Me
            Try
                If Not _rank = 2 Then
                    Return CreateError("GroupByAdvanced", "仅适用于二维数组")
                End If
                ' The helper returns a dictionary; Nothing is treated as a configuration failure
                ' and reported as an error chain.
                Dim resultMap As DictionaryCOM.DictionaryCOM = _arrayCom.GroupByAdvanced(_data, groupCols, aggCols, aggTypes, addGrandTotal)
                If resultMap Is Nothing Then
                    Return CreateError("GroupByAdvanced", "分组失败（检查列号/聚合方式数量配对）")
                End If
                ' Only the "明细" entry is used; nothing else in the dictionary reaches the new
                ' chain.
                Dim detail As Object = resultMap("明细")
                If detail Is Nothing Then
                    ' A missing entry gives a 1×1 empty array rather than the 0×0 used elsewhere,
                    ' so the resulting chain has one row and IsEmpty False.
                    Return CloneWithData(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}))
                End If
                Return CloneWithData(detail)
            Catch ex As Exception
                Return CreateError("GroupByAdvanced", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  条件提取
        ' ══════════════════════════════════════════════════════════════════════
        Public Function Pick(ByVal spec As Object,
                             Optional ByVal arg As Object = Nothing,
                             Optional ByVal includeHeader As Boolean = False,
                             Optional ByVal addRowIndex As Boolean = False,
                             Optional ByVal returnFirst As Boolean = False,
                             Optional ByVal expandJudge As Object = Nothing,
                             Optional ByVal expandMode As String = "same",
                             Optional ByVal returnMode As String = "") As IArrayChain Implements IArrayChain.Pick
            If CheckError() Then Return Me
            Try
                If Not _rank = 2 Then
                    Return CreateError("Pick", "仅适用于二维数组")
                End If
                ' All eight options are forwarded unchanged; this wrapper adds only the rank check
                ' and the empty-result substitution.
                Dim result As Object = _arrayCom.Pick(
                _data, spec, arg, includeHeader, addRowIndex,
                returnFirst, expandJudge, expandMode, returnMode)
                If result Is Nothing Then
                    Return CloneWithData(Array.CreateInstance(GetType(Object), New Integer() {0, 0}, New Integer() {1, 1}))
                Else
                    Return CloneWithData(result)
                End If
            Catch ex As Exception
                Return CreateError("Pick", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  列截取
        ' ══════════════════════════════════════════════════════════════════════
        Public Function GetColumns(ByVal startCol As Object,
                                   Optional ByVal endCol As Object = -1) As IArrayChain Implements IArrayChain.GetColumns
            If CheckError() Then Return Me
            Try
                If Not _rank = 2 Then
                    Return CreateError("GetColumns", "仅适用于二维数组")
                End If
                ' startCol and endCol are forwarded unresolved, with -1 as the default end and a
                ' fixed 0 as the last argument.
                Return CloneWithData(_arrayCom.GetColumns(_data, startCol, endCol, 0))
            Catch ex As Exception
                Return CreateError("GetColumns", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  行列删除
        ' ══════════════════════════════════════════════════════════════════════
        Public Function RemoveRows(ByVal rowIndices As Object) As IArrayChain Implements IArrayChain.RemoveRows
            If CheckError() Then Return Me
            Try
                If Not _rank = 2 Then
                    Return CreateError("RemoveRows", "仅适用于二维数组")
                End If
                ' Indices are normalised by ParseIndicesArg against the current row count, so a
                ' string such as "2:4,-1" is expanded before the helper sees it; Nothing from the
                ' parser becomes an error chain.
                Dim indices As Object = ParseIndicesArg(rowIndices, _rows, "行")
                If indices Is Nothing Then
                    Return CreateError("RemoveRows", "无法解析行索引参数")
                End If
                Return CloneWithData(_arrayCom.RemoveRows(_data, indices))
            Catch ex As Exception
                Return CreateError("RemoveRows", ex.Message)
            End Try
        End Function

        Public Function RemoveColumns(ByVal colIndices As Object) As IArrayChain Implements IArrayChain.RemoveColumns
            If CheckError() Then Return Me
            Try
                If Not _rank = 2 Then
                    Return CreateError("RemoveColumns", "仅适用于二维数组")
                End If
                ' Same parsing as RemoveRows, measured against the column count instead.
                Dim indices As Object = ParseIndicesArg(colIndices, _cols, "列")
                If indices Is Nothing Then
                    Return CreateError("RemoveColumns", "无法解析列索引参数")
                End If
                Return CloneWithData(_arrayCom.RemoveColumns(_data, indices))
            Catch ex As Exception
                Return CreateError("RemoveColumns", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  行列插入
        ' ══════════════════════════════════════════════════════════════════════
        Public Function InsertRows(ByVal rowIndex As Integer, ByVal count As Integer,
                                   Optional ByVal fillValue As Object = Nothing) As IArrayChain Implements IArrayChain.InsertRows
            If CheckError() Then Return Me
            Try
                If Not _rank = 2 Then
                    Return CreateError("InsertRows", "仅适用于二维数组")
                End If
                If count < 1 Then
                    Return CreateError("InsertRows", "插入行数必须大于0")
                End If
                ' rowIndex is passed raw, without the ResolveInsertIndex mapping AddRow applies,
                ' so values such as -1 and 0 reach the helper unchanged; InsertColumns behaves the
                ' same way.
                Return CloneWithData(_arrayCom.InsertRows(_data, rowIndex, count, fillValue))
            Catch ex As Exception
                Return CreateError("InsertRows", ex.Message)
            End Try
        End Function

        Public Function InsertColumns(ByVal colIndex As Integer, ByVal count As Integer,
                                      Optional ByVal fillValue As Object = Nothing) As IArrayChain Implements IArrayChain.InsertColumns
            If CheckError() Then Return Me
            Try
                If Not _rank = 2 Then
                    Return CreateError("InsertColumns", "仅适用于二维数组")
                End If
                If count < 1 Then
                    Return CreateError("InsertColumns", "插入列数必须大于0")
                End If
                Return CloneWithData(_arrayCom.InsertColumns(_data, colIndex, count, fillValue))
            Catch ex As Exception
                Return CreateError("InsertColumns", ex.Message)
            End Try
        End Function


        Public Function MergeColumns(ByVal mergeCols As Object,
                               Optional ByVal separator As String = vbTab,
                               Optional ByVal mergeMode As Integer = 0) As IArrayChain Implements IArrayChain.MergeColumns
            If CheckError() Then Return Me
            Try
                If Not _rank = 2 Then
                    Return CreateError("MergeColumns", "仅适用于二维数组")
                End If
                ' mergeCols, separator (a tab by default) and mergeMode go to MergeColumns2D
                ' unchanged.
                Return CloneWithData(_arrayCom.MergeColumns2D(_data, mergeCols, separator, mergeMode))
            Catch ex As Exception
                Return CreateError("MergeColumns", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  数据类型转换（Cast）
        '  通用强制类型/格式转换，统一入口
        ' ══════════════════════════════════════════════════════════════════════
        Public Function Cast(ByVal to_ As String,
                       Optional ByVal spec_ As String = "",
                       Optional ByVal base_ As Integer = 0,
                       Optional ByVal arg As Object = Nothing) As IArrayChain Implements IArrayChain.Cast
            If CheckError() Then Return Me
            Try
                ' No rank check: data of any shape, including Nothing, is handed to the helper
                ' with all four options.
                Return CloneWithData(_arrayCom.Cast(_data, to_, spec_, base_, arg))
            Catch ex As Exception
                Return CreateError("Cast", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  列表连接
        ' ══════════════════════════════════════════════════════════════════════
        Public Function ConcatList(ByVal list As Object) As IArrayChain Implements IArrayChain.ConcatList
            If CheckError() Then Return Me
            Try
                If Not _rank = 2 Then
                    Return CreateError("ConcatList", "当前必须为二维数组")
                End If
                ' TryCast requires the concrete ListCOM type; any other collection, arrays
                ' included, is rejected.
                Dim tmp = TryCast(list, VelreDex.ListCOM.ListCOM)
                If tmp Is Nothing Then
                    Return CreateError("ConcatList", "参数必须是 ListCOM")
                End If
                ' Items are copied into a fresh ListCOM, so the caller's list is not changed when
                ' the current data is appended; that data is added last, after the list's own
                ' items.
                Dim listParam As New VelreDex.ListCOM.ListCOM
                For i As Integer = 0 To tmp.Count - 1
                    listParam.Add(tmp(i))
                Next i
                listParam.Add(_data)
                Dim result As Object = _arrayCom.ConcatList2DArrayVertical(listParam)
                If result Is Nothing Then
                    Return CreateError("ConcatList", "列数不一致或列表为空")
                Else
                    Return CloneWithData(result)
                End If

            Catch ex As Exception
                Return CreateError("ConcatList", ex.Message)
            End Try
        End Function

        Public Function ConcatListH(ByVal list As Object) As IArrayChain Implements IArrayChain.ConcatListH
            If CheckError() Then Return Me
            Try
                If Not _rank = 2 Then
                    Return CreateError("ConcatListH", "当前必须为二维数组")
                End If
                Dim tmp = TryCast(list, VelreDex.ListCOM.ListCOM)
                If tmp Is Nothing Then
                    Return CreateError("ConcatListH", "参数必须是 ListCOM")
                End If

                ' Same copy-then-append order as ConcatList, so this chain's data is again the
                ' final item handed to the helper.
                Dim listParam As New VelreDex.ListCOM.ListCOM
                For i As Integer = 0 To tmp.Count - 1
                    listParam.Add(tmp(i))
                Next i
                listParam.Add(_data)
                Dim result As Object = _arrayCom.ConcatList2DArrayHorizontal(listParam)
                If result Is Nothing Then
                    Return CreateError("ConcatListH", "行数不一致或列表为空")
                Else
                    Return CloneWithData(result)
                End If
            Catch ex As Exception
                Return CreateError("ConcatListH", ex.Message)
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  索引参数统一解析器
        ' ══════════════════════════════════════════════════════════════════════
        Private Function ParseIndicesArg(ByVal arg As Object, ByVal maxCount As Integer,
                                         ByVal dimName As String) As Object
            ' Turns a row or column selector into something the removal helpers can use: a 1D
            ' array passes through, a ListCOM is copied to Object(), a string is parsed as a
            ' selector list, and a lone number is resolved; anything unusable gives Nothing.
            If arg Is Nothing Then Return Nothing
            Dim idx As Integer

            If TypeOf arg Is Array Then
                Dim arr As Array = DirectCast(arg, Array)
                ' Arrays are returned as given, with no range check and no resolution of negative
                ' indices; only arrays that are not 1D are refused.
                If Not arr.Rank = 1 Then Return Nothing
                Return arg
            End If

            ' A ListCOM with Count 0 yields an empty Object() rather than Nothing, so it is not
            ' reported as unparsable.
            If TypeOf arg Is VelreDex.ListCOM.ListCOM Then
                Dim lst As VelreDex.ListCOM.ListCOM = DirectCast(arg, VelreDex.ListCOM.ListCOM)
                Dim tmp(lst.Count - 1) As Object
                For i As Integer = 0 To tmp.Length - 1
                    tmp(i) = lst(i)
                Next
                Return tmp
            End If

            If TypeOf arg Is String Then
                Dim rangeStr As String = CStr(arg).Trim()
                If rangeStr = "" Then Return Nothing

                ' The list keeps first-seen order while the HashSet drops repeats. Example with
                ' maxCount 10: "2, -1, 4:6, 5, :2" adds 2, then 10, then 4, 5 and 6, skips the
                ' repeated 5, then adds 1 from ":2" and skips its 2, giving {2,10,4,5,6,1}.
                Dim indexList As New List(Of Integer)
                Dim hashSet As New HashSet(Of Integer)
                Dim parts As String() = rangeStr.Split(","c)

                For Each partRaw As String In parts
                    Dim part As String = partRaw.Trim()
                    If part = "" Then Continue For

                    ' In a range an empty start means 1 and an empty end means maxCount, so "3:"
                    ' runs to the last index; anything after a second colon is ignored.
                    If part.Contains(":"c) Then
                        Dim subParts As String() = part.Split(":"c)
                        Dim rangeStart As Integer = 1
                        Dim rangeEnd As Integer = maxCount

                        If subParts(0).Trim() <> "" Then
                            rangeStart = ResolveRelIndex(subParts(0).Trim(), maxCount)
                        End If
                        If subParts.Length >= 2 AndAlso subParts(1).Trim() <> "" Then
                            rangeEnd = ResolveRelIndex(subParts(1).Trim(), maxCount)
                        End If

                        ' Range ends are clamped into 1..maxCount rather than rejected; a reversed
                        ' range such as "6:4", or an end that fails to parse and so resolves to 0,
                        ' adds nothing.
                        rangeStart = Math.Max(1, rangeStart)
                        rangeEnd = Math.Min(maxCount, rangeEnd)

                        For r As Integer = rangeStart To rangeEnd
                            If hashSet.Add(r) Then indexList.Add(r)
                        Next
                    Else
                        ' A single token outside 1..maxCount, including a non-numeric one that
                        ' resolves to 0, is silently dropped.
                        idx = ResolveRelIndex(part, maxCount)
                        If idx >= 1 AndAlso idx <= maxCount Then
                            If hashSet.Add(idx) Then indexList.Add(idx)
                        End If
                    End If
                Next

                ' A string that produced no valid index at all is reported as Nothing.
                If indexList.Count = 0 Then Return Nothing
                Return indexList.ToArray()
            End If

            ' Other values are handled through their text: an Integer -2 with maxCount 10 becomes
            ' {9}, while text that is not an integer, such as 2.5, gives Nothing. The first
            ' TryParse only gates; ResolveRelIndex parses again to apply the negative rule.
            If Integer.TryParse(arg.ToString(), idx) Then
                idx = ResolveRelIndex(arg.ToString(), maxCount)
                If idx >= 1 AndAlso idx <= maxCount Then
                    Return New Integer() {idx}
                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Negative tokens count back from the end: with maxCount 10, "-1" gives 10 and "-3" gives
        ''' 8. "0" stays 0, a token that isn't an integer also gives 0, and offsets past -maxCount
        ''' give 0 or less, all of which callers treat as out of range.
        ''' </summary>
        Private Function ResolveRelIndex(ByVal token As String, ByVal maxCount As Integer) As Integer
            Dim idx As Integer
            If Not Integer.TryParse(token, idx) Then Return 0
            If idx < 0 Then idx = maxCount + idx + 1
            Return idx
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  内部辅助方法
        ' ══════════════════════════════════════════════════════════════════════
        Private Function CheckError() As Boolean
            ' Chain steps return Me when this is True, which is how an error travels unchanged to
            ' the end of a chain.
            Return _hasError
        End Function

        ''' <summary>
        ''' Marks this instance in place, unlike CreateError, which leaves the instance alone and
        ''' builds a new error chain; used while the current instance itself is being loaded or
        ''' filled.
        ''' </summary>
        Private Sub SetError(ByVal stepName As String, ByVal message As String)
            _hasError = True
            _lastError = $"[{stepName}] {message}"
        End Sub

        Private Function ResolveColumn(colRef As Object) As Integer
            ' Column references are interpreted against the current data, so the same reference
            ' can resolve differently after a step has changed the columns.
            Return _arrayCom.ResolveColumnRef(_data, colRef)
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  JSON 输出
        ' ══════════════════════════════════════════════════════════════════════

        Public Function ToJson(Optional hasHeader As Boolean = False) As String Implements IArrayChain.ToJson
            Try
                ' Error chains and chains with no data give "[]", and so does any exception during
                ' formatting.
                If _hasError Then Return "[]"
                If _data Is Nothing Then Return "[]"

                Dim sb As New System.Text.StringBuilder()
                Dim arr As Array = TryCast(_data, Array)

                ' 标量处理
                If arr Is Nothing Then
                    Return "[" & JsonEscape(CStr(_data)) & "]"
                End If

                ' 1D values are written through JsonValue, so numbers and booleans stay unquoted
                ' and Nothing becomes null.
                If _rank = 1 Then
                    ' 一维数组：输出 ["A","B","C"]
                    sb.Append("[")
                    Dim lb As Integer = arr.GetLowerBound(0)
                    For i As Integer = 0 To arr.Length - 1
                        If i > 0 Then sb.Append(",")
                        sb.Append(JsonValue(arr.GetValue(lb + i)))
                    Next
                    sb.Append("]")
                    Return sb.ToString()
                End If

                If _rank = 2 Then
                    Dim rowLB As Integer = arr.GetLowerBound(0)
                    Dim colLB As Integer = arr.GetLowerBound(1)
                    Dim totalRows As Integer = arr.GetLength(0)
                    Dim totalCols As Integer = arr.GetLength(1)

                    ' The header form needs at least one data row below the header; a single-row
                    ' array with hasHeader True falls back to the array-of-arrays form. Example:
                    ' [["id","qty"],["a",3]] gives [{"id":"a","qty":3}].
                    If hasHeader AndAlso totalRows >= 2 Then
                        ' 有表头：读取首行为键名，从第二行开始生成键值对对象
                        Dim keys(totalCols - 1) As String
                        For j As Integer = 0 To totalCols - 1
                            Dim h As Object = arr.GetValue(rowLB, colLB + j)
                            ' A Nothing header cell is named by its position, so the third one
                            ' becomes "col3"; repeated header texts are written as repeated keys.
                            keys(j) = If(h IsNot Nothing, h.ToString(), "col" & (j + 1))
                        Next

                        sb.Append("[")
                        For i As Integer = 1 To totalRows - 1
                            If i > 1 Then sb.Append(",")
                            sb.Append("{")
                            For j As Integer = 0 To totalCols - 1
                                If j > 0 Then sb.Append(",")
                                sb.Append(JsonEscape(keys(j)))
                                sb.Append(":")
                                sb.Append(JsonValue(arr.GetValue(rowLB + i, colLB + j)))
                            Next
                            sb.Append("}")
                        Next
                        sb.Append("]")
                    Else
                        ' 无表头：每行输出 [v1,v2,...]
                        sb.Append("[")
                        ' Without a header every row, the first included, becomes a JSON array,
                        ' e.g. [[1,"x"],[2,"y"]].
                        For i As Integer = 0 To totalRows - 1
                            If i > 0 Then sb.Append(",")
                            sb.Append("[")
                            For j As Integer = 0 To totalCols - 1
                                If j > 0 Then sb.Append(",")
                                sb.Append(JsonValue(arr.GetValue(rowLB + i, colLB + j)))
                            Next
                            sb.Append("]")
                        Next
                        sb.Append("]")
                    End If
                    Return sb.ToString()
                End If

                Return "[]"
            Catch ex As Exception
                Return "[]"
            End Try
        End Function

        Public Function ToJson2D(Optional ByVal section As Object = Nothing,
                         Optional ByVal titles As Object = Nothing,
                         Optional ByVal keyMapping As Object = Nothing,
                         Optional ByVal isImport As Boolean = True,
                         Optional ByVal extend As Boolean = True) As String Implements IArrayChain.ToJson2D
            Try
                If _hasError Then Return "[]"
                ' Only 2D data is converted; error chains, non-2D chains and any exception give
                ' "[]".
                If Not _rank = 2 Then Return "[]"

                ' section takes effect only as a boxed FieldMapping.DataSection; any other value,
                ' including a plain integer, leaves the SingleRecord default.
                Dim sec As FieldMapping.DataSection = FieldMapping.DataSection.SingleRecord
                If section IsNot Nothing AndAlso TypeOf section Is FieldMapping.DataSection Then
                    sec = DirectCast(section, FieldMapping.DataSection)
                End If

                Return _arrayCom.Convert2DToJson(_data, sec, titles, keyMapping, isImport, extend)
            Catch ex As Exception
                Return "[]"
            End Try
        End Function

        ''' <summary>
        ''' Returns the text already wrapped in double quotes, escaping backslash, quote, CR, LF and
        ''' tab with their short forms.
        ''' </summary>
        Private Function JsonEscape(ByVal s As String) As String
            If s Is Nothing Then Return ""
            Dim sb As New System.Text.StringBuilder(s.Length + 2)
            sb.Append(""""c)
            For Each ch As Char In s
                Select Case ch
                    Case "\"c : sb.Append("\\")
                    Case """"c : sb.Append("\""")
                    Case vbCr : sb.Append("\r")
                    Case vbLf : sb.Append("\n")
                    Case vbTab : sb.Append("\t")
                    Case Else
                        If ch < Chr(32) Then
                            sb.Append("\u" & AscW(ch).ToString("x4"))
                        Else
                            sb.Append(ch)
                        End If
                End Select
            Next
            sb.Append(""""c)
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Chooses the JSON form by runtime type: null for Nothing and DBNull, quoted text for
        ''' strings, bare true or false for Boolean.
        ''' </summary>
        Private Function JsonValue(ByVal val As Object) As String
            If val Is Nothing OrElse IsDBNull(val) Then Return "null"
            If TypeOf val Is String Then Return JsonEscape(CStr(val))
            If TypeOf val Is Boolean Then Return If(CBool(val), "true", "false")
            ' Dates become quoted strings in the fixed yyyy-MM-dd HH:mm:ss pattern, dropping
            ' milliseconds and any time zone.
            If TypeOf val Is DateTime Then Return JsonEscape(CDate(val).ToString("yyyy-MM-dd HH:mm:ss"))
            If TypeOf val Is Decimal Then Return CDec(val).ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' Numbers use the invariant culture so the decimal point is always ".", e.g. 1.5 stays
            ' 1.5 even where the current culture would write 1,5.
            If TypeOf val Is Double OrElse TypeOf val Is Single Then Return Convert.ToString(val, System.Globalization.CultureInfo.InvariantCulture)
            If TypeOf val Is Integer OrElse TypeOf val Is Long OrElse TypeOf val Is Short Then Return Convert.ToString(val, System.Globalization.CultureInfo.InvariantCulture)
            ' Types not listed above, such as Byte or other numeric types, fall through to their
            ' ToString text and are written as JSON strings, so a Byte 7 becomes "7" in quotes.
            Return JsonEscape(val.ToString())
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  输出到字符串
        ' ══════════════════════════════════════════════════════════════════════
        Public Overrides Function ToString() As String
            ' Reports only the cached shape, e.g. "ArrayChain(Rank=2, Rows=3, Cols=4)", and says
            ' nothing about contents or error state.
            Return $"ArrayChain(Rank={_rank}, Rows={_rows}, Cols={_cols})"
        End Function

    End Class

End Namespace
