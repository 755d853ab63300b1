' Wraps one HTML table, found by a CSS selector, in a COM-visible object that script callers use
' to read rows and cells as 2D arrays, collections or JSON, and to edit, insert, delete, select,
' sort and page through rows over the CDP connection. Row arguments flow through
' ResolveRowParameter, ParseRowSpec and the token helpers into sorted or ordered 1-based row
' numbers. Column arguments flow through ResolveColParameter into 1-based positions. The results
' then drive JavaScript run in the page via ExecuteScript or element lookups. When
' IsBootstrapTable reports true, reads and writes go through the jQuery bootstrapTable API on
' getData, shifted by the client-side page offset; otherwise they address tbody tr nodes by
' nth-child. No row data is cached, so every property or method call queries the live page again;
' the only instance state is the tracked page number and the probed checkbox column.
Imports VelreDex.CDPWebSocket
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CDPWebSocket
	''' <summary>
	''' 表格查询类 - 基于 TableQuery 实例的方法调用
	''' 提供行列查询、过滤统计、跨页遍历能力，返回二维数组
	''' </summary>
	<ComVisible(True)>
	<ClassInterface(ClassInterfaceType.None)>
	<Guid("6BE188F2-D888-42E9-A3D7-6700D33E173D")>
	<ComDefaultInterface(GetType(ITableQuery))>
	Public Class TableQuery
		Implements ITableQuery
		''' <summary>
		''' Every read and write goes through this connection, so each result reflects the page at
		''' the moment of the call rather than any snapshot held here.
		''' </summary>
		Private ReadOnly _cdp As CDPWebSocket
		''' <summary>
		''' Interpolated both into CSS selectors (as a prefix such as "&lt;selector&gt; tbody tr")
		''' and into single-quoted JavaScript literals. Before the JS use it is escaped either by a
		''' plain quote replacement or by EscapeJsString.
		''' </summary>
		Private ReadOnly _tableSelector As String
		''' <summary>
		''' Starts at 1 and changes only when a paging call made through this instance succeeds.
		''' Paging done by other code or by the user is not reflected here.
		''' </summary>
		Private _currentPage As Integer = 1
		''' <summary>
		''' -1 means not probed yet. GetCheckboxColumnIndex stores a positive column here once
		''' found; a probe that finds nothing leaves it unchanged, so the next call probes again.
		''' </summary>
		Private _checkboxColumnIndex As Integer = -1
		''' <summary>
		''' Pagination container handed to every SubPage* call and to TotalRows, so paging controls
		''' are looked up inside this element.
		''' </summary>
		Private ReadOnly _containerSelector As String
		''' <summary>
		''' JS expression (needs $table): getData index of the first rendered row. With client-side
		''' paging getData holds every page, so visible row n is getData index offset + n - 1.
		''' </summary>
		Private Const BS_PAGE_OFFSET_JS As String = "(function(o){return (o&&o.pagination&&o.sidePagination!=='server'&&o.pageNumber>1)?(o.pageNumber-1)*(parseInt(o.pageSize,10)||0):0;})($table.bootstrapTable('getOptions'))"
		''' <summary>
		''' 构造函数
		''' </summary>
		Friend Sub New(cdp As CDPWebSocket, tableSelector As String, Optional containerSelector As String = "")
			' Friend constructor: outside callers obtain instances through From, which never
			' supplies a custom container.
			_cdp = cdp
			_tableSelector = tableSelector
			' Nothing or an empty string both fall back to the default pagination container.
			_containerSelector = If(String.IsNullOrEmpty(containerSelector), ".fixed-table-pagination", containerSelector)
		End Sub
		''' <summary>
		''' 主工厂方法：返回 TableQuery 实例
		''' 用法：TableQuery.From(cdp, "#table") -> 返回TableQuery类
		''' </summary>
		Public Shared Function From(cdp As CDPWebSocket, tableSelector As String) As TableQuery
			' Passes no container, so instances built here always use ".fixed-table-pagination"
			' for paging.
			Return New TableQuery(cdp, tableSelector)
		End Function
		''' <summary>
		''' 获取表格选择器
		''' </summary>
		Public ReadOnly Property Selector As String Implements ITableQuery.Selector
			Get
				Return _tableSelector
			End Get
		End Property
		''' <summary>
		''' 获取当前页码
		''' </summary>
		Public ReadOnly Property CurrentPage As Integer Implements ITableQuery.CurrentPage
			Get
				Return _currentPage
			End Get
		End Property
		''' <summary>
		''' 返回目标表格对象
		''' </summary>
		Public ReadOnly Property Element As VelreDex.CDPWebSocket.IWebElement Implements ITableQuery.Element
			Get
				' Performs a new lookup on every read, so two reads may return different element
				' objects if the table was re-rendered in between.
				Return _cdp.FindElementByCss(_tableSelector, "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
			End Get
		End Property
		''' <summary>
		''' 获取表格总行数，优先使用分页信息，其次使用 RowCount
		''' </summary>
		Public ReadOnly Property TotalRows As Integer Implements ITableQuery.TotalRows
			Get
				' Index 0 of the SubPageInfo result is taken as the total record count, the same
				' slot PageInfo's parameter name gives for total records.
				Dim info = _cdp.SubPageInfo(_containerSelector, "", _tableSelector)
				If info IsNot Nothing AndAlso info.Length > 0 Then Return info(0)
				' Without pagination info this falls back to the rendered row count, which on a
				' paged table covers only the current page.
				Return RowCount
			End Get
		End Property
		''' <summary>
		''' 获取表格总行数
		''' </summary>
		Public ReadOnly Property RowCount As Integer Implements ITableQuery.RowCount
			Get
				' Counts every tr under any tbody inside the matched table. Single quotes are
				' escaped because the selector sits inside a single-quoted JS literal.
				Dim query = $"document.querySelectorAll('{_tableSelector.Replace("'", "\'")} tbody tr').length"
				Dim rowCountResult = _cdp.ExecuteScript(query, Nothing, 15000, False)
				Dim count As Integer = 0
				' A non-numeric or empty script result leaves count at 0, so a failed script reads
				' the same as an empty table.
				Integer.TryParse(rowCountResult, count)
				Return count
			End Get
		End Property
		''' <summary>
		''' 获取表格总列数
		''' </summary>
		Public ReadOnly Property ColumnCount As Integer Implements ITableQuery.ColumnCount
			Get
				' Counts td and th cells of the first body row only; a cell with colspan counts
				' once, and a table with no body rows reports 0.
				Dim query = $"document.querySelectorAll('{_tableSelector.Replace("'", "\'")} tbody tr:first-child td, {_tableSelector.Replace("'", "\'")} tbody tr:first-child th').length"
				Dim result = _cdp.ExecuteScript(query, Nothing, 15000, False)
				Dim count As Integer = 0
				Integer.TryParse(result, count)
				Return count
			End Get
		End Property
		''' <summary>
		''' 解析符号分隔的字段列表为字符串数组
		''' </summary>
		Private Function ParseFieldList(fieldList As String) As String()
			' An empty list means "no filter" to every caller, which then keeps all fields.
			If String.IsNullOrEmpty(fieldList) Then
				Return New String() {}
			End If
			' 将 VBScript 中的 '' 替换为两个双引号
			fieldList = fieldList.Replace("''", """""")
			' Splits on |, comma, semicolon and their full-width forms; blank pieces are dropped
			' and the rest trimmed. For example "name|age，city" gives {"name","age","city"}.
			Dim fields = Regex.Split(fieldList, "[|,;，；]")
			Return fields.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).Select(Function(s) s.Trim()).ToArray()
		End Function
		''' <summary>
		''' 转换为二维数组 - 框架用法
		''' 支持行范围和场景模式参数
		''' 大多数情况使用此方法 - 最适合脚本语言
		''' </summary>
		''' <param name="mode">提取模式：visible可视行（默认） | all全部行 | dom DOM行</param>
		''' <param name="rowScope">行范围：数字|数字数组|选项数组|多个选项以,分隔 - 留空则使用mode全部行</param>
		''' <param name="takeNo">true:拿查询行以外的其他行,false:见rowScope参数说明,默认false</param>
		''' <param name="fieldList">字段列表（符号分隔）</param>
		''' <returns>二维数组：第0行为表头，后续行为数据</returns>
		Public Function ToArray(Optional mode As String = "visible", Optional rowScope As String = "", Optional takeNo As Boolean = False, Optional fieldList As String = "") As Object Implements ITableQuery.ToArray
			' 无行范围时直接使用 SerializeTableToObj
			If String.IsNullOrEmpty(rowScope) AndAlso Not takeNo Then Return _cdp.SerializeTableToObj(_tableSelector, "", "body", fieldList, False, mode, 2, 1, 0F, "", "", "", "", "")
			' Reached only when a row scope or takeNo is given; this path ignores mode and builds
			' the array from GetRowObjects. With takeNo=True and an empty rowScope,
			' ResolveRowParameter gets "" (not Nothing), resolves no rows, and the complement
			' yields every row.
			Try
				Dim collection = Me.GetRowObjects(index:=rowScope, takeNo:=takeNo)
				' Returns an array with upper bounds -1 in both dimensions instead of Nothing, so
				' script callers can still call UBound on the result.
				If collection Is Nothing OrElse collection.Count = 0 Then Return New Object(-1, -1) {}
				Dim headers = ParseFieldList(fieldList)
				Dim lHeader As New List(Of String)
				Dim m As Integer
				Dim values(,) As Object
				If headers.Length > 0 Then
					' Bootstrap Table 内部字段名不可见，先收集所有数据字段再匹配
					Dim allDataKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
					For i = 0 To collection.Count - 1
						Dim dict = TryCast(collection(i), DictionaryCOM.DictionaryCOM)
						If dict Is Nothing Then Continue For
						For Each key In dict.Keys(False)
							allDataKeys.Add(key.ToString())
						Next
					Next
					' 按 headers 的顺序保留存在于数据中的字段
					For Each field In headers
						' Keeps the requested order and spelling and drops unknown or repeated
						' names. For example fieldList "b,a,x" over rows with keys a and b gives
						' headers b, a.
						If allDataKeys.Contains(field) AndAlso Not lHeader.Contains(field) Then
							lHeader.Add(field)
						End If
					Next
				Else
					' Without a field list the header is the union of all row keys in first-seen
					' order, so a key that appears only in row 3 still gets a column.
					For i = 0 To collection.Count - 1
						Dim dict = TryCast(collection(i), DictionaryCOM.DictionaryCOM)
						If dict Is Nothing Then Continue For
						' 凡是遇到的列,都可以
						For Each key In dict.Keys(False)
							If Not lHeader.Contains(key.ToString()) Then
								lHeader.Add(key.ToString())
							End If
						Next
					Next
				End If
				' 构建二维数组：第0行为表头，第1行开始为数据
				m = lHeader.Count
				' VB array bounds are inclusive, so this allocates rows 0..Count and columns 0..m-1.
				' For example, 3 data rows and 2 fields give a 4 x 2 array.
				ReDim values(collection.Count, m - 1)  ' 行数+1（表头），列数
				' 写入表头到第0行
				For j = 1 To m
					values(0, j - 1) = lHeader(j - 1)
				Next
				' 写入数据行
				For i = 0 To collection.Count - 1
					Dim obj = TryCast(collection(i), DictionaryCOM.DictionaryCOM)
					For j = 1 To m
						' A row lacking a header key, or an item that is not a DictionaryCOM, gets
						' "" in that slot, so ragged rows still fill a rectangular array.
						If obj IsNot Nothing AndAlso obj.ContainsKey(lHeader(j - 1)) Then
							values(i + 1, j - 1) = obj(lHeader(j - 1))
						Else
							values(i + 1, j - 1) = ""
						End If
					Next
				Next
				Return values
			Catch ex As Exception
				' Any failure while building is swallowed and reported as the same empty array
				' used for "no rows".
				Return New Object(-1, -1) {}
			End Try
		End Function
		''' <summary>
		''' 转换为集合 - 处理 复杂的表头和跨页
		''' </summary>
		''' <param name="mode">提取模式，默认"visible"</param>
		''' <param name="takeNo">true:拿查询行以外的其他行,false:见rowScope参数说明,默认false</param>
		''' <param name="rowScope">行范围：数字|数字数组|选项数组|多个选项以,分隔 - 留空则使用mode全部行</param>
		''' <param name="fieldList">字段列表（符号分隔）</param>
		Public Function ToCollection(Optional mode As String = "visible", Optional rowScope As String = "", Optional takeNo As Boolean = False, Optional fieldList As String = "") As Object Implements ITableQuery.ToCollection
			' The fast path differs from ToArray's only in one numeric argument passed to
			' SerializeTableToObj; any rowScope or takeNo switches to GetRowObjects below.
			If String.IsNullOrEmpty(rowScope) AndAlso Not takeNo Then Return _cdp.SerializeTableToObj(_tableSelector, "", "body", fieldList, False, mode, 0, 1, 0F, "", "", "", "", "")
			Dim result As DictionaryCOM.DictionaryCOM
			Try
				Dim collection = Me.GetRowObjects(index:=rowScope, takeNo:=takeNo)
				If collection Is Nothing OrElse collection.Count = 0 Then
					' An empty ListCOM rather than Nothing, so callers can read Count without a
					' null check.
					Return New ListCOM.ListCOM()
				End If
				Dim fields = ParseFieldList(fieldList)
				' 如果没有指定字段，返回所有行
				If fields.Length = 0 Then
					' Without a field list the dictionaries from GetRowObjects are returned as
					' they are, with whatever keys that method produced.
					Return collection
				End If
				' 构建结果集合
				Dim filteredList As New ListCOM.ListCOM
				' 过滤每行数据，只保留指定字段
				For i = 0 To collection.Count - 1
					Dim dict = TryCast(collection(i), DictionaryCOM.DictionaryCOM)
					' A fresh dictionary per row; a row that is not a DictionaryCOM still yields
					' an empty dictionary, so list positions stay aligned with the resolved rows.
					result = New DictionaryCOM.DictionaryCOM
					If dict IsNot Nothing Then
						' 按照fields的顺序添加字段
						For Each field In fields
							' Every requested field appears in each output dictionary in fieldList
							' order, with "" for fields the row lacks; ToJSON instead omits
							' missing fields.
							If dict.ContainsKey(field) Then
								result.Add(field, dict(field), False)
							Else
								' 字段不存在时也添加空值
								result.Add(field, "", False)
							End If
						Next
					End If
					filteredList.Add(result)
				Next
				Return filteredList
			Catch ex As Exception
				' Exceptions produce an empty ListCOM, indistinguishable from "no matching rows".
				Return New ListCOM.ListCOM()
			End Try
		End Function
		''' <summary>
		''' 转换为 JSON 字符串
		''' </summary>
		''' <returns>JSON 数组字符串</returns>
		Public Function ToJSON(Optional mode As String = "visible", Optional rowScope As String = "", Optional takeNo As Boolean = False, Optional fieldList As String = "") As String Implements ITableQuery.ToJSON
			' 快速路径：无行范围时使用 SerializeTable
			If String.IsNullOrEmpty(rowScope) AndAlso Not takeNo Then Return _cdp.SerializeTable(_tableSelector, "", "body", fieldList, False, mode, 1, 0F, "", "", "", "")
			' Builds the JSON by hand from GetRowObjects output. Every value is emitted as a JSON
			' string, so numbers and booleans from Bootstrap data come out quoted.
			Try
				Dim collection = Me.GetRowObjects(index:=rowScope, takeNo:=takeNo)
				If collection Is Nothing OrElse collection.Count = 0 Then Return "[]"
				Dim fields = ParseFieldList(fieldList)
				Dim json As New StringBuilder()
				json.Append("[")
				' 构建 JSON 数组
				For i = 0 To collection.Count - 1
					' Comma before every element after the first keeps the array well formed
					' without trimming a trailing separator.
					If i > 0 Then
						json.Append(",")
					End If
					Dim dict = TryCast(collection(i), DictionaryCOM.DictionaryCOM)
					If dict Is Nothing Then
						' A non-dictionary item still produces "{}", so the array length matches
						' the number of resolved rows.
						json.Append("{}")
						Continue For
					End If
					json.Append("{")
					' 收集要处理的字段列表
					Dim fieldsToProcess As New List(Of String)
					If fields.Length > 0 Then
						For Each f In fields
							' With a field list, only fields present in this row are written, in
							' fieldList order and without repeats; absent fields are left out
							' rather than written as "".
							If dict.ContainsKey(f) AndAlso Not fieldsToProcess.Contains(f) Then fieldsToProcess.Add(f)
						Next
					Else
						For Each key In dict.Keys(False)
							fieldsToProcess.Add(key.ToString())
						Next
					End If
					' 统一处理所有字段
					Dim first As Boolean = True
					For Each fieldName In fieldsToProcess
						If Not first Then json.Append(",")
						first = False
						' Null values become "" so the value escaping below always gets a string.
						Dim value As String = If(dict(fieldName)?.ToString(), "")
						' 安全地处理键名和值
						json.Append("""").Append(fieldName.Replace("\", "\\").Replace("""", "\""")).Append(""":")
						' Only backslash and double quote are escaped; carriage returns and line
						' feeds are deleted from values, so a cell "a\r\nb" is written as "ab".
						' Keys keep their line breaks.
						json.Append("""").Append(value.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "").Replace(vbLf, "")).Append("""")
					Next
					json.Append("}")
				Next
				json.Append("]")
				Return json.ToString()
			Catch ex As Exception
				' Any failure returns an empty JSON array.
				Return "[]"
			End Try
		End Function
		''' <summary>
		''' 获取单行 - 统一行解析：支持数字、负数、当前、选中、末行等所有格式
		''' </summary>
		Public Function GetRow(rowIndex As Object, Optional takeNo As Boolean = False) As VelreDex.CDPWebSocket.IWebElement Implements ITableQuery.GetRow
			' Resolves the argument like every other row method; for string specs the list is
			' sorted, so rows(0) is the smallest resolved row.
			Dim rows = ResolveRowParameter(rowIndex, takeNo)
			If rows.Count = 0 Then Return Nothing
			' 返回第一行
			Dim tableId = _tableSelector.Replace("'", "\'")
			' nth-child counts tr elements among tbody children, so the number is the 1-based
			' position of the row as rendered, not a data index.
			Dim selector = $"{tableId} tbody tr:nth-child({rows(0)})"
			Return _cdp.FindElementByCss(selector, "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
		End Function
		''' <summary>
		''' 获取行的 Dictionary 数据 - 统一行解析，支持所有索引格式
		''' </summary>
		Public Function GetRowObjects(index As Object, Optional takeNo As Boolean = False) As ListCOM.ListCOM Implements ITableQuery.GetRowObjects
			Dim rowCollection As New ListCOM.ListCOM()
			Try
				' Nothing with takeNo=False asks for no rows; with takeNo=True it falls through
				' and ResolveRowParameter returns every row.
				If index Is Nothing AndAlso Not takeNo Then Return rowCollection
				Dim totalRows = RowCount
				' An empty table short-circuits before any keyword (such as selected) is
				' evaluated.
				If totalRows <= 0 Then Return rowCollection
				' 统一行解析
				Dim rows = ResolveRowParameter(index, takeNo)
				If rows Is Nothing OrElse rows.Count = 0 Then Return rowCollection
				' Bootstrap 表格走 API 批量获取（保持原始类型，避免 innerHTML 截断双引号/HTML 标签）
				If Me.IsBootstrapTable() Then
					' Rows are 1-based visible positions; the script wants 0-based positions and
					' adds the page offset itself. On page 3 of a client-side table with pageSize
					' 10, row 2 becomes 1 + 20 = getData index 21.
					Dim dataIndices As New List(Of Integer)
					For Each row In rows
						dataIndices.Add(row - 1)
					Next
					' Indices outside getData are skipped silently, so the result can hold fewer
					' rows than were requested. The raw row objects are returned, keeping values
					' the rendered HTML would have altered.
					Dim script = $"(function(){{
										try {{
											var $table = $('{EscapeJsString(_tableSelector)}').first();
											var allData = $table.bootstrapTable('getData') || [];
											var offset = {BS_PAGE_OFFSET_JS};
											var idxArr = {JsonConvert.SerializeObject(dataIndices)};
											var rows = [];
											for (var i = 0; i < idxArr.length; i++) {{
												var idx = idxArr[i] + offset;
												if (idx >= 0 && idx < allData.length) {{
													rows.push(allData[idx]);
												}}
											}}
											return JSON.stringify(rows);
										}} catch(e) {{ 
											console.error('[TableQuery] GetRowObjects BS 失败:', e);
											return '[]'; 
										}}
									}})()"
					Dim resultJson = _cdp.ExecuteScript(script, Nothing, 15000, False)
					' An empty or "[]" reply, including the script's own error result, gives an
					' empty collection.
					If String.IsNullOrEmpty(resultJson) OrElse resultJson = "[]" Then Return rowCollection
					Dim tokens = JArray.Parse(resultJson)
					For Each token As JToken In tokens
						' Each array element must be a JSON object; any other element type throws,
						' and the Catch below returns the rows built so far.
						Dim jsonObj As JObject = CType(token, JObject)
						Dim newDict As New DictionaryCOM.DictionaryCOM()
						For Each prop In jsonObj.Properties()
							' Values are stored as text: strings come through raw, nested objects
							' or arrays become their JSON text, and numbers their string form.
							newDict.Add(prop.Name, If(prop.Value Is Nothing, "", prop.Value.ToString()), False)
						Next
						rowCollection.Add(newDict)
					Next
					Return rowCollection
				End If
				' 表头一次获取（避免每行重复 DOM 查询表头）
				Dim headerTexts As ListCOM.ListCOM = Me.GetHeaderTexts()
				' The column count comes from the header texts, not from the body cells, so extra
				' body cells beyond the header are not read.
				Dim colCount As Integer = headerTexts.Count
				For Each row In rows
					Dim dict As New DictionaryCOM.DictionaryCOM()
					For j = 1 To colCount
						' Each call re-resolves the row (one RowCount script) and the column, then
						' reads the cell with another call, so r rows by c columns cost several
						' round trips per cell.
						Dim cellText As String = Me.GetCellText(row, j, False)
						' 字段名：优先用数据字段名（data-field），回退到表头文本，最后兜底用列号
						Dim fieldName = ResolveFieldNameByColIndex(j)
						' Key precedence is data-field, then header text, then Col{n}; the field
						' lookup runs again for each row even though it depends only on the
						' column.
						If String.IsNullOrEmpty(fieldName) Then fieldName = If(j <= headerTexts.Count, CStr(headerTexts(j - 1)), $"Col{j}")
						dict.Add(fieldName, cellText, False)
					Next
					rowCollection.Add(dict)
				Next
				Return rowCollection
			Catch ex As Exception
				Return rowCollection
			End Try
		End Function
		''' <summary>
		''' 获取多行（IWebElementCollection 类型，返回 WebElementCollection，支持 Item(i, "")）
		''' </summary>
		Public Function GetRows(row As Object, Optional takeNo As Boolean = False) As IWebElementCollection Implements ITableQuery.GetRows
			Try
				Dim rows = ResolveRowParameter(row, takeNo)
				' An empty collection is returned for unresolved rows so callers can iterate
				' without a null check.
				If rows.Count = 0 Then Return New WebElementCollection(Array.Empty(Of IWebElement)(), "")
				Dim tableId = _tableSelector.Replace("'", "\'")
				Dim elementsList As New List(Of IWebElement)(rows.Count)
				For Each r In rows
					' One lookup per row; rows whose element is not found are skipped, so position
					' i in the collection need not match the i-th requested row.
					Dim sel = $"{tableId} tbody tr:nth-child({r})"
					Dim tr = _cdp.FindElementByCss(sel, "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
					If tr IsNot Nothing Then elementsList.Add(tr)
				Next
				' 将列表转换为 IWebElementCollection
				Return New WebElementCollection(elementsList.ToArray(), "")
			Catch ex As Exception
				Return New WebElementCollection(Array.Empty(Of IWebElement)(), "")
			End Try
		End Function
		'获取行数组，用于脚本语言
		''' <summary>
		''' - 获取多行数组，包含元素（用于在脚本语言中，序号片段有分隔符的，无法直接在循环中遍历，只得用本方法转为数组再遍历。
		''' </summary>
		Public Function GetRowsArray(row As Object, Optional takeNo As Boolean = False) _
		As Object Implements ITableQuery.GetRowsArray
			' Converts the collection into a 0-based Object array because some script languages
			' cannot iterate the collection directly.
			Dim rowCol As IWebElementCollection = GetRows(row, takeNo)
			If TypeOf rowCol Is WebElementCollection Then
				With DirectCast(rowCol, WebElementCollection)
					' With Count 0 this declares childArray(-1), an empty array.
					Dim childArray(.Count - 1) As Object
					For i = 0 To .Count - 1
						childArray(i) = .Item(i, "")
					Next
					Return childArray
				End With
			End If
			' Reached only if GetRows returns some other implementation of the interface.
			Return New Object() {}
		End Function
		'------------获取列------------
		'绝大数用GetColValues 如果有动态列,或横向合并的表头时,使用
		Public Function GetCol(col As Object) As IWebElementCollection Implements ITableQuery.GetCol
			Try
				' 解析列索引：支持数字、文本（列名/field/表头文本）
				Dim colIndex As Integer = ResolveColParameter(col)
				' Zero or negative means the column could not be resolved.
				If colIndex <= 0 Then Return New WebElementCollection(Array.Empty(Of IWebElement)(), "")
				Dim tableId = _tableSelector.Replace("'", "\'")
				' Picks the n-th direct td or th child of every body row; rows that use colspan
				' shift positions, so the n-th cell in such a row may belong to a different visual
				' column.
				Dim selector = $"{tableId} tbody tr > td:nth-child({colIndex}), {tableId} tbody tr > th:nth-child({colIndex})"
				Return _cdp.FindElementsByCss(selector, "", -1, 1, 2, "", 0F, 0, "and或or", "", "")
			Catch ex As Exception
				Return New WebElementCollection(Array.Empty(Of IWebElement)(), "")
			End Try
		End Function
		'------------获取列集合----------
		''' <summary>
		''' 获取列集合（支持单个或多个列，不传参返回空集合）
		''' </summary>
		''' <param name="cols">列索引/列名（int|int() | "1,2,3" | ""）|Nothing不传返回空，单个int，逗号分隔的字符串,数组，支持范围"1:4" 返回 第一列到第四列</param>
		''' <returns>ListCOM包含多个IWebElementCollection（每列一个）</returns>
		Public Function GetCols(cols As Object) As ListCOM.ListCOM Implements ITableQuery.GetCols
			Dim result As New ListCOM.ListCOM()
			Try
				' 解析列序号
				Dim idxList As List(Of Integer) = ResolveColParameterList(cols)
				' One element collection per resolved column, in the order ResolveColParameterList
				' produced; an exception leaves only the columns already added.
				For Each colIndex In idxList
					' IWebElementCollection 对象
					result.Add(GetCol(colIndex))
				Next
			Catch ex As Exception
				' 异常时返回已收集的结果
			End Try
			Return result
		End Function
		''' <summary>
		''' 获取指定列区域内的所有行的单元格文本，每列一个 ListCOM
		''' </summary>
		''' <param name="cols">列序（数字、字段名、多个列序用逗号隔开,范围用:或者"：",如 1: 或2,5：9）</param>
		''' <param name="rowScope">行范围：数字|数字数组|选项数组|多个选项以,分隔</param>
		''' <param name="takeNo">true:拿查询行以外的其他行,false:见rowScope参数说明,默认false</param>
		''' <returns>ListCOM，每个元素是一列的单元格文本 ListCOM</returns>
		Public Function GetColObjects(cols As Object, Optional rowScope As String = "", Optional takeNo As Boolean = False) As ListCOM.ListCOM Implements ITableQuery.GetColObjects
			Dim result As New ListCOM.ListCOM()
			Try
				' 解析列索引列表
				Dim colIdxList As List(Of Integer) = ResolveColParameterList(cols)
				' Nothing to read when no column resolves.
				If colIdxList.Count = 0 Then Return result
				' 解析行索引列表（支持所有行格式）
				Dim totalRows = Me.RowCount
				Dim rowIndices As List(Of Integer)
				' An empty scope means rows 1..RowCount, read once here rather than through
				' ResolveRowParameter.
				If String.IsNullOrEmpty(rowScope) AndAlso Not takeNo Then
					rowIndices = New List(Of Integer)
					For r = 1 To totalRows
						rowIndices.Add(r)
					Next
				Else
					' Any scope, or takeNo, goes through the shared row parser, which sorts string
					' specs and keeps array order.
					rowIndices = ResolveRowParameter(rowScope, takeNo)
				End If
				' 遍历每列，生成 ListCOM
				For Each colIdx In colIdxList
					Dim colCollection As New ListCOM.ListCOM()
					For Each rowIdx In rowIndices
						' The result is column-major: result(c)(r) is the text of the r-th
						' resolved row in the c-th resolved column.
						colCollection.Add(Me.GetCellText(rowIdx, colIdx, False))
					Next
					result.Add(colCollection)
				Next
			Catch ex As Exception
				' 异常时返回已收集的结果
			End Try
			Return result
		End Function
		''' <summary>
		''' 获取指定列的所有行的值，形成数组（一列一列分开获取，多列请使用GetColObjects方法）
		''' </summary>
		''' <param name="col">列序</param>
		''' <param name="rowScope">行范围：数字|数字数组|选项数组|多个选项以,分隔 - 留空则使用全部行</param>
		''' <param name="takeNo">true:拿查询行以外的其他行,false:见rowScope参数说明,默认false</param>
		''' <param name="distinct">是否去重</param>
		''' <returns>ListCOM.ListCOM对象，元素为单元格文本</returns>
		Public Function GetColValues(col As Object, Optional rowScope As String = "", Optional takeNo As Boolean = False, Optional distinct As Boolean = False) As ListCOM.ListCOM Implements ITableQuery.GetColValues
			Dim result As New ListCOM.ListCOM()
			Try
				Dim colIdx As Integer = ResolveColParameter(col)
				' An unresolved column returns an empty list rather than raising.
				If colIdx <= 0 Then Return result
				Dim totalRows = Me.RowCount
				Dim rowIndices As List(Of Integer)
				If String.IsNullOrEmpty(rowScope) AndAlso Not takeNo Then
					rowIndices = New List(Of Integer)
					' The bound is read once, so rows added while the loop runs are not visited.
					For r = 1 To totalRows
						rowIndices.Add(r)
					Next
				Else
					rowIndices = ResolveRowParameter(rowScope, takeNo)
				End If
				For Each rowIdx In rowIndices
					result.Add(Me.GetCellText(rowIdx, colIdx, False))
				Next
				' 去重
				If distinct Then
					If result.Count > 1 Then
						' Replaces the list with the ListCOM Distinct result only when there are
						' at least two values.
						result = result.Distinct()
					End If
				End If
			Catch ex As Exception
			End Try
			Return result
		End Function
		''' <summary>
		''' 解析列参数列表：支持数字、数组、ListCOM、逗号分隔字符串及范围
		''' </summary>
		''' <param name="cols">int|int() | "1,2,3" | ""</param>
		''' <returns>多个列的集合，「1,2,4」将只返回1,2,4列，不传的列，不返回</returns>
		Private Function ResolveColParameterList(cols As Object) As List(Of Integer)
			Dim colParams As New List(Of Integer)
			Dim temp As String, uri As String
			Dim n As Integer
			' Nothing means no columns, not all columns.
			If cols Is Nothing Then Return colParams
			' 数字类型
			If TypeOf cols Is Integer OrElse TypeOf cols Is Long OrElse TypeOf cols Is Short Then
				' A single number goes through ResolveColParameter, which returns it unchanged;
				' zero or negative numbers yield an empty list.
				n = ResolveColParameter(cols)
				If n > 0 Then colParams.Add(n)
				Return colParams
			End If
			' 数组类型
			If TypeOf cols Is Array Then
				With DirectCast(cols, Array)
					For j As Integer = 0 To .Length - 1
						n = ResolveColParameter(.GetValue(j))
						If n > 0 AndAlso Not colParams.Contains(n) Then colParams.Add(n)
					Next
				End With
				Return colParams
			End If
			' ListCOM 类型
			If TypeOf cols Is ListCOM.ListCOM Then
				' Same rules as for arrays, applied to ListCOM items.
				With DirectCast(cols, ListCOM.ListCOM)
					For j As Integer = 0 To .Count - 1
						n = ResolveColParameter(.Item(j))
						If n > 0 AndAlso Not colParams.Contains(n) Then colParams.Add(n)
					Next
				End With
				Return colParams
			End If
			' 字符串类型，支持范围表达式，如 "1:4" -> 列1到列4
			temp = TryCast(cols, String)
			If temp IsNot Nothing Then
				temp = temp.Trim()
				If temp = "" Then Return colParams
				' 支持逗号或中文逗号分隔
				Dim parts = temp.Split({","c, "，"c}, StringSplitOptions.RemoveEmptyEntries)
				For Each p In parts
					p = p.Trim()
					If String.IsNullOrEmpty(p) Then Continue For
					' 范围语法：1：4 或 1:4
					If p.Contains(":") OrElse p.Contains("：") Then
						' The full-width colon wins when both forms appear; either endpoint may be
						' a name, such as "Name:Age".
						Dim sep As Char = If(p.Contains("："), "："c, ":"c)
						Dim pair = p.Split(sep)
						' A piece with more than one separator, such as "1:2:3", is ignored.
						If pair.Length <> 2 Then Continue For
						Dim a = ResolveColParameter(pair(0).Trim())
						Dim b = ResolveColParameter(pair(1).Trim())
						If a > 0 AndAlso b > 0 Then
							Dim sIdx = Math.Min(a, b)
							' Reversed ranges are normalised, so "5:3" adds 3, 4 and 5; with
							' "2,5:3" the final list is 2, 3, 4, 5.
							Dim eIdx = Math.Max(a, b)
							For idx = sIdx To eIdx
								If idx > 0 AndAlso Not colParams.Contains(idx) Then colParams.Add(idx)
							Next
						End If
					Else
						Dim idx = ResolveColParameter(p)
						If idx > 0 AndAlso Not colParams.Contains(idx) Then colParams.Add(idx)
					End If
				Next
				Return colParams
			End If
			' 其他类型 -> 尝试作为字符串处理（可能是逗号分隔值）
			uri = cols.ToString()
			If Not String.IsNullOrEmpty(uri) Then
				Return ResolveColParameterList(uri)
			End If
			Return colParams
		End Function
		''' <summary>
		''' 根据列名文本查找列索引
		''' </summary>
		Private Function ResolveColIndexByName(colName As String) As Integer
			Try
				' An empty name can never match, so 0 is returned without running a script.
				If String.IsNullOrEmpty(colName) Then Return 0
				' 优先尝试 Bootstrap Table 内部方法（兼容 data-field 不可见的情况）
				If IsBootstrapTable() Then
					' Maps the header text to a field (exact, then partial match) and the field to
					' its position in the column definitions.
					Dim bsField = ResolveBsFieldByTitle(colName)
					If Not String.IsNullOrEmpty(bsField) Then
						Dim bsIdx = ResolveBsFieldIndex(bsField)
						If bsIdx > 0 Then Return bsIdx
					End If
				End If
				' Falls back to the connection's own header-text lookup when the Bootstrap mapping
				' gives nothing.
				Return _cdp.GetColumnIndex(_tableSelector, colName)
			Catch ex As Exception
				Return 0
			End Try
		End Function
		''' <summary>
		''' 解析单列参数：支持数字、字段名、列名
		''' 优先尝试数字转换，再尝试按字段名，最后按列名查找
		''' </summary>
		''' <param name="col">列索引（数字/字段名/列名）</param>
		''' <returns>列索引（大于0表示有效）</returns>
		Private Function ResolveColParameter(col As Object) As Integer
			' 0 signals "no column" to every caller.
			If col Is Nothing Then Return 0
			' Integer types are returned unchanged, including 0 and negatives, which callers treat
			' as invalid.
			If TypeOf col Is Integer OrElse TypeOf col Is Long OrElse TypeOf col Is Short Then Return CInt(col)
			' 字符串类型 - 可能是数字字符串、字段名、列名
			Dim strVal = TryCast(col, String)
			Dim s As String
			Dim af As Integer
			If strVal IsNot Nothing Then
				strVal = strVal.Trim()
				' A blank string resolves to no column.
				If strVal = "" Then Return 0
				Dim n As Integer
				' 尝试转换为数字
				If Integer.TryParse(strVal, n) Then Return n
				' 尝试按字段名查找
				af = ResolveColIndexByField(strVal)
				' data-field names are tried before visible header text.
				If af > 0 Then Return af
				' 按列名查找
				Return ResolveColIndexByName(strVal)
			End If
			' 其他类型
			s = col.ToString()
			' Other types are converted to text, tried as a number, then as a header name; unlike
			' strings, they skip the data-field lookup.
			If Integer.TryParse(s, af) Then Return af
			Return ResolveColIndexByName(s)
		End Function
		''' <summary>
		''' 解析行参数：支持 int、int()、ListCOM、String（逗号分隔、范围分隔符:：、before/after等关键字）
		''' 可选 takeNo=true 时获取指定行范围以外的其他行，takeNo=false 时只获取指定行范围
		''' </summary>
		''' <param name="row">行索引</param>
		''' <param name="takeNo">true:拿指定行以外的其他行，false:获取指定行范围</param>
		''' <returns>有效的整行索引列表（从1开始，自动过滤无效值）</returns>
		Private Function ResolveRowParameter(row As Object, Optional takeNo As Boolean = False) As List(Of Integer)
			Dim rowParams As New List(Of Integer)
			Dim totalRows As Integer
			Dim rowStr As String, rowText As String
			Dim rowNum As Integer
			' Nothing selects no rows, except with takeNo, where "all rows except none" means
			' every row.
			If row Is Nothing Then
				If takeNo Then
					totalRows = RowCount
					For r = 1 To totalRows
						rowParams.Add(r)
					Next
				End If
				Return rowParams
			End If
			' 获取总行数用于负索引转换
			totalRows = Me.RowCount
			' An empty table yields no rows even with takeNo, because the complement below ranges
			' over 1..totalRows.
			If totalRows <= 0 Then Return rowParams
			' 数字类型 - 单个行号
			If TypeOf row Is Integer OrElse TypeOf row Is Long OrElse TypeOf row Is Short Then
				' Negative numbers count from the end (-1 is the last row). Positive numbers are
				' not checked against totalRows, so 9 on a 5-row table stays 9.
				Dim n = ResolveRowNumber(CInt(row))
				If n > 0 Then rowParams.Add(n)
			ElseIf TypeOf row Is Array Then
				' 数组类型 - 多个行号
				With CType(row, Array)
					For j As Integer = 0 To .Length - 1
						' Array items may be numbers or keywords; duplicates are dropped and the
						' given order is kept. Unlike string specs, array results are not sorted.
						Dim idx = ResolveRowNumberSingle(.GetValue(j))
						If idx > 0 AndAlso Not rowParams.Contains(idx) Then
							rowParams.Add(idx)
						End If
					Next
				End With
			ElseIf TypeOf row Is ListCOM.ListCOM Then
				' ListCOM 类型 - 多个行号
				With CType(row, ListCOM.ListCOM)
					For j As Integer = 0 To .Count - 1
						Dim rowIdx = ResolveRowNumberSingle(.Item(j))
						If rowIdx > 0 AndAlso Not rowParams.Contains(rowIdx) Then
							rowParams.Add(rowIdx)
						End If
					Next
				End With
			Else
				' 字符串类型 - 逗号分隔、关键字、或者单个前后
				rowStr = TryCast(row, String)
				If rowStr IsNot Nothing Then
					rowStr = rowStr.Trim()
					' String specs go through ParseRowSpec, which returns its rows sorted
					' ascending.
					If rowStr <> "" Then rowParams = ParseRowSpec(rowStr, totalRows)
				Else
					rowText = row.ToString()
					' Non-string objects that parse as integers get the same negative-index
					' handling as numbers; anything else is parsed as a spec string.
					If Integer.TryParse(rowText, rowNum) Then
						Dim n = ResolveRowNumber(rowNum)
						If n > 0 Then rowParams.Add(n)
					Else
						rowParams = ParseRowSpec(rowText, totalRows)
					End If
				End If
			End If
			If takeNo Then
				Dim others As New List(Of Integer)
				' The complement is built in ascending order over rendered rows. With 5 rows and
				' "2,4", takeNo gives 1, 3, 5; requested rows beyond totalRows have no effect.
				For r = 1 To totalRows
					If Not rowParams.Contains(r) Then others.Add(r)
				Next
				Return others
			Else
				Return rowParams
			End If
		End Function
		' 私有方法：解析行索引规范字符串（统一处理逗号、数字、末行等）
		Private Function ParseRowSpec(spec As String, totalRows As Integer) As List(Of Integer)
			Dim result As New List(Of Integer)
			' A blank spec or an empty table gives an empty list.
			If String.IsNullOrWhiteSpace(spec) OrElse totalRows <= 0 Then Return result
			' 通用逗号分隔解析：逐段处理每个元素
			Dim parts = spec.Split({","c, "，"c}, StringSplitOptions.RemoveEmptyEntries)
			For Each part In parts
				part = part.Trim()
				If String.IsNullOrEmpty(part) Then Continue For
				' Lower-casing only matters for the English keywords; the Chinese keywords are
				' compared as typed.
				Dim partLower = part.ToLower()
				' 关键字处理：精确匹配，只能单独作为一个值
				If partLower.Replace(" ", "") = "before:after" OrElse partLower.Replace(" ", "") = "before：after" OrElse
					part = "之前:之后" OrElse part = "之前：之后" OrElse part = "选中之前:选中之后" OrElse part = "选中之前：选中之后" Then
					' The combined keyword is tested before the range branch, because its colon
					' would otherwise split it into two tokens. It selects rows above the first
					' selected row plus rows below the last one; with 10 rows and rows 4 and 6
					' selected it gives 1–3 and 7–10.
					Dim currentRowNum = Me.GetCurrentRow()
					Dim lastRowNum = Me.GetLastSelectedRow()
					' 添加：当前之前 + 最后选中之后
					If currentRowNum > 1 Then
						For r = 1 To currentRowNum - 1
							If Not result.Contains(r) Then result.Add(r)
						Next
					End If
					' With no selection both helpers return 0, so the combined keyword adds
					' nothing.
					If lastRowNum > 0 AndAlso lastRowNum < totalRows Then
						For r = lastRowNum + 1 To totalRows
							If Not result.Contains(r) Then result.Add(r)
						Next
					End If
					Continue For
				ElseIf partLower = "selected" OrElse part = "选中行" OrElse part = "所有选中" OrElse part = "全部选中" Then
					' Adds every positive selected row, sorted and without duplicates.
					Dim rows = Me.GetSelectedRowList()
					For Each r In rows
						If Not result.Contains(r) Then result.Add(r)
					Next
					Continue For
				ElseIf partLower = "before" OrElse part = "之前" OrElse part = "选中之前" OrElse part = "当前之前" Then
					Dim currentRowNum = Me.GetCurrentRow()
					' Rows strictly above the first selected row; nothing when there is no
					' selection or it is row 1.
					If currentRowNum > 1 Then
						For r = 1 To currentRowNum - 1
							If Not result.Contains(r) Then result.Add(r)
						Next
					End If
					Continue For
				ElseIf partLower = "after" OrElse part = "之后" OrElse part = "选中之后" OrElse part = "当前之后" Then
					Dim lastRowNum = Me.GetLastSelectedRow()
					' Rows strictly below the last selected row; nothing when there is no
					' selection or it is the last row.
					If lastRowNum > 0 AndAlso lastRowNum < totalRows Then
						For r = lastRowNum + 1 To totalRows
							If Not result.Contains(r) Then result.Add(r)
						Next
					End If
					Continue For
				End If
				' 行范围
				If part.Contains(":") OrElse part.Contains("：") Then
					' Range endpoints go through ResolveRowToken, so "current:last" and "-3:-1"
					' both work; with 10 rows "-3:-1" gives 8, 9 and 10.
					Dim sep As Char = If(part.Contains("："), "："c, ":"c)
					Dim colon = part.Split(sep)
					If colon.Length <> 2 Then Continue For
					Dim s = ResolveRowToken(colon(0).Trim(), totalRows)
					Dim e = ResolveRowToken(colon(1).Trim(), totalRows)
					' If either endpoint resolves to 0 (unknown word, or a selection keyword with
					' nothing selected), the whole range is dropped.
					If s > 0 AndAlso e > 0 Then
						Dim sIdx = Math.Min(s, e)
						Dim eIdx = Math.Max(s, e)
						For idx = sIdx To eIdx
							' Range members are limited to 1..totalRows, unlike single tokens.
							If idx >= 1 AndAlso idx <= totalRows AndAlso Not result.Contains(idx) Then
								result.Add(idx)
							End If
						Next
					End If
					Continue For
				End If
				' A single token is not checked against totalRows, so "99" on a 10-row table adds
				' 99.
				Dim rowNum = ResolveRowToken(part, totalRows)
				If rowNum > 0 AndAlso Not result.Contains(rowNum) Then
					result.Add(rowNum)
				End If
			Next
			' The result is sorted, so "5,2" yields 2, 5, and callers that take the first row get
			' the smallest.
			result.Sort()
			Return result
		End Function
		' 私有方法：解析单个行令牌（用于范围分隔符两端的值）
		Private Function ResolveRowToken(token As String, totalRows As Integer) As Integer
			' Returns 0 for anything it cannot resolve, which makes range callers drop the range.
			If String.IsNullOrEmpty(token) Then Return 0
			token = token.Trim()
			Dim tokenLower = token.ToLower()
			' "current" is the first entry of GetSelectedRows, 0 when nothing is selected.
			If tokenLower = "current" OrElse token = "当前" OrElse token = "当前项" OrElse token = "选中" Then
				Return Me.GetCurrentRow()
			End If
			If tokenLower = "lastselected" OrElse token = "末选" OrElse token = "末选中" OrElse token = "最后选中" Then
				Return Me.GetLastSelectedRow()
			End If
			If tokenLower = "last" OrElse token = "最后" OrElse token = "尾项" OrElse token = "末行" Then
				Return totalRows
			End If
			' As a range endpoint "before" is 1 and "after" is the last row, so "before:current"
			' runs from row 1 to the first selected row; as stand-alone pieces they mean something
			' different (see ParseRowSpec).
			If tokenLower = "before" OrElse token = "之前" OrElse token = "选中之前" Then
				Return 1
			End If
			If tokenLower = "after" OrElse token = "之后" OrElse token = "选中之后" Then
				Return totalRows
			End If
			Dim num As Integer
			' Plain numbers, including negatives, go through ResolveRowNumber.
			If Integer.TryParse(token, num) Then
				Return ResolveRowNumber(num)
			End If
			Return 0
		End Function
		'返回数字
		Private Function ResolveRowNumber(n As Integer) As Integer
			' Positive numbers pass through unchanged.
			If n > 0 Then Return n
			If n < 0 Then
				Dim total = Me.RowCount
				' Negative numbers count back from the live row count: with 10 rows, -1 gives 10,
				' -3 gives 8 and -11 gives 0 (invalid). RowCount is queried again for this.
				Dim idx = total + n + 1
				Return If(idx > 0, idx, 0)
			End If
			Return 0
		End Function
		' 私有方法：解析单个值到行号
		Private Function ResolveRowNumberSingle(val As Object) As Integer
			' Resolves one array or ListCOM item; its keyword set is kept separately from
			' ResolveRowToken's, so a change to one does not reach the other.
			If val Is Nothing Then Return 0
			If TypeOf val Is Integer OrElse TypeOf val Is Long OrElse TypeOf val Is Short Then
				Return ResolveRowNumber(CInt(val))
			End If
			Dim s = val.ToString().Trim()
			Dim sLower = s.ToLower()
			If sLower = "current" OrElse s = "当前" OrElse s = "选中" Then
				Return Me.GetCurrentRow()
			End If
			If sLower = "lastselected" OrElse s = "末选" OrElse s = "末选中" OrElse s = "最后选中" Then
				Return Me.GetLastSelectedRow()
			End If
			If sLower = "last" OrElse s = "最后" OrElse s = "末行" OrElse s = "末尾" Then
				' "last" re-reads RowCount instead of using the caller's totalRows.
				Return Me.RowCount
			End If
			If sLower = "before" OrElse s = "之前" OrElse s = "选中之前" Then
				Return 1
			End If
			If sLower = "after" OrElse s = "之后" OrElse s = "选中之后" Then
				Return Me.RowCount
			End If
			Dim n As Integer
			If Integer.TryParse(s, n) Then
				Return ResolveRowNumber(n)
			End If
			Return 0
		End Function
		' 获取当前行（第一个选中行）
		Private Function GetCurrentRow() As Integer
			' The "first" selected row follows GetSelectedRows order: getSelections order on
			' Bootstrap tables, ascending DOM order otherwise.
			Dim selectedRows = Me.GetSelectedRows()
			If selectedRows Is Nothing OrElse selectedRows.Count = 0 Then Return 0
			Return CInt(selectedRows(0))
		End Function
		' 私有方法：获取末选中（最后一个选中行）
		Private Function GetLastSelectedRow() As Integer
			Dim selectedRows = Me.GetSelectedRows()
			If selectedRows Is Nothing OrElse selectedRows.Count = 0 Then Return 0
			' Last entry in the same order, not necessarily the largest row number on Bootstrap
			' tables.
			Return CInt(selectedRows(selectedRows.Count - 1))
		End Function
		' 私有方法：获取所有选中行的索引列表（去重并排序）
		Private Function GetSelectedRowList() As List(Of Integer)
			Dim result As New List(Of Integer)
			Dim selectedRows = Me.GetSelectedRows()
			If selectedRows Is Nothing OrElse selectedRows.Count = 0 Then Return result
			' 遍历所有selectedRows，添加到result（去重）
			For i As Integer = 0 To selectedRows.Count - 1
				Dim rowIdx = CInt(selectedRows(i))
				' Values of 0 or below are dropped here. On Bootstrap tables a selection on an
				' earlier page yields one: at offset 20, getData index 5 gives 5 + 1 - 20 = -14.
				If rowIdx > 0 AndAlso Not result.Contains(rowIdx) Then
					result.Add(rowIdx)
				End If
			Next
			' 排序以方便处理
			result.Sort()
			Return result
		End Function
		''' <summary>
		''' 获取单元格文本（行参数解析出多行时取第一行）
		''' </summary>
		''' <param name="row">行索引（支持多种格式）</param>
		''' <param name="col">列索引（支持多种格式）</param>
		''' <returns>单元格文本</returns>
		Public Function GetCellText(row As Object, col As Object, Optional takeNo As Boolean = False) As String Implements ITableQuery.GetCellText
			' Only the first resolved row is read; with a string spec that is the smallest row
			' number.
			Dim rows = ResolveRowParameter(row, takeNo)
			If rows.Count = 0 Then Return ""
			Dim colIndex As Integer = ResolveColParameter(col)
			If colIndex <= 0 Then Return ""
			' Reads through the connection's Text call with the table selector, row and column
			' positions.
			Return _cdp.Text(_tableSelector, "", -1, rows(0), colIndex, "", 0F, 11, "and或or", "", "")
		End Function
		''' <summary>
		''' 获取单元格对象 
		''' </summary>
		''' <param name="row">行索引（支持多种格式）</param>
		''' <param name="col">列索引（支持多种格式）</param>
		''' <param name="takeNo">true:拿查询行以外的其他行,false:见rowScope参数说明,默认false</param>
		''' <returns>单元格对象</returns>
		Public Function GetCell(row As Object, col As Object, Optional takeNo As Boolean = False) As IWebElement Implements ITableQuery.GetCell
			Dim rows = ResolveRowParameter(row, takeNo)  ' 使用统一的行解析函数（支持所有格式的行参数，如数字、文本、关键字）
			If rows.Count = 0 Then Return Nothing  ' 取不到行，返回Nothing
			Dim colIndex As Integer = ResolveColParameter(col)
			If colIndex <= 0 Then Return Nothing  ' 取不到列，返回Nothing
			Dim targetRow = rows(0)
			' The selector is used unescaped here because it goes straight into CSS, not into a JS
			' literal; direct td or th children are matched.
			Dim selector = $"{_tableSelector} tbody tr:nth-child({targetRow}) > td:nth-child({colIndex}), {_tableSelector} tbody tr:nth-child({targetRow}) > th:nth-child({colIndex})"
			Return _cdp.FindElementByCss(selector, "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
		End Function
		''' <summary>
		''' 获取行数
		''' </summary>
		''' <returns>行数</returns>
		Public Function GetRowCount() As Integer Implements ITableQuery.GetRowCount
			Return Me.RowCount  ' 调用已有属性
		End Function
		'根据字段名和字段内容的匹配条件查询符合条件的第一行，返回行号，行号转行对象用GetRow方法，用FindRowObject返回字典对象
		''' <param name="fieldName">字段名（列名/字段名）</param>
		''' <param name="pattern">匹配内容（支持通配符 *）</param>
		''' <param name="startRow">从第几行开始搜索（默认1）</param>
		''' <param name="matchMode">匹配模式：0=精确 1=通配符（默认） 2=包含</param>
		''' <returns>匹配的行号，0表示未找到</returns>
		Public Function FindRow(fieldName As String, pattern As String, Optional startRow As Integer = 1, Optional matchMode As Integer = 1) As Integer Implements ITableQuery.FindRow
			Try
				' An empty field or pattern returns 0 without searching.
				If String.IsNullOrEmpty(fieldName) OrElse String.IsNullOrEmpty(pattern) Then Return 0
				' Start rows below 1 are treated as 1.
				If startRow <= 0 Then startRow = 1
				' Bootstrap Table 优化路径：直接通过内部 API 匹配（绕过 DOM 列顺序限制）
				' 规避了当动态增加来源字段数据列时，对使用列序号拿值的，容易导致错误的问题
				If IsBootstrapTable() Then
					Dim targetField As String = ResolveFieldNameForBs(fieldName)
					' Without a resolvable Bootstrap field there is nothing to compare, so 0.
					If String.IsNullOrEmpty(targetField) Then Return 0
					Dim fieldJs As String = EscapeJsString(targetField)
					Dim patternJs As String = EscapeJsString(pattern)
					' Searches getData from startRow - 1, comparing trimmed, lower-cased text:
					' mode 0 equality, 2 substring, otherwise * becomes .* in an anchored regex
					' with other metacharacters escaped, so "*abc*" becomes ^.*abc.*$. The
					' returned number is getData position + 1 with no page offset.
					Dim bsJs As String = $"(function(){{
                                        try {{
                                            var $table = $('{EscapeJsString(_tableSelector)}').first();
                                            var allData = $table.bootstrapTable('getData') || [];
                                            var targetField = '{fieldJs}';
                                            var pattern = '{patternJs}';
                                            var startIdx = {startRow - 1};
                                            var matchMode = {matchMode};
                    
                                            function isMatch(value, pattern, mode) {{
                                                if (value === null || value === undefined) value = '';
                                                var str = String(value).trim().toLowerCase();
                                                var pat = pattern.trim().toLowerCase();
                        
                                                if (mode === 0) return str === pat;
                                                if (mode === 2) return str.indexOf(pat) !== -1;
                        
                                                // 【修复】Like 模式：安全构建正则，处理连续 * 和编译错误
                                                try {{
                                                    // 压缩连续多个 * 为单个，避免 ** 导致 Nothing to repeat
                                                    var cleanPat = pat.replace(/\*{{2,}}/g, '*');
                                                    var regex = cleanPat.replace(/[.+?^${{}}()|[\]\\]/g, '\\$&').replace(/\*/g, '.*');
                                                    return new RegExp('^' + regex + '$', 'i').test(str);
                                                }} catch(e) {{
                                                    // 正则编译失败，回退到简单包含匹配（去掉 * 后查找子串）
                                                    return str.indexOf(pat.replace(/\*/g, '')) !== -1;
                                                }}
                                            }}
                    
                                            for (var i = startIdx; i < allData.length; i++) {{
                                                if (isMatch(allData[i][targetField], pattern, matchMode)) {{
                                                    return i + 1;
                                                }}
                                            }}
                                            return 0;
                                        }} catch(e) {{
                                            return -1;
                                        }}
                                    }})()"
					Dim bsResult = _cdp.ExecuteScript(bsJs, Nothing, 15000, False)
					Dim bsRowNo As Integer = 0
					Integer.TryParse(bsResult, bsRowNo)
					' The script's -1 error result and any non-numeric reply both become 0.
					Return If(bsRowNo > 0, bsRowNo, 0)
				End If
				' 普通表格路径：DOM 遍历
				Dim colIndex As Integer = ResolveColIndexByField(fieldName)
				' Falls back from data-field to header text; both must fail for the search to
				' return 0.
				If colIndex <= 0 Then colIndex = ResolveColIndexByName(fieldName)
				If colIndex <= 0 Then Return 0
				Dim totalRows As Integer = Me.RowCount
				' Scans rendered rows from startRow, reading each cell with its own script call.
				For rowNum = startRow To totalRows
					Dim cellVal As String = Me.GetCellText(rowNum, colIndex, False)
					' Matching rules mirror the Bootstrap script: trimmed, case-insensitive, with
					' modes 0, 1 and 2.
					If IsValueMatch(cellVal, pattern, matchMode) Then Return rowNum
				Next
				Return 0
			Catch ex As Exception
				Return 0
			End Try
		End Function
		'根据字段名和字段内容的匹配条件查询符合条件的第一行，返回行object
		Public Function FindRowObject(fieldName As String, pattern As String, Optional startRow As Integer = 1, Optional matchMode As Integer = 1) As DictionaryCOM.DictionaryCOM Implements ITableQuery.FindRowObject
			Try
				' The row number comes from FindRow, so on Bootstrap tables it is a getData
				' position.
				Dim rowNum As Integer = FindRow(fieldName, pattern, startRow, matchMode)
				If rowNum <= 0 Then Return Nothing
				Dim rowDict As DictionaryCOM.DictionaryCOM
				Dim headers As ListCOM.ListCOM
				Dim colCount As Integer
				Dim script, resultJson As String, dict As DictionaryCOM.DictionaryCOM
				' Bootstrap 优化路径：单行直接通过 API 获取原始数据（避免 DOM 截断 HTML 属性中的 " / > 导致 JSON 解析截断）
				If IsBootstrapTable() Then
					' getData[rowNum - 1] uses the same unshifted position FindRow returned, so
					' both steps refer to the same data row.
					script = $"(function(){{
										try {{
											var $table = $('{EscapeJsString(_tableSelector)}').first();
											var rowData = $table.bootstrapTable('getData')[{rowNum - 1}];
											return JSON.stringify(rowData || {{}});
										}} catch(e) {{
											return '{{}}';
										}}
									}})()"
					resultJson = _cdp.ExecuteScript(script, Nothing, 15000, False)
					' An empty reply or an empty object (missing row or script error) gives
					' Nothing.
					If String.IsNullOrEmpty(resultJson) OrElse resultJson = "{}" Then Return Nothing
					' Converts the raw row JSON with the connection's JSON helper, keeping the
					' original field names as keys.
					dict = DirectCast(_cdp.mJson.JsonToDictionaryCOM(resultJson, ""), DictionaryCOM.DictionaryCOM)
					Return dict
				End If
				' 普通表格路径：DOM 遍历构建 DictionaryCOM
				rowDict = New DictionaryCOM.DictionaryCOM()
				headers = Me.GetHeaderTexts()
				colCount = headers.Count
				For col As Integer = 1 To colCount
					Dim cellText As String = Me.GetCellText(rowNum, col, False)
					Dim headerText As String = ""
					If col <= headers.Count Then headerText = CStr(headers(col - 1))
					Dim colField As String = ResolveFieldNameByColIndex(col)
					' Key precedence matches GetRowObjects: data-field, header text, then Col{n}.
					If String.IsNullOrEmpty(colField) Then colField = headerText
					If String.IsNullOrEmpty(colField) Then colField = $"Col{col}"
					rowDict.Add(colField, cellText, False)
				Next
				Return rowDict
			Catch ex As Exception
				Return Nothing
			End Try
		End Function
		'根据行文本片段匹配第一行,可用于下拉选择列表，根据text属性值，返回行号
		Public Function FindRowByText(text As String, Optional startRow As Integer = 1) As Integer Implements ITableQuery.FindRowByText
			Try
				' Both strings are escaped because they sit inside single-quoted literals in the
				' script.
				Dim textJs As String = EscapeJsString(text)
				Dim tableJs As String = EscapeJsString(_tableSelector)
				' Tests the row's whole textContent, case-sensitive, with no separator between
				' cells, so cells "ab" and "cd" give "abcd" and a search for "bc" matches.
				Dim js As String = $"(function(){{
								    var rows = document.querySelectorAll('{tableJs} tbody tr');
								    var startIdx = {startRow - 1};
								    if (startIdx < 0) startIdx = 0;
								    for (var i = startIdx; i < rows.length; i++) {{
								        var rowText = rows[i].textContent || '';
								        if (rowText.indexOf('{textJs}') !== -1) return i + 1;
								    }}
								    return 0;
								}})()"
				Dim result As String = _cdp.ExecuteScript(js, Nothing, 15000, False)
				Dim rowNum As Integer = 0
				' Non-numeric results become 0, the same value as "not found".
				Integer.TryParse(result, rowNum)
				Return rowNum
			Catch ex As Exception
				Return 0
			End Try
		End Function
		''' <summary>
		''' 将字段名/表头文本解析为 Bootstrap Table 的 field：先精确匹配 field，再匹配 title，再模糊匹配 title，最后按列序号反查
		''' </summary>
		Private Function ResolveFieldNameForBs(fieldName As String) As String
			If String.IsNullOrEmpty(fieldName) Then Return ""
			' Trims, then collapses whitespace runs, so "User   Name" becomes "User Name" before
			' lookup.
			Dim normalized As String = fieldName.Trim()
			' 正则：所有 Unicode 空白字符（含全角空格 \u3000、不换行空格 \u00A0）→ 单个半角空格
			normalized = Regex.Replace(normalized, "[\s\u00A0\u3000]+", " ")
			' Both maps are fetched fresh with two scripts; the dictionaries compare keys
			' case-insensitively.
			Dim fieldMap As Dictionary(Of String, Integer) = GetBsFieldIndexMap()
			Dim titleMap As Dictionary(Of String, String) = GetBsTitleFieldMap()
			' 匹配 field，最优先
			If fieldMap.ContainsKey(normalized) Then Return normalized
			' 匹配 title
			If titleMap.ContainsKey(normalized) Then Return titleMap(normalized)
			' 兜底：模糊匹配 title（部分 title 可能含图标 HTML，部分匹配）
			For Each kvp In titleMap
				' Partial match in either direction; the first hit in dictionary order wins, so a
				' short name such as "ID" can match a longer title containing it. The title map
				' also holds field names as keys.
				If kvp.Key.Contains(normalized) OrElse normalized.Contains(kvp.Key) Then Return kvp.Value
			Next
			' 兜底：通过列序号反查 field
			Dim colIndex = ResolveColIndexByField(normalized)
			' Last resort: find the column position by data-field or header text, then read the
			' data-field at that position.
			If colIndex <= 0 Then colIndex = ResolveColIndexByName(normalized)
			If colIndex > 0 Then
				Return GetBsFieldByColIndex(colIndex)
			End If
			Return ""
		End Function
		''' <summary>
		''' 通过列序号获取表头的 data-field
		''' </summary>
		Private Function ResolveFieldNameByColIndex(colIndex As Integer) As String
			' Bootstrap tables use their own lookup; other tables read the data-field of the n-th
			' header cell of the first header row.
			If IsBootstrapTable() Then Return GetBsFieldByColIndex(colIndex)
			Try
				Dim js As String = $"(function(){{
            try {{
                var tbl = document.querySelector('{EscapeJsString(_tableSelector)}');
                if (!tbl) return '';
                var th = tbl.querySelector('thead tr:first-child th:nth-child({colIndex})');
                if (!th) return '';
                return th.getAttribute('data-field') || '';
            }} catch(e) {{ return ''; }}
        }})()"
				' An empty string tells callers to fall back to header text.
				Return _cdp.ExecuteScript(js, Nothing, 15000, False)
			Catch ex As Exception
				Return ""
			End Try
		End Function
		''' <summary>
		''' 判断值是否匹配（带通配符支持）
		''' </summary>
		''' <param name="value">实际值</param>
		''' <param name="pattern">匹配模式</param>
		''' <param name="matchMode">0=精确 1=通配符 2=包含</param>
		''' <returns>是否匹配</returns>
		Private Function IsValueMatch(value As String, pattern As String, matchMode As Integer) As Boolean
			' A null cell counts as "", but the pattern must not be null; FindRow rejects empty
			' patterns before calling this.
			If value Is Nothing Then value = ""
			Dim v As String = value.Trim()
			Dim p As String = pattern.Trim()
			Select Case matchMode
				Case 0  ' 精确匹配
					' Both sides are trimmed first, so " ab " equals "AB" in mode 0.
					Return v.Equals(p, StringComparison.OrdinalIgnoreCase)
				Case 2  ' 包含匹配
					Return v.IndexOf(p, StringComparison.OrdinalIgnoreCase) >= 0
				Case Else  ' 通配符匹配（默认）
					' Any mode other than 0 or 2 falls back to wildcard matching.
					Return WildcardMatch(v, p)
			End Select
		End Function
		''' <summary>
		''' 通配符匹配
		''' 支持 * 通配符，如 "*华*" 匹配含"华"的字符串
		''' </summary>
		''' <param name="input">输入字符串</param>
		''' <param name="pattern">匹配模式（支持 * 通配符）</param>
		''' <param name="caseSensitive">是否区分大小写（默认 False）</param>
		''' <returns>匹配结果</returns>
		Private Function WildcardMatch(input As String, pattern As String, Optional caseSensitive As Boolean = False) As Boolean
			' An empty pattern matches everything.
			If String.IsNullOrEmpty(pattern) Then Return True  ' 空模式匹配所有
			' This check runs before runs of * are collapsed, so only the literal pattern "*"
			' matches an empty input.
			If String.IsNullOrEmpty(input) Then Return pattern = "*"
			Dim inputStr As String = If(caseSensitive, input, input.ToLower())
			Dim patternStr As String = If(caseSensitive, pattern, pattern.ToLower())
			' 清理连续 ** 为单个 *
			Dim sb As New System.Text.StringBuilder()
			' Nothing as a Char is the null character, which never equals "*", so the first
			' character is always appended.
			Dim prevChar As Char = Nothing
			For Each c As Char In patternStr
				If c = "*"c AndAlso prevChar = "*"c Then
					' 连续 * 合并为单个，不重复追加
					Continue For
				End If
				sb.Append(c)
				prevChar = c
			Next
			patternStr = sb.ToString()
			' 清理后若只剩单个 *，直接全部匹配
			If patternStr = "*" Then Return True
			Dim parts = patternStr.Split("*"c)
			' A pattern without * is a plain case-insensitive equality test.
			If parts.Length = 1 Then Return inputStr = patternStr
			If Not patternStr.StartsWith("*") Then
				' A pattern that does not start with * must match the input's start, for example
				' "a*" requires a leading "a".
				If Not inputStr.StartsWith(parts(0)) Then Return False
			End If
			If Not patternStr.EndsWith("*") Then
				If Not inputStr.EndsWith(parts(parts.Length - 1)) Then Return False
			End If
			Dim pos As Integer = 0
			' Pieces are searched left to right after the last match. Pattern "a*c*e" on "abcde"
			' finds a at 0, c at 2 and e at 4. Pattern "ab*b" on "ab" passes the start and end
			' checks but fails here, because no second "b" follows position 2.
			For Each part In parts
				If String.IsNullOrEmpty(part) Then Continue For
				Dim index = inputStr.IndexOf(part, pos)
				If index = -1 Then Return False
				pos = index + part.Length
			Next
			Return True
		End Function
		' ==================== 分页导航 ====================
		''' <summary>获取分页信息 - 调用 CDPWebSocket.SubPageInfo，分页容器默认 ".fixed-table-pagination"</summary>
		Public Function PageInfo(Optional 返数组_0总记录数1当前页码2每页条数3总页数4最大选项 As String = "") As Integer() Implements ITableQuery.PageInfo
			' Delegates to SubPageInfo with this table's container and selector; LastPage reads
			' index 3 of the result as the total page count.
			Return _cdp.SubPageInfo(_containerSelector, "", _tableSelector)
		End Function
		''' <summary>跳转到指定页 - 调用 CDPWebSocket.SubPageGoTo，不支持文本式</summary>
		Public Function GoToPage(pageNum As Integer, Optional wait As Boolean = True) As Boolean Implements ITableQuery.GoToPage
			Dim result = _cdp.SubPageGoTo(pageNum, _containerSelector, wait, _tableSelector)
			If result Then
				' The local page counter moves only on success and is not checked against the page
				' count.
				_currentPage = pageNum
			End If
			Return result
		End Function
		''' <summary>下一页 - 调用 CDPWebSocket.SubPageNext</summary>
		Public Function NextPage(Optional wait As Boolean = True) As Boolean Implements ITableQuery.NextPage
			Dim result = _cdp.SubPageNext(_containerSelector, wait, _tableSelector)
			If result Then
				' Incremented without checking the total page count.
				_currentPage += 1
			End If
			Return result
		End Function
		''' <summary>上一页 - 调用 CDPWebSocket.SubPagePrev</summary>
		Public Function PrevPage(Optional wait As Boolean = True) As Boolean Implements ITableQuery.PrevPage
			Dim result = _cdp.SubPagePrev(_containerSelector, wait, _tableSelector)
			' Never drops below 1, even if the call reports success while already on the first
			' page.
			If result AndAlso _currentPage > 1 Then
				_currentPage -= 1
			End If
			Return result
		End Function
		''' <summary>第一页 - 调用 CDPWebSocket.SubPageFirst</summary>
		Public Function FirstPage(Optional wait As Boolean = True) As Boolean Implements ITableQuery.FirstPage
			Dim result = _cdp.SubPageFirst(_containerSelector, wait, _tableSelector)
			If result Then
				' Reset to 1 only when the navigation succeeds.
				_currentPage = 1
			End If
			Return result
		End Function
		''' <summary>最后一页 - 调用 CDPWebSocket.SubPageLast</summary>
		Public Function LastPage(Optional wait As Boolean = True) As Boolean Implements ITableQuery.LastPage
			Dim result = _cdp.SubPageLast(_containerSelector, wait, _tableSelector)
			If result Then
				' 从 PageInfo 获取总页数并更新当前页码
				Dim info = PageInfo("")
				' The counter is set from index 3 of the page info; a shorter result leaves the
				' counter unchanged.
				If info IsNot Nothing AndAlso info.Length > 3 Then    ' 总页数
					_currentPage = info(3)
				End If
			End If
			Return result
		End Function
		''' <summary>设置每页行数 - 调用 CDPWebSocket.SubPageSetSize</summary>
		Public Function SetPageSize(targetSize As Integer, Optional selectionMode As Integer = 0) As Boolean Implements ITableQuery.SetPageSize
			' The table selector is not passed here and _currentPage is not changed, although a
			' new page size can move the visible page.
			Return _cdp.SubPageSetSize(targetSize, selectionMode, 0, 0, _containerSelector, True)
		End Function
		''' <summary>跨页遍历数据 - 调用 CDPWebSocket.SubPageIterateAllPages</summary>
		Public Function IterateAllPages(Optional extractFunc As String = "", Optional fieldList As String = "", Optional maxPages As Integer = 100) As String Implements ITableQuery.IterateAllPages
			If String.IsNullOrEmpty(extractFunc) Then
				extractFunc = $"return $('#{_tableSelector.Replace("'", "\'").TrimStart("#"c)}').bootstrapTable('getData');"
			End If
			' Delegates to the connection's all-page iteration with this table's container,
			' selector, field list and page limit, and returns its result as text.
			Return CStr(_cdp.SubPageIterateAllPages(1, 1.0F, maxPages, _containerSelector, _tableSelector, fieldList, True, ""))
		End Function
		'--------------行操作-----------------------------------
		''' <summary>点击行内第一个链接 - 支持所有行格式参数（如数字、文本、关键字）</summary>
		Public Function ClickRowLink(row As Object, Optional linkSelector As String = "a") As Boolean Implements ITableQuery.ClickRowLink
			' Every resolved row is processed, not only the first.
			Dim rows = ResolveRowParameter(row, False)
			If rows.Count = 0 Then Return False
			Dim result As Boolean = False
			For Each rowIdx In rows
				' GetRow re-resolves the integer, costing another RowCount script per row.
				Dim rowElem = Me.GetRow(rowIdx, False)
				If rowElem Is Nothing Then Continue For
				' Only the first element matching linkSelector inside each row is clicked; True if
				' at least one row had one.
				Dim link = rowElem.FindElement(linkSelector, -1, 1, 2, "", 0, "and或or", "")
				If link IsNot Nothing Then
					link.Click(False)
					result = True
				End If
			Next
			Return result
		End Function
		'WaitForRowChange 用于 Bootstrap Table 场景：切页后等到新数据（行数发生变化）渲染完成
		''' <summary>等待行内容变化 - 轮询 RowCount 是否变化（Bootstrap Table 分页、搜索、筛选后数据异步渲染）</summary>
		Public Function WaitForRowChange(Optional timeoutSeconds As Single = 10) As Boolean Implements ITableQuery.WaitForRowChange
			' The baseline is taken on entry, so this must be called before the new rows render. A
			' change that keeps the same row count, such as 10 rows replaced by 10 rows, ends in
			' False after the timeout.
			Dim initialCount = RowCount
			Dim watch = Stopwatch.StartNew()
			While watch.ElapsedMilliseconds < timeoutSeconds * 1000
				' Sleeps before the first check, so even an immediate change is reported after at
				' least 200 ms.
				System.Threading.Thread.Sleep(200)
				If RowCount <> initialCount Then
					Return True
				End If
			End While
			Return False
		End Function
		''' <summary>等待数据加载完成 - 骨架屏消失 + 至少有一行数据</summary>
		Public Function WaitForData(Optional timeoutSeconds As Single = 10) As Boolean Implements ITableQuery.WaitForData
			' 等待骨架屏消失
			If Not _cdp.WaitAsync(ws.SkeletonHide_0, "", timeoutSeconds, 200, 200, False, "") Then
				' A failed first wait ends the call without checking rows.
				Return False
			End If
			' The row wait gets its own full timeout, so the whole call can take about twice
			' timeoutSeconds.
			Dim watch = Stopwatch.StartNew()
			While watch.ElapsedMilliseconds < timeoutSeconds * 1000
				If RowCount > 0 Then
					Return True
				End If
				System.Threading.Thread.Sleep(200)
			End While
			Return False
		End Function
		''' <summary>
		''' Writes text into the cell of every resolved row. Bootstrap tables update their data
		''' through updateCell by field; other tables, and Bootstrap columns without a data-field,
		''' use the element's SetText.
		''' </summary>
		Public Function SetCellText(row As Object, col As Object, text As String) As Boolean Implements ITableQuery.SetCellText
			Try
				Dim rows = ResolveRowParameter(row, False)
				If rows.Count = 0 Then Return False
				Dim colIndex As Integer = ResolveColParameter(col)
				If colIndex <= 0 Then Return False
				Dim success As Boolean = False
				For Each rowNum In rows
					' Bootstrap 优化路径
					If IsBootstrapTable() Then
						' The Bootstrap check runs again for each row, one script call per row.
						Dim fieldName = GetBsFieldByColIndex(colIndex)
						If Not String.IsNullOrEmpty(fieldName) Then
							' rowNum - 1 is the 0-based visible row; UpdateBsCell adds the page
							' offset.
							If UpdateBsCell(rowNum - 1, fieldName, text) Then success = True
							' Skips the DOM path only when a field was found; a column without a
							' data-field, such as a checkbox column, falls through to SetText.
							Continue For
						End If
					End If
					' 普通表格路径：SetText
					Dim cell = GetCell(rowNum, colIndex, False)
					If cell IsNot Nothing Then
						cell.SetText(text, False)
						success = True
					End If
				Next

				Return success
			Catch ex As Exception
				Return False
			End Try
		End Function
		''' <summary>设置单元格值 - GetCell + SetValue，支持所有行格式参数，(也可以获取单元格对象，然后用对象.SetText(文本),这样不需要编辑状态)</summary>
		Public Function SetCellValue(row As Object, col As Object, value As String, Optional isSendKeys As Boolean = False) As Boolean Implements ITableQuery.SetCellValue
			' Same row and column rules as SetCellText; the DOM path can type keys instead of
			' setting the value.
			Try
				' 解析行参数（不支持 takeNo，取指定行）
				Dim rows = ResolveRowParameter(row, False)
				If rows.Count = 0 Then Return False
				' 解析列参数
				Dim colIndex As Integer = ResolveColParameter(col)
				If colIndex <= 0 Then Return False
				' 遍历所有目标行
				Dim success As Boolean = False
				For Each rowNum In rows
					' Bootstrap 优化路径：updateCell
					If IsBootstrapTable() Then
						Dim fieldName = GetBsFieldByColIndex(colIndex)
						If Not String.IsNullOrEmpty(fieldName) Then
							' On Bootstrap tables isSendKeys has no effect; the value goes through
							' updateCell as a string.
							If UpdateBsCell(rowNum - 1, fieldName, value) Then success = True
							Continue For
						End If
					End If
					' 普通表格路径：SendKeys 或 SetValue
					Dim cell = GetCell(rowNum, colIndex, False)
					If cell IsNot Nothing Then
						If isSendKeys Then
							' Sends the value as key presses, which can trigger the page's input
							' handlers that a direct value set would skip.
							cell.SendKeys(value, 5, False, True)
						Else
							cell.SetValue(value, False)
						End If
						' Counts as success as soon as the cell exists; the outcome of the write
						' call itself is not checked.
						success = True
					End If
				Next

				Return success
			Catch ex As Exception
				Return False
			End Try
		End Function
		''' <summary>更新行 - 支持所有行格式参数</summary>
		''' <returns>更新的行数，失败返回0</returns>
		Public Function UpdateRow(row As Object, values As Object, Optional startCol As Integer = 1) As Integer Implements ITableQuery.UpdateRow
			Try
				' 解析行参数（使用统一的解析方法）
				Dim rows = ResolveRowParameter(row, False)
				' No resolved rows means nothing to update.
				If rows.Count = 0 Then Return 0
				' 确保 values 不为空
				If values Is Nothing Then Return 0
				' 为每个选中行更新数据
				Dim totalUpdated As Integer = 0
				For Each r In rows
					Dim tempCollection As New ListCOM.ListCOM()
					' The same values object is wrapped and sent once per resolved row, with that
					' row as the start index.
					tempCollection.Add(values)
					' The total is the sum of UpdateTableRow's return values across all rows.
					totalUpdated += _cdp.UpdateTableRow(tempCollection, _tableSelector, r, Nothing, False, Nothing)
				Next
				Return totalUpdated
			Catch ex As Exception
				Return 0
			End Try
		End Function
		''' <summary>
		''' Bootstrap Table 安全行数据更新：读取整行原始数据 → 合并 → 通过 updateRow API 更新（不使用 innerHTML / 不破坏 bs-checkbox 列）
		''' </summary>
		Private Function SafeUpdateBsRow(rowIndex As Integer, rowData As Dictionary(Of String, String)) As Boolean
			Try
				' An empty update returns False without touching the page.
				If rowData Is Nothing OrElse rowData.Count = 0 Then Return False
				' Properties not named in rowData keep their values: the row is copied from
				' getData first and only the given keys are overwritten. rowIndex is the 0-based
				' visible row, and an index outside getData returns False.
				Dim jsonStr As String = JsonConvert.SerializeObject(rowData)
				Dim js As String = $"(function(){{
            try {{
                var $table = $('{EscapeJsString(_tableSelector)}').first();
                var allData = $table.bootstrapTable('getData');
                var idx = {rowIndex} + {BS_PAGE_OFFSET_JS};
                if (!allData || idx < 0 || idx >= allData.length) return false;
                
                // 【修复】ES5 兼容浅拷贝，替代 Object.assign
                var oldRow = allData[idx];
                var fullRow = {{}};
                for (var key in oldRow) {{
                    if (oldRow.hasOwnProperty(key)) {{
                        fullRow[key] = oldRow[key];
                    }}
                }}
                
                // 【修复】安全解析待更新字段（先转义再 JSON.parse）
                var updates = JSON.parse('{EscapeJsString(jsonStr)}');
                for (var uKey in updates) {{
                    if (updates.hasOwnProperty(uKey)) {{
                        fullRow[uKey] = updates[uKey];
                    }}
                }}
                
                // 【修复】使用标准 updateRow API，移除非标准 replace 参数
                $table.bootstrapTable('updateRow', {{
                    index: idx,
                    row: fullRow
                }});
                return true;
            }} catch(e) {{ 
                console.error('[TableQuery] SafeUpdateBsRow 失败:', e);
                return false; 
            }}
        }})()"
				' Only the literal "true" counts as success; an error reply or a missing row gives
				' False.
				Return _cdp.ExecuteScript(js, Nothing, 15000, False) = "true"
			Catch ex As Exception
				Return False
			End Try
		End Function
		''' <summary>
		''' 通过字段名解析列序号：Bootstrap 表格优先用 API 映射，否则扫描 DOM thead th 的 data-field
		''' </summary>
		Private Function ResolveColIndexByField(field As String) As Integer
			Try
				' An empty field name resolves to no column.
				If String.IsNullOrEmpty(field) Then Return 0
				' 如果是 BS 表格，优先从列定义映射获取
				If IsBootstrapTable() Then
					' Bootstrap positions come from the column definitions; if the field is not
					' found there, the DOM scan still runs.
					Dim bsIndex As Integer = ResolveBsFieldIndex(field)
					If bsIndex > 0 Then Return bsIndex
				End If
				' 非 BS 表格或 BS 映射未找到：扫描 DOM thead th 的 data-field 属性
				Dim tableIdJs As String = _tableSelector.Replace("'", "\'")
				' Compares data-field attributes case-insensitively across the first header row
				' and returns the 1-based cell position within that row, which under grouped
				' headers may not equal the body column.
				Dim findJs As String = $"(function(){{
		                            try {{
                                        var tbl = document.querySelector('{tableIdJs}');
                                        if (!tbl) return 0;
                                        var ths = tbl.querySelectorAll('thead tr:first-child th, thead tr:first-child td');
                                        var targetField = '{EscapeJsString(field)}'.toLowerCase();
                                        for (var i = 0; i < ths.length; i++) {{
                                            var df = ths[i].getAttribute('data-field');
                                            if (df && df.toLowerCase() === targetField) return i + 1;
                                        }}
                                        return 0;
                                    }} catch(e) {{ return 0; }}
                                }})()"
				Dim result As String = _cdp.ExecuteScript(findJs, Nothing, 15000, False)
				Dim idx As Integer = 0
				' A non-numeric reply becomes 0, meaning not found.
				Integer.TryParse(result, idx)
				Return idx
			Catch ex As Exception
				Return 0
			End Try
		End Function
		''' <summary>
		''' 批量设置多列单元格的值（优先走 Bootstrap API 保护特殊列不受破坏）
		''' </summary>
		''' <param name="fieldValues"> 需要编辑的字段名和值（支持 DictionaryCOM、Dictionary(Of String,String)、Dictionary(Of String,Object)、JSON 字符串）</param>
		''' <param name="rowIndex"> 行索引（数字/Nothing/数组/ListCOM），Nothing 时从第 1 行遍历到最后一行</param>
		''' <param name="isSendKeys"> 仅普通表格生效：使用 SendKeys 输入（默认否）</param>
		''' <param name="useFieldName"> True(默认)=按字段名匹配列（推荐）；False=按表头文本匹配</param>
		''' <returns>成功保存的单元格数量</returns>
		Public Function SetFieldValues(fieldValues As Object, Optional rowIndex As Object = Nothing, Optional isSendKeys As Boolean = False, Optional useFieldName As Boolean = True) As Integer Implements ITableQuery.SetFieldValues
			Try
				' Nothing writes nothing.
				If fieldValues Is Nothing Then Return 0
				' 1. 解析 fieldValues → Dictionary(Of String, String)
				Dim strDict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
				' Every accepted input becomes a case-insensitive string dictionary, so keys
				' "Name" and "name" collapse into one entry holding the later value.
				If TypeOf fieldValues Is DictionaryCOM.DictionaryCOM Then
					Dim dictCOM = DirectCast(fieldValues, DictionaryCOM.DictionaryCOM)
					Dim comKeys() As Object = dictCOM.Keys(False)
					If comKeys IsNot Nothing Then
						For Each comKey As Object In comKeys
							Dim comVal As Object = dictCOM(CStr(comKey))
							strDict(CStr(comKey)) = If(comVal Is Nothing, "", comVal.ToString())
						Next
					End If
				ElseIf TypeOf fieldValues Is Dictionary(Of String, String) Then
					Dim strDictInput = DirectCast(fieldValues, Dictionary(Of String, String))
					For Each kvp In strDictInput
						strDict(kvp.Key) = If(kvp.Value Is Nothing, "", kvp.Value.ToString())
					Next
				ElseIf TypeOf fieldValues Is Dictionary(Of String, Object) Then
					Dim objDict = DirectCast(fieldValues, Dictionary(Of String, Object))
					For Each kvp In objDict
						strDict(kvp.Key) = If(kvp.Value Is Nothing, "", kvp.Value.ToString())
					Next
				ElseIf TypeOf fieldValues Is String Then
					' A String input must be a JSON object; a JSON array or invalid text throws
					' and the Catch returns 0. Nested values become their JSON text.
					Dim jObj As JObject = JObject.Parse(CStr(fieldValues))
					For Each prop In jObj.Properties()
						strDict(prop.Name) = If(prop.Value Is Nothing, "", prop.Value.ToString())
					Next
				Else
					' Other input types are ignored and report 0 cells written.
					Return 0
				End If
				If strDict.Count = 0 Then Return 0
				' 2. 解析 rowIndex（Nothing 遍历所有行）
				Dim rows As New List(Of Integer)
				If rowIndex Is Nothing Then
					' Nothing means every rendered row.
					Dim total = RowCount
					For i As Integer = 1 To total
						rows.Add(i)
					Next
				ElseIf TypeOf rowIndex Is Integer OrElse TypeOf rowIndex Is Short OrElse TypeOf rowIndex Is Long Then
					' Unlike ResolveRowParameter, this branch takes plain positive numbers only:
					' negatives, keywords and ranges are not resolved, and duplicates are kept.
					Dim idx = Convert.ToInt32(rowIndex)
					If idx > 0 Then rows.Add(idx)
				ElseIf TypeOf rowIndex Is Array Then
					With DirectCast(rowIndex, Array)
						For j = 0 To .Length - 1
							Dim idx = 0
							' Array and ListCOM items are parsed from their text; items that are
							' not positive integers are skipped.
							If Integer.TryParse(.GetValue(j).ToString(), idx) Then
								If idx > 0 Then rows.Add(idx)
							End If
						Next
					End With
				ElseIf TypeOf rowIndex Is ListCOM.ListCOM Then
					With DirectCast(rowIndex, ListCOM.ListCOM)
						For j = 0 To .Count - 1
							Dim idx = 0
							If Integer.TryParse(.Item(j).ToString(), idx) Then
								If idx > 0 Then rows.Add(idx)
							End If
						Next
					End With
				End If
				If rows.Count = 0 Then Return 0
				' 3. 执行设置
				Dim totalCount As Integer = 0
				' 所有 BS 写入统一走 updateRow API（读取原始行数据 → 合并 → 更新）
				If IsBootstrapTable() AndAlso useFieldName Then
					' The maps are fetched once per call and reused for every row and key.
					Dim titleMap = GetBsTitleFieldMap()
					Dim fieldMap = GetBsFieldIndexMap()
					For Each rowNum In rows
						Dim bsRowData As New Dictionary(Of String, String)
						For Each kvp In strDict
							Dim fieldOrTitle = kvp.Key
							Dim cellValue = kvp.Value
							' 第一层：匹配 field，再匹配 title
							Dim resolvedField As String = ""
							' Resolution order matches ResolveFieldNameForBs (field, title,
							' partial title, column position) but without whitespace
							' normalisation.
							If fieldMap.ContainsKey(fieldOrTitle) Then resolvedField = fieldOrTitle
							If String.IsNullOrEmpty(resolvedField) AndAlso titleMap.ContainsKey(fieldOrTitle) Then resolvedField = titleMap(fieldOrTitle)
							' 第二层：模糊匹配 title
							If String.IsNullOrEmpty(resolvedField) Then
								For Each kvp3 In titleMap
									' Partial matching in either direction; the first title in
									' dictionary order wins.
									If kvp3.Key.Contains(fieldOrTitle) OrElse fieldOrTitle.Contains(kvp3.Key) Then
										resolvedField = kvp3.Value
										Exit For
									End If
								Next
							End If
							' 第三层：通过列序号反查
							If String.IsNullOrEmpty(resolvedField) Then
								Dim resolvedColIdx = ResolveColIndexByField(fieldOrTitle)
								If resolvedColIdx <= 0 Then resolvedColIdx = ResolveColIndexByName(fieldOrTitle)
								If resolvedColIdx > 0 Then resolvedField = GetBsFieldByColIndex(resolvedColIdx)
							End If
							If Not String.IsNullOrEmpty(resolvedField) Then
								bsRowData(resolvedField) = cellValue
							Else
								' A key that resolves to no column is still written under its own
								' name, adding that property to the row data.
								bsRowData(fieldOrTitle) = cellValue
							End If
						Next
						If bsRowData.Count > 0 Then
							' rowNum - 1 is the 0-based visible row; SafeUpdateBsRow adds the page
							' offset and keeps properties not named here.
							If SafeUpdateBsRow(rowNum - 1, bsRowData) Then
								' Each key counts as one saved cell per updated row, so 2 keys on
								' 3 rows return 6.
								totalCount += bsRowData.Count
							End If
						End If
					Next
					Return totalCount
				End If
				' 普通表格路径：走 SetCellValue（保留编辑器触发和 isSendKeys 行为）
				For Each rowNum In rows
					For Each kvp In strDict
						Dim fieldOrName = kvp.Key
						Dim cellValue = kvp.Value
						Dim colIndex As Integer = 0
						If useFieldName Then colIndex = ResolveColIndexByField(fieldOrName)
						' With useFieldName=False only header text is matched; with True, header
						' text is the fallback after data-field.
						If colIndex <= 0 Then colIndex = ResolveColIndexByName(fieldOrName)
						If colIndex <= 0 Then Continue For
						' Counts each cell SetCellValue reported as written.
						If SetCellValue(rowNum, colIndex, cellValue, isSendKeys) Then totalCount += 1
					Next
				Next

				Return totalCount
			Catch ex As Exception
				Return 0
			End Try
		End Function
		''' <summary>根据单字段设置值 - 调用 SetFieldValues</summary>
		Public Function SetFieldValue([field] As String, value As String, Optional rowIndex As Object = Nothing,
									Optional isSendKeys As Boolean = False) As Integer Implements ITableQuery.SetFieldValue
			Dim vvals As New Dictionary(Of String, String)
			vvals.Add([field], value)
			' Wraps the single pair so all the rules of SetFieldValues apply, with name matching
			' forced on.
			Return SetFieldValues(fieldValues:=vvals, rowIndex:=rowIndex, isSendKeys:=isSendKeys, useFieldName:=True)
		End Function
		'----------------------------------------------- 
		''' <summary>根据字段值是否为空，设置第一个符合条件的行的值，找到即停止：findEmpty=True 找空值行，False 找非空值行</summary>
		''' <returns>是否设置成功</returns>
		Public Function SetFieldValueFirst(fieldName As String, value As String, Optional findEmpty As Boolean = True, Optional isSendKeys As Boolean = False, Optional [field] As String = "") As Boolean Implements ITableQuery.SetFieldValueFirst
			Try
				' Bootstrap 优化路径：仅在内存数据层面遍历，通过 updateCell 更新
				If IsBootstrapTable() Then
					' 优先从 field 参数取 data-field
					Dim targetField As String = ""
					' An explicit field is used as given, without checking that such a column
					' exists.
					If Not String.IsNullOrEmpty([field]) Then
						targetField = [field]
					ElseIf Not String.IsNullOrEmpty(fieldName) Then
						Dim fMap = GetBsFieldIndexMap()
						Dim tMap = GetBsTitleFieldMap()
						' Only exact field or title matches here, with no partial title matching,
						' then a fallback through column position.
						If fMap.ContainsKey(fieldName) Then
							targetField = fieldName
						ElseIf tMap.ContainsKey(fieldName) Then
							targetField = tMap(fieldName)
						Else
							Dim ci = ResolveColIndexByField(fieldName)
							If ci <= 0 Then ci = ResolveColIndexByName(fieldName)
							If ci > 0 Then targetField = GetBsFieldByColIndex(ci)
						End If
					End If
					If String.IsNullOrEmpty(targetField) Then Return False
					Dim fieldJs As String = EscapeJsString(targetField)
					Dim valJs As String = EscapeJsString(value)
					' Scans getData from index 0, across every page a client-side table holds.
					' Blank means null, undefined or whitespace only. The first row in the wanted
					' state is updated through updateCell with its unshifted index, and the value
					' is sent as a string.
					Dim findJs As String = $"(function(){{
					try {{
						var $table = $('{EscapeJsString(_tableSelector)}').first();
						var allData = $table.bootstrapTable('getData') || [];
						var targetField = '{fieldJs}';
						var findEmpty = {(If(findEmpty, "true", "false"))};

						for (var i = 0; i < allData.length; i++) {{
							var cellValue = allData[i][targetField];
							var isEmpty = (cellValue === null || cellValue === undefined || cellValue === '' || String(cellValue).trim() === '');
							if (findEmpty && isEmpty) {{
								$table.bootstrapTable('updateCell', {{
									index: i,
									field: targetField,
									value: '{valJs}',
									reinit: false
								}});
								return i + 1;  // 返回 1-based 行号
							}} else if (!findEmpty && !isEmpty) {{
								$table.bootstrapTable('updateCell', {{
									index: i,
									field: targetField,
									value: '{valJs}',
									reinit: false
								}});
								return i + 1;
							}}
						}}
						return 0;  // 未找到
					}} catch(e) {{
						console.error('[TableQuery] SetFieldValueFirst BS 失败:', e);
						return -1;
					}}
				}})()"
					Dim findResult = _cdp.ExecuteScript(findJs, Nothing, 15000, False)
					Dim rowNum As Integer = 0
					Integer.TryParse(findResult, rowNum)
					' 0 (not found) and -1 (script error) both give False.
					Return rowNum > 0
				End If

				' 普通表格路径：DOM 遍历
				Dim colIndex As Integer = 0
				If Not String.IsNullOrEmpty([field]) Then
					' An explicit field is matched by data-field here, while fieldName is matched
					' only by header text.
					colIndex = ResolveColIndexByField([field])
				End If
				If colIndex <= 0 AndAlso Not String.IsNullOrEmpty(fieldName) Then
					colIndex = ResolveColIndexByName(fieldName)
				End If
				If colIndex <= 0 Then Return False

				Dim totalRows As Integer = RowCount
				For rowNum = 1 To totalRows
					Dim cellVal As String = GetCellText(rowNum, colIndex, False)
					' Only zero-length text counts as empty here; whitespace-only text counts as
					' non-empty, unlike the Bootstrap path, which trims.
					Dim isEmpty = String.IsNullOrEmpty(cellVal)
					If findEmpty AndAlso isEmpty Then
						' Stops at the first row in the wanted state and returns whatever
						' SetCellValue reports.
						Return SetCellValue(rowNum, colIndex, value, isSendKeys)
					ElseIf Not findEmpty AndAlso Not isEmpty Then
						Return SetCellValue(rowNum, colIndex, value, isSendKeys)
					End If
				Next
				Return False
			Catch ex As Exception
				Return False
			End Try
		End Function
		'------------行删除操作-----------------
		''' <summary>
		''' 删除指定行
		''' </summary>
		''' <param name="row">行号</param>
		''' <returns>True表示删除成功</returns>
		Public Function DeleteRow(row As Object) As Boolean Implements ITableQuery.DeleteRow
			Try
				' 解析行参数（使用统一的解析方法）
				Dim rows = ResolveRowParameter(row, False)
				' Nothing to delete when no row resolves.
				If rows.Count = 0 Then Return False
				' 排序后从大到小删除，避免行索引变化（删除第5行后，第10行变成第9行）
				rows.Sort()
				' Deleting from the bottom up keeps the positions of rows not yet deleted valid.
				rows.Reverse()
				Dim deletedCount As Integer = 0
				For Each r In rows
					Dim result = _cdp.DeleteTableRow(_tableSelector, r, -999999)
					' A positive DeleteTableRow result counts as one deleted row.
					If result > 0 Then
						deletedCount += 1
					End If
				Next
				' True if at least one row was deleted.
				Return deletedCount > 0
			Catch ex As Exception
				Return False
			End Try
		End Function
		''' <summary>
		''' 删除行范围
		''' </summary>
		''' <param name="startRow">起始行（支持所有行格式参数，数字|数字数组|选项数组|多个选项以,分隔）</param>
		''' <param name="endRow">结束行（支持所有行格式参数）</param>
		''' <returns>删除的行数</returns>
		Public Function DeleteRows(startRow As Object, Optional endRow As Object = Nothing) As Integer Implements ITableQuery.DeleteRows
			Try
				' 解析起始行参数
				Dim rowsBeginning = ResolveRowParameter(startRow, False)
				' Without start rows nothing is deleted, even if endRow is given.
				If rowsBeginning.Count = 0 Then Return 0  ' 未解析到行
				' 没有结束行：逐行删除起始行
				If endRow Is Nothing Then
					' 排序后从大到小删除，避免行索引变化
					rowsBeginning.Sort()
					rowsBeginning.Reverse()
					Dim deletedCount As Integer = 0
					For Each r In rowsBeginning
						Dim result = _cdp.DeleteTableRow(_tableSelector, r, -999999)
						' Adds DeleteTableRow's return values instead of counting calls.
						deletedCount += result
					Next
					Return deletedCount
				End If
				' 解析结束行参数
				Dim rowsEnding = ResolveRowParameter(endRow, False)
				' An endRow that resolves to nothing falls back to deleting the start rows one by
				' one.
				If rowsEnding.Count = 0 Then
					' 结束行未解析到，当作逐行删除起始行处理
					rowsBeginning.Sort()
					rowsBeginning.Reverse()
					Dim deletedCount As Integer = 0
					For Each r In rowsBeginning
						Dim result = _cdp.DeleteTableRow(_tableSelector, r, -999999)
						deletedCount += result
					Next
					Return deletedCount
				End If
				' 两个均存在，逐对删除范围
				Dim totalDeleted As Integer = 0
				Dim ranges As New List(Of Tuple(Of Integer, Integer))
				For k1 = 0 To rowsBeginning.Count - 1
					Dim r1 = rowsBeginning(k1)
					' The k-th start row pairs with the k-th end row, and extra start rows pair
					' with the last end row. Starts "2,8" with end "4" give ranges 2–4 and 4–8.
					Dim r2 = If(k1 < rowsEnding.Count, rowsEnding(k1), rowsEnding(rowsEnding.Count - 1))
					Dim s = Math.Min(r1, r2)
					Dim e = Math.Max(r1, r2)
					ranges.Add(Tuple.Create(s, e))
				Next
				For Each rg In ranges.OrderByDescending(Function(t) t.Item1)
					' Ranges run from the highest start down, so 4–8 is deleted before 2–4; the
					' end is passed as e + 1.
					totalDeleted += _cdp.DeleteTableRow(_tableSelector, rg.Item1, rg.Item2 + 1)
				Next
				Return totalDeleted
			Catch ex As Exception
				Return 0
			End Try
		End Function
		''' <summary>
		''' 清空表格内容（删除所有行）
		''' </summary>
		''' <returns>删除的行数</returns>
		Public Function Clear() As Integer Implements ITableQuery.Clear
			Try
				Dim totalRows = Me.RowCount
				' An empty rendered table returns 0 before any Bootstrap call.
				If totalRows <= 0 Then Return 0
				' Bootstrap table 优化：直接调用 removeAll，避免逐行删除引发的 DOM 重排
				If IsBootstrapTable() Then
					' Reports getData's length before removeAll, which for a client-side paged
					' table includes every page and can exceed the rendered row count.
					Dim bsClearJs As String = $"(function(){{
            try {{
                var $table = $('{EscapeJsString(_tableSelector)}').first();
                var count = $table.bootstrapTable('getData').length;
                $table.bootstrapTable('removeAll');
                return count;
            }} catch(e) {{ return 0; }}
        }})()"
					Dim bsCleared = _cdp.ExecuteScript(bsClearJs, Nothing, 15000, False)
					Dim bsCnt As Integer = 0
					Integer.TryParse(bsCleared, bsCnt)
					Return bsCnt
				End If
				Dim deletedCount As Integer = 0
				' Deletes from the last row upward, one DeleteRow call per row.
				For i = totalRows To 1 Step -1
					If Me.DeleteRow(i) Then
						deletedCount += 1
					End If
				Next
				Return deletedCount
			Catch ex As Exception
				Return 0
			End Try
		End Function
		''' <summary>
		''' 在指定位置插入行
		''' </summary>
		''' <param name="rowIndex">插入位置（0表示末尾，1表示第一行之前）</param>
		''' <param name="values">行的值（数组、ListCOM或逗号分隔的字符串）</param>
		''' <returns>True表示插入成功</returns>
		Public Function InsertRow(rowIndex As Integer, values As Object) As Boolean Implements ITableQuery.InsertRow
			Try
				' 将values转换为List
				Dim data As New List(Of String)
				' Nothing inserts a row of empty cells, padded to the column count below.
				If values Is Nothing Then
					data = New List(Of String)
				ElseIf TypeOf values Is Array Then
					With CType(values, Array)
						For j As Integer = 0 To .Length - 1
							data.Add(If(.GetValue(j) Is Nothing, "", .GetValue(j).ToString()))
						Next
					End With
				ElseIf TypeOf values Is ListCOM.ListCOM Then
					With CType(values, ListCOM.ListCOM)
						For j As Integer = 0 To .Count - 1
							data.Add(If(.Item(j) Is Nothing, "", .Item(j).ToString()))
						Next
					End With
				ElseIf TypeOf values Is String Then
					' Empty pieces are dropped, so "a,,c" yields two values and "c" moves into the
					' second column.
					data = CStr(values).Split({","c, "，"c}, StringSplitOptions.RemoveEmptyEntries).ToList()
				Else
					data.Add(values.ToString())
				End If
				' 补齐到列数
				Dim colCount As Integer = Me.ColumnCount
				' Pads up to the first body row's cell count; longer input is not cut here.
				While data.Count < colCount
					data.Add("")
				End While
				' Bootstrap 优化路径：通过 bootstrapTable API 插入行
				If IsBootstrapTable() Then
					' 获取列字段名列表（跳过 bs-checkbox）
					Dim bsFields As String() = GetBsColumnFields()
					' 构建行数据 JSON：key=字段名，value=插入值
					Dim bsDict As New Dictionary(Of String, String)
					' Values pair with the field names by position; values beyond the last field
					' are dropped. The padding above counts the checkbox cell, so a padded list
					' may carry one extra "" that is dropped here.
					For j As Integer = 0 To Math.Min(data.Count, bsFields.Length) - 1
						bsDict(bsFields(j)) = data(j)
					Next
					Dim bsRowJson As String = JsonConvert.SerializeObject(bsDict)
					' 行索引：0→-1（末尾）, 1→0, N→N-1
					Dim bsIdx As Integer = If(rowIndex <= 0, -1, rowIndex - 1)
					' Index -1 appends. Any other index goes to insertRow as given, with no page
					' offset, unlike the update helpers.
					Dim bsJs As String = $"(function(){{
            try {{
                var $table = $('{EscapeJsString(_tableSelector)}').first();
                var rowData = {bsRowJson};
                var idx = {bsIdx};
                if (idx === -1) {{
                    $table.bootstrapTable('append', rowData);
                }} else {{
                    $table.bootstrapTable('insertRow', {{ index: idx, row: rowData }});
                }}
                return true;
            }} catch(e) {{ console.error(e); return false; }}
        }})()"

					' Only the literal "true" counts as success.
					Return _cdp.ExecuteScript(bsJs, Nothing, 15000, False) = "true"
				End If
				' JSON方式构建插入行的JS代码（普通表格）
				Dim tableId = _tableSelector.Replace("'", "\'")
				' Values are embedded as a JSON array and set through textContent, so markup in a
				' value appears as text, not as elements.
				Dim dataJson As String = JsonConvert.SerializeObject(data)
				Dim js As String
				' 0 or a negative index appends to the first tbody.
				If rowIndex <= 0 Then
					' 末尾追加：只追加tbody，不动thead，避免误判表头行
					js = $"(function(){{ try{{ var tbl = document.querySelector('{tableId}'); if(!tbl) return false; var tbody = tbl.querySelector('tbody'); if(!tbody) return false; var tr = document.createElement('tr'); for(var i=0;i<{data.Count};i++){{ var td = document.createElement('td'); td.textContent = {dataJson}[i] || ''; tr.appendChild(td); }} tbody.appendChild(tr); return true; }}catch(e){{ return false; }} }})()"
				Else
					' rowIndex 1 inserts before the first row; an index past the last row appends
					' instead.
					Dim nInsert As Integer = rowIndex - 1
					' 指定位置插入：rowIndex=1插入到第一行之前，rowIndex=2插入到第二行之前，以此类推
					' 只操作 tbody tr 的 DOM 索引，不包含 thead，行索引与 rows 选择器一致
					js = $"(function(){{ try{{ var tbl = document.querySelector('{tableId}'); if(!tbl) return false; var tbody = tbl.querySelector('tbody'); if(!tbody) return false; var rows = tbody.querySelectorAll('tr'); var tr = document.createElement('tr'); for(var i=0;i<{data.Count};i++){{ var td = document.createElement('td'); td.textContent = {dataJson}[i] || ''; tr.appendChild(td); }} if(rows.length === 0 || {nInsert} >= rows.length){{ tbody.appendChild(tr); }} else {{ rows[{nInsert}].parentNode.insertBefore(tr, rows[{nInsert}]); }} return true; }}catch(e){{ return false; }} }})()"
				End If
				Dim result = _cdp.ExecuteScript(js, Nothing, 15000, False)
				' The result is True only when the script returned true.
				Return result = "true"
			Catch ex As Exception
				Return False
			End Try
		End Function
		''' <summary>
		''' 追加行（在表格末尾添加行）
		''' </summary>
		''' <param name="values">行的值</param>
		''' <returns>True表示添加成功</returns>
		Public Function AppendRow(values As Object) As Boolean Implements ITableQuery.AppendRow
			' Index 0 means append at the end.
			Return Me.InsertRow(0, values)
		End Function
		''' <summary>
		''' 导入数据到表格 - 调用 CDPWebSocket.ImportToTable
		''' </summary>
		''' <param name="data">数据来源：JArray / ListCOM (字典数组) / JSON 字符串 等</param>
		''' <param name="append">True=追加新行到表格末尾（默认），False=覆盖已有行</param>
		''' <param name="keyMapping">列映射：键为数据键名、值为表格列名</param>
		''' <param name="insertIndex">追加时的起始插入位置，默认0</param>
		''' <returns>成功导入的行数（失败返回0）</returns>
		Public Function Import(data As Object, Optional append As Boolean = True, Optional keyMapping As Object = Nothing, Optional insertIndex As Integer = 0) As Integer Implements ITableQuery.Import
			Try
				' Passes append, keyMapping and insertIndex through unchanged; any exception
				' reports 0 rows.
				Return _cdp.ImportToTable(data, _tableSelector, append, keyMapping, insertIndex, False)
			Catch ex As Exception
				Return 0
			End Try
		End Function
		''' <summary>导入数据到表格并更新已有行 - 调用 CDPWebSocket.UpdateTableRow</summary>
		Public Function UpdateRows(data As Object, Optional startIndex As Integer = 1, Optional keyMapping As Object = Nothing) As Integer Implements ITableQuery.UpdateRows
			Try
				' Passes the start index and key mapping through unchanged; any exception reports
				' 0 rows.
				Return _cdp.UpdateTableRow(data, _tableSelector, startIndex, keyMapping, False, Nothing)
			Catch ex As Exception
				Return 0
			End Try
		End Function
		''' <summary>
		''' 按 JSON 路径更新表格数据 - 调用 CDPWebSocket.UpdateToTable
		''' </summary>
		''' <param name="jsonPaths">JSON 路径列表</param>
		''' <param name="values">叶节点配置值（String|Boolean|Number）</param>
		''' <param name="createIfMissing">是否自动创建缺失节点（默认 true）</param>
		''' <param name="forceString">是否强制所有值加引号（默认 true）</param>
		''' <param name="modifyMode">修改模式：0=更新（默认），1=追加，2=删除</param>
		''' <param name="filterField">筛选字段名</param>
		''' <param name="filterMode">筛选模式</param>
		''' <param name="filterValue">筛选值</param>
		''' <param name="firstOnly">True(默认)=只修改第一个匹配分支</param>
		''' <param name="directUpdate">直接更新到原数据，默认true</param>
		''' <returns>更新结果，异常时返回 Nothing</returns>
		Public Function UpdateToTable(jsonPaths As String, values As Object,
									Optional createIfMissing As Boolean = True, Optional forceString As Boolean = True,
									Optional modifyMode As Integer = 0, Optional filterField As String = "",
									Optional filterMode As Integer = 1, Optional filterValue As String = "",
									Optional firstOnly As Boolean = True, Optional directUpdate As Boolean = True) _
		As Object Implements ITableQuery.UpdateToTable
			Try
				' Passes every option through unchanged with this table's selector; any exception
				' returns Nothing.
				Return _cdp.UpdateToTable(jsonPaths, values, _tableSelector, createIfMissing, forceString, modifyMode, filterField, filterMode, filterValue, firstOnly, directUpdate)
			Catch ex As Exception
				Return Nothing
			End Try
		End Function
		'------------行操作-----------------
		''' <summary>单击行（选中行）- 调用行元素对象的事件</summary>
		Public Function ClickRow(row As Object) As Boolean Implements ITableQuery.ClickRow
			Try
				' 解析行参数（使用统一的解析方法），逐行点击
				Dim rows = ResolveRowParameter(row, False)
				' No resolved rows gives False without clicking.
				If rows.Count = 0 Then Return False  ' 未解析到行
				Dim result As Boolean = False
				For Each r In rows
					' Clicks every resolved row, looking each up again; True if at least one row
					' existed.
					Dim rowElem = GetRow(r, False)
					If rowElem IsNot Nothing Then
						rowElem.Click(False)
						result = True
					End If
				Next
				Return result
			Catch ex As Exception
				Return False
			End Try
		End Function
		''' <summary>双击行 - 派发 dblclick 事件</summary>
		Public Function DoubleClickRow(row As Object) As Boolean Implements ITableQuery.DoubleClickRow
			Try
				' 解析行参数，获取行号列表（使用统一的解析方法）
				Dim rows = ResolveRowParameter(row, False)
				If rows.Count = 0 Then Return False
				' 构建双击脚本
				Dim tableId = _tableSelector.Replace("'", "\'")
				Dim result = False
				For Each r In rows
					' Dispatches only a synthetic dblclick that bubbles, so handlers delegated to
					' the table or document receive it; no click or mousedown events precede it.
					Dim js = $"(function(){{ try{{ var row = document.querySelector('{tableId} tbody tr:nth-child({r})'); if(!row) return false; var evt = new MouseEvent('dblclick', {{ bubbles: true, cancelable: true, view: window }}); row.dispatchEvent(evt); return true; }}catch(e){{ return false; }} }})()"
					' True if the event was dispatched on at least one row.
					If _cdp.ExecuteScript(js, Nothing, 15000, False) = "true" Then result = True
				Next
				Return result
			Catch ex As Exception
				Return False
			End Try
		End Function
		''' <summary>悬停行 - 派发 mouseenter 事件</summary>
		Public Function HoverRow(row As Object) As Boolean Implements ITableQuery.HoverRow
			Try
				' 解析行参数，获取行号列表（使用统一的解析方法）
				Dim rows = ResolveRowParameter(row, False)
				If rows.Count = 0 Then Return False
				' 构建悬停脚本
				Dim tableId = _tableSelector.Replace("'", "\'")
				Dim result = False
				For Each r In rows
					' The synthetic mouseenter is created with bubbles true, so unlike a native
					' mouseenter it reaches ancestor listeners too.
					Dim js = $"(function(){{ try{{ var row = document.querySelector('{tableId} tbody tr:nth-child({r})'); if(!row) return false; var evt = new MouseEvent('mouseenter', {{ bubbles: true, cancelable: true, view: window }}); row.dispatchEvent(evt); return true; }}catch(e){{ return false; }} }})()"
					If _cdp.ExecuteScript(js, Nothing, 15000, False) = "true" Then result = True
				Next
				Return result
			Catch ex As Exception
				Return False
			End Try
		End Function

		''' <summary>滚动到指定行（定位）</summary>
		Public Function ScrollToRow(row As Object) As Boolean Implements ITableQuery.ScrollToRow
			Try
				' 解析行参数，取最后一个行（滚动单行定位）
				Dim rows = ResolveRowParameter(row, False)
				If rows.Count = 0 Then Return False
				' Scrolls to the last resolved row; for string specs that is the largest row
				' number.
				Dim r = rows(rows.Count - 1)
				Dim tableId = _tableSelector.Replace("'", "\'")
				' Smooth scrolling returns before the animation ends, so the row may not be in
				' place when this method returns.
				Dim js = $"(function(){{ try{{ var rowEl = document.querySelector('{tableId} tbody tr:nth-child({r})'); if(!rowEl) return false; rowEl.scrollIntoView({{block: 'center', behavior: 'smooth'}}); return true; }}catch(e){{ return false; }} }})()"
				Dim result = _cdp.ExecuteScript(js, Nothing, 15000, False)
				Return result = "true"
			Catch ex As Exception
				Return False
			End Try
		End Function
		'------------行选择操作-----------------
		''' <summary>
		''' 选中行（勾选复选框）
		''' </summary>
		''' <param name="row">行号</param>
		''' <returns>True表示选中成功</returns>
		Public Function CheckRow(row As Object) As Boolean Implements ITableQuery.CheckRow
			Try
				' 解析行参数（使用统一的解析方法）
				Dim rows = ResolveRowParameter(row, False)
				If rows.Count = 0 Then Return False
				' 查找复选框所在列（自动探测）
				Dim colIdx As Integer = GetCheckboxColumnIndex()
				' Without a checkbox column in the first body row there is nothing to tick.
				If colIdx = 0 Then Return False  ' 未找到复选框列
				' 检查并勾选（每行独立检查状态）
				Dim result As Boolean = False
				For Each r In rows
					' Finds the cell by row and column position through the connection, then the
					' first checkbox inside it.
					Dim cell = _cdp.FindElementByCss(_tableSelector, "", 0, r, colIdx, "", 0F, 11, "and或or", "", "")
					If cell Is Nothing Then Continue For
					Dim checkbox = cell.FindElement("input[type='checkbox']", -1, 1, 2, "", 0, "and或or", "")
					If checkbox Is Nothing Then Continue For
					' Clicks only when not already ticked, so repeated calls do not toggle the box
					' back.
					If Not checkbox.IsSelected() Then
						checkbox.Click(False)
					End If
					' A row counts as handled once its checkbox exists, even if it was already
					' ticked.
					result = True
				Next
				Return result
			Catch ex As Exception
				Return False
			End Try
		End Function
		''' <summary>
		''' 取消选中行
		''' </summary>
		''' <param name="row">行号</param>
		''' <returns>True表示取消成功</returns>
		Public Function UncheckRow(row As Object) As Boolean Implements ITableQuery.UncheckRow
			Try
				' 解析行参数（使用统一的解析方法）
				Dim rows = ResolveRowParameter(row, False)
				If rows.Count = 0 Then Return False
				' 查找复选框所在列（自动探测）
				Dim colIdx As Integer = GetCheckboxColumnIndex()
				' Same probing as CheckRow; 0 means no checkbox column was found.
				If colIdx = 0 Then Return False  ' 未找到复选框列
				' 检查并取消勾选
				Dim result As Boolean = False
				For Each r In rows
					Dim cell = _cdp.FindElementByCss(_tableSelector, "", 0, r, colIdx, "", 0F, 11, "and或or", "", "")
					If cell Is Nothing Then Continue For
					Dim checkbox = cell.FindElement("input[type='checkbox']", -1, 1, 2, "", 0, "and或or", "")
					If checkbox Is Nothing Then Continue For
					' Clicks only ticked boxes, so unticked rows stay as they are.
					If checkbox.IsSelected() Then
						checkbox.Click(False)
					End If
					result = True
				Next
				Return result
			Catch ex As Exception
				Return False
			End Try
		End Function
		''' <summary>
		''' 全选
		''' </summary>
		''' <returns>选中的行数</returns>
		Public Function CheckAll() As Integer Implements ITableQuery.CheckAll
			Try
				' 先点击 thead 全选 checkbox
				Dim allCheckbox = _cdp.FindElementByCss(_tableSelector & " thead tr:first-child th:first-child input[type='checkbox']", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
				' The select-all box is looked for in the first header cell. If it is already
				' ticked it is not clicked, and the per-row loop below runs instead.
				If allCheckbox IsNot Nothing AndAlso Not allCheckbox.IsSelected() Then
					allCheckbox.Click(False)
					' Reports the rendered row count without checking that each row is now ticked.
					Return Me.RowCount
				End If
				' 兜底：逐行调用 CheckRow
				Dim checkedCount As Integer = 0
				' The bound is read once; each CheckRow call resolves the row and probes its cell
				' again.
				For r = 1 To Me.RowCount
					If Me.CheckRow(r) Then
						checkedCount += 1
					End If
				Next
				Return checkedCount
			Catch ex As Exception
				Return 0
			End Try
		End Function
		''' <summary>
		''' 全不选
		''' </summary>
		''' <returns>取消选中的行数</returns>
		Public Function UncheckAll() As Integer Implements ITableQuery.UncheckAll
			Try
				' 先点击 thead 全选 checkbox（取消全选）
				Dim allCheckbox = _cdp.FindElementByCss(_tableSelector & " thead tr:first-child th:first-child input[type='checkbox']", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
				' Mirror of CheckAll: the header box is clicked only when it is ticked, otherwise
				' rows are cleared one by one.
				If allCheckbox IsNot Nothing AndAlso allCheckbox.IsSelected() Then
					allCheckbox.Click(False)
					' Reports the rendered row count without verifying each row.
					Return Me.RowCount
				End If
				' 兜底：逐行调用 UncheckRow
				Dim uncheckedCount As Integer = 0
				For r = 1 To Me.RowCount
					If Me.UncheckRow(r) Then
						uncheckedCount += 1
					End If
				Next
				Return uncheckedCount
			Catch ex As Exception
				Return 0
			End Try
		End Function
		''' <summary>
		''' 获取选中的行索引列表
		''' </summary>
		''' <returns>选中行的行号数组</returns>
		Public Function GetSelectedRows() As ListCOM.ListCOM Implements ITableQuery.GetSelectedRows
			Dim result As New ListCOM.ListCOM()
			Try
				' Bootstrap 优化路径：通过 getSelections() 获取选中数据，再在 getData() 中定位行号
				If IsBootstrapTable() Then
					' Selected objects are matched to getData by JSON text, so identical rows all
					' map to the first such index. Subtracting the page offset gives visible row
					' numbers, which for selections on other pages fall outside the current page,
					' including values of 0 or below.
					Dim bsSelectJs As String = $"(function(){{
                        try {{
                            var $table = $('{EscapeJsString(_tableSelector)}').first();
                            var selections = $table.bootstrapTable('getSelections');
                            var rows = [];
                            var allData = $table.bootstrapTable('getData');
                            var offset = {BS_PAGE_OFFSET_JS};
                            for (var i = 0; i < selections.length; i++) {{
                                var idx = allData.findIndex(function(item) {{
                                    return JSON.stringify(item) === JSON.stringify(selections[i]);
                                }});
                                if (idx !== -1) rows.push(idx + 1 - offset);
                            }}
                            return JSON.stringify(rows);
                        }} catch(e) {{ return '[]'; }}
                    }})()"
					Dim bsSelectResult = _cdp.ExecuteScript(bsSelectJs, Nothing, 15000, False)
					If Not String.IsNullOrEmpty(bsSelectResult) Then
						' The reply is a JSON number array; the script's '[]' error result gives
						' an empty list.
						Dim bsSelectedRows = JsonConvert.DeserializeObject(Of Integer())(bsSelectResult)
						If bsSelectedRows IsNot Nothing Then
							For Each rowIdx In bsSelectedRows
								result.Add(rowIdx)
							Next
						End If
					End If
					Return result
				End If
				' 普通表格路径：检测 tbody tr 中包含已勾选 checkbox 的行
				Dim tableId = _tableSelector.Replace("'", "\'")
				' Uses the first checkbox found anywhere in each body row and its checked
				' property, reporting 1-based row positions in ascending order.
				Dim js = $"(function(){{ try{{ var rows = document.querySelectorAll('{tableId} tbody tr'); var checked = []; for(var i=0;i<rows.length;i++){{ var cb = rows[i].querySelector('input[type=""checkbox""]'); if(cb && cb.checked) checked.push(i+1); }} return JSON.stringify(checked); }}catch(e){{ return '[]'; }} }})()"
				Dim resultStr = _cdp.ExecuteScript(js, Nothing, 15000, False)
				If Not String.IsNullOrEmpty(resultStr) Then
					Dim selectedRows = JsonConvert.DeserializeObject(Of Integer())(resultStr)
					If selectedRows IsNot Nothing Then
						For Each r In selectedRows
							result.Add(r)
						Next
					End If
				End If
			Catch ex As Exception
			End Try
			Return result
		End Function
		''' <summary>
		''' 获取第一个 checkbox 列的索引（首次自动探测，探测成功后缓存）
		''' </summary>
		Private Function GetCheckboxColumnIndex() As Integer
			' A cached positive column is reused without re-probing, even after the table
			' re-renders.
			If _checkboxColumnIndex > 0 Then Return _checkboxColumnIndex
			Try
				' Probes only the first body row, so an empty table returns 0 and nothing is
				' cached.
				Dim js = $"(function(){{
                    var tbl = document.querySelector('{EscapeJsString(_tableSelector)}');
                    if (!tbl) return 0;
                    var rows = tbl.querySelectorAll('tbody tr');
                    if (rows.length === 0) return 0;
                    var cells = rows[0].cells;
                    for (var i = 0; i < cells.length; i++) {{
                        if (cells[i].querySelector('input[type=""checkbox""]')) {{
                            return i + 1;
                        }}
                    }}
                    return 0;
                }})()"
				Dim result = _cdp.ExecuteScript(js, Nothing, 15000, False)
				Dim colIdx As Integer = 0
				' Only a positive result is cached; a failed probe is retried on the next call.
				If Integer.TryParse(result, colIdx) AndAlso colIdx > 0 Then
					_checkboxColumnIndex = colIdx
				End If
				Return If(_checkboxColumnIndex > 0, _checkboxColumnIndex, 0)
			Catch ex As Exception
				Return 0
			End Try
		End Function
		''' <summary>
		''' 获取表头所有列的原始文本（用于 GetRowObjects 列名映射）
		''' 使用 textContent 提取纯文本
		''' </summary>
		''' <returns>表头文本数组（从左到右依次对应列序号 1..n）</returns>
		Public Function GetHeaderTexts() As ListCOM.ListCOM Implements ITableQuery.GetHeaderTexts
			Dim result As New ListCOM.ListCOM()
			Try
				Dim tableIDJs As String = _tableSelector.Replace("'", "\'")
				' Collects the first header row's cells and then any th cells of the first body
				' row, in document order, so a body row header adds extra entries after the real
				' headers.
				Dim js As String = $"(function(){{ try{{ var tbl = document.querySelector('{tableIDJs}'); if(!tbl) return '[]'; var headers = tbl.querySelectorAll('thead tr:first-child th, thead tr:first-child td, tbody tr:first-child th'); var texts = []; for(var i=0;i<headers.length;i++){{ texts.push((headers[i].textContent || '').trim()); }} return JSON.stringify(texts); }}catch(e){{ return '[]'; }} }})()"
				Dim resultJson As String = _cdp.ExecuteScript(js, Nothing, 15000, False)
				If String.IsNullOrEmpty(resultJson) Then Return result
				' The texts are trimmed in the page, and the list is empty when the table is
				' missing or the script fails.
				Dim headerArray As String() = JsonConvert.DeserializeObject(Of String())(resultJson)
				If headerArray IsNot Nothing Then
					For Each h In headerArray
						result.Add(h)
					Next
				End If
			Catch ex As Exception
			End Try
			Return result
		End Function
		''' <summary>
		''' 表格排序（兼容 bootstrap-table 和普通表格）
		''' </summary>
		''' <param name="colName">列名/字段名/表头文本</param>
		''' <param name="asc">True=升序，False=降序</param>
		''' <returns>True表示排序成功</returns>
		Public Function SortBy(colName As String, Optional asc As Boolean = True) As Boolean Implements ITableQuery.SortBy
			Try
				' 先解析列索引：字段名优先，再按列名
				Dim colIndex As Integer = ResolveColIndexByField(colName)
				' data-field names are tried before header text.
				If colIndex <= 0 Then colIndex = ResolveColIndexByName(colName)
				If colIndex <= 0 Then Return False
				' 然后调用实际排序函数
				Return SortByIndex(colIndex, asc)
			Catch ex As Exception
				Return False
			End Try
		End Function
		''' <summary>
		''' 按列序号排序（兼容 bootstrap-table 和普通表格）
		''' </summary>
		''' <param name="colIndex">列序号（从1开始）</param>
		''' <param name="asc">True=升序，False=降序</param>
		''' <returns>True表示排序成功</returns>
		Public Function SortByIndex(colIndex As Integer, Optional asc As Boolean = True) As Boolean Implements ITableQuery.SortByIndex
			Try
				If colIndex <= 0 Then Return False
				' Bootstrap Table：依次尝试 sortBy → sort → refreshOptions
				If IsBootstrapTable() Then
					' 获取字段名
					Dim fieldName As String = GetBsFieldByColIndex(colIndex)
					' Without a data-field at that header position, Bootstrap sorting cannot name
					' the field and returns False.
					If String.IsNullOrEmpty(fieldName) Then Return False
					Dim sortOrder As String = If(asc, "asc", "desc")
					Dim fieldJs As String = EscapeJsString(fieldName)
					' Tries sortBy, then sort, then refreshOptions; the first call that does not
					' throw is treated as success.
					Dim sortJs As String = $"(function(){{
                            try {{
                                var $table = $('{EscapeJsString(_tableSelector)}').first();
                                var field = '{fieldJs}';
                                var order = '{sortOrder}';
                                
                                // 方法1: sortBy (v1.15.0+ 推荐)
                                try {{
                                    $table.bootstrapTable('sortBy', {{field: field, sortOrder: order}});
                                    return true;
                                }} catch(e1) {{}}
                                
                                // 方法2: sort (传统 API)
                                try {{
                                    $table.bootstrapTable('sort', {{
                                        sortName: field,
                                        sortOrder: order
                                    }});
                                    return true;
                                }} catch(e2) {{}}
                                
                                // 方法3: refreshOptions (最通用兜底，会重新初始化并刷新)
                                try {{
                                    $table.bootstrapTable('refreshOptions', {{
                                        sortName: field,
                                        sortOrder: order
                                    }});
                                    return true;
                                }} catch(e3) {{}}
                                
                                console.error('[TableQuery] BS 排序全部失败');
                                return false;
                            }} catch(e) {{
                                return false;
                            }}
                        }})()"
					Dim bsResult = _cdp.ExecuteScript(sortJs, Nothing, 15000, False)
					If bsResult = "true" Then
						' Waits up to 5 seconds for data after sorting; its result does not change
						' the return value.
						WaitForData(5) ' 排序后等待数据重新加载
						Return True
					End If
					Return False
				Else

					' 普通表格：点击 thead th 触发排序
					Dim tableIDJS As String = _tableSelector.Replace("'", "\'")
					Dim sortDirection As String = If(asc, "asc", "desc")
					' Reads the current direction from common class names and clicks the header 0
					' to 2 times, assuming the cycle none, asc, desc, none. From desc to asc it
					' clicks twice.
					Dim script As String = $"(function(){{
                                try {{
                                    var sel = '{tableIDJS} thead tr:first-child th:nth-child({colIndex})';
                                    var th = document.querySelector(sel);
                                    if (!th) return false;
                                    
                                    // 检测当前排序状态（兼容常见排序插件类名）
                                    var cls = th.className || '';
                                    var currentSort = 'none';
                                    if (/\b(asc|sorting_asc|table-sort-asc)\b/.test(cls)) {{
                                        currentSort = 'asc';
                                    }} else if (/\b(desc|sorting_desc|table-sort-desc)\b/.test(cls)) {{
                                        currentSort = 'desc';
                                    }}
                                    
                                    var targetSort = '{sortDirection}';
                                    var clicksNeeded = 0;
                                    
                                    // 大多数排序插件循环: none -> asc -> desc -> none
                                    if (targetSort === 'asc') {{
                                        if (currentSort === 'none') clicksNeeded = 1;
                                        else if (currentSort === 'desc') clicksNeeded = 2;  // desc->none->asc
                                        // currentSort==='asc' 无需点击
                                    }} else {{
                                        if (currentSort === 'none') clicksNeeded = 2;       // none->asc->desc
                                        else if (currentSort === 'asc') clicksNeeded = 1;   // asc->desc
                                        // currentSort==='desc' 无需点击
                                    }}
                                    
                                    // 优先使用 jQuery trigger（可触发框架绑定事件），无 jQuery 则兜底原生 click
                                    var hasJQuery = (typeof jQuery !== 'undefined');
                                    var $th = hasJQuery ? jQuery(th) : null;
                                    
                                    for (var i = 0; i < clicksNeeded; i++) {{
                                        if ($th) {{
                                            $th.trigger('click');
                                        }} else {{
                                            th.click();
                                        }}
                                    }}
                                    
                                    return true;
                                }} catch(e) {{
                                    return false;
                                }}
                            }})()"
					Dim result = _cdp.ExecuteScript(script, Nothing, 15000, False)
					' True whenever the header cell exists, including when no click was needed.
					Return result = "true"
				End If
			Catch ex As Exception
				Return False
			End Try
		End Function
		''' <summary>
		''' 检测是否为 Bootstrap Table（检查 jQuery 插件是否存在）
		''' 同时检测 data('bootstrap.table') 实例和 bootstrapTable 方法
		''' </summary>
		Private Function IsBootstrapTable() As Boolean
			Try
				' Either a plugin instance stored on the element or a bootstrapTable function on
				' the jQuery object counts. The function exists on every jQuery object once the
				' plugin is loaded, so any matched table counts on such a page. A page without
				' jQuery throws in the script and reports false.
				Dim js As String = $"(function(){{
                                    try {{
                                        var $table = $('{EscapeJsString(_tableSelector)}').first();
                                        if (!$table.length) return false;
                                        return !!($table.data('bootstrap.table') || $table.bootstrapTable);
                                    }} catch(e) {{ return false; }}
                                }})()"
				Dim result = _cdp.ExecuteScript(js, Nothing, 15000, False)
				' Called from many methods, each time costing a script round trip.
				Return result = "true"
			Catch ex As Exception
				Return False
			End Try
		End Function
		''' <summary>
		''' 获取 Bootstrap Table 的列字段名数组（跳过 bs-checkbox）
		''' </summary>
		Private Function GetBsColumnFields() As String()
			Try
				' Reads only the top row of the column definitions, skipping checkbox and '0'
				' fields; if none remain, it falls back to data-field attributes in the header.
				Dim js As String = $"(function(){{
                                    try {{
                                        var $table = $('{EscapeJsString(_tableSelector)}').first();
                                        var opts = $table.bootstrapTable('getOptions');
                                        var fields = [];
                                        if (opts && opts.columns && opts.columns[0]) {{
                                            opts.columns[0].forEach(function(c){{
                                                if (c.field && c.field !== 'bs-checkbox' && c.field !== '0') fields.push(c.field);
                                            }});
                                        }}
                                        if (fields.length === 0) {{
                                            $table[0].querySelectorAll('thead th[data-field]').forEach(function(th){{
                                                var f = th.getAttribute('data-field');
                                                if (f && f !== 'bs-checkbox' && f !== '0') fields.push(f);
                                            }});
                                        }}
                                        return JSON.stringify(fields);
                                    }} catch(e) {{ return '[]'; }}
                                }})()"
				Dim result = _cdp.ExecuteScript(js, Nothing, 15000, False)
				If String.IsNullOrEmpty(result) OrElse result = "[]" Then Return New String() {}
				' The fields keep definition order and exclude the checkbox column, which
				' InsertRow relies on when pairing values by position.
				Return JsonConvert.DeserializeObject(Of String())(result)
			Catch ex As Exception
				Return New String() {}
			End Try
		End Function
		''' <summary>
		''' 通过列序号获取 Bootstrap Table 表头的 data-field
		''' </summary>
		Private Function GetBsFieldByColIndex(colIndex As Integer) As String
			Try
				If colIndex <= 0 Then Return ""
				' Reads the data-field of the n-th cell in the first header row, so positions
				' follow the DOM, including a leading checkbox column.
				Dim js As String = $"(function(){{
                            try {{
                                var $table = $('{EscapeJsString(_tableSelector)}').first();
                                var th = $table.find('thead tr:first-child th:nth-child({colIndex})')[0];
                                if (!th) return '';
                                return th.getAttribute('data-field') || '';
                            }} catch(e) {{ return ''; }}
                        }})()"
				Dim result = _cdp.ExecuteScript(js, Nothing, 15000, False)
				' A Nothing reply becomes "", which callers treat as "no field".
				Return If(result, "")
			Catch ex As Exception
				Return ""
			End Try
		End Function
		''' <summary>
		''' 通过字段名获取对应的列索引（Bootstrap 表格）
		''' 使用 getOptions().columns 解析，避免依赖 DOM 的 data-field
		''' </summary>
		Private Function GetBsColIndexByField(fieldName As String) As Integer
			' Positions here exclude the checkbox column, so with columns [bs-checkbox, name],
			' "name" is 1 here but 2 in GetBsFieldIndexMap.
			Dim fields As String() = GetBsColumnFields()
			For i As Integer = 0 To fields.Length - 1
				If fields(i).Equals(fieldName, StringComparison.OrdinalIgnoreCase) Then
					Return i + 1
				End If
			Next
			Return 0
		End Function
		''' <summary>
		''' 通过 bootstrapTable 的 updateCell API 更新单个 BS 单元格
		''' 不使用 DOM innerHTML 操作，不会破坏 bs-checkbox 等特殊列的内部绑定
		''' </summary>
		Private Function UpdateBsCell(rowIndex As Integer, fieldName As String, value As String) As Boolean
			Try
				' An empty field cannot be addressed by updateCell.
				If String.IsNullOrEmpty(fieldName) Then Return False
				' The value is always sent as a JS string, so numbers and booleans arrive as text.
				' rowIndex is the 0-based visible row.
				Dim js As String = $"(function(){{
                                    try {{
                                        var $table = $('{EscapeJsString(_tableSelector)}').first();
                                        $table.bootstrapTable('updateCell', {{
                                            index: {rowIndex} + {BS_PAGE_OFFSET_JS},
                                            field: '{EscapeJsString(fieldName)}',
                                            value: '{EscapeJsString(value)}',
                                            reinit: false
                                        }});
                                        return true;
                                    }} catch(e) {{
                                        console.error('[TableQuery] updateCell 失败:', e);
                                        return false;
                                    }}
                                }})()"
				' Only the literal "true" counts as success.
				Return _cdp.ExecuteScript(js, Nothing, 15000, False) = "true"
			Catch ex As Exception
				Return False
			End Try
		End Function
		''' <summary>
		''' 通过 bootstrapTable 的 updateRow API 更新整行
		''' </summary>
		Private Function UpdateBsRow(rowIndex As Integer, rowData As Dictionary(Of String, String)) As Boolean
			Try
				' An empty update returns False without running a script.
				If rowData Is Nothing OrElse rowData.Count = 0 Then Return False
				Dim jsonStr As String = JsonConvert.SerializeObject(rowData)
				' Unlike SafeUpdateBsRow, the index is used as given with no page offset, and the
				' row passes with replace: true instead of being merged with existing data.
				Dim js As String = $"(function(){{
            try {{
                var $table = $('{EscapeJsString(_tableSelector)}').first();
                $table.bootstrapTable('updateRow', {{
                    index: {rowIndex},
                    row: JSON.parse('{EscapeJsString(jsonStr)}'),
                    replace: true
                }});
                return true;
            }} catch(e) {{
                console.error('[TableQuery] updateRow 失败:', e);
                return false;
            }}
        }})()"
				Return _cdp.ExecuteScript(js, Nothing, 15000, False) = "true"
			Catch ex As Exception
				Return False
			End Try
		End Function
		''' <summary>
		''' 构建 Bootstrap Table 的 field→列序号映射（从 getOptions().columns 获取，支持嵌套列）
		''' </summary>
		Private Function GetBsFieldIndexMap() As Dictionary(Of String, Integer)
			Dim result As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
			Try
				' Walks nested column groups depth-first. The offset advances for every leaf,
				' including skipped checkbox columns, so [bs-checkbox, id, name] maps id to 2 and
				' name to 3, matching positions in the column definitions.
				Dim js As String = $"(function(){{
        function collectColumns(columns, map, offset) {{
            for (var i = 0; i < columns.length; i++) {{
                var col = columns[i];
                if (col.columns && col.columns.length) {{
                    offset = collectColumns(col.columns, map, offset);
                }} else {{
                    if (col.field && col.field !== 'bs-checkbox' && col.field !== '0') {{
                        map[col.field] = offset + 1;
                    }}
                    offset++;
                }}
            }}
            return offset;
        }}
        var $table = $('{EscapeJsString(_tableSelector)}').first();
        var opts = $table.bootstrapTable('getOptions');
        var map = {{}};
        if (opts && opts.columns) {{
            var cols = opts.columns[0] || opts.columns;
            if (Array.isArray(cols)) {{
                collectColumns(cols, map, 0);
            }}
        }}
        return JSON.stringify(map);
    }})()"
				Dim jsonMap = _cdp.ExecuteScript(js, Nothing, 15000, False)
				If String.IsNullOrEmpty(jsonMap) OrElse jsonMap = "{}" Then Return result
				Dim jo = JObject.Parse(jsonMap)
				For Each prop In jo.Properties()
					Dim idx As Integer = 0
					' Only positive positions are kept; malformed values are skipped.
					If Integer.TryParse(prop.Value.ToString(), idx) AndAlso idx > 0 Then
						result(prop.Name) = idx
					End If
				Next
			Catch ex As Exception
			End Try
			Return result
		End Function
		''' <summary>
		''' 构建 Bootstrap Table 的 title→field 映射（field 自身也作为键，支持嵌套列）
		''' </summary>
		Private Function GetBsTitleFieldMap() As Dictionary(Of String, String)
			Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
			Try
				' Both the title and the field itself become keys pointing at the field, so
				' lookups by either name succeed; a later column with the same key overwrites an
				' earlier one.
				Dim js As String = $"(function(){{
                            function collectColumns(columns, map) {{
                                for (var i = 0; i < columns.length; i++) {{
                                    var col = columns[i];
                                    if (col.columns && col.columns.length) {{
                                        collectColumns(col.columns, map);
                                    }} else {{
                                        if (col.field && col.field !== 'bs-checkbox' && col.field !== '0') {{
                                            var title = col.title || '';
                                            if (title) {{
                                                map[title] = col.field;
                                            }}
                                            map[col.field] = col.field;
                                        }}
                                    }}
                                }}
                            }}
                            var $table = $('{EscapeJsString(_tableSelector)}').first();
                            var opts = $table.bootstrapTable('getOptions');
                            var map = {{}};
                            if (opts && opts.columns) {{
                                var cols = opts.columns[0] || opts.columns;
                                if (Array.isArray(cols)) {{
                                    collectColumns(cols, map);
                                }}
                            }}
                            return JSON.stringify(map);
                        }})()"
				Dim jsonMap = _cdp.ExecuteScript(js, Nothing, 15000, False)
				If String.IsNullOrEmpty(jsonMap) OrElse jsonMap = "{}" Then Return result
				Dim jo = JObject.Parse(jsonMap)
				For Each prop In jo.Properties()
					' Keys are compared case-insensitively; titles that differ only in case
					' collapse into one entry.
					result(prop.Name) = prop.Value.ToString()
				Next
			Catch ex As Exception
			End Try
			Return result
		End Function

		''' <summary>
		''' 解析 Bootstrap Table 的字段名到列序号（从 field→index 映射解析）
		''' </summary>
		Private Function ResolveBsFieldIndex(fieldName As String) As Integer
			If String.IsNullOrEmpty(fieldName) Then Return 0
			' Fetches the full map with a script on every call.
			Dim fieldMap As Dictionary(Of String, Integer) = GetBsFieldIndexMap()
			If fieldMap.ContainsKey(fieldName) Then Return fieldMap(fieldName)
			Return 0
		End Function
		''' <summary>
		''' 通过表头文本解析 Bootstrap Table 的字段名（title→field 映射）
		''' </summary>
		Private Function ResolveBsFieldByTitle(title As String) As String
			If String.IsNullOrEmpty(title) Then Return ""
			Dim titleMap As Dictionary(Of String, String) = GetBsTitleFieldMap()
			' Exact title first, then partial matching in either direction, where the first entry
			' in dictionary order wins.
			If titleMap.ContainsKey(title) Then Return titleMap(title)
			' 模糊兜底：部分匹配 title
			For Each kvp In titleMap
				If kvp.Key.Contains(title) OrElse title.Contains(kvp.Key) Then Return kvp.Value
			Next
			Return ""
		End Function
		''' <summary>
		''' JS 字符串转义（仅用于注入 CDP 脚本的字面量）
		''' </summary>
		Private Function EscapeJsString(str As String) As String
			' Nothing and "" are returned unchanged, and interpolating Nothing yields empty text.
			If String.IsNullOrEmpty(str) Then Return str
			' Backslashes are doubled first so the escapes added afterwards are not doubled again:
			' a'b\c becomes a\'b\\c. Double quotes are left as they are, so the output suits
			' single-quoted literals.
			Return str.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n")
		End Function

	End Class
End Namespace
