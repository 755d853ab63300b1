' Declares the COM-visible dual array toolkit for building, sorting, filtering, slicing,
' reshaping, set operations, aggregation and JSON export over one- and two-dimensional arrays.
' Most members take the array as Object, and many take it ByRef, so the implementation may replace
' the caller's variable. Because the interface is dual with a fixed Guid, early-bound clients
' depend on member order and signatures. Late-bound named arguments depend on parameter names, so
' new members belong at the end and names must stay as they are.
Imports System.Runtime.InteropServices

Namespace ArrayCOM
<ComVisible(True)>
<Guid("E7A1B3C4-5D6F-4A2B-9C8D-1E3F5A7B9D0B")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IArrayCOM

#Region "2d and 1d array question with header row"
    ''' <summary>
    ''' The first two creators take only sizes and an example flag; CreateVba2DArray adds baseIndex,
    ''' default 1, and an optional headers Object.
    ''' </summary>
    Function Create1Based2DArray(rowCount As Integer, colCount As Integer, Optional Example As Boolean = False) As Object(,)
    Function CreateNet2DArray(rowCount As Integer, colCount As Integer, Optional example As Boolean = False) As Object(,)
    Function CreateVba2DArray(rowCount As Integer, colCount As Integer, Optional example As Boolean = False, Optional baseIndex As Integer = 1, Optional headers As Object = Nothing) As Object(,)
