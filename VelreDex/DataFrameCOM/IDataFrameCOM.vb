' Declares the COM-visible dual interface through which COM clients such as VBA work with a
' table-shaped object. Clients build it from arrays, JSON, list data or a host selection, then
' select, reshape, filter, sort, group and export it. Most members return DataFrameCOM, so calls
' can be chained in one expression. Row and column accessors hand back ListCOM and DictionaryCOM
' objects from sibling namespaces. Parameters typed Object take whatever VARIANT the client
' passes, so one signature can accept an array, a single value or nothing at all.
Option Explicit On
Imports System.Runtime.InteropServices

Namespace DataFrameCOM
''' <summary>
''' ComVisible together with the fixed Guid gives this interface a stable IID in the exported type
''' library, so changing the Guid, or inserting, removing or reordering members, changes the layout
''' that already-compiled early-bound clients expect.
''' </summary>
<ComVisible(True)>
<Guid("54A782C3-30C4-431D-AE5E-1CF45338FB55")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IDataFrameCOM
    ''' <summary>
    ''' The Create* and Load* members share parameter shapes: columns is an Object defaulting to
    ''' Nothing, so a client may omit it, and hasHeader is False unless the caller passes True.
    ''' </summary>
    Function CreateFromArray(data As Object, Optional columns As Object = Nothing, Optional hasHeader As Boolean = False) As DataFrameCOM
    Function CreateFromJson(jsonString As String, Optional columns As Object = Nothing, Optional hasHeader As Boolean = False) As DataFrameCOM
    Function CreateFromListBoxes(listData As Object, Optional columns As Object = Nothing) As DataFrameCOM
    Function LoadFromListBoxes(listData As Object, Optional columns As Object = Nothing) As DataFrameCOM
    Function LoadFromArray(data As Object, Optional columns As Object = Nothing, Optional hasHeader As Boolean = False) As DataFrameCOM
    Function LoadFromJson(jsonString As String, Optional columns As Object = Nothing, Optional hasHeader As Boolean = False) As DataFrameCOM
    Function LoadFromListCOM(listData As Object, Optional hasHeader As Boolean = False) As DataFrameCOM
    ''' <summary>
    ''' appIdentifier is typed Object but has the string default "excel", so a client that omits it
    ''' gets that text.
    ''' </summary>
    Function LoadFromSelection(Optional appIdentifier As Object = "excel", Optional columns As Object = Nothing, Optional hasHeader As Boolean = False) As DataFrameCOM

    ReadOnly Property RowCount As Integer
    ReadOnly Property ColumnCount As Integer
    ReadOnly Property ColsNameList As VelreDex.ListCOM.ListCOM
    ReadOnly Property Index As VelreDex.ListCOM.ListCOM
    ReadOnly Property OriginIndex As VelreDex.ListCOM.ListCOM
    ''' <summary>
    ''' drop defaults to True and verifyUnique to False, so a caller wanting the other behaviour
    ''' must pass the argument explicitly.
    ''' </summary>
    Function SetIndex(columnName As String, Optional drop As Boolean = True, Optional verifyUnique As Boolean = False) As DataFrameCOM
    Function Loc(labels As Object) As DataFrameCOM
    Function Row(rowIndex As Integer) As VelreDex.DictionaryCOM.DictionaryCOM
    Function ColByIndex(colIndex As Integer) As VelreDex.ListCOM.ListCOM
    Function ILoc(rowIndices As Object) As DataFrameCOM
    Function ContainsLabel(label As String) As Boolean
    Function RenameLabel(oldLabel As String, newLabel As String) As DataFrameCOM
    Function SetIndexLabels(indexLabels As Object) As DataFrameCOM
    Function ResetIndex(Optional columnName As String = "Index") As DataFrameCOM
    Function Col(columnName As String) As VelreDex.ListCOM.ListCOM
    Function Cols(columnNames As Object) As DataFrameCOM
    ''' <summary>
    ''' ColSlice and DropColumnAt are declared to return IDataFrameCOM rather than the DataFrameCOM
    ''' class, so a chain continues through this interface type.
    ''' </summary>
    Function ColSlice(columnsExpr As String) As IDataFrameCOM
    Function ColRange(startColumn As String, endColumn As String) As DataFrameCOM
    Function DropColumnAt(colIndex As Integer) As IDataFrameCOM
    Function HasColumn(columnName As String) As Boolean
    Function RenameColumn(oldName As String, newName As String) As DataFrameCOM
    Function SetColumns(columns As Object) As DataFrameCOM
    Function DropColumn(columnName As String) As DataFrameCOM
    Function InsertColumn(newColumnName As String, values As Object, anchorColumn As String, Optional insertBefore As Boolean = False) As DataFrameCOM
    Function InsertRow(rowIndex As Integer, values As Object) As DataFrameCOM
    Function Append(other As DataFrameCOM) As DataFrameCOM
    ''' <summary>
    ''' When a COM client omits how or suffix, it gets the defaults "left" and "_2".
    ''' </summary>
    Function Join(other As DataFrameCOM, Optional how As String = "left", Optional suffix As String = "_2") As DataFrameCOM
    Function AppendRows(rows As Object) As DataFrameCOM
    Function AppendArray(data As Object, Optional hasHeader As Boolean = False) As DataFrameCOM
    Function At(rowLabel As String, columnName As String) As Object
    Sub SetAt(rowLabel As String, columnName As String, value As Object)
    Function Filter(columnName As String, op As String, value As Object, Optional takeNot As Boolean = False) As DataFrameCOM
    Function FilterBy(conditions As Object) As DataFrameCOM
    Function Sort(columnName As String, Optional ascending As Boolean = True) As DataFrameCOM
    Function Reverse() As DataFrameCOM
    Function SortBy(columnNames As Object, Optional ascending As Object = True) As DataFrameCOM
    ''' <summary>
    ''' [end] is bracketed because End is a VB keyword, and omitting it passes -1; takeNot defaults
    ''' to False.
    ''' </summary>
    Function Slice(start As Integer, Optional [end] As Integer = -1, Optional takeNot As Boolean = False) As DataFrameCOM
    Function SliceFlex(sliceExpr As String) As DataFrameCOM
    Function ConvertToListCOM(data As Object) As VelreDex.ListCOM.ListCOM
    Function Clone() As DataFrameCOM

    ''' <summary>
    ''' delimiter defaults to a comma and lineDelimiter to vbCrLf, the two-character carriage-return
    ''' plus line-feed string.
    ''' </summary>
    Function ToStr(Optional delimiter As String = ",", Optional lineDelimiter As String = vbCrLf) As String
    Function ToJson(Optional includeHeader As Boolean = True) As String
    ''' <summary>
    ''' ToArrayCOM and ToArrayByColCOM return Object so the result can reach a COM client as a
    ''' VARIANT holding an array.
    ''' </summary>
    Function ToArrayCOM(Optional includeHeader As Boolean = True) As Object
    Function ToListCOM(Optional includeHeader As Boolean = True) As VelreDex.ListCOM.ListCOM
    Function ToArrayByColCOM(Optional includeHeader As Boolean = True) As Object
    Function ToListByColCOM(Optional includeHeader As Boolean = True) As VelreDex.ListCOM.ListCOM
    ''' <summary>
    ''' Duplicated returns a ListCOM rather than a DataFrameCOM, so it ends a chain; keyColumns
    ''' defaults to Nothing.
    ''' </summary>
    Function Duplicated(Optional keyColumns As Object = Nothing) As VelreDex.ListCOM.ListCOM
    Function DropDuplicates(Optional keyColumns As Object = Nothing, Optional keep As String = "first") As DataFrameCOM
    Function FillNA(fillValue As Object, Optional columns As Object = Nothing) As DataFrameCOM
    Function Replace(oldValue As Object, newValue As Object, Optional columns As Object = Nothing) As DataFrameCOM
    Function ValueCounts(columnName As String) As VelreDex.DictionaryCOM.DictionaryCOM
    Function GroupBy(keyColumns As Object, aggFunc As String, Optional valueColumn As String = "") As DataFrameCOM
    Function Describe(Optional columns As Object = Nothing) As DataFrameCOM
    Function Pivot(rowCol As String, colCol As String, valCol As String, Optional aggFunc As String = "first") As DataFrameCOM
    Function Melt(idCols As Object, Optional valueCols As Object = Nothing, Optional varName As String = "variable", Optional valName As String = "value") As DataFrameCOM
    ''' <summary>
    ''' Head and Tail both default n to 5 and takeNot to False.
    ''' </summary>
    Function Head(Optional n As Integer = 5, Optional takeNot As Boolean = False) As DataFrameCOM
    Function Tail(Optional n As Integer = 5, Optional takeNot As Boolean = False) As DataFrameCOM

    ''' <summary>
    ''' DFFrom and DFTo take a format selector string; the trailing underscores in type_ and to_
    ''' keep them apart from the VB keywords Type and To, and to_ defaults to "2d".
    ''' </summary>
    Function DFFrom(data As Object, Optional type_ As String = "", Optional columns As Object = Nothing, Optional hasHeader As Boolean = False) As DataFrameCOM
    Function DFTo(Optional to_ As String = "2d", Optional includeHeader As Boolean = True) As Object
End Interface
End Namespace
