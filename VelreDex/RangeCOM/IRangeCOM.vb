' Declares the dual COM interface through which script and other COM clients drive a wrapper
' around an Excel worksheet range, plus the constants its optional parameters default to. Most
' members return RangeCOM, so a factory call such as FromAddress or FromSelection can be followed
' by offset, format or data calls in one chained expression. Other members hand back plain values,
' Object arrays, ListCOM lists, a DictionaryCOM or an IDataFrameCOM. The Excel enumeration numbers
' sit in a Friend module at the end because an Optional default must be a compile-time constant.
Imports System.Runtime.InteropServices

Namespace RangeCOM

    ''' <summary>
    ''' The fixed GUID and dual type let early-bound clients call through the vtable and script
    ''' clients call through IDispatch. Dual vtable slots follow declaration order, so inserting,
    ''' removing or reordering members below changes the layout that compiled clients expect. New
    ''' members belong at the end, and the GUID should stay unchanged.
    ''' </summary>
    <ComVisible(True)>
    <Guid("E5F6A7B8-C9D0-4E1F-2A3B-4C5D6E7F8098")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IRangeCOM

        ' ===== 工厂方法 =====
        Function FromCell(ByVal row As Object, ByVal column As Object, Optional ByVal anchorRange As Object = "excel") As RangeCOM
        ''' <summary>
        ''' Coordinates are typed Object rather than Integer, so any COM variant can be passed and
        ''' conversion is left to the implementation. FromRange defaults endRow and endColumn to 0,
        ''' while FromCell takes only one corner.
        ''' </summary>
        Function FromRange(ByVal startRow As Object, ByVal startColumn As Object, Optional ByVal endRow As Object = 0, Optional ByVal endColumn As Object = 0, Optional ByVal anchorRange As Object = "excel") As RangeCOM
        ''' <summary>
        ''' Unlike Offset, CreateOffset takes both the shift and a target size in one call. Its
        ''' sizes default to 0, the same default Resize uses.
        ''' </summary>
        Function CreateOffset(ByVal rowOffset As Integer, ByVal columnOffset As Integer, Optional ByVal rowSize As Integer = 0, Optional ByVal columnSize As Integer = 0) As RangeCOM
        Function FromSelection(Optional ByVal anchorRange As Object = "excel") As RangeCOM
        ''' <summary>
        ''' Parameter order differs from FromRange: anchorRange, wb and sht come between the start
        ''' and end coordinates. Positional callers must therefore supply all three before they can
        ''' pass endRow and endCol.
        ''' </summary>
        Function FromDataRange(Optional ByVal startRow As Object = 1, Optional ByVal startCol As Object = 1, Optional ByVal anchorRange As Object = "excel", Optional ByVal wb As String = "", Optional ByVal sht As String = "", Optional ByVal endRow As Object = 0, Optional ByVal endCol As Object = 0) As RangeCOM
        Function FromAddress(ByVal address As String, Optional ByVal anchorRange As Object = "excel", Optional ByVal wb As String = "", Optional ByVal sht As String = "") As RangeCOM
        Function IsEmptyRange() As Boolean
        Function GetInternalRange() As Object

        ' ===== 基本属性 =====
        Function GetValue(Optional ByVal columns As Object = Nothing, Optional ByVal addRowIndex As Boolean = False) As Object
        ''' <summary>
        ''' Like the factory methods, callers that omit anchorRange pass the string "excel" in an
        ''' Object parameter.
        ''' </summary>
        Function GetSelectionData(Optional ByVal anchorRange As Object = "excel") As Object
        Function SetValue(ByVal val As Object) As RangeCOM
        Function SetValues(ByVal values As Object) As RangeCOM
        Function GetText() As String
        Function GetFormula() As String
        Function SetFormula(ByVal formula As String) As RangeCOM
        ''' <summary>
        ''' Both flags default to True, so an address is absolute on row and column unless the
        ''' caller opts out. GetAddressLocal shares these defaults.
        ''' </summary>
        Function GetAddress(Optional ByVal rowAbsolute As Boolean = True, Optional ByVal columnAbsolute As Boolean = True) As String

        ' ===== 类型安全 Value 属性（GetValue2/SetValue2）=====
        Function GetValue2(Optional ByVal columns As Object = Nothing, Optional ByVal addRowIndex As Boolean = False) As Object
        ''' <summary>
        ''' GetValue2 has exactly the same parameters as GetValue, including addRowIndex, so a call
        ''' site can switch between the two getters without changing its arguments.
        ''' </summary>
        Function SetValue2(ByVal val As Object) As RangeCOM

        ' ===== 坐标属性 =====
        Function GetRow() As Integer
        Function GetColumn() As Integer
        Function GetRowCount() As Integer
        Function GetColumnCount() As Integer
        Function GetCellCount() As Integer

        ' ===== 行列迭代枚举器 =====
        Function GetRowList() As ListCOM.ListCOM      ' 返回每行作为子区域的 ListCOM（行迭代器）
        Function GetColumnList() As ListCOM.ListCOM   ' 返回每列作为子区域的 ListCOM（列迭代器）

        ' ===== 偏移/扩展 =====
        Function Offset(Optional ByVal rowOffset As Integer = 0, Optional ByVal columnOffset As Integer = 0) As RangeCOM
        ''' <summary>
        ''' Offset and Resize default both arguments to 0, so calling either with no arguments is
        ''' legal.
        ''' </summary>
        Function Resize(Optional ByVal rowSize As Integer = 0, Optional ByVal columnSize As Integer = 0) As RangeCOM
        Function EntireColumn() As RangeCOM
        Function EntireRow() As RangeCOM
        Function GetRows(Optional ByVal rowIndex As Object = 1, Optional ByVal wb As String = "", Optional ByVal sht As String = "") As RangeCOM 'Rows(1)可.Offset右偏1行 .Resize更新行数
        ''' <summary>
        ''' GetRows defaults its index to the number 1, while GetColumns defaults to the string "A".
        ''' Both parameters are Object, so numbers or strings can be passed to either.
        ''' </summary>
        Function GetColumns(Optional ByVal columnRef As Object = "A", Optional ByVal wb As String = "", Optional ByVal sht As String = "") As RangeCOM 'Columns("A")可.Offset右偏1列 .Resize更新列数

        ' ===== 数据区端点锚定 =====
        Function CurrentRegion() As RangeCOM
        Function EndDataUp() As RangeCOM
        Function EndDataDown() As RangeCOM
        Function EndDataLeft() As RangeCOM
        Function EndDataRight() As RangeCOM
        ''' <summary>
        ''' EndDataUp through EndDataRight take no arguments. EndUp through EndRight each accept an
        ''' extra offsetX and offsetY pair, both defaulting to 0.
        ''' </summary>
        Function EndUp(Optional ByVal offsetX As Integer = 0, Optional ByVal offsetY As Integer = 0) As RangeCOM
        Function EndDown(Optional ByVal offsetX As Integer = 0, Optional ByVal offsetY As Integer = 0) As RangeCOM
        Function EndLeft(Optional ByVal offsetX As Integer = 0, Optional ByVal offsetY As Integer = 0) As RangeCOM
        Function EndRight(Optional ByVal offsetX As Integer = 0, Optional ByVal offsetY As Integer = 0) As RangeCOM


        ' ===== 单元格访问 =====
        Function GetCell(ByVal row As Integer, ByVal column As Object) As RangeCOM
        Function GetFirstCell() As RangeCOM
        Function GetLastCell() As RangeCOM

        ' ===== Pick 系统 =====
        Function PickRange(Optional ByVal spec As Object = Nothing, Optional ByVal arg As Object = Nothing, Optional ByVal wb As String = "", Optional ByVal sht As String = "", Optional ByVal includeHeader As Boolean = False, Optional ByVal returnFirst As Boolean = False, Optional ByVal expandJudge As Object = Nothing, Optional ByVal expandMode As String = "same", Optional ByVal returnMode As String = "", Optional ByVal refresh As Object = Nothing) As RangeCOM
        ''' <summary>
        ''' Pick takes the same arguments as PickRange plus addRowIndex, inserted right after
        ''' includeHeader, and returns Object instead of RangeCOM. Because that extra parameter
        ''' shifts every later position, a positional PickRange argument list cannot be reused for
        ''' Pick.
        ''' </summary>
        Function Pick(Optional ByVal spec As Object = Nothing, Optional ByVal arg As Object = Nothing, Optional ByVal wb As String = "", Optional ByVal sht As String = "", Optional ByVal includeHeader As Boolean = False, Optional ByVal addRowIndex As Boolean = False, Optional ByVal returnFirst As Boolean = False, Optional ByVal expandJudge As Object = Nothing, Optional ByVal expandMode As String = "same", Optional ByVal returnMode As String = "", Optional ByVal refresh As Object = Nothing) As Object
        ''' <summary>
        ''' judgeMode defaults to "same", matching expandMode in PickRange and Pick, and returnMode
        ''' defaults to an empty string in all three.
        ''' </summary>
        Function ExpandRow(ByVal rowSpec As Object, ByVal judgeCol As Object, Optional ByVal judgeMode As String = "same", Optional ByVal includeHeader As Boolean = False, Optional ByVal addRowIndex As Boolean = False, Optional ByVal returnFirst As Boolean = False, Optional ByVal returnMode As String = "") As Object

        ' ===== 工作簿访问 =====
        Function GetWorksheet() As Object
        Function GetWorkbook() As Object

        ' ===== 元数据 =====
        Function GetWorksheetName() As String
        Function GetWorkbookName() As String

        ' ===== 查找 =====
        Function FindWorkbook(ByVal name As String, Optional ByVal exactMatch As Boolean = True, Optional ByVal anchorRange As Object = "excel") As Object
        ''' <summary>
        ''' wbName comes before anchorRange here, so a positional caller must supply it before it
        ''' can pass an anchor.
        ''' </summary>
        Function FindWorksheet(ByVal name As String, Optional ByVal exactMatch As Boolean = True, Optional ByVal wbName As String = "", Optional ByVal anchorRange As Object = "excel") As Object


        ' ===== 枚举 =====
        Function ListWorkbookNames(Optional ByVal filter As String = "", Optional ByVal anchorRange As Object = "excel") As ListCOM.ListCOM
        Function ListWorksheetNames(Optional ByVal filter As String = "", Optional ByVal wbName As String = "", Optional ByVal anchorRange As Object = "excel") As ListCOM.ListCOM

        ' ===== 操作 =====
        Function SelectRange() As RangeCOM
        Function ActivateCell() As RangeCOM
        Function GetActiveCell(Optional ByVal anchorRange As Object = "excel") As RangeCOM
        Function ClearContents() As RangeCOM
        Function Clear() As RangeCOM
        ''' <summary>
        ''' An omitted shift becomes xlShiftUp, which is -4162. Insert defaults the same parameter
        ''' to xlShiftDown, which is -4121.
        ''' </summary>
        Function Delete(Optional ByVal shift As Integer = xlShiftUp) As RangeCOM
        Function Merge() As RangeCOM
        Function UnMerge() As RangeCOM
        Function IsMerged() As Boolean
        Function GetMergeArea() As RangeCOM
        Function Copy() As RangeCOM
        Function Cut() As RangeCOM
        ''' <summary>
        ''' lookAt defaults to xlPart (2) and searchOrder to xlByRows (1). Find uses the same two
        ''' defaults and adds lookIn as xlValues (-4163) and searchDirection as xlNext (1).
        ''' </summary>
        Function Replace(ByVal what As String, ByVal replacement As String, Optional ByVal lookAt As Integer = xlPart, Optional ByVal searchOrder As Integer = xlByRows, Optional ByVal matchCase As Boolean = False) As RangeCOM
        ''' <summary>
        ''' An omitted paste argument becomes xlPasteAll (-4104) and an omitted operation becomes
        ''' -4142. skipBlanks and transpose default to False.
        ''' </summary>
        Function PasteSpecial(Optional ByVal paste As Integer = xlPasteAll, Optional ByVal operation As Integer = xlPasteSpecialOperationNone, Optional ByVal skipBlanks As Boolean = False, Optional ByVal transpose As Boolean = False) As RangeCOM
        Function Insert(Optional ByVal shift As Integer = xlShiftDown) As RangeCOM

        ' ===== 隐藏 =====
        Function SetRowHidden(ByVal hidden As Boolean) As RangeCOM
        Function SetColumnHidden(ByVal hidden As Boolean) As RangeCOM
        Function GetRowHidden() As Boolean
        Function GetColumnHidden() As Boolean

        ' ===== 格式 =====
        Function SetNumberFormat(ByVal format As String) As RangeCOM
        Function GetNumberFormat() As String
        Function SetFontName(ByVal name As String) As RangeCOM
        Function SetFontSize(ByVal size As Double) As RangeCOM
        Function SetFontBold(ByVal bold As Boolean) As RangeCOM
        Function SetFontColor(ByVal rgb As Integer) As RangeCOM
        Function SetInteriorColor(ByVal rgb As Integer) As RangeCOM
        Function SetHorizontalAlignment(ByVal align As Integer) As RangeCOM
        Function SetVerticalAlignment(ByVal align As Integer) As RangeCOM
        Function SetColumnWidth(ByVal width As Double) As RangeCOM
        Function SetRowHeight(ByVal height As Double) As RangeCOM
        Function GetColumnWidth() As Double
        Function GetRowHeight() As Double
        Function AutoFitColumns() As RangeCOM
        Function AutoFitRows() As RangeCOM
        Function SetWrapText(ByVal wrap As Boolean) As RangeCOM
        ''' <summary>
        ''' Weight defaults to xlThin (2) and color to 0. SetBorder differs from SetBorders only by
        ''' its leading borderIndex argument.
        ''' </summary>
        Function SetBorders(ByVal lineStyle As Integer, Optional ByVal weight As Integer = xlThin, Optional ByVal color As Integer = 0) As RangeCOM
        Function SetBorder(ByVal borderIndex As Integer, ByVal lineStyle As Integer, Optional ByVal weight As Integer = xlThin, Optional ByVal color As Integer = 0) As RangeCOM
        Function SetRangeFormat(ByVal mode As String, Optional ByVal refill As Boolean = False, Optional ByVal text As String = "") As RangeCOM
        Function ConvertRangeFormat(ByVal mode As String, Optional ByVal dateMode As String = "date", Optional ByVal customMode As String = "num_to_cn_upper") As RangeCOM
        Function SetRefreshMode(ByVal mode As String) As RangeCOM
        Function GetFontName() As String
        Function GetFontSize() As Double
        Function GetFontBold() As Boolean
        Function GetFontColor() As Integer
        Function GetInteriorColor() As Integer
        Function GetHorizontalAlignment() As Integer
        Function GetVerticalAlignment() As Integer
        Function GetWrapText() As Boolean

        ' ===== 文本/地址 =====
        Function HasFormula() As Boolean
        ''' <summary>
        ''' Adds referenceStyle, defaulting to xlA1 (1), and external, defaulting to False, to the
        ''' two absolute flags of GetAddress.
        ''' </summary>
        Function GetAddressLocal(Optional ByVal rowAbsolute As Boolean = True, Optional ByVal columnAbsolute As Boolean = True, Optional ByVal referenceStyle As Integer = xlA1, Optional ByVal external As Boolean = False) As String
        ''' <summary>
        ''' Defaults are the reverse of GetAddress: external is True but both absolute flags are
        ''' False, so omitted arguments produce a relative reference.
        ''' </summary>
        Function GetRangePath(Optional ByVal external As Boolean = True, Optional ByVal rowAbsolute As Boolean = False, Optional ByVal columnAbsolute As Boolean = False) As String

        ' ===== 查找命令 =====
        Function Find(ByVal what As String, Optional ByVal after As Object = Nothing, Optional ByVal lookIn As Integer = xlValues, Optional ByVal lookAt As Integer = xlPart, Optional ByVal searchOrder As Integer = xlByRows, Optional ByVal searchDirection As Integer = xlNext) As RangeCOM
        Function FindNext(Optional ByVal after As Object = Nothing) As RangeCOM
        Function FindPrevious(Optional ByVal after As Object = Nothing) As RangeCOM
        ''' <summary>
        ''' type defaults to xlCellTypeConstants (2) and value to 0.
        ''' </summary>
        Function SpecialCells(Optional ByVal type As Integer = xlCellTypeConstants, Optional ByVal value As Integer = 0) As RangeCOM

        ' ===== 转换 =====
        Function ToRange() As Object
        ''' <summary>
        ''' Accepts the same Object columns argument that GetValue, GetValue2 and To2DArray take.
        ''' </summary>
        Function ResolveColumnsPublic(ByVal columns As Object) As Object
        Function To2DArray(Optional ByVal columns As Object = Nothing) As Object
        Function ToListCOM() As ListCOM.ListCOM
        Function ToListCOMByRows() As ListCOM.ListCOM
        Function ToListCOMByColumns() As ListCOM.ListCOM
        ''' <summary>
        ''' Both indexes are Integer, unlike the Object column specs used elsewhere.
        ''' ToDictionaryCOMByRow takes two row numbers in the same key-then-value order.
        ''' </summary>
        Function ToDictionaryCOM(ByVal keyColumn As Integer, ByVal valueColumn As Integer) As DictionaryCOM.DictionaryCOM
        Function ToDictionaryCOMByRow(ByVal keyRow As Integer, ByVal valueRow As Integer) As DictionaryCOM.DictionaryCOM
        Function ToJson(Optional ByVal hasHeader As Boolean = False, Optional ByVal orientation As String = "row") As String
        ''' <summary>
        ''' Returns the IDataFrameCOM interface rather than a class, so clients bind to that
        ''' interface's layout.
        ''' </summary>
        Function ToDataFrameCOM(Optional ByVal hasHeader As Boolean = False) As DataFrameCOM.IDataFrameCOM

        ' ===== 筛选/排序/过滤 =====
        Function AutoFilter(Optional ByVal field As Integer = 1, Optional ByVal criteria1 As Object = Nothing, Optional ByVal operator2 As Integer = 0, Optional ByVal criteria2 As Object = Nothing, Optional ByVal visibleDropDown As Boolean = True) As RangeCOM
        Function AutoFilterOff() As RangeCOM
        Function Sort(Optional ByVal key1 As Object = Nothing, Optional ByVal order1 As Integer = 1, Optional ByVal key2 As Object = Nothing, Optional ByVal order2 As Integer = 1, Optional ByVal key3 As Object = Nothing, Optional ByVal order3 As Integer = 1, Optional ByVal header As Integer = 2) As RangeCOM
        Function Filter(ByVal colSpec As Object, Optional ByVal op As String = "=", Optional ByVal value As Object = Nothing, Optional ByVal takeNot As Boolean = False, Optional ByVal includeHeader As Boolean = False, Optional ByVal addRowIndex As Boolean = False) As Object
        ''' <summary>
        ''' op, value and takeNot appear in the same order and with the same defaults as in Filter,
        ''' plus ignoreCase (True). This lets one value be tested with the same operator arguments
        ''' Filter accepts.
        ''' </summary>
        Function MatchValue(ByVal cellValue As Object, Optional ByVal op As String = "=", Optional ByVal value As Object = Nothing, Optional ByVal takeNot As Boolean = False, Optional ByVal ignoreCase As Boolean = True) As Boolean

        ' ===== 缓存 =====
        Function ClearCache() As RangeCOM

        ' ===== 命名范围 =====
        Function GetName() As String
        Function SetName(ByVal name As String) As RangeCOM

        ' ===== 批注 =====
        Function HasComment() As Boolean
        Function GetCommentText() As String
        Function AddComment(ByVal text As String) As RangeCOM
        Function ClearComments() As RangeCOM

        ' ===== 区域集合 =====
        Function GetAreaCount() As Integer
        Function GetArea(ByVal index As Integer) As RangeCOM

        ' ===== 反向定位：值 -> 地址 =====
        Function FindCells(ByVal what As String, Optional ByVal searchCols As Object = Nothing, Optional ByVal searchRows As Object = Nothing, Optional ByVal matchMode As String = "contains", Optional ByVal ignoreCase As Boolean = True, Optional ByVal absoluteCoords As Boolean = False, Optional ByVal maxCount As Integer = 0, Optional ByVal returnMode As String = "first") As Object
        ''' <summary>
        ''' FindCell shares the matchMode "contains", ignoreCase True and returnMode "first"
        ''' defaults. FindCells adds absoluteCoords and maxCount, which defaults to 0.
        ''' </summary>
        Function FindCell(ByVal what As String, Optional ByVal anchorCell As Object = Nothing, Optional ByVal colSpec As Object = Nothing, Optional ByVal matchMode As String = "contains", Optional ByVal ignoreCase As Boolean = True, Optional ByVal returnMode As String = "first") As Object

        ' ===== 类型提取 =====
        Function Cast(Optional ByVal to_ As String = "1d", Optional ByVal spec_ As String = "", Optional ByVal arg As Object = Nothing, Optional ByVal base_ As Integer = 0, Optional ByVal wb As String = "", Optional ByVal sht As String = "", Optional ByVal includeHeader As Boolean = False, Optional ByVal addRowIndex As Boolean = False) As Object

        ' ===== 生命周期 =====
        Sub Dispose()

    End Interface

    ''' <summary>Excel enumeration values used as the interface's defaults (the same numbers the class writes).</summary>
    Friend Module XlConstants
        ''' <summary>
        ''' These are declared Const because Optional defaults must be constant expressions. The
        ''' compiler copies each value into the interface metadata, so the Friend visibility of this
        ''' module does not hide the defaults from COM callers. Editing a number here changes what
        ''' every omitted argument sends.
        ''' </summary>
        Public Const xlShiftUp As Integer = -4162, xlShiftDown As Integer = -4121, xlPart As Integer = 2, xlByRows As Integer = 1
        Public Const xlPasteAll As Integer = -4104, xlPasteSpecialOperationNone As Integer = -4142, xlThin As Integer = 2, xlA1 As Integer = 1
        ''' <summary>
        ''' xlNext and xlByRows are both 1, and xlThin and xlPart are both 2. These values come from
        ''' different Excel enumerations and must not be merged into one constant.
        ''' </summary>
        Public Const xlValues As Integer = -4163, xlNext As Integer = 1, xlCellTypeConstants As Integer = 2
    End Module

End Namespace