#End Region

    ''' <summary>
    ''' The sorts take the array ByRef and also return Object; sortType defaults to "ta" in Sort1D
    ''' and Sort2D, while Sort2DAdvanced carries everything in one columnSpecs string.
    ''' </summary>
    Function Sort1D(ByRef arr As Object, Optional sortType As String = "ta") As Object
    Function Sort2D(ByRef arr As Object, columnSpec As String, Optional sortType As String = "ta") As Object
    Function Sort2DAdvanced(ByRef arr As Object, columnSpecs As String) As Object
    ''' <summary>
    ''' Both Distinct members default returnIndex to False; Distinct2D takes keyColumns as Object
    ''' rather than Integer.
    ''' </summary>
    Function Distinct1D(data As Object, Optional returnIndex As Boolean = False) As Object
    Function Distinct2D(data As Object, keyColumns As Object, Optional returnIndex As Boolean = False) As Object
    ''' <summary>
    ''' returnType defaults to 3, and groupColumn and checkColumn are Object.
    ''' </summary>
    Function CrossCheck2D(data As Object, groupColumn As Object, checkColumn As Object, Optional returnType As Integer = 3) As Object
    Function Filter1D(data As Object, pattern As String) As Object
    ''' <summary>
    ''' Filter2D requires an Integer keyColumn, Filter2DByRegex defaults it to 1 and adds
    ''' returnOriginal and emptyValue, and Filter2DAdvanced takes an Object colSpec with op
    ''' defaulting to "=".
    ''' </summary>
    Function Filter2D(data As Object, keyColumn As Integer, pattern As String) As Object
    Function Filter2DByRegex(data As Object, pattern As String, Optional keyColumn As Integer = 1, Optional returnOriginal As Boolean = False, Optional emptyValue As Object = Nothing) As Object
    Function Filter2DAdvanced(data As Object, colSpec As Object, Optional op As String = "=", Optional value As Object = Nothing, Optional takeNot As Boolean = False, Optional includeHeader As Boolean = False, Optional addRowIndex As Boolean = False, Optional useCachedStartRow As Boolean = False) As Object
    Function Reverse1D(ByRef arr As Object) As Object
    Function Reverse2D(ByRef arr As Object) As Object
    ''' <summary>
    ''' Flatten2DToArrayOfArrays and ConvertJaggedArrayTo2D both require a byRows flag with no
    ''' default, so the caller states the orientation on every call.
    ''' </summary>
    Function Flatten2DToArrayOfArrays(ByRef arr2D As Object, byRows As Boolean) As Object
    Function ConvertJaggedArrayTo2D(ByRef arrayOfArrays As Object, byRows As Boolean) As Object
    Function ToVBA2DArray(source As Object) As Object(,)
    Function ArrayVbaToNet(vbaArray As Object) As Object(,)
    ''' <summary>
    ''' ArrayNetToVba takes Object(,) but returns the general Array type, which in .NET can also
    ''' describe arrays whose lower bound is not zero.
    ''' </summary>
    Function ArrayNetToVba(netArray As Object(,)) As Array
    Function ResizeArray(ByRef arr As Object, newSize As Object) As Object
    ''' <summary>
    ''' IndexOf and LastIndexOf default startIndex to -1, unlike FindIndex, which defaults it to 0.
    ''' </summary>
    Function IndexOf(ByRef arr As Object, value As Object, Optional startIndex As Integer = -1) As Integer
    Function LastIndexOf(ByRef arr As Object, value As Object, Optional startIndex As Integer = -1) As Integer
    Function ExistsValue(ByRef arr As Object, value As Object) As Boolean
    Function FindFirst(ByRef arr As Object, value As Object) As Object
    Function FindLast(ByRef arr As Object, value As Object) As Object
    Function FindAllMatches(ByRef arr As Object, value As Object) As Object
    ''' <summary>
    ''' Map takes a numeric mode plus param; Map2D adds keyColumn, default 1.
    ''' </summary>
    Function Map(inputArray As Object, mode As Integer, param As Object, Optional val As Object = Nothing) As Object
    Function Map2D(inputArray As Object, mode As Integer, param As Object, Optional keyColumn As Integer = 1, Optional val As Object = Nothing) As Object
    ''' <summary>
    ''' Defaults: columnIndex -1, dateFormat empty, return2D False, dateFailReturnOriginal True.
    ''' </summary>
    Function ConvertArrayType(ByRef arr As Object, conversionType As String, Optional columnIndex As Integer = -1, Optional dateFormat As String = "", Optional return2D As Boolean = False, Optional dateFailReturnOriginal As Boolean = True) As Object
    ''' <summary>
    ''' Returns a typed Object() rather than Object, as do the two ToObjectArray converters below.
    ''' </summary>
    Function Convert2DToJaggedArray(sourceData As Object, Optional byColumns As Boolean = False) As Object()
    Function Join1DArray(array As Object, Optional separator As String = ",") As String
    Function Join2DArray(array As Object, Optional columnSeparator As String = ",", Optional rowSeparator As String = vbCrLf) As String
    Function VbaArrayToObjectArray(comArray As Object) As Object()
    Function NetArrayToObjectArray(netArray As Object()) As Object()
    Function Version() As String
    Function Transpose2D(ByRef arr As Object) As Object
    ''' <summary>
    ''' Base defaults differ: Transpose1D and Array1DToRow default to 1, while Array1DToColumn and
    ''' ResetArrayBounds default to 0.
    ''' </summary>
    Function Transpose1D(ByRef arr As Object, Optional asRow As Boolean = True, Optional baseIndex As Integer = 1) As Object
    Function Array1DToColumn(ByRef arr As Object, Optional baseIndex As Integer = 0) As Object
    Function Array1DToRow(ByRef arr As Object, Optional baseIndex As Integer = 1) As Object
    Function ResetArrayBounds(ByRef arr As Object, Optional newBase As Integer = 0) As Object

