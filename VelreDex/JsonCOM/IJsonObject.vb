' Provides the dual COM contract for a JSON object wrapper keyed by strings. Add, Remove,
' RemoveAll, DeleteValueByPath, FilterFields, SortFields and Clone return JsonObject, so calls can
' chain. AddRange and the SetValue* members return IJsonObject. The path members read and write
' nested values by string path, in parallel with those on IJsonArray.
Imports System.Runtime.InteropServices

Namespace JsonCOM
<ComVisible(True)>
<Guid("FD828776-22A6-4EF6-AEC6-D70E7F797A38")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IJsonObject
    ' 属性
    ReadOnly Property Count As Integer
    ReadOnly Property Keys As Object
    ReadOnly Property HasValues As Boolean

    ' 方法
    Function ContainsKey(ByVal key As String) As Boolean
    Function GetValue(ByVal key As String) As Object
    ''' <summary>
    ''' The value comes back through the ByRef argument, so VBA must pass a Variant variable. An
    ''' expression passed there would receive the value in a temporary, and the caller would lose
    ''' it.
    ''' </summary>
    Function TryGetValue(ByVal key As String, ByRef value As Object) As Boolean
    Function Add(ByVal key As String, ByVal value As Object) As JsonObject
    Function AddRange(Optional ByVal jsonString As String = "", Optional ByVal clearFirst As Boolean = False, Optional ByVal baseSelector As String = "form[id]") As IJsonObject
    Function Remove(ByVal key As String) As JsonObject
    Function RemoveAll() As JsonObject
    ''' <summary>
    ''' GetValueByPath and GetValueStringByPath return String. GetValueAny, GetValuePure and
    ''' GetValueTyped return Object for callers that need a non-text result.
    ''' </summary>
    Function GetValueByPath(ByVal path As String) As String
    Function GetValueStringByPath(ByVal path As String) As String
    Function DeleteValueByPath(ByVal paths As String) As JsonObject
    Function ExistsPath(ByVal path As String) As Boolean
    Function SelectValues(ByVal pathPattern As String) As VelreDex.ListCOM.ListCOM
    Function FilterFields(ByVal fieldList As String) As JsonObject
    Function SortFields(Optional ByVal ascending As Boolean = True, Optional ByVal stringComparison As Integer = 0) As JsonObject
    Function GetPaths() As Object
    Function Values() As Object

    ' 转换方法
    Function ToDictionaryCOM() As VelreDex.DictionaryCOM.DictionaryCOM
    Function ToJsonString(Optional ByVal formatted As Boolean = False) As String
    Function ToDictionary() As Object

    ' 便捷方法
    Sub Merge(ByVal otherJson As String, Optional ByVal overwrite As Boolean = True)
    Function Clone() As JsonObject

    ' 通用访问层
    Function GetValueAny(ByVal path As String) As Object
    Function GetValuePure(ByVal path As String, Optional ByVal fieldList As String = "", Optional ByVal distinct As Boolean = False) As Object
    Function GetValuesByPaths(ByVal paths As String) As VelreDex.ListCOM.ListCOM
    Function GetValueStringsByPaths(ByVal paths As String) As VelreDex.ListCOM.ListCOM
    Function GetValueAnysByPaths(ByVal paths As String) As Object
    Function GetValueTyped(ByVal path As String, ByVal typeName As String) As Object

    ' 通用修改
    Function SetValueByPath(ByVal path As String, ByVal value As String,
                            Optional ByVal createIfMissing As Boolean = True,
                            Optional ByVal forceString As Boolean = True,
                            Optional ByVal modifyMode As Integer = 0) As IJsonObject
    ''' <summary>
    ''' Unlike IJsonArray.SetValuesByPaths, this version has no filter or firstOnly parameters.
    ''' </summary>
    Function SetValuesByPaths(ByVal paths As String,
                              ByVal values As Object,
                              Optional ByVal createIfMissing As Boolean = True,
                              Optional ByVal forceString As Boolean = True,
                              Optional ByVal modifyMode As Integer = 0) As IJsonObject
    Function SetValuesToMatches(ByVal pathPattern As String,
                                ByVal values As Object,
                                Optional ByVal strictMatch As Boolean = False,
                                Optional ByVal modifyMode As Integer = 0) As IJsonObject

End Interface
End Namespace
