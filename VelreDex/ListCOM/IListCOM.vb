' Declares the dual COM contract through which VBA and other COM clients drive ListCOM. It covers
' counting, item edits, lookups, sorting, set algebra, text transforms, filters, grouping, and
' conversions to and from arrays, strings, JSON, collections and the DataFrameCOM and
' DictionaryCOM types. Many edits and transforms return ListCOM so calls can be chained, while
' queries such as Count, IndexOf and Contains return plain values. Because the interface is dual,
' early-bound clients call through vtable slots taken in declaration order, so adding, removing or
' reordering members shifts the slots that compiled callers rely on. Optional parameters carry
' their defaults into the type library, letting VBA callers omit trailing arguments or pass them
' by name.
Imports System.Runtime.InteropServices

Namespace ListCOM
<ComVisible(True)>
<Guid("A2B3C4D5-6E7F-4A1B-9C8D-2E3F5A7B9D02")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IListCOM

    Sub EnsureCapacity(capacity As Integer)
    ReadOnly Property Count As Integer
    Function CountAdd(Optional num As Integer = 1, Optional 总条数加num As String = "") As Integer
    ReadOnly Property IsEmpty As Boolean
    ''' <summary>
    ''' Returns ListCOM instead of being a Sub, so VBA can chain edits such as lst.Add(1).Add(2) in
    ''' one expression. Insert, Remove, RemoveAt, Distinct and Clear below have the same ListCOM
    ''' return.
    ''' </summary>
    Function Add(item As Object) As ListCOM
    Function Insert(index As Integer, item As Object) As ListCOM
    Function Remove(item As Object) As ListCOM
    Function RemoveAt(index As Integer) As ListCOM
    Function Distinct() As ListCOM
    Function DistinctOptimized() As ListCOM
    Function Clear() As ListCOM
    Function GetColumn(columnIndex As Integer) As ListCOM
    Function GetValue(index As Integer) As Object
    Function Last() As Object
    Function LastOrDefault(Optional defaultValue As Object = Nothing) As Object
    Function SetValue(index As Integer, value As Object) As ListCOM
    Function IndexOf(item As Object) As Integer
    Function LastIndexOf(item As Object) As Integer
    Function Contains(item As Object) As Boolean
    Function Values(Optional lowerBound As Integer = 0) As Object
    ''' <summary>
    ''' Global anchors name lookup at the root namespace, so a same-named type inside
    ''' VelreDex.ListCOM or VelreDex cannot capture DataFrameCOM or DictionaryCOM.
    ''' </summary>
    Function ToDataframeCOM(Optional hasHeader As Boolean = False) As Global.VelreDex.DataFrameCOM.IDataFrameCOM
    Function ToDataframeFromDictCOM() As Global.VelreDex.DataFrameCOM.IDataFrameCOM
    ''' <summary>
    ''' Values defaults its lowerBound to 0, but the two-dimensional conversions default baseIndex
    ''' to 1, and LCTo further down defaults base_ to 0. Code that mixes these members should pass
    ''' the base explicitly.
    ''' </summary>
    Function To2DArray(Optional baseIndex As Integer = 1, Optional AsRow As Boolean = True) As Object(,)
    Function ToListboxArr() As Object
    Function ToMerged2DArray(Optional baseIndex As Integer = 1) As Object(,)
    Function ToMergedDataFrameCOM(Optional hasHeader As Boolean = False, Optional baseIndex As Integer = 1) As Global.VelreDex.DataFrameCOM.IDataFrameCOM
    Function From2DArray(vbaArray As Object) As ListCOM
    Function ToCollection() As Object
    Function ToArrayOfStrings(Optional nullPlaceholder As String = "") As String()
    Function Reverse() As ListCOM
    ''' <summary>
    ''' COM has no overloading, so the .NET type library exporter keeps the plain name for the first
    ''' declaration and suffixes later ones, giving Reverse_2, Sort_2, Sort_3 and so on. VBA callers
    ''' reach each overload by that exported name, and reordering the declarations renames them.
    ''' </summary>
    Function Reverse(index As Integer, count As Integer) As ListCOM
    Function Sort() As ListCOM
    Function Sort(comparer As Object) As ListCOM
    ''' <summary>
    ''' In every sorting overload that takes descending, it is typed Object rather than Boolean, so
    ''' a late-bound caller may pass any Variant there.
    ''' </summary>
    Function Sort(comparer As Object, descending As Object) As ListCOM
    Function SortDescending() As ListCOM
    Function SortDescending(comparer As Object) As ListCOM
    Function SortOn(keySelector As Object) As ListCOM
    Function SortOn(keySelector As Object, descending As Object) As ListCOM
    Function SortBy(textFunc As String, textFuncParam As Object) As ListCOM
    ''' <summary>
    ''' SortBy names a text function as a String and passes its argument as textFuncParam. Only this
    ''' four-argument overload also takes a keySelector and a descending flag.
    ''' </summary>
    Function SortBy(keySelector As Object, textFunc As String, textFuncParam As Object, descending As Object) As ListCOM
    Function Version() As String
    ''' <summary>
    ''' The AddRange family leaves trimItems, removeEmpty and Distinct off unless asked. AddString
    ''' turns trimming and empty removal on by default, and AddSelection puts Distinct ahead of
    ''' step_ and colIndex, so positional calls differ between them.
    ''' </summary>
    Function AddRange(items As Object, Optional trimItems As Boolean = False, Optional removeEmpty As Boolean = False, Optional Distinct As Boolean = False, Optional colIndex As Integer = 0, Optional 支持一维二维数组_ListCOM_逗号分隔字符串_单值 As String = "") As ListCOM
    Function AddRangeCX(items As Object, Optional trimItems As Boolean = False, Optional removeEmpty As Boolean = False, Optional Distinct As Boolean = False, Optional 支持一维二维数组_ListCOM_逗号分隔字符串_单值 As String = "") As ListCOM
    Function AddRange2DArray(array2D As Object, Optional byRow As Boolean = True, Optional trimItems As Boolean = False, Optional removeEmpty As Boolean = False, Optional Distinct As Boolean = False) As ListCOM
    ''' <summary>
    ''' In AddRangeSelection and AddSelection, appIdentifier is an Object with a string default, so
    ''' a caller may omit it or pass a value of another type.
    ''' </summary>
    Function AddRangeSelection(Optional appIdentifier As Object = "excel", Optional byRow As Boolean = True, Optional trimItems As Boolean = False, Optional removeEmpty As Boolean = False, Optional Distinct As Boolean = False) As ListCOM
    Function AddSelection(Optional appIdentifier As Object = "excel", Optional Distinct As Boolean = False, Optional step_ As Integer = 1, Optional colIndex As Integer = 0, Optional trimItems As Boolean = False, Optional removeEmpty As Boolean = False) As ListCOM
    Function AddRange2DAsDicts(array2D As Object, Optional hasHeader As Boolean = True, Optional byRow As Boolean = True, Optional trimItems As Boolean = False, Optional removeEmpty As Boolean = False, Optional Distinct As Boolean = False) As ListCOM
    Function AddJSON(jsonString As String, Optional trimItems As Boolean = False, Optional removeEmpty As Boolean = False, Optional Distinct As Boolean = False) As ListCOM
    Function AddString(str As String, Optional delimiter As String = ",", Optional trimItems As Boolean = True, Optional removeEmpty As Boolean = True, Optional Distinct As Boolean = False) As ListCOM
    Function ExportArrayToExcel(arrayData As Object, startCell As Object, Optional clearRange As Boolean = False, Optional transpose As Boolean = False) As Boolean
    Sub CopyTo(array As Object, index As Integer)
    Function Clone() As ListCOM
    ''' <summary>
    ''' Merge and the set members take ListCOM rather than IListCOM, so the argument must be that
    ''' type and not merely any object implementing this interface.
    ''' </summary>
    Function Merge(otherList As ListCOM, Optional skipDuplicates As Boolean = False) As ListCOM
    Function Flatten(Optional recursive As Boolean = False) As ListCOM
    Function GetRange(index As Integer, count As Integer, Optional takeNot As Boolean = False) As ListCOM
    ''' <summary>
    ''' _ForEach takes an action and the other underscore-prefixed members take a match, each typed
    ''' Object. _ForEach and _FindAll return ListCOM, _TrueForAll and _Exists return Boolean, _Find
    ''' and _FindLast return the item, and _FindIndex and _FindLastIndex return an Integer position.
    ''' _RemoveAll returns an Integer instead of ListCOM, so it ends a chain.
    ''' </summary>
    Function _ForEach(action As Object) As ListCOM
    Function _TrueForAll(match As Object) As Boolean
    Function _Exists(match As Object) As Boolean
    Function _Find(match As Object) As Object
    Function _FindAll(match As Object) As ListCOM
    Function _FindIndex(match As Object) As Integer
    Function _FindLast(match As Object) As Object
    Function _FindLastIndex(match As Object) As Integer
    Function _RemoveAll(match As Object) As Integer
    Function RemoveRange(index As Integer, count As Integer) As ListCOM
    Function BinarySearch(item As Object) As Integer
    Function BinarySearch(index As Integer, count As Integer, item As Object, comparer As Object) As Integer
    Function AsEnumerable() As Object
    Function ToString(Optional separator As String = ",") As String
    Function ToJson(Optional formatted As Boolean = False) As String
    ReadOnly Property SyncRoot As Object
    Function GetEnumerator() As Object
    ''' <summary>
    ''' Union, Intersect, Except and SymmetricExcept share ignoreCase, trimItems and removeEmpty,
    ''' all off by default, and return ListCOM. IsSubsetOf through SetEquals take only ignoreCase
    ''' and return Boolean.
    ''' </summary>
    Function Union(other As ListCOM, Optional ignoreCase As Boolean = False, Optional trimItems As Boolean = False, Optional removeEmpty As Boolean = False) As ListCOM
    Function Intersect(other As ListCOM, Optional ignoreCase As Boolean = False, Optional trimItems As Boolean = False, Optional removeEmpty As Boolean = False) As ListCOM
    Function Except(other As ListCOM, Optional ignoreCase As Boolean = False, Optional trimItems As Boolean = False, Optional removeEmpty As Boolean = False) As ListCOM
    Function SymmetricExcept(other As ListCOM, Optional ignoreCase As Boolean = False, Optional trimItems As Boolean = False, Optional removeEmpty As Boolean = False) As ListCOM
    Function IsSubsetOf(other As ListCOM, Optional ignoreCase As Boolean = False) As Boolean
    Function IsSupersetOf(other As ListCOM, Optional ignoreCase As Boolean = False) As Boolean
    Function Overlaps(other As ListCOM, Optional ignoreCase As Boolean = False) As Boolean
    Function SetEquals(other As ListCOM, Optional ignoreCase As Boolean = False) As Boolean
    Function IsScalarValue(obj As Object) As Boolean
    Function TextPadLeft(prefix As String) As ListCOM
    Function TextPadRight(suffix As String) As ListCOM
    Function TextRemoveLeft(target As String, Optional ignoreCase As Boolean = False) As ListCOM
    Function TextRemoveRight(target As String, Optional ignoreCase As Boolean = False) As ListCOM
    Function TextRemoveTrim(target As String, Optional ignoreCase As Boolean = False) As ListCOM
    Function TextTrimLength(count As Integer, Optional fromStart As Boolean = True) As ListCOM
    Function Calc(op As Object, Optional operand As Double = 0.0, Optional decimals As Integer = -1) As ListCOM
    ''' <summary>
    ''' The text search, count and filter members default ignoreCase to True. TextRemoveLeft,
    ''' TextRemoveRight, TextRemoveTrim, TextReplace and the set members default it to False, so
    ''' code moving between the two groups should pass it explicitly.
    ''' </summary>
    Function FindByText(searchText As String, Optional ignoreCase As Boolean = True, Optional exactMatch As Boolean = False) As Object
    Function FindIndexByText(searchText As String, Optional ignoreCase As Boolean = True, Optional exactMatch As Boolean = False) As Integer
    Function FindByPattern(pattern As String, Optional options As Object = Nothing) As Object
    Function FilterByText(searchCriteria As String, Optional ignoreCase As Boolean = True, Optional andDelimiter As String = ";", Optional orDelimiter As String = ",") As ListCOM
    Function FilterNotByText(searchCriteria As String, Optional ignoreCase As Boolean = True, Optional andDelimiter As String = ";", Optional orDelimiter As String = ",") As ListCOM
    Function FilterByPattern(patternCriteria As String, Optional keepMatch As Boolean = True, Optional options As Object = Nothing, Optional andDelimiter As String = ";", Optional orDelimiter As String = ",") As ListCOM
    Function FilterNotEmpty(Optional whitespaceAsEmpty As Boolean = True) As ListCOM
    Function FilterByColumnList(data As Object, filterValues As Object, columnInd As Integer, Optional excludeMode As Boolean = False) As ListCOM
    ''' <summary>
    ''' FilterByColumnFuzzy defaults matchMode to Contains but FilterByColumns defaults it to Exact,
    ''' and excludeMode is False in both. Inside this namespace the bare name ListCOM resolves to
    ''' the type ListCOM, so MatchMode and ColumnLogic are types nested in it.
    ''' </summary>
    Function FilterByColumnFuzzy(data As Object, filterValues As Object, columnInd As Integer, Optional matchMode As ListCOM.MatchMode = ListCOM.MatchMode.Contains, Optional excludeMode As Boolean = False) As ListCOM
    Function FilterByColumns(data As Object, filterValuesList As Object, columnInds As Object, Optional logic As ListCOM.ColumnLogic = ListCOM.ColumnLogic.MatchAll, Optional matchMode As ListCOM.MatchMode = ListCOM.MatchMode.Exact, Optional excludeMode As Boolean = False) As ListCOM
    Function BoolContains(value As String, Optional returnOriginal As Boolean = False, Optional emptyValue As Object = Nothing, Optional comparisonType As Integer = 1) As ListCOM
    Function BoolStartsWith(value As String, Optional returnOriginal As Boolean = False, Optional emptyValue As Object = Nothing, Optional comparisonType As Integer = 1) As ListCOM
    Function BoolEndsWith(value As String, Optional returnOriginal As Boolean = False, Optional emptyValue As Object = Nothing, Optional comparisonType As Integer = 1) As ListCOM
    Function Slice(startIndex As Integer, Optional endIndex As Integer = -1, Optional step_ As Integer = 1, Optional takeNot As Boolean = False) As ListCOM
    Function SliceFlex(sliceExpr As String, Optional takeNot As Boolean = False) As ListCOM
    Function CountByText(searchText As String, Optional ignoreCase As Boolean = True, Optional exactMatch As Boolean = False) As Integer
    Function GroupByValue(Optional returnIndex As Boolean = False, Optional ignoreCase As Boolean = True, Optional strictType As Boolean = False) As Global.VelreDex.DictionaryCOM.DictionaryCOM
    Function GroupByBatch(batchSize As Integer) As Global.VelreDex.DictionaryCOM.DictionaryCOM
    Function GroupByIndexParity() As Global.VelreDex.DictionaryCOM.DictionaryCOM
    Function TextReplace(oldValue As String, newValue As String, Optional ignoreCase As Boolean = False) As ListCOM
    Function TextToUpper() As ListCOM
    Function TextToLower() As ListCOM
    Function TextTrimAll() As ListCOM
    Function SplitAndExpand(Optional separator As String = ",", Optional removeEmptyEntries As Boolean = True) As ListCOM
    Function JoinText(Optional separator As String = ",", Optional nullAsEmpty As Boolean = True, Optional prefix As String = "", Optional suffix As String = "") As String
    Function JoinJsonAll(Optional mode As String = "toArray") As String
    ''' <summary>
    ''' Every subDic_ member returns ListCOM. The two subDic_ filter members take matchMode as a
    ''' String defaulting to "Contains", not the MatchMode enum used by the column filters.
    ''' </summary>
    Function subDic_Keys(Optional as2DRow As Boolean = False) As ListCOM
    Function subDic_Values(Optional as2DRow As Boolean = False, Optional fieldList As String = "", Optional includeTitle As Boolean = False) As ListCOM
    Function subDic_KeysStr(Optional separator As String = ",") As ListCOM
    Function subDic_ValuesStr(Optional separator As String = ",") As ListCOM
    Function subDic_FilterByKey(pattern As String, Optional matchMode As String = "Contains") As ListCOM
    Function subDic_FilterByValue(pattern As String, Optional matchMode As String = "Contains") As ListCOM
    Function subDic_ToArray(Optional fieldList As String = "", Optional transpose As Boolean = False) As ListCOM
    Function subDic_ToJson(Optional fieldList As String = "") As ListCOM
    Function subDic_ReplaceKeys(pattern As String, replacement As String) As ListCOM
    Function subDic_ReplaceValues(pattern As String, replacement As String) As ListCOM
    Function Split(delimiter As String, fieldIndex As Integer) As ListCOM
    Function SplitInPlace(delimiter As String, fieldIndex As Integer) As ListCOM
    Function SplitList(param As Object, Optional mode As Object = Nothing) As ListCOM
    ''' <summary>
    ''' Map names the function as a String and forwards at most three Object arguments, each
    ''' defaulting to Nothing.
    ''' </summary>
    Function Map(funcName As String, Optional arg1 As Object = Nothing, Optional arg2 As Object = Nothing, Optional arg3 As Object = Nothing) As ListCOM
    Function ExtractColumn(source As Object, columnIndex As Integer) As ListCOM
    Function SetColumn(colIndex As Integer, columnData As Object) As ListCOM
    Function InsertColumns(colIndex As Integer, count As Integer, Optional fillValue As Object = Nothing) As ListCOM
    ''' <summary>
    ''' The four ListBox-list members take the companion lists as a single ListCOM.
    ''' SyncSortListBoxLists and SyncFilterListBoxLists take masterIndex, 0 by default.
    ''' SyncFilterListBoxLists defaults excludeMode to True, the reverse of the False default in the
    ''' column filters.
    ''' </summary>
    Function UnpackListBoxLists(lists As ListCOM) As ListCOM
    Function PackToListBoxLists(lists As ListCOM) As ListCOM
    Function SyncSortListBoxLists(lists As ListCOM, Optional masterIndex As Integer = 0, Optional descending As Boolean = False) As ListCOM
    Function SyncFilterListBoxLists(lists As ListCOM, Optional masterIndex As Integer = 0, Optional searchText As String = "", Optional excludeMode As Boolean = True) As ListCOM
    ''' <summary>
    ''' ZipJoin shares JoinText's nullAsEmpty, prefix and suffix defaults, but its separator
    ''' defaults to "-" where JoinText uses ",".
    ''' </summary>
    Function ZipJoin(list1 As Object, list2 As Object, Optional separator As String = "-", Optional nullAsEmpty As Boolean = True, Optional prefix As String = "", Optional suffix As String = "") As ListCOM
    Function CreateDictionaries(count As Integer) As ListCOM
    Function LCTo(Optional to_ As String = "1d", Optional base_ As Integer = 0, Optional hasHeader As Boolean = False) As Object
    Function LCFrom(data As Object, Optional from_ As String = "") As ListCOM

End Interface
End Namespace
