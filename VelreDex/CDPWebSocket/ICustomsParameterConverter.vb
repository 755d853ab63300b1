' Defines the dual COM contract for converting parameter values. It has one entry point with many
' options, plus ConvertEx, batch, multi and full-list variants, mapping getters, a cache reset and
' a single-value test. Seven members accept an optional data argument that defaults to Nothing, so
' a caller can hand in its own source. Most options are Variants with string defaults such as "名称"
' and "自动", so a script can pass a label or omit the argument.
Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM
Namespace CDPWebSocket
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("F34E3BDC-4A73-4742-9B56-7549D87990BA")>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface ICustomsParameterConverter
        '数据源push到云
        Function PushCurrentDataToCloud() As String '参数本地解析查询的值时备份到云端数据库
        '=====提取all版======
        Function Convert(Optional args As Object = Nothing, Optional paramType As Object = Nothing,
                         Optional targetType As Object = "名称",
                         Optional sourceType As Object = "自动",
                         Optional returnOriginalIfNotFound As Boolean = False,
                         Optional replaceCommonNames As Boolean = True,
                         Optional caseSensitive As Boolean = False,
                         Optional notFoundMode As Integer = 0,
                         Optional data As Object = Nothing, Optional allowCodeFallback As Boolean = True) As Object
        ''' <summary>
        ''' Differs from Convert by taking numeric defaults for the parameter type, target mode and
        ''' source mode, and an Integer caseSense instead of a Boolean. Its notFoundMode default is
        ''' 1 rather than 0, and common-name replacement is off rather than on. It has no
        ''' allowCodeFallback switch.
        ''' </summary>
        Function ConvertEx(Optional args As Object = Nothing, Optional paramType As Object = 1,
                       Optional targetMode As Object = 1,
                       Optional sourceMode As Object = 0,
                       Optional notFoundMode As Integer = 1,
                       Optional replaceCommon As Boolean = False,
                       Optional caseSense As Integer = 2,
                       Optional data As Object = Nothing) As Object
        ''' <summary>
        ''' Returns a DictionaryCOM rather than a list, so a caller can look up a parameter type by
        ''' key.
        ''' </summary>
        Function ParamTypesList() As DictionaryCOM.DictionaryCOM
        ''' <summary>
        ''' Keeps Convert's parameters and defaults but drops allowCodeFallback, so that switch
        ''' cannot be set per call here.
        ''' </summary>
        Function ConvertBatch(Optional args As Object = Nothing, Optional paramType As Object = Nothing,
                        Optional targetType As Object = "名称",
                        Optional sourceType As Object = "自动",
                        Optional returnOriginalIfNotFound As Boolean = False,
                        Optional replaceCommonNames As Boolean = True,
                        Optional caseSensitive As Boolean = False,
                        Optional notFoundMode As Integer = 0,
                        Optional data As Object = Nothing) As Object
        ''' <summary>
        ''' Takes neither paramType nor notFoundMode, so the caller chooses neither here. Every
        ''' other option keeps Convert's defaults, for example a case-insensitive lookup with target
        ''' "名称" and source "自动".
        ''' </summary>
        Function ConvertMulti(Optional args As Object = Nothing,
                       Optional targetType As Object = "名称",
                       Optional sourceType As Object = "自动",
                       Optional returnOriginalIfNotFound As Boolean = False,
                       Optional replaceCommonNames As Boolean = True,
                       Optional caseSensitive As Boolean = False,
                       Optional data As Object = Nothing) As Object
        ''' <summary>
        ''' Called with no arguments, this uses "单位" as the parameter type and "代码" as the column.
        ''' </summary>
        Function GetFullList(Optional paramType As Object = "单位", Optional columnType As Object = "代码", Optional data As Object = Nothing) As Object
        '=====不常用get======
        Function GetTypeMappings(Optional data As Object = Nothing) As DictionaryCOM.DictionaryCOM
        ''' <summary>
        ''' Like GetTypeMappings, this can read from a caller-supplied data source instead of the
        ''' default.
        ''' </summary>
        Function GetColumnMappings(Optional data As Object = Nothing) As DictionaryCOM.DictionaryCOM
        Sub ClearCache()
        ''' <summary>
        ''' treatDelimitedAsMulti defaults to False, so callers must pass True explicitly to change
        ''' how delimited text is judged.
        ''' </summary>
        Function IsSingleValue(args As Object, Optional treatDelimitedAsMulti As Boolean = False) As Boolean
    End Interface
End Namespace
