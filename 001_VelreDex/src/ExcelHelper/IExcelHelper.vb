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
        ''' Member order, names and signatures are fixed by this dual COM interface and its GUID.
        ''' Inserting, removing or reordering a member shifts the vtable slots that early-bound
        ''' clients were compiled against. Renaming a parameter breaks callers that pass it by name.
        ''' When a caller omits anchorRange, it passes the string "excel" rather than an Excel
        ''' object, so members receive either a real range or that literal string.
        ''' </summary>
        Function GetUsedRange(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional 已使用区域 As String = "", Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        Function GetLastCell(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional 最后一个单元格 As String = "", Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        ''' <summary>
        ''' columnRef is Object with default "A", so a letter or any other variant can be passed.
        ''' GetLastColCell takes rowIndex as Integer defaulting to 1 instead.
        ''' </summary>
        Function GetLastRowCell(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, <[Optional], DefaultParameterValue("A")> columnRef As Object, Optional 该列最后非空单元格 As String = "", Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        Function GetLastColCell(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional rowIndex As Integer = 1, Optional 该行最后非空单元格 As String = "", Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        Function GetLastRowCell_Down(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, <[Optional], DefaultParameterValue("A")> columnRef As Object, Optional 该列最后有效单元格下空单元格 As String = "", Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        Function GetLastColCell_Right(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional rowIndex As Integer = 1, Optional 该行最后有效单元格右空单元格 As String = "", Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        ''' <summary>
        ''' Here the extra string parameter comes last, after wb and sht. In GetUsedRange and the
        ''' GetLast* members it comes before them, so positional callers must follow each signature
        ''' separately. startRow is Integer here but Object in RngData, RngDataArray and RngCol.
        ''' </summary>
        Function GetDataRange(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, <[Optional], DefaultParameterValue(1)> startRow As Integer, <[Optional], DefaultParameterValue(1)> startCol As Object, Optional wb As String = "", Optional sht As String = "", Optional 实际数据区域 As String = "") As RangeCOM.RangeCOM

        Function GetData(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, <[Optional], DefaultParameterValue(1)> startRow As Integer, <[Optional], DefaultParameterValue(1)> startCol As Object, Optional wb As String = "", Optional sht As String = "", Optional 实际数据区域 As String = "", Optional columns As Object = Nothing) As Object

        Function GetColumnRange(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, <[Optional], DefaultParameterValue(1)> columnRef As Object, Optional 返回整列 As Boolean = False, Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        Function GetRowRange(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, <[Optional], DefaultParameterValue(1)> rowIndex As Object, Optional 返回整行 As Boolean = False, Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        Function SpecialCells(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional type As Integer = 2, Optional value As Integer = 0, Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        Function GetApplication(<[Optional], DefaultParameterValue("excel")> anchorRange As Object) As Object

        Function GetWorkbooks(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "") As Object

        ''' <summary>
        ''' This member, GetWorksheetNames, GetCell and GetCellByAddress name the sheet parameter
        ''' sh, not sht. Named-argument callers must use the spelling each signature declares.
        ''' </summary>
        Function GetWorksheets(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sh As String = "") As Object

        Function GetWorkbookNames(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "") As ListCOM.ListCOM

        Function GetWorksheetNames(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sh As String = "") As ListCOM.ListCOM

        Function GetWorkSheet(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sht As String = "", Optional cellRule As String = "") As Object

        Function GetWorkSheetName(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sht As String = "", Optional cellRule As String = "") As String

        Function GetWorkbook(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sht As String = "", Optional cellRule As String = "") As Object

        Function GetWorkbookName(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sht As String = "", Optional cellRule As String = "") As String

        Function EntireColumn(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional 有效数据区域 As Boolean = True, Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        Function EntireRow(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional 有效数据区域 As Boolean = True, Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM

        ''' <summary>
        ''' The sheet parameter is sh here. Defaults are row 1 and column "A".
        ''' </summary>
        Function GetCell(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, <[Optional], DefaultParameterValue(1)> row As Integer, <[Optional], DefaultParameterValue("A")> columnRef As Object, Optional 返回单元格 As String = "", Optional wb As String = "", Optional sh As String = "") As RangeCOM.RangeCOM

        Function GetCellByAddress(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional address As String = "", Optional wb As String = "", Optional sh As String = "") As RangeCOM.RangeCOM

        Function GetSelection(<[Optional], DefaultParameterValue("excel")> anchorRange As Object) As RangeCOM.RangeCOM

        Function GetSelection2DArray(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional columns As Object = Nothing) As Object

        Function GetSelectionListCOM(<[Optional], DefaultParameterValue("excel")> anchorRange As Object) As ListCOM.ListCOM

        Function GetSelectionAreaCount(<[Optional], DefaultParameterValue("excel")> anchorRange As Object) As Integer
        Function GetSelectionAreas(<[Optional], DefaultParameterValue("excel")> anchorRange As Object) As ListCOM.ListCOM

        Function Offset(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional rowOffset As Integer = 0, Optional columnOffset As Integer = 0) As RangeCOM.RangeCOM

        Function Resize(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional rowSize As Integer = 0, Optional columnSize As Integer = 0) As RangeCOM.RangeCOM

        Function GetBoundsInfo(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional 表格综合信息及对象 As String = "", Optional wb As String = "", Optional sht As String = "") As DictionaryCOM.DictionaryCOM

        Function ColumnLetterToIndex(letter As String) As Integer

        Function ColumnIndexToLetter(colIndex As Integer) As String

        ''' <summary>
        ''' GetValue and SetValue require anchorRange; unlike most members, they have no "excel"
        ''' default.
        ''' </summary>
        Function GetValue(anchorRange As Object, Optional columns As Object = Nothing) As Object

        Function GetAddress(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional rowAbsolute As Boolean = True, Optional columnAbsolute As Boolean = True, Optional wb As String = "", Optional sht As String = "") As String

        Function CreateWorkbook(<[Optional], DefaultParameterValue("excel")> anchorRange As Object) As Object

        Function SaveWorkbook(workbook As Object, Optional filePath As String = "", Optional fileFormat As Object = Nothing) As Boolean

        Function GetWorkbookPath(workbook As Object) As String

        ''' <summary>
        ''' filePath is required and comes before anchorRange, the reverse of most members, so
        ''' positional callers put the path first.
        ''' </summary>
        Function OpenWorkbook(filePath As String, <[Optional], DefaultParameterValue("excel")> anchorRange As Object) As Object

        Function OpenWorkbookByName(keyword As String, <[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional searchDir As String = "") As Object

        Function WrapRange(rangeObj As Object) As RangeCOM.RangeCOM

        ''' <summary>
        ''' macroName is required. args defaults to Nothing, and anchorRange comes last.
        ''' </summary>
        Function RunVBA(macroName As String, <[Optional], DefaultParameterValue(Nothing)> args As Object, <[Optional], DefaultParameterValue("excel")> anchorRange As Object) As Object

        Function SetValue(anchorRange As Object, value As Object) As Boolean

        Function GetFormula(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sht As String = "") As String

        Function ClearContents(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sht As String = "") As Boolean

        Function ClearFormats(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sht As String = "") As Boolean

        Function ClearAll(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sht As String = "") As Boolean

        Function CloseWorkbook(workbook As Object, Optional saveChanges As Boolean = False) As Boolean

        Function GetRowCount(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sht As String = "") As Integer

        Function GetColCount(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sht As String = "") As Integer

        Function GetRangeAreaCount(<[Optional], DefaultParameterValue("excel")> anchorRange As Object) As Integer
        Function GetRangeAreas(<[Optional], DefaultParameterValue("excel")> anchorRange As Object) As ListCOM.ListCOM

        Function GetRangePath(<[Optional], DefaultParameterValue("excel")> anchorRange As Object) As String

        Function MergeCells(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sht As String = "") As Boolean

        Function UnmergeCells(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sht As String = "") As Boolean

        Function IsMerged(<[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sht As String = "") As Boolean

        ''' <summary>
        ''' mode is required and first. anchorRange follows the optional format arguments, so
        ''' positional callers must fill those before reaching it.
        ''' </summary>
        Function SetRangeFormat(mode As String, <[Optional], DefaultParameterValue(False)> refill As Boolean, <[Optional], DefaultParameterValue("")> text As String, <[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sht As String = "") As Boolean

        Function ConvertRangeFormat(mode As String, <[Optional], DefaultParameterValue("date")> dateMode As String, <[Optional], DefaultParameterValue("num_to_cn_upper")> customMode As String, <[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional wb As String = "", Optional sht As String = "") As Boolean

        Function SetRefreshMode(mode As String, <[Optional], DefaultParameterValue("excel")> anchorRange As Object) As Boolean

        ''' <summary>
        ''' In the Rng* members, wb and sht come first and default to "", with anchorRange after
        ''' them. preserveOrder (default True) exists only on RngData, not on RngDataArray.
        ''' </summary>
        Function RngData(<[Optional], DefaultParameterValue("")> wb As String, <[Optional], DefaultParameterValue("")> sht As String, <[Optional], DefaultParameterValue(Nothing)> columns As Object, <[Optional], DefaultParameterValue(1)> startRow As Object, <[Optional], DefaultParameterValue(False)> includeHeader As Boolean, <[Optional], DefaultParameterValue("excel")> anchorRange As Object, Optional preserveOrder As Boolean = True) As RangeCOM.RangeCOM

        Function RngDataArray(<[Optional], DefaultParameterValue("")> wb As String, <[Optional], DefaultParameterValue("")> sht As String, <[Optional], DefaultParameterValue(Nothing)> columns As Object, <[Optional], DefaultParameterValue(1)> startRow As Object, <[Optional], DefaultParameterValue(False)> includeHeader As Boolean, <[Optional], DefaultParameterValue("excel")> anchorRange As Object) As Object

        Function RngFirstRow(<[Optional], DefaultParameterValue("")> wb As String, <[Optional], DefaultParameterValue("")> sht As String, <[Optional], DefaultParameterValue("excel")> anchorRange As Object) As RangeCOM.RangeCOM

        Function RngLastRow(<[Optional], DefaultParameterValue("")> wb As String, <[Optional], DefaultParameterValue("")> sht As String, <[Optional], DefaultParameterValue("excel")> anchorRange As Object) As RangeCOM.RangeCOM

        Function RngFirstCol(<[Optional], DefaultParameterValue("")> wb As String, <[Optional], DefaultParameterValue("")> sht As String, <[Optional], DefaultParameterValue("excel")> anchorRange As Object) As RangeCOM.RangeCOM

        Function RngLastCol(<[Optional], DefaultParameterValue("")> wb As String, <[Optional], DefaultParameterValue("")> sht As String, <[Optional], DefaultParameterValue("excel")> anchorRange As Object) As RangeCOM.RangeCOM

        ''' <summary>
        ''' rowSpec is required and typed Object; RngCell also requires colSpec.
        ''' </summary>
        Function RngRow(rowSpec As Object, <[Optional], DefaultParameterValue("")> wb As String, <[Optional], DefaultParameterValue("")> sht As String, <[Optional], DefaultParameterValue("excel")> anchorRange As Object) As RangeCOM.RangeCOM

        ''' <summary>
        ''' Unlike the other Rng* members, omitting wb and sht here passes "自动化助手" and "合并导出数据"
        ''' instead of "". The call therefore targets those names rather than the empty default.
        ''' </summary>
        Function RngCol(<[Optional], DefaultParameterValue(Nothing)> colSpec As Object, <[Optional], DefaultParameterValue(1)> startRow As Object, <[Optional], DefaultParameterValue(False)> includeHeader As Boolean, <[Optional], DefaultParameterValue("自动化助手")> wb As String, <[Optional], DefaultParameterValue("合并导出数据")> sht As String, <[Optional], DefaultParameterValue("excel")> anchorRange As Object) As RangeCOM.RangeCOM

        Function RngCell(rowSpec As Object, colSpec As Object, <[Optional], DefaultParameterValue("")> wb As String, <[Optional], DefaultParameterValue("")> sht As String, <[Optional], DefaultParameterValue("excel")> anchorRange As Object) As RangeCOM.RangeCOM

        ''' <summary>
        ''' vbaFunc defaults to the member's own name, "GetUserForm"; GetUserControl likewise
        ''' defaults to "GetUserControl".
        ''' </summary>
        Function GetUserForm(formName As String, <[Optional], DefaultParameterValue("GetUserForm")> vbaFunc As String, <[Optional], DefaultParameterValue("")> wb As String, <[Optional], DefaultParameterValue("excel")> anchorRange As Object) As Object

        Function GetUserControl(formName As String, controlName As String, <[Optional], DefaultParameterValue("GetUserControl")> vbaFunc As String, <[Optional], DefaultParameterValue("")> wb As String, <[Optional], DefaultParameterValue("excel")> anchorRange As Object) As Object

        Function CleanWorkbook(<[Optional], DefaultParameterValue("")> workbookRef As String, <[Optional], DefaultParameterValue(True)> cleanShapes As Boolean, <[Optional], DefaultParameterValue(True)> cleanStyles As Boolean, <[Optional], DefaultParameterValue("excel")> anchorRange As Object) As Boolean

        ''' <summary>
        ''' startRow defaults to 2, not 1 as in the other row parameters. The other defaults are
        ''' mode "segment", rowsPerRead 1 and readCount 100.
        ''' </summary>
        Function ReadRowsBenchmark(Optional wb As String = "",
                                  Optional sht As String = "",
                                  Optional mode As String = "segment",
                                  Optional rowsPerRead As Integer = 1,
                                  Optional readCount As Integer = 100,
                                  Optional startRow As Integer = 2,
                                  Optional columns As Object = Nothing,
                                  Optional returnArray As Boolean = False) As DictionaryCOM.DictionaryCOM

        Function AppContextSet(anchor As Object) As String

        Function AppContextClear() As Boolean

        Function AppContextGet() As DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' Omitted sheet arguments pass the three names shown, and wb passes "报关自动化助手", which
        ''' differs from RngCol's "自动化助手". anchorRange comes after all four names, so positional
        ''' callers must supply wb and every sheet name to reach it. keepAuxCol defaults to True;
        ''' toClipboard and mergeDup default to False.
        ''' </summary>
        Function SortDeclarationSheets(
            <[Optional], DefaultParameterValue(Nothing)> idList As Object,
            <[Optional], DefaultParameterValue("报关自动化助手")> wb As String,
            <[Optional], DefaultParameterValue("表头数据")> shtHeader As String,
            <[Optional], DefaultParameterValue("表体数据")> shtBody As String,
            <[Optional], DefaultParameterValue("合并导出数据")> shtMerged As String,
            <[Optional], DefaultParameterValue("excel")> anchorRange As Object,
            Optional keepAuxCol As Boolean = True,
            Optional extraColor As Object = Nothing,
            Optional toClipboard As Boolean = False,
            Optional mergeDup As Boolean = False
        ) As DictionaryCOM.DictionaryCOM


        ''' <summary>
        ''' keepDup is a string defaulting to "first". The workbook and sheet defaults match
        ''' SortDeclarationSheets, and anchorRange again follows all four names.
        ''' </summary>
        Function DeduplicateDeclarationSheets(
            <[Optional], DefaultParameterValue("first")> keepDup As String,
            <[Optional], DefaultParameterValue(False)> verifyContent As Boolean,
            <[Optional], DefaultParameterValue(False)> forceDel As Boolean,
            <[Optional], DefaultParameterValue(Nothing)> ignoreCols As Object,
            <[Optional], DefaultParameterValue("报关自动化助手")> wb As String,
            <[Optional], DefaultParameterValue("表头数据")> shtHeader As String,
            <[Optional], DefaultParameterValue("表体数据")> shtBody As String,
            <[Optional], DefaultParameterValue("合并导出数据")> shtMerged As String,
            <[Optional], DefaultParameterValue("excel")> anchorRange As Object,
            Optional extraColor As Object = Nothing,
            Optional toClipboard As Boolean = False
        ) As DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' mode defaults to "报关单" and onlyFindOpened to False.
        ''' </summary>
        Function EnsureDeclarationWorkbook(
            <[Optional], DefaultParameterValue("excel")> anchorRange As Object,
            Optional mode As String = "报关单",
            Optional onlyFindOpened As Boolean = False
        ) As Object

        ''' <summary>
        ''' data and startCell are required. clearRange and transpose default to False.
        ''' </summary>
        Function WriteDataToCell(data As Object, startCell As Object, Optional clearRange As Boolean = False, Optional transpose As Boolean = False, Optional 填充序号 As Object = Nothing) As Boolean

        ''' <summary>
        ''' Both arguments are required; anchorRange has no default here.
        ''' </summary>
        Function CheckMacroEnv(anchorRange As Object, wbName As String) As DictionaryCOM.DictionaryCOM

    End Interface

End Namespace