#Region "顺序索引数组"
    ''' <summary>
    ''' Indices arrive as a String here; Slice2DByIndices takes rows as String but columns as
    ''' Object, both defaulting to empty.
    ''' </summary>
    Function Slice1DByIndices(ByRef arr As Object, indices As String) As Object
    Function Slice2DByIndices(ByRef arr As Object, Optional rowIndices As String = "", Optional colIndices As Object = "") As Object
    ''' <summary>
    ''' Head and Tail default n to 5.
    ''' </summary>
    Function Head(data As Object, Optional n As Integer = 5) As Object
    Function Tail(data As Object, Optional n As Integer = 5) As Object
    Function FillArray(length As Integer, fillValue As Object, Optional startValue As Object = Nothing) As Object
    Function FillArray2D(rows As Integer, cols As Integer, fillValue As Object) As Object
    Function CreateDictionaries(count As Integer) As Object
    ''' <summary>
    ''' Every bound and both arrays are typed Object, so row and column positions can arrive as any
    ''' Variant.
    ''' </summary>
    Function CopyRegionToNew(sourceArray As Object, srcRowStart As Object, srcColStart As Object, srcRowEnd As Object, srcColEnd As Object, destArray As Object, destRowStart As Object, destColStart As Object) As Object
    Function GenerateSequence(startNum As Double, endNum As Double, Optional stepValue As Double = 1) As Object
    Function IsSingleValue(args As Object, Optional treatDelimitedAsMulti As Boolean = False) As Boolean
#End Region

    ''' <summary>
    ''' GetColumn takes colIndex as Object, default 1, with to1DArray True and newBase 0;
    ''' GetColumnSafe takes appName and a 一维化数据 string instead of those flags.
    ''' </summary>
    Function GetColumn(ByRef arr As Object, Optional colIndex As Object = 1, Optional to1DArray As Boolean = True, Optional newBase As Integer = 0) As Object
    Function GetColumnSafe(ByRef arr As Object, Optional colIndex As Object = 1, Optional appName As String = "", Optional 一维化数据 As String = "") As Object
    ''' <summary>
    ''' Turns an Object column reference into an Integer; several other members accept columns as
    ''' Object.
    ''' </summary>
    Function ResolveColumnRef(arr As Object, colRef As Object) As Integer
    ''' <summary>
    ''' startRow is Integer while GetColumns takes startCol and endCol as Object; both end arguments
    ''' default to -1.
    ''' </summary>
    Function GetRows(ByRef arr As Object, startRow As Integer, Optional endRow As Integer = -1, Optional newBase As Integer = 0) As Object
    Function GetColumns(ByRef arr As Object, startCol As Object, Optional endCol As Object = -1, Optional newBase As Integer = 0) As Object
    ''' <summary>
    ''' From SetColumn to RemoveColumns, the editors take the array ByRef and an Integer position,
    ''' except RemoveRows and RemoveColumns, which take positions as Object.
    ''' </summary>
    Function SetColumn(ByRef arr As Object, colIndex As Integer, columnData As Object) As Object
    Function InsertColumns(ByRef arr As Object, colIndex As Integer, count As Integer, Optional fillValue As Object = Nothing) As Object
    Function InsertRows(ByRef arr As Object, rowIndex As Integer, count As Integer, Optional fillValue As Object = Nothing) As Object
    Function GetRow(ByRef arr As Object, Optional rowIndex As Integer = 1, Optional to1DArray As Boolean = True, Optional newBase As Integer = 0) As Object
    Function SetRow(ByRef arr As Object, rowIndex As Integer, rowData As Object) As Object
    Function RemoveRow(ByRef arr As Object, rowIndex As Integer) As Object
    Function RemoveRows(ByRef arr As Object, rowIndices As Object) As Object
    Function RemoveColumn(ByRef arr As Object, colIndex As Integer) As Object
    Function RemoveColumns(ByRef arr As Object, colIndices As Object) As Object
    ''' <summary>
    ''' The two array forms take two Object(,) operands and the two list forms take a ListCOM; all
    ''' four return Object(,) and accept an optional 纵向扩展 or 横向扩展 string.
    ''' </summary>
    Function Concat2DArrayVertical(arrayTop As Object(,), arrayBottom As Object(,), Optional 纵向扩展 As String = "") As Object(,)
    Function ConcatList2DArrayHorizontal(list As ListCOM.ListCOM, Optional 横向扩展 As String = "") As Object(,)
    Function Concat2DArrayHorizontal(arrayLeft As Object(,), arrayRight As Object(,), Optional 横向扩展 As String = "") As Object(,)
    Function ConcatList2DArrayVertical(list As ListCOM.ListCOM, Optional 纵向扩展 As String = "") As Object(,)
    Function ExportArrayToExcel(arrayData As Object, startCell As Object, Optional clearRange As Boolean = False, Optional transpose As Boolean = False) As Boolean
    ''' <summary>
    ''' The set helpers default ignoreCase to False; SetOp chooses keys through keyCols and output
    ''' through returnMode, default "values".
    ''' </summary>
    Function ArrayEquals(ByRef arr1 As Object, ByRef arr2 As Object, Optional ignoreCase As Boolean = False) As Boolean
    Function Intersect1D(ByRef arr1 As Object, ByRef arr2 As Object, Optional ignoreCase As Boolean = False, Optional returnIndex As Boolean = False) As Object
    Function Except1D(ByRef arr1 As Object, ByRef arr2 As Object, Optional ignoreCase As Boolean = False, Optional returnIndex As Boolean = False) As Object
    Function Union1D(ByRef arr1 As Object, ByRef arr2 As Object, Optional ignoreCase As Boolean = False, Optional returnIndex As Boolean = False) As Object
    Function SetOp(data As Object, op_ As String, Optional with_ As Object = Nothing, Optional keyCols As Object = Nothing, Optional returnMode As String = "values", Optional ignoreCase As Boolean = False) As Object
    ''' <summary>
    ''' Sample1D requires sampleSize and defaults allowDuplicate to False.
    ''' </summary>
    Function Shuffle1D(ByRef arr As Object) As Object
    Function Shuffle2DRows(ByRef arr As Object) As Object
    Function Sample1D(ByRef arr As Object, sampleSize As Integer, Optional allowDuplicate As Boolean = False) As Object
    ''' <summary>
    ''' Sum1D and Average1D return Double, while Max1D and Min1D return Object, so the extremes are
    ''' not forced to a number.
    ''' </summary>
    Function Sum1D(ByRef arr As Object) As Double
    Function Average1D(ByRef arr As Object) As Double
    Function Max1D(ByRef arr As Object) As Object
    Function Min1D(ByRef arr As Object) As Object
    Function FindIndex(ByRef arr As Object, predicate As String, Optional startIndex As Integer = 0) As Integer
    Function FindAllIndices(ByRef arr As Object, predicate As String) As Object
    Function BinarySearch1D(ByRef arr As Object, value As Object) As Integer
    Function TrimAll(ByRef arr As Object) As Object
    Function RemoveEmpty(ByRef arr As Object, Optional removeEmptyString As Boolean = True) As Object
    Function ReplaceInArray(ByRef arr As Object, oldValue As Object, newValue As Object, Optional all As Boolean = True) As Object
    ''' <summary>
    ''' Both take dataRange as Object, with Column_可负一 default 1, text empty and mode 1;
    ''' ArrayColumnOperation adds two strings whose long names are part of the COM signature.
    ''' </summary>
    Function SetArrayColumn(dataRange As Object, Optional Column_可负一 As Integer = 1, Optional text As String = "", Optional mode As Integer = 1) As Object
    Function ArrayColumnOperation(dataRange As Object, Optional Column_可负一 As Integer = 1, Optional text As String = "", Optional mode As Integer = 1, Optional 二维_列数负1表示尾列后插入 As String = "", Optional mode_1直接赋值二维11直接赋值一维_2数值累加21一维数值累加22一维二维求和_3插入列直接赋值_4插入列数值累加_5删除列_7字符串前缀71一维前缀_8字符串后缀81一维后缀 As String = "") As Object
    Function GetArrayInfo(ByRef arr As Object) As Object
    Function Range2D(ByRef dataArr As Object, address As String, Optional sourceArray As Object = Nothing) As Object
    ''' <summary>
    ''' Both JSON exports default section to Nothing and isImport and extend to True; the jagged
    ''' form adds byRows, default True.
    ''' </summary>
    Function Convert2DToJson(data As Object, Optional section As FieldMapping.DataSection = Nothing, Optional titles As Object = Nothing, Optional keyMapping As Object = Nothing, Optional isImport As Boolean = True, Optional extend As Boolean = True) As String
    Function ConvertJaggedArrayToJson(arrayOfArrays As Object, Optional byRows As Boolean = True, Optional section As FieldMapping.DataSection = Nothing, Optional titles As Object = Nothing, Optional keyMapping As Object = Nothing, Optional isImport As Boolean = True, Optional extend As Boolean = True) As String
    Function ToDictFromAdjacent(arr As Object, Optional layout As String = "right") As DictionaryCOM.DictionaryCOM
    ''' <summary>
    ''' ListBoxListToArray returns Object with selectedOnly and return1D False; ListBoxArrayToList
    ''' returns Boolean with includeHeader False.
    ''' </summary>
    Function ListBoxListToArray(listBoxes As Object, Optional formName As String = "", Optional selectedOnly As Boolean = False, Optional returnMode As String = "", Optional return1D As Boolean = False, Optional headers As Object = Nothing) As Object
    Function ListBoxArrayToList(arr As Object, columns As Object, listBoxes As Object, Optional formName As String = "", Optional includeHeader As Boolean = False) As Boolean
    Function ListBoxFilter(oDic As Object, Optional wb As String = "this", Optional sh As String = "合并导出数据") As Boolean
    ''' <summary>
    ''' Both zips return Object() and default separator to "-" and nullAsEmpty to True.
    ''' </summary>
    Function ZipJoin1D(array1 As Object, array2 As Object, Optional separator As String = "-", Optional nullAsEmpty As Boolean = True, Optional prefix As String = "", Optional suffix As String = "") As Object()
    Function ZipJoin2D(data As Object, spec1 As Object, spec2 As Object, Optional byRow As Boolean = False, Optional separator As String = "-", Optional nullAsEmpty As Boolean = True, Optional prefix As String = "", Optional suffix As String = "") As Object()
    ''' <summary>
    ''' Both merges return Object(,) with separator defaulting to vbTab.
    ''' </summary>
    Function MergeColumns2D(data As Object, mergeColumns As Object, Optional separator As String = vbTab, Optional mergeMode As Integer = 0) As Object(,)
    Function MergeColumnsBatch2D(data As Object, colSpecs As Object, Optional separator As String = vbTab, Optional keepExtraColumns As Boolean = True) As Object(,)
    ''' <summary>
    ''' Pick shares includeHeader, addRowIndex, returnFirst and returnMode with ExpandRow, and its
    ''' expandMode default "same" matches ExpandRow's judgeMode default.
    ''' </summary>
    Function Pick(data As Object, Optional spec As Object = Nothing, Optional arg As Object = Nothing, Optional includeHeader As Boolean = False, Optional addRowIndex As Boolean = False, Optional returnFirst As Boolean = False, Optional expandJudge As Object = Nothing, Optional expandMode As String = "same", Optional returnMode As String = "") As Object
    Function ExpandRow(data As Object, rowSpec As Object, judgeCol As Object, Optional judgeMode As String = "same", Optional includeHeader As Boolean = False, Optional addRowIndex As Boolean = False, Optional returnFirst As Boolean = False, Optional returnMode As String = "") As Object
    ''' <summary>
    ''' Cast defaults to_ to "1d"; Merge defaults dir_ to "v"; both default base_ to 0.
    ''' </summary>
    Function Cast(data As Object, Optional to_ As String = "1d", Optional spec_ As String = "", Optional base_ As Integer = 0, Optional arg As Object = Nothing) As Object
    Function Merge(data As Object, Optional with_ As Object = Nothing, Optional dir_ As String = "v", Optional base_ As Integer = 0) As Object
    ''' <summary>
    ''' Shares its name with IArrayAggregator.GroupByAdvanced but takes every argument as Object and
    ''' returns a DictionaryCOM instead of a GroupByResult.
    ''' </summary>
    Function GroupByAdvanced(data As Object, groupCols As Object, aggCols As Object, aggTypes As Object, Optional addGrandTotal As Boolean = True) As DictionaryCOM.DictionaryCOM
    Function GroupBySimple(data As Object, groupCol As Object, aggCol As Object, Optional aggType As Object = 0) As Object
    Function FilterArray(data As Object, colSpec As Object, args As Object, Optional noS As Object = 2, Optional invert As Boolean = False, Optional returnIndex As Boolean = False) As Object
    ''' <summary>
    ''' mode_ and charCount are Object with String defaults "1".
    ''' </summary>
    Function ExtractText(data As Object, mark As String, Optional mode_ As Object = "1", Optional charCount As Object = "1", Optional emptyReturnOriginal As Boolean = False) As Object

End Interface
End Namespace
