' Provides the dual COM contract for a JSON array wrapper used from VBA. Add, Insert, RemoveAt,
' Remove, Clear, Where, OrderBy, Filter, CopyItems and the field-adding members return JsonArray,
' so calls can chain in one expression. AddRange and the path-based setters return IJsonArray
' instead. Query members find items by a field path, read members pull values by path strings, and
' conversion members export the items as a collection, an array, a ListCOM or a DataFrameCOM.
Imports System.Runtime.InteropServices

Namespace JsonCOM
<ComVisible(True)>
<Guid("B6174CC0-8D8F-4AE8-867A-B993D0F72AC4")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IJsonArray
    ' 属性
    ReadOnly Property Count As Integer
    ReadOnly Property IsReadOnly As Boolean

    ' 方法
    Function Add(ByVal value As Object) As JsonArray
    ''' <summary>
    ''' Every parameter is optional. The default baseSelector "table[id][style]" differs from
    ''' IJsonObject.AddRange, whose default is "form[id]".
    ''' </summary>
    Function AddRange(Optional ByVal jsonString As String = "", Optional ByVal clearFirst As Boolean = False, Optional ByVal baseSelector As String = "table[id][style]") As IJsonArray
    Function Insert(ByVal index As Integer, ByVal value As Object) As JsonArray
    Function RemoveAt(ByVal index As Integer) As JsonArray
    Function Remove(ByVal value As Object) As JsonArray
    Function Clear() As JsonArray
    Function GetValue(ByVal index As Integer) As Object
    Function IndexOf(ByVal value As Object) As Integer
    Function Contains(ByVal value As Object) As Boolean

    ' 查找方法
    Function FindByField(ByVal fieldPath As String, ByVal searchText As String, Optional ByVal ignoreCase As Boolean = True, Optional ByVal exactMatch As Boolean = False) As Object
    Function FindIndexByField(ByVal fieldPath As String, ByVal searchText As String, Optional ByVal ignoreCase As Boolean = True, Optional ByVal exactMatch As Boolean = False) As Integer
    Function FindByFieldPattern(ByVal fieldPath As String, ByVal pattern As String, Optional ByVal ignoreCase As Boolean = True) As Object
    ''' <summary>
    ''' Lookup is declared As Object, so a VBA caller should hold its result in a Variant. matchType
    ''' defaults to 0 and stringComparison to 1, the same defaults SetLookup uses.
    ''' </summary>
    Function Lookup(ByVal searchField As String, ByVal searchValue As Object, Optional ByVal returnField As String = "", Optional ByVal matchType As Integer = 0, Optional ByVal returnAll As Boolean = False, Optional ByVal stringComparison As Integer = 1) As Object
    ''' <summary>
    ''' SetLookup's firstOnly defaults to False, whereas SetValuesByPaths defaults firstOnly to
    ''' True. Pass firstOnly explicitly when the two setters must behave alike on several matches.
    ''' </summary>
    Function SetLookup(ByVal searchField As String, ByVal searchValue As Object, ByVal targetField As String, ByVal setValue As Object, Optional ByVal matchType As Integer = 0, Optional ByVal firstOnly As Boolean = False, Optional ByVal stringComparison As Integer = 1, Optional ByVal createIfMissing As Boolean = True) As JsonArray

    ' 转换方法
    Function ToJsonString(Optional ByVal formatted As Boolean = False) As String
    Function ToCollection() As Object
    Function ToArray() As Object
    ''' <summary>
    ''' To2DArray defaults baseIndex to 1 and includeHeader to True. fields is an optional Object,
    ''' so a VBA caller may omit it or pass any Variant.
    ''' </summary>
    Function To2DArray(Optional ByVal fields As Object = Nothing, Optional ByVal baseIndex As Integer = 1, Optional ByVal includeHeader As Boolean = True) As Object

    ' 其他方法
    Function Where(ByVal jsonPathPredicate As String) As JsonArray
    Function SelectToken(ByVal path As String) As Object
    Function OrderBy(ByVal keySelector As String, Optional ByVal ascending As Boolean = True) As JsonArray
    Sub Merge(ByVal otherJson As String)
    Function Clone() As JsonArray
    Function GetValues(ByVal pathPattern As String) As VelreDex.ListCOM.ListCOM
    ''' <summary>
    ''' The fifth, long-named String parameter is optional, and filterType is the Integer in third
    ''' position. stringComparison defaults to 0 here but to 1 in Lookup and SetLookup.
    ''' </summary>
    Function Filter(ByVal filterPath As String, ByVal filterValue As String, Optional ByVal filterType As Integer = 0, Optional ByVal stringComparison As Integer = 0, Optional ByVal filterType_0等于1不等于2包含3不包含4大于5小于6大于等于7小于等于8开头匹配9结尾匹配10正则匹配 As String = "") As JsonArray
    Function FilterAdvanced(ByVal jsonPathQuery As String) As JsonArray

    ' 二维数组/列操作方法
    Function AddFieldToItems(ByVal fieldName As String, ByVal values As Object, Optional ByVal overwrite As Boolean = False) As JsonArray
    Function AddFieldsToItems(ByVal fields As Object, Optional ByVal overwrite As Boolean = False) As JsonArray
    Function CopyItems(ByVal sourceIndex As Object, ByVal targetIndex As Object) As JsonArray

    ' ListCOM 集成方法
    Function ToListCOM() As VelreDex.ListCOM.ListCOM
    Function ToDataframeCOM(Optional ByVal hasHeader As Boolean = False) As VelreDex.DataFrameCOM.DataFrameCOM
    Function ExtractFields(ByVal fields As String, Optional ByVal extractMode As Integer = 0, Optional ByVal valueSeparator As String = ",") As VelreDex.ListCOM.ListCOM

    ' 通用访问层
    Function GetValueAny(ByVal path As String) As Object
    Function GetValuePure(ByVal path As String, Optional ByVal fieldList As String = "", Optional ByVal distinct As Boolean = False) As Object
    Function GetValuesByPaths(ByVal paths As String) As VelreDex.ListCOM.ListCOM
    Function GetValueStringsByPaths(ByVal paths As String) As VelreDex.ListCOM.ListCOM
    Function GetValueAnysByPaths(ByVal paths As String) As Object
    Function GetValueTyped(ByVal path As String, ByVal typeName As String) As Object

    ' 通用修改
    Function SetValuesByPaths(ByVal paths As String,
                              ByVal values As Object,
                              Optional ByVal createIfMissing As Boolean = True,
                              Optional ByVal forceString As Boolean = True,
                              Optional ByVal modifyMode As Integer = 0,
                              Optional ByVal filterField As String = "",
                              Optional ByVal filterMode As Integer = 1,
                              Optional ByVal filterValue As String = "",
                              Optional ByVal firstOnly As Boolean = True) As IJsonArray
    ''' <summary>
    ''' SetValuesToMatches and SetValueByPath return IJsonArray rather than the concrete JsonArray,
    ''' so a chain continuing from them sees only this interface's members.
    ''' </summary>
    Function SetValuesToMatches(ByVal pathPattern As String,
                                ByVal values As Object,
                                Optional ByVal strictMatch As Boolean = False,
                                Optional ByVal modifyMode As Integer = 0) As IJsonArray
    ''' <summary>
    ''' value is typed String here, unlike the Object values argument of SetValuesByPaths, and
    ''' forceString defaults to True.
    ''' </summary>
    Function SetValueByPath(ByVal path As String,
                            ByVal value As String,
                            Optional ByVal createIfMissing As Boolean = True,
                            Optional ByVal forceString As Boolean = True,
                            Optional ByVal modifyMode As Integer = 0) As IJsonArray
    Function DeleteValueByPath(ByVal paths As String) As IJsonArray
    Function ExistsPath(ByVal path As String) As Boolean
    Function AddSequenceField(Optional ByVal fieldName As String = "seq",
                              Optional ByVal startValue As Integer = 1,
                              Optional ByVal step2 As Integer = 1,
                              Optional ByVal overwrite As Boolean = False,
                              Optional ByVal forceString As Boolean = True) As JsonArray

End Interface
End Namespace
