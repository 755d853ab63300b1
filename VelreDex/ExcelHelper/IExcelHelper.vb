' Declares the COM-visible contract through which COM clients such as VBA reach workbook,
' worksheet, range, selection and macro operations. Most members take an anchorRange typed As
' Object. When it is optional, it defaults to the text "excel", so one parameter can carry either
' that text or a live object. Optional wb and sht (or sh) strings that default to empty follow it.
' Results come back wrapped in RangeCOM, ListCOM or DictionaryCOM, or as a bare Object. Because
' the interface is dual and pinned by a Guid, COM clients bind to its member order, so the order
' of declarations is part of the contract.
Imports System.Runtime.InteropServices

Namespace ExcelHelper
    ''' <summary>
    ''' ExcelHelper 公共接口（供绑定用，不要修改接口）
    ''' </summary>
    <ComVisible(True)>
    <Guid("CB764F54-821C-4762-86ED-088AD4BA3D2E")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IExcelHelper

        ''' <summary>
        ''' 已使用区域 is an Optional String defaulting to empty that sits between anchorRange and wb.
        ''' COM clients may pass arguments by position, so inserting, removing or reordering a
        ''' parameter here would shift wb and sht for existing callers.
        ''' </summary>
        Function GetUsedRange(Optional anchorRange As Object = "excel", Optional 已使用区域 As String = "", Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        ''' <summary>
        ''' Same positional layout as GetUsedRange: anchor, one Chinese-named String, then wb and
        ''' sht, so a positional call written for one fits the other.
        ''' </summary>
        Function GetLastCell(Optional anchorRange As Object = "excel", Optional 最后一个单元格 As String = "", Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        ''' <summary>
        ''' columnRef is typed Object with the text default "A", so a caller may pass a letter or
        ''' another value. GetColumnRange, by contrast, defaults its columnRef to the number 1.
        ''' </summary>
        Function GetLastRowCell(Optional anchorRange As Object = "excel", Optional columnRef As Object = "A", Optional 该列最后非空单元格 As String = "", Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        ''' <summary>
        ''' rowIndex here is a strict Integer defaulting to 1, whereas GetRowRange types its row
        ''' argument as Object.
        ''' </summary>
        Function GetLastColCell(Optional anchorRange As Object = "excel", Optional rowIndex As Integer = 1, Optional 该行最后非空单元格 As String = "", Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        ''' <summary>
        ''' The _Down and _Right variants mirror GetLastRowCell and GetLastColCell parameter for
        ''' parameter and differ only in the name of their Chinese-named String argument.
        ''' </summary>
        Function GetLastRowCell_Down(Optional anchorRange As Object = "excel", Optional columnRef As Object = "A", Optional 该列最后有效单元格下空单元格 As String = "", Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        Function GetLastColCell_Right(Optional anchorRange As Object = "excel", Optional rowIndex As Integer = 1, Optional 该行最后有效单元格右空单元格 As String = "", Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        ''' <summary>
        ''' Unlike the members above, the Chinese-named String comes after wb and sht, and startCol
        ''' is Object while startRow is Integer. A positional caller must follow this order, not the
        ''' one used by GetUsedRange.
        ''' </summary>
        Function GetDataRange(Optional anchorRange As Object = "excel", Optional startRow As Integer = 1, Optional startCol As Object = 1, Optional wb As String = "", Optional sht As String = "", Optional 实际数据区域 As String = "") As RangeCOM.RangeCOM

        ''' <summary>
        ''' GetData repeats GetDataRange's six parameters in the same order and appends columns,
        ''' defaulting to Nothing. It returns a bare Object instead of a RangeCOM, so the caller
        ''' must inspect what comes back.
        ''' </summary>
        Function GetData(Optional anchorRange As Object = "excel", Optional startRow As Integer = 1, Optional startCol As Object = 1, Optional wb As String = "", Optional sht As String = "", Optional 实际数据区域 As String = "", Optional columns As Object = Nothing) As Object

        ''' <summary>
        ''' 返回整列 is a Boolean flag defaulting to False. GetRowRange below has the same shape, with
        ''' 返回整行 and an Object row index.
        ''' </summary>
        Function GetColumnRange(Optional anchorRange As Object = "excel", Optional columnRef As Object = 1, Optional 返回整列 As Boolean = False, Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        Function GetRowRange(Optional anchorRange As Object = "excel", Optional rowIndex As Object = 1, Optional 返回整行 As Boolean = False, Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        Function SpecialCells(Optional anchorRange As Object = "excel", Optional type As Integer = 2, Optional value As Integer = 0, Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        Function GetApplication(Optional anchorRange As Object = "excel") As Object

        Function GetWorkbooks(Optional anchorRange As Object = "excel", Optional wb As String = "") As Object

        ''' <summary>
        ''' The sheet parameter is named sh here, not sht. Callers using named arguments must spell
        ''' it sh for this member and for GetWorksheetNames, GetCell and GetCellByAddress.
        ''' </summary>
        Function GetWorksheets(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sh As String = "") As Object

        ''' <summary>
        ''' GetWorkbookNames and GetWorksheetNames return their names in a ListCOM, while
        ''' GetWorkbooks and GetWorksheets return Object.
        ''' </summary>
        Function GetWorkbookNames(Optional anchorRange As Object = "excel", Optional wb As String = "") As ListCOM.ListCOM

        Function GetWorksheetNames(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sh As String = "") As ListCOM.ListCOM

        ''' <summary>
        ''' The four GetWorkSheet/GetWorkbook members share one signature: anchor, wb, sht,
        ''' cellRule. Two return the object as Object and two return its name as String.
        ''' </summary>
        Function GetWorkSheet(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "", Optional cellRule As String = "") As Object

        Function GetWorkSheetName(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "", Optional cellRule As String = "") As String

        Function GetWorkbook(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "", Optional cellRule As String = "") As Object

        Function GetWorkbookName(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "", Optional cellRule As String = "") As String

        ''' <summary>
        ''' 有效数据区域 defaults to True here and in EntireRow, so omitting it is the same as passing
        ''' True.
        ''' </summary>
        Function EntireColumn(Optional anchorRange As Object = "excel", Optional 有效数据区域 As Boolean = True, Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        Function EntireRow(Optional anchorRange As Object = "excel", Optional 有效数据区域 As Boolean = True, Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        ''' <summary>
        ''' GetCell takes row as Integer but columnRef as Object defaulting to "A", and its
        ''' Chinese-named String comes before wb and sh.
        ''' </summary>
        Function GetCell(Optional anchorRange As Object = "excel", Optional row As Integer = 1, Optional columnRef As Object = "A", Optional 返回单元格 As String = "", Optional wb As String = "", Optional sh As String = "") As RangeCOM.RangeCOM

        Function GetCellByAddress(Optional anchorRange As Object = "excel", Optional address As String = "", Optional wb As String = "", Optional sh As String = "") As RangeCOM.RangeCOM

        Function GetSelection(Optional anchorRange As Object = "excel") As RangeCOM.RangeCOM

        ''' <summary>
        ''' GetSelection2DArray, like GetData, returns Object and takes an optional columns Object
        ''' defaulting to Nothing.
        ''' </summary>
        Function GetSelection2DArray(Optional anchorRange As Object = "excel", Optional columns As Object = Nothing) As Object

        Function GetSelectionListCOM(Optional anchorRange As Object = "excel") As ListCOM.ListCOM

        ''' <summary>
        ''' The count-plus-ListCOM pair has the same shapes as GetRangeAreaCount and GetRangeAreas
        ''' further down.
        ''' </summary>
        Function GetSelectionAreaCount(Optional anchorRange As Object = "excel") As Integer
        Function GetSelectionAreas(Optional anchorRange As Object = "excel") As ListCOM.ListCOM

        ''' <summary>
        ''' Offset and Resize take only the anchor and two Integers, with no wb or sht, so the
        ''' target must be reached through anchorRange itself. Resize's sizes default to 0, not 1.
        ''' </summary>
        Function Offset(Optional anchorRange As Object = "excel", Optional rowOffset As Integer = 0, Optional columnOffset As Integer = 0) As RangeCOM.RangeCOM

        Function Resize(Optional anchorRange As Object = "excel", Optional rowSize As Integer = 0, Optional columnSize As Integer = 0) As RangeCOM.RangeCOM

        ''' <summary>
        ''' GetBoundsInfo returns a DictionaryCOM rather than a range, and its Chinese-named String
        ''' sits before wb and sht.
        ''' </summary>
        Function GetBoundsInfo(Optional anchorRange As Object = "excel", Optional 表格综合信息及对象 As String = "", Optional wb As String = "", Optional sht As String = "") As DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' The two column conversions need no workbook: each takes one required letter or index and
        ''' returns a plain Integer or String.
        ''' </summary>
        Function ColumnLetterToIndex(letter As String) As Integer

        Function ColumnIndexToLetter(colIndex As Integer) As String

        ''' <summary>
        ''' anchorRange is required here and in SetValue, unlike the optional "excel" default used
        ''' elsewhere, so COM callers must always supply it.
        ''' </summary>
        Function GetValue(anchorRange As Object, Optional columns As Object = Nothing) As Object

        ''' <summary>
        ''' rowAbsolute and columnAbsolute both default to True and are passed independently.
        ''' </summary>
        Function GetAddress(Optional anchorRange As Object = "excel", Optional rowAbsolute As Boolean = True, Optional columnAbsolute As Boolean = True, Optional wb As String = "", Optional sht As String = "") As String

        Function CreateWorkbook(Optional anchorRange As Object = "excel") As Object

        ''' <summary>
        ''' SaveWorkbook, GetWorkbookPath and CloseWorkbook take the workbook object itself, typed
        ''' Object, and no anchorRange. Here fileFormat defaults to Nothing.
        ''' </summary>
        Function SaveWorkbook(workbook As Object, Optional filePath As String = "", Optional fileFormat As Object = Nothing) As Boolean

        Function GetWorkbookPath(workbook As Object) As String

        ''' <summary>
        ''' The required path comes first and anchorRange moves to the end, so the positional order
        ''' differs from the Get members. OpenWorkbookByName does the same with keyword.
        ''' </summary>
        Function OpenWorkbook(filePath As String, Optional anchorRange As Object = "excel") As Object

        Function OpenWorkbookByName(keyword As String, Optional anchorRange As Object = "excel", Optional searchDir As String = "") As Object

        Function WrapRange(rangeObj As Object) As RangeCOM.RangeCOM

        ''' <summary>
        ''' macroName is required and args is an Object defaulting to Nothing, so a COM caller may
        ''' pass an array or a single value. The result comes back as Object.
        ''' </summary>
        Function RunVBA(macroName As String, Optional args As Object = Nothing, Optional anchorRange As Object = "excel") As Object

        Function SetValue(anchorRange As Object, value As Object) As Boolean

        Function GetFormula(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As String

        Function ClearContents(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As Boolean

        Function ClearFormats(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As Boolean

        Function ClearAll(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As Boolean

        Function CloseWorkbook(workbook As Object, Optional saveChanges As Boolean = False) As Boolean

        ''' <summary>
        ''' GetRowCount and GetColCount return Integer, so their results are bounded by
        ''' 2,147,483,647.
        ''' </summary>
        Function GetRowCount(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As Integer

        Function GetColCount(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As Integer

        Function GetRangeAreaCount(Optional anchorRange As Object = "excel") As Integer
        Function GetRangeAreas(Optional anchorRange As Object = "excel") As ListCOM.ListCOM

        Function GetRangePath(Optional anchorRange As Object = "excel") As String

        ''' <summary>
        ''' MergeCells, UnmergeCells and IsMerged share anchor, wb and sht, and all three return
        ''' Boolean.
        ''' </summary>
        Function MergeCells(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As Boolean

        Function UnmergeCells(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As Boolean

        Function IsMerged(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As Boolean

        ''' <summary>
        ''' mode is required and comes first, while anchorRange moves to fourth place after refill
        ''' and text. A positional caller must fill refill and text before it can pass a different
        ''' range.
        ''' </summary>
        Function SetRangeFormat(mode As String, Optional refill As Boolean = False, Optional text As String = "", Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As Boolean

        ''' <summary>
        ''' ConvertRangeFormat follows the same layout, with the text defaults "date" for dateMode
        ''' and "num_to_cn_upper" for customMode.
        ''' </summary>
        Function ConvertRangeFormat(mode As String, Optional dateMode As String = "date", Optional customMode As String = "num_to_cn_upper", Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As Boolean

        Function SetRefreshMode(mode As String, Optional anchorRange As Object = "excel") As Boolean

        ''' <summary>
        ''' The Rng members reverse the usual order, putting wb and sht first and anchorRange last.
        ''' startRow is Object here, and preserveOrder appears on RngData but not on RngDataArray.
        ''' </summary>
        Function RngData(Optional wb As String = "", Optional sht As String = "", Optional columns As Object = Nothing, Optional startRow As Object = 1, Optional includeHeader As Boolean = False, Optional anchorRange As Object = "excel", Optional preserveOrder As Boolean = True) As RangeCOM.RangeCOM

        Function RngDataArray(Optional wb As String = "", Optional sht As String = "", Optional columns As Object = Nothing, Optional startRow As Object = 1, Optional includeHeader As Boolean = False, Optional anchorRange As Object = "excel") As Object

        Function RngFirstRow(Optional wb As String = "", Optional sht As String = "", Optional anchorRange As Object = "excel") As RangeCOM.RangeCOM

        Function RngLastRow(Optional wb As String = "", Optional sht As String = "", Optional anchorRange As Object = "excel") As RangeCOM.RangeCOM

        Function RngFirstCol(Optional wb As String = "", Optional sht As String = "", Optional anchorRange As Object = "excel") As RangeCOM.RangeCOM

        Function RngLastCol(Optional wb As String = "", Optional sht As String = "", Optional anchorRange As Object = "excel") As RangeCOM.RangeCOM

        ''' <summary>
        ''' rowSpec is required and typed Object. RngCell likewise requires both rowSpec and colSpec
        ''' before the optional wb and sht.
        ''' </summary>
        Function RngRow(rowSpec As Object, Optional wb As String = "", Optional sht As String = "", Optional anchorRange As Object = "excel") As RangeCOM.RangeCOM

        ''' <summary>
        ''' RngCol alone among the Rng members gives wb and sht non-empty defaults, so a call that
        ''' omits them passes "自动化助手" and "合并导出数据" rather than empty text.
        ''' </summary>
        Function RngCol(Optional colSpec As Object = Nothing, Optional startRow As Object = 1, Optional includeHeader As Boolean = False, Optional wb As String = "自动化助手", Optional sht As String = "合并导出数据", Optional anchorRange As Object = "excel") As RangeCOM.RangeCOM

        Function RngCell(rowSpec As Object, colSpec As Object, Optional wb As String = "", Optional sht As String = "", Optional anchorRange As Object = "excel") As RangeCOM.RangeCOM

        ''' <summary>
        ''' vbaFunc defaults to the member's own name, "GetUserForm" here and "GetUserControl"
        ''' below, and wb sits before anchorRange.
        ''' </summary>
        Function GetUserForm(formName As String, Optional vbaFunc As String = "GetUserForm", Optional wb As String = "", Optional anchorRange As Object = "excel") As Object

        Function GetUserControl(formName As String, controlName As String, Optional vbaFunc As String = "GetUserControl", Optional wb As String = "", Optional anchorRange As Object = "excel") As Object

        ''' <summary>
        ''' CleanWorkbook names its workbook parameter workbookRef instead of wb, and both cleaning
        ''' flags default to True.
        ''' </summary>
        Function CleanWorkbook(Optional workbookRef As String = "", Optional cleanShapes As Boolean = True, Optional cleanStyles As Boolean = True, Optional anchorRange As Object = "excel") As Boolean

        ''' <summary>
        ''' ReadRowsBenchmark takes no anchorRange. A call that relies on its defaults passes mode
        ''' "segment", rowsPerRead 1, readCount 100, startRow 2 and returnArray False.
        ''' </summary>
        Function ReadRowsBenchmark(Optional wb As String = "",
                                  Optional sht As String = "",
                                  Optional mode As String = "segment",
                                  Optional rowsPerRead As Integer = 1,
                                  Optional readCount As Integer = 100,
                                  Optional startRow As Integer = 2,
                                  Optional columns As Object = Nothing,
                                  Optional returnArray As Boolean = False) As DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' AppContextSet requires an anchor and returns a String, while AppContextClear and
        ''' AppContextGet take no parameters at all.
        ''' </summary>
        Function AppContextSet(anchor As Object) As String

        Function AppContextClear() As Boolean

        Function AppContextGet() As DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' Every parameter is optional. wb defaults to "报关自动化助手", which differs from RngCol's
        ''' "自动化助手", and the three sheet names default to fixed text.
        ''' </summary>
        Function SortDeclarationSheets(
            Optional idList As Object = Nothing,
            Optional wb As String = "报关自动化助手",
            Optional shtHeader As String = "表头数据",
            Optional shtBody As String = "表体数据",
            Optional shtMerged As String = "合并导出数据",
            Optional anchorRange As Object = "excel",
            Optional keepAuxCol As Boolean = True,
            Optional extraColor As Object = Nothing,
            Optional toClipboard As Boolean = False,
            Optional mergeDup As Boolean = False
        ) As DictionaryCOM.DictionaryCOM


        ''' <summary>
        ''' keepDup is a String defaulting to "first" rather than a Boolean. The workbook and sheet
        ''' defaults match SortDeclarationSheets, and anchorRange follows them.
        ''' </summary>
        Function DeduplicateDeclarationSheets(
            Optional keepDup As String = "first",
            Optional verifyContent As Boolean = False,
            Optional forceDel As Boolean = False,
            Optional ignoreCols As Object = Nothing,
            Optional wb As String = "报关自动化助手",
            Optional shtHeader As String = "表头数据",
            Optional shtBody As String = "表体数据",
            Optional shtMerged As String = "合并导出数据",
            Optional anchorRange As Object = "excel",
            Optional extraColor As Object = Nothing,
            Optional toClipboard As Boolean = False
        ) As DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' mode defaults to "报关单" and onlyFindOpened to False, and the workbook comes back as
        ''' Object.
        ''' </summary>
        Function EnsureDeclarationWorkbook(
            Optional anchorRange As Object = "excel",
            Optional mode As String = "报关单",
            Optional onlyFindOpened As Boolean = False
        ) As Object

        ''' <summary>
        ''' data and startCell are required and both typed Object, and 填充序号 is an Object defaulting
        ''' to Nothing.
        ''' </summary>
        Function WriteDataToCell(data As Object, startCell As Object, Optional clearRange As Boolean = False, Optional transpose As Boolean = False, Optional 填充序号 As Object = Nothing) As Boolean

        ''' <summary>
        ''' Both parameters are required, and the result is a DictionaryCOM.
        ''' </summary>
        Function CheckMacroEnv(anchorRange As Object, wbName As String) As DictionaryCOM.DictionaryCOM

    End Interface

End Namespace
