' Describes a dual COM contract for reading and driving an HTML table, as returned by
' IWebElement.asTableToQuery. It covers page state, exports to arrays, collections and JSON, row
' and column lookups, paging, cell edits, row insertion and deletion, bulk import and row
' interaction. Rows and columns are passed as Object, so one member can take a number, a header
' name or another Variant. Results come back as IWebElement, IWebElementCollection, ListCOM or
' DictionaryCOM, so a script can keep chaining calls from them.
Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM

Namespace CDPWebSocket
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("E4F5D6A7-8B9C-4D0E-1F2A-3B4C5D6E7F8F")>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface ITableQuery
        ' ======== 基本信息 ========
        ReadOnly Property Selector As String
        ''' <summary>
        ''' CurrentPage, TotalRows, RowCount and ColumnCount are read-only; paging or edits through
        ''' the methods below are the only way this contract changes them.
        ''' </summary>
        ReadOnly Property CurrentPage As Integer
        ReadOnly Property Element As IWebElement
        ReadOnly Property TotalRows As Integer
        ReadOnly Property RowCount As Integer
        ReadOnly Property ColumnCount As Integer
        ''' <summary>
        ''' ToArray, ToCollection and ToJSON share the same four optional parameters and defaults:
        ''' mode "visible", an empty rowScope, takeNo False and an empty fieldList. They differ only
        ''' in returning a Variant, a Variant and a String.
        ''' </summary>
        Function ToArray(Optional mode As String = "visible", Optional rowScope As String = "", _
                             Optional takeNo As Boolean = False, Optional fieldList As String = "") As Object
        Function ToCollection(Optional mode As String = "visible", Optional rowScope As String = "", _
                             Optional takeNo As Boolean = False, Optional fieldList As String = "") As Object
        Function ToJSON(Optional mode As String = "visible", Optional rowScope As String = "", _
                             Optional takeNo As Boolean = False, Optional fieldList As String = "") As String
        '查询最好不用索引，先用条件查询到自己需要的行再GetRows或GetCol获取自己需要的值。
        '如果要查询的自己指定的行或列的值较多，则使用asTableToJson或asTableToArr或asTableToColl方法，再利用dict.key|item()对象[key],arr(0)(0),coll(0)(0)获取指定的数据
        Function GetRow(rowIndex As Object, Optional takeNo As Boolean = False) As IWebElement
        ''' <summary>
        ''' Returns the matched row as a ListCOM instead of the single IWebElement that GetRow
        ''' gives.
        ''' </summary>
        Function GetRowObjects(index As Object, Optional takeNo As Boolean = False) As ListCOM.ListCOM
        ''' <summary>
        ''' Returns an IWebElementCollection even for one row, while GetRowsArray takes the same
        ''' arguments and returns a plain Variant.
        ''' </summary>
        Function GetRows(row As Object, Optional takeNo As Boolean = False) As IWebElementCollection '获取的是集合
        Function GetRowsArray(row As Object, Optional takeNo As Boolean = False) As Object
        ''' <summary>
        ''' GetCol returns the cells as an element collection, while GetCols accepts several columns
        ''' and wraps the results in a ListCOM.
        ''' </summary>
        Function GetCol(col As Object) As IWebElementCollection
        Function GetCols(cols As Object) As ListCOM.ListCOM
        ''' <summary>
        ''' Unlike GetCols, this also narrows by rowScope and can include the row number through
        ''' takeNo.
        ''' </summary>
        Function GetColObjects(cols As Object, Optional rowScope As String = "", Optional takeNo As Boolean = False) As ListCOM.ListCOM
        ''' <summary>
        ''' With distinct left False, repeated cell values stay in the returned list.
        ''' </summary>
        Function GetColValues(col As Object, Optional rowScope As String = "", _
                     Optional takeNo As Boolean = False, Optional distinct As Boolean = False) As ListCOM.ListCOM
        ''' <summary>
        ''' GetCellText returns only a String, while GetCell returns the IWebElement so that Click,
        ''' SetValue and similar calls can follow.
        ''' </summary>
        Function GetCellText(row As Object, col As Object, Optional takeNo As Boolean = False) As String
        Function GetCell(row As Object, col As Object, Optional takeNo As Boolean = False) As IWebElement
        Function GetRowCount() As Integer 'rowCount属性是已加载到DOM中的行数（可能是部分数据）
        ''' <summary>
        ''' startRow and matchMode both default to 1. FindRow returns an Integer position, and
        ''' FindRowObject takes the same arguments and returns the row as a DictionaryCOM.
        ''' </summary>
        Function FindRow(fieldName As String, pattern As String, Optional startRow As Integer = 1, Optional matchMode As Integer = 1) As Integer
        Function FindRowObject(fieldName As String, pattern As String, Optional startRow As Integer = 1, Optional matchMode As Integer = 1) As DictionaryCOM.DictionaryCOM
        ''' <summary>
        ''' Searches by text alone without naming a field, starting at row 1 unless told otherwise.
        ''' </summary>
        Function FindRowByText(text As String, Optional startRow As Integer = 1) As Integer
        ' ======== 分页相关（基于按拼音排序时的第一个记录 selected描主排序值） ========
        Function PageInfo(Optional 返数组_0总记录数1当前页码2每页条数3总页数4最大选项 As String = "") As Integer() '有些表格取总页数时需要化时间，适当增加等待或_0先屏蔽第一次取值
        ''' <summary>
        ''' GoToPage and the four relative moves below all take wait, defaulting to True, and report
        ''' success as a Boolean.
        ''' </summary>
        Function GoToPage(pageNum As Integer, Optional wait As Boolean = True) As Boolean
        Function NextPage(Optional wait As Boolean = True) As Boolean
        Function PrevPage(Optional wait As Boolean = True) As Boolean
        Function FirstPage(Optional wait As Boolean = True) As Boolean
        Function LastPage(Optional wait As Boolean = True) As Boolean
        ''' <summary>
        ''' Takes the wanted size as an Integer, and selectionMode 0 is used when the caller omits
        ''' it.
        ''' </summary>
        Function SetPageSize(targetSize As Integer, Optional selectionMode As Integer = 0) As Boolean
        ''' <summary>
        ''' maxPages defaults to 100, extractFunc and fieldList default to empty, and everything
        ''' comes back as one String.
        ''' </summary>
        Function IterateAllPages(Optional extractFunc As String = "", Optional fieldList As String = "", Optional maxPages As Integer = 100) As String
        ' ======== 表格单元格单行的点击（关键词：data模式、万能查询模式下使用） ========
        Function ClickRowLink(row As Object, Optional linkSelector As String = "a") As Boolean
        ''' <summary>
        ''' WaitForRowChange and WaitForData both take a Single timeout in seconds that defaults to
        ''' 10, so fractions such as 0.5 are accepted.
        ''' </summary>
        Function WaitForRowChange(Optional timeoutSeconds As Single = 10) As Boolean
        Function WaitForData(Optional timeoutSeconds As Single = 10) As Boolean
        ' ======== 表格单元格操作 ========
        Function SetCellText(row As Object, col As Object, text As String) As Boolean
        ''' <summary>
        ''' Matches SetCellText's arguments but adds isSendKeys, defaulting to False, to choose the
        ''' input route.
        ''' </summary>
        Function SetCellValue(row As Object, col As Object, value As String, Optional isSendKeys As Boolean = False) As Boolean
        ''' <summary>
        ''' Returns an Integer rather than a Boolean, and startCol 1 places the first value in the
        ''' first column.
        ''' </summary>
        Function UpdateRow(row As Object, values As Object, Optional startCol As Integer = 1) As Integer
        ''' <summary>
        ''' Returns an Integer; rowIndex defaults to Nothing when the caller gives no row.
        ''' </summary>
        Function SetFieldValue(field As String, value As String, Optional rowIndex As Object = Nothing, Optional isSendKeys As Boolean = False) As Integer
        ''' <summary>
        ''' fieldValues is a Variant, and useFieldName, defaulting to True, selects how its keys are
        ''' read.
        ''' </summary>
        Function SetFieldValues(fieldValues As Object, Optional rowIndex As Object = Nothing, Optional isSendKeys As Boolean = False, Optional useFieldName As Boolean = True) As Integer
        ''' <summary>
        ''' Returns a Boolean instead of a count. findEmpty defaults to True, and field defaults to
        ''' an empty string.
        ''' </summary>
        Function SetFieldValueFirst(fieldName As String, value As String, Optional findEmpty As Boolean = True, Optional isSendKeys As Boolean = False, Optional field As String = "") As Boolean
        ' ======== 选定表格单行的增删改 ========
        Function DeleteRow(row As Object) As Boolean
        ''' <summary>
        ''' endRow defaults to Nothing, so a single argument is enough; the result is an Integer.
        ''' </summary>
        Function DeleteRows(startRow As Object, Optional endRow As Object = Nothing) As Integer
        ''' <summary>
        ''' Clear returns an Integer, unlike DeleteRow's Boolean.
        ''' </summary>
        Function Clear() As Integer
        Function InsertRow(rowIndex As Integer, values As Object) As Boolean
        Function AppendRow(values As Object) As Boolean 'SetFieldValues 向新增行的第一空值列添加值，也可以立马使用该行
        ' ======== 数据导入 ========
        Function Import(data As Object, Optional append As Boolean = True, Optional keyMapping As Object = Nothing, Optional insertIndex As Integer = 0) As Integer
        ''' <summary>
        ''' startIndex defaults to 1, and keyMapping is optional here just as in Import.
        ''' </summary>
        Function UpdateRows(data As Object, Optional startIndex As Integer = 1, Optional keyMapping As Object = Nothing) As Integer
        ''' <summary>
        ''' Returns Object. With the defaults it creates missing paths, forces string values, uses
        ''' modifyMode 0, filterMode 1 and an empty filter, touches only the first match and updates
        ''' directly.
        ''' </summary>
        Function UpdateToTable(jsonPaths As String, values As Object, Optional createIfMissing As Boolean = True, _
                       Optional forceString As Boolean = True, Optional modifyMode As Integer = 0, _
                       Optional filterField As String = "", Optional filterMode As Integer = 1, Optional filterValue As String = "", _
                       Optional firstOnly As Boolean = True, Optional directUpdate As Boolean = True) As Object
        ' ======== 行交互 ========
        Function ClickRow(row As Object) As Boolean '其实eleTr.click getCell(r,c).click 相对为eleTd.click click的话在不可见时报错
        ''' <summary>
        ''' DoubleClickRow, HoverRow and ScrollToRow take the same row Variant as ClickRow and
        ''' return a Boolean.
        ''' </summary>
        Function DoubleClickRow(row As Object) As Boolean
        Function HoverRow(row As Object) As Boolean
        Function ScrollToRow(row As Object) As Boolean
        ''' <summary>
        ''' CheckRow and UncheckRow act on one row and return a Boolean.
        ''' </summary>
        Function CheckRow(row As Object) As Boolean '批量操作选择，多行操作
        Function UncheckRow(row As Object) As Boolean
        ''' <summary>
        ''' CheckAll and UncheckAll return an Integer, and GetSelectedRows reports the result as a
        ''' ListCOM.
        ''' </summary>
        Function CheckAll() As Integer
        Function UncheckAll() As Integer
        Function GetSelectedRows() As ListCOM.ListCOM
        Function GetHeaderTexts() As ListCOM.ListCOM
        ''' <summary>
        ''' SortBy finds the column by header name, while SortByIndex takes an Integer; both default
        ''' to ascending.
        ''' </summary>
        Function SortBy(colName As String, Optional asc As Boolean = True) As Boolean
        Function SortByIndex(colIndex As Integer, Optional asc As Boolean = True) As Boolean
    End Interface
End Namespace
