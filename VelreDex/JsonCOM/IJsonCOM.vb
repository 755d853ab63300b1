' Serves as the dual COM entry point of the JSON library, whose members take one of two shapes.
' Factories and parsers return IJsonObject, IJsonArray, ListCOM, DictionaryCOM or DataFrameCOM
' objects for further calls. Helpers take JSON text and return JSON text, so a VBA caller can stay
' entirely in strings. Several operations exist in both shapes, for instance FilterJsonArray
' beside FilterJsonArrayAsObject, and SortJsonArray beside SortJsonArrayAsObject. SetCache,
' GetCache, GetCacheTag, ClearCache and HasCache are the only members keyed by a slot name.
Imports System.Runtime.InteropServices

Namespace JsonCOM
<ComVisible(True)>
<Guid("54739AD7-9F0F-4A2A-B29E-E83C44D9B909")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IJsonCOM
    ''' <summary>
    ''' CreateObject and ParseObject return the IJsonObject interface, whereas GetJsonObject further
    ''' down returns the concrete JsonObject.
    ''' </summary>
    Function CreateObject() As IJsonObject
    Function ParseObject(ByVal jsonString As String) As IJsonObject
    Function CreateArray() As IJsonArray
    Function ParseArray(ByVal jsonString As String) As IJsonArray
    Function FromVbaObject(ByVal vbaObject As Object) As Object
    ''' <summary>
    ''' obj is typed Object, so any Variant can be passed. prettyPrint defaults to False, and the
    ''' third, long-named String parameter is optional.
    ''' </summary>
    Function SerializeObject(ByVal obj As Object, Optional ByVal prettyPrint As Boolean = False, Optional ByVal 可传入vba及COM字典_集合套字典_json字符串 As String = "") As String
    Function GetJsonType(ByVal json As String) As String
    Function IsJsonString(ByVal obj As Object) As Boolean
    Function DeserializeObject(ByVal json As String, ByVal typeName As String) As Object
    ''' <summary>
    ''' ParseJson returns Object, so hold its result in a Variant. Its two separator parameters
    ''' default to vbTab and vbCrLf, the same pair JsonToString uses for colDelimiter and
    ''' rowDelimiter.
    ''' </summary>
    Function ParseJson(ByVal json As String, Optional ByVal fieldList As String = "", Optional ByVal No As Integer = 0, Optional ByVal bl As Boolean = False, Optional ByVal 行内分隔符 As String = vbTab, Optional ByVal 行间分隔符 As String = vbCrLf, Optional ByVal No_0对象_1返一维11keys一维_2返二维21keys二维_3返一维嵌套列一维_4返COM对象_5返JsonObject_6返JsonArray As String = "") As Object
    Function Version() As String
    Function ToCompactJson(ByVal json As String, Optional ByVal 转为紧凑格式 As String = "") As String
    Function ToPrettyJson(ByVal json As String, Optional ByVal 转为带缩进和换行格式 As String = "") As String
    Function JsonToDictionary(ByVal json As String) As Object
    Function DictionaryToJson(ByVal dict As Object) As String
    Function JsonToCollection(ByVal json As String) As Object
    Function CollectionToJson(ByVal col As Object) As String
    Function FilterJsonFields(ByVal json As String, ByVal fieldList As String, Optional ByVal prettyPrint As Boolean = False) As String
    Function JsonToDicListCOM(ByVal json As String, Optional ByVal fieldList As String = "") As Object
    ''' <summary>
    ''' JsonToDictionaryCOM and JsonToListCOM return the IDictionaryCOM and IListCOM interfaces,
    ''' while JsonToDicListCOM and JsonToArrayCOM return plain Object.
    ''' </summary>
    Function JsonToDictionaryCOM(ByVal json As String, Optional ByVal fieldList As String = "") As VelreDex.DictionaryCOM.IDictionaryCOM
    Function JsonToListCOM(ByVal json As String) As VelreDex.ListCOM.IListCOM
    Function PlaceHolderFields(ByVal fieldList As String, Optional ByVal PlaceHolder As Boolean = True) As String()
    Function ToDataframeCOM(ByVal json As String, Optional ByVal hasHeader As Boolean = False) As VelreDex.DataFrameCOM.IDataFrameCOM
    Function ToDataframeFromDictList(ByVal json As String) As VelreDex.DataFrameCOM.IDataFrameCOM
    Function Keys(ByVal json As String, Optional ByVal fieldList As String = "") As VelreDex.ListCOM.IListCOM
    Function Values(ByVal json As String, Optional ByVal fieldList As String = "") As Object
    Function JsonToString(ByVal json As String, Optional ByVal fieldList As String = "", Optional ByVal rowDelimiter As String = vbCrLf, Optional ByVal colDelimiter As String = vbTab) As String
    Function JsonToArrayCOM(ByVal json As String, Optional ByVal fieldList As String = "") As Object
    ''' <summary>
    ''' MergeJson takes exactly two JSON strings. MergeJsonAll receives its inputs as one Object,
    ''' and its mode defaults to "toArray".
    ''' </summary>
    Function MergeJson(ByVal json1 As String, ByVal json2 As String, Optional ByVal 同名属性json2覆盖json1 As String = "") As String
    Function MergeJsonAll(ByVal jsonItems As Object, Optional ByVal mode As String = "toArray") As String
    Function CloneJson(ByVal json As String) As String
    ''' <summary>
    ''' path defaults to "$", the JSONPath root, so omitting it addresses the whole document. Both
    ''' GetJsonObject and GetJsonArray return concrete classes, unlike JsonToJsonObject and
    ''' JsonToJsonArray.
    ''' </summary>
    Function GetJsonObject(ByVal json As String, Optional ByVal path As String = "$") As JsonObject
    Function GetJsonArray(ByVal json As String, Optional ByVal path As String = "$") As JsonArray
    ''' <summary>
    ''' This takes the same criteria as FilterJsonArray but returns an IJsonArray, so the result can
    ''' feed further IJsonArray calls.
    ''' </summary>
    Function FilterJsonArrayAsObject(ByVal json As String, ByVal filterPath As String, ByVal filterValue As String, Optional ByVal filterType As Integer = 0, Optional ByVal stringComparison As Integer = 0, Optional ByVal filterType_0等于1不等于2包含3不包含4大于5小于6大于等于7小于等于8开头匹配9结尾匹配10正则匹配 As String = "") As IJsonArray
    Function FindInJsonArray(ByVal json As String, ByVal fieldPath As String, ByVal searchText As String, Optional ByVal ignoreCase As Boolean = True, Optional ByVal exactMatch As Boolean = False) As IJsonObject
    Function FindIndexInJsonArray(ByVal json As String, ByVal fieldPath As String, ByVal searchText As String, Optional ByVal ignoreCase As Boolean = True, Optional ByVal exactMatch As Boolean = False) As Integer
    Function FindInJsonArrayByPattern(ByVal json As String, ByVal fieldPath As String, ByVal pattern As String, Optional ByVal ignoreCase As Boolean = True) As IJsonObject
    Function Lookup(ByVal json As String, ByVal searchField As String, ByVal searchValue As Object, Optional ByVal returnField As String = "", Optional ByVal matchType As Integer = 0, Optional ByVal returnAll As Boolean = False, Optional ByVal stringComparison As Integer = 1) As Object
    ''' <summary>
    ''' json is passed ByVal as an immutable String, so SetLookup cannot change the caller's
    ''' variable. The result exists only in the returned String, which the caller must assign back.
    ''' The same holds for every String-returning modifier here, such as Set_, AddArrayItem and
    ''' DeleteJsonValue.
    ''' </summary>
    Function SetLookup(ByVal json As String, ByVal searchField As String, ByVal searchValue As Object, ByVal targetField As String, ByVal setValue As Object, Optional ByVal matchType As Integer = 0, Optional ByVal firstOnly As Boolean = False, Optional ByVal stringComparison As Integer = 1, Optional ByVal createIfMissing As Boolean = True) As String
    Function SortJsonArrayAsObject(ByVal json As String, ByVal sortByPath As String, Optional ByVal ascending As Boolean = True, Optional ByVal stringComparison As Integer = 0) As IJsonArray
    Function JsonToJsonObject(ByVal json As String) As IJsonObject
    Function JsonToJsonArray(ByVal json As String) As IJsonArray
    Function CopyArrayItems(ByVal json As String, ByVal arrayPath As String, ByVal sourceIndex As Object, ByVal targetIndex As Object) As String
    Function GetArrayItem(ByVal json As String, ByVal index As Integer) As String
    Function ArrayLength(ByVal json As String, Optional ByVal path As String = "", Optional ByVal distinct As Boolean = False, Optional ByVal distinctBy As String = "") As Integer
    Function AddArrayItem(ByVal json As String, ByVal value As String) As String
    Function AddFieldToArrayItems(ByVal json As String, ByVal arrayPath As String, ByVal fieldName As String, ByVal values As Object, Optional ByVal overwrite As Boolean = False) As String
    Function AddFieldsToArrayItems(ByVal json As String, ByVal arrayPath As String, ByVal fields As Object, Optional ByVal overwrite As Boolean = False) As String
    Function RemoveArrayItem(ByVal json As String, ByVal index As Integer) As String
    ''' <summary>
    ''' startIndex defaults to 0, endIndex to -1 and step_ to 1. The trailing underscore keeps the
    ''' name clear of the reserved word Step.
    ''' </summary>
    Function Slice(ByVal json As String, Optional ByVal startIndex As Integer = 0, Optional ByVal endIndex As Integer = -1, Optional ByVal step_ As Integer = 1) As String
    Function GetPaths(ByVal json As String) As Object
    Function JsonFromFile(ByVal path As String) As String
    ''' <summary>
    ''' JsonToFile is a Sub, so a failed write can only reach VBA as a raised error, never as a
    ''' return value.
    ''' </summary>
    Sub JsonToFile(ByVal json As String, ByVal path As String)
    Function ToBase64(ByVal json As String) As String
    Function FromBase64(ByVal b64 As String) As String
    ''' <summary>
    ''' Get_ and Set_ carry a trailing underscore because Get and Set are reserved words in Visual
    ''' Basic. Get_ returns String like GetJsonValue, while GetJsonValueAny returns Object.
    ''' </summary>
    Function Get_(ByVal json As String, ByVal path As String) As String
    Function GetJsonValue(ByVal json As String, ByVal path As String) As String
    Function GetJsonValueString(ByVal json As String, ByVal path As String) As String
    ''' <summary>
    ''' GetJsonValuePure returns a ListCOM, but the GetValuePure members of IJsonArray and
    ''' IJsonObject return Object. Code moved between them must adjust its receiving variable.
    ''' </summary>
    Function GetJsonValuePure(ByVal json As String, ByVal path As String, Optional ByVal fieldList As String = "", Optional ByVal distinct As Boolean = False) As VelreDex.ListCOM.ListCOM
    Function GetJsonValues(ByVal json As String, ByVal paths As String) As VelreDex.ListCOM.ListCOM
    Function GetJsonValueStrings(ByVal json As String, ByVal paths As String) As VelreDex.ListCOM.ListCOM
    Function GetJsonValueTyped(ByVal json As String, ByVal path As String, ByVal typeName As String) As Object
    Function Set_(ByVal json As String, ByVal path As String, ByVal value As String, Optional ByVal createIfMissing As Boolean = True, Optional ByVal forceString As Boolean = True, Optional ByVal modifyMode As Integer = 0) As String
    Function SetJsonValue(ByVal json As String, ByVal path As String, ByVal value As String, Optional ByVal createIfMissing As Boolean = True, Optional ByVal forceString As Boolean = True, Optional ByVal modifyMode As Integer = 0) As String
    ''' <summary>
    ''' SetJsonValues takes values as Object, so a VBA array can be passed. createIfMissing and
    ''' forceString default to True and modifyMode to 0, matching Set_ and SetJsonValue.
    ''' </summary>
    Function SetJsonValues(ByVal json As String, ByVal paths As String, ByVal values As Object, Optional ByVal createIfMissing As Boolean = True, Optional ByVal forceString As Boolean = True, Optional ByVal modifyMode As Integer = 0) As String
    Function SetJsonValuesToMatches(ByVal json As String, ByVal pathPattern As String, ByVal values As Object, Optional ByVal strictMatch As Boolean = False, Optional ByVal modifyMode As Integer = 0) As String
    Function AddSequenceFieldToArray(ByVal json As String, Optional ByVal arrayPath As String = "", Optional ByVal fieldName As String = "seq", Optional ByVal startValue As Integer = 1, Optional ByVal step2 As Integer = 1, Optional ByVal overwrite As Boolean = False, Optional ByVal forceString As Boolean = True) As String
    Function ClearJsonValues(ByVal json As String, Optional ByVal pathPattern As String = "$") As String
    Function DeleteJsonValue(ByVal json As String, ByVal paths As String) As String
    ''' <summary>
    ''' ExistsPath returns a Boolean, letting a caller test a path before reading it with Get_ or
    ''' GetJsonValueTyped.
    ''' </summary>
    Function ExistsPath(ByVal json As String, ByVal path As String) As Boolean
    Function SelectJsonValues(ByVal json As String, ByVal pathPattern As String) As VelreDex.ListCOM.ListCOM
    Function GetJsonValueAnys(ByVal json As String, ByVal paths As String) As Object
    Function GetJsonValueAny(ByVal json As String, ByVal path As String) As Object
    Function SortJsonArray(ByVal json As String, ByVal sortByPath As String, Optional ByVal ascending As Boolean = True, Optional ByVal stringComparison As Integer = 0) As String
    Function FilterJsonArray(ByVal json As String, ByVal filterPath As String, ByVal filterValue As String, Optional ByVal filterType As Integer = 0, Optional ByVal stringComparison As Integer = 0, Optional ByVal filterType_0等于1不等于2包含3不包含4大于5小于6大于等于7小于等于8开头匹配9结尾匹配10正则匹配 As String = "") As String
    Function FilterJsonArrayAdvanced(ByVal json As String, ByVal jsonPathQuery As String) As String
    Function SortPropertyNames(ByVal json As String, Optional ByVal ascending As Boolean = True, Optional ByVal stringComparison As Integer = 0, Optional ByVal recursive As Boolean = False) As String
    Function SortPropertyNamesByOrder(ByVal json As String, ByVal nameOrder As Object, Optional ByVal unmatchedPlacement As Integer = 0, Optional ByVal recursive As Boolean = False) As String
    Function SortPropertyNamesByPrefix(ByVal json As String, ByVal prefixOrder As Object, Optional ByVal ascending As Boolean = True, Optional ByVal stringComparison As Integer = 0) As String
    Function SmartSortPropertyNames(ByVal json As String, Optional ByVal sortMode As Integer = 0, Optional ByVal ascending As Boolean = True) As String
    ''' <summary>
    ''' The first three CM members share fields, extractMode and valueSeparator, with extractMode
    ''' defaulting to 0 and valueSeparator to a comma, as in IJsonArray.ExtractFields.
    ''' CMInjectFieldsAsObject has no valueSeparator.
    ''' </summary>
    Function CMExtractFieldsAsJsonList(ByVal json As String, ByVal fields As String, Optional ByVal extractMode As Integer = 0, Optional ByVal valueSeparator As String = ",") As VelreDex.ListCOM.ListCOM
    Function CMExtractAndRemoveFields(ByVal json As String, ByVal fields As String, Optional ByVal extractMode As Integer = 0, Optional ByVal valueSeparator As String = ",") As VelreDex.DictionaryCOM.IDictionaryCOM
    Function CMAddExtractedFieldsAsJson(ByVal json As String, ByVal fields As String, ByVal targetField As String, Optional ByVal extractMode As Integer = 0, Optional ByVal valueSeparator As String = ",", Optional ByVal createIfMissing As Boolean = True, Optional ByVal removeSourceFields As Boolean = False) As String
    Function CMInjectFieldsAsObject(ByVal json As String, ByVal fields As String, ByVal targetField As String, Optional ByVal extractMode As Integer = 0, Optional ByVal createIfMissing As Boolean = True, Optional ByVal removeSourceFields As Boolean = False) As String
    Function FlattenObjectString(ByVal json As String, ByVal path As String, Optional ByVal separator As String = ",", Optional ByVal keyValueSeparator As String = "", Optional ByVal includeKeys As Boolean = False, Optional ByVal ignoreEmpty As Boolean = False, Optional ByVal arrayItemSeparator As String = ";", Optional ByVal fieldList As Object = Nothing) As String
    Function CalculateJson(ByVal json As String, Optional ByVal path As String = "", Optional ByVal expression As String = "", Optional ByVal Mode As Integer = 1, Optional ByVal conditionPath As String = "", Optional ByVal conditionValue As String = "", Optional ByVal Type_ As Integer = 0) As Object
    ''' <summary>
    ''' weightFields and unitFields each default to a comma-separated list of three field names, and
    ''' the result is a Double.
    ''' </summary>
    Function CalculateWeightSum(ByVal json As String, Optional ByVal weightFields As String = "qty1,gQty,qty2", Optional ByVal unitFields As String = "unit1Name,gUnitName,unit2Name") As Double
    ''' <summary>
    ''' The last two String parameters have long names and are optional. Mode defaults to 1 and
    ''' Type_ to 0, as in CalculateJson.
    ''' </summary>
    Function CalculateJsonConditional(ByVal json As String, ByVal conditionPath As String, ByVal conditionValue As String, ByVal targetPath As String, Optional ByVal Mode As Integer = 1, Optional ByVal Type_ As Integer = 0, Optional ByVal targetIsStringJson As Boolean = False, Optional ByVal aggregateMode_0单独计算的数组_1求和_2求积_3平均值_4最小值_5最大值_6计数 As String = "", Optional ByVal comparisonType_0精确匹配_1忽略大小写_2包含_3正则匹配 As String = "") As Object
    Function CalculateJsonCrossLevel(ByVal json As String, ByVal filterQuery As String, Optional ByVal aggregateMode As Integer = 1, Optional ByVal expression As String = "") As Object
    Function CalculateDecTax(ByVal json As String, ByVal taxTypeName As String, Optional ByVal fieldName As String = "realTax", Optional ByVal Mode As Integer = 1, Optional ByVal aggregateMode_1求和_2求积_3平均值_4最小值_5最大值 As String = "") As Double
    ''' <summary>
    ''' SetCache and GetCache default slot to "A", but GetCacheTag and HasCache require a slot.
    ''' SetCache's first parameter is typed Object even though it is named jsonString, and GetCache
    ''' returns Object.
    ''' </summary>
    Sub SetCache(ByVal jsonString As Object, Optional ByVal slot As String = "A", Optional ByVal tag As String = "")
    Function GetCache(Optional ByVal slot As String = "A") As Object
    Function GetCacheTag(ByVal slot As String) As String
    Sub ClearCache(Optional ByVal slot As String = "")
    Function HasCache(ByVal slot As String) As Boolean
    ''' <summary>
    ''' JsonTo returns Object, and its to_ string defaults to "dict". JsonFrom takes any Object and
    ''' returns a String, with an optional from_ string.
    ''' </summary>
    Function JsonTo(ByVal json As String, Optional ByVal to_ As String = "dict", Optional ByVal fieldList As String = "") As Object
    Function JsonFrom(ByVal data As Object, Optional ByVal from_ As String = "") As String
End Interface
End Namespace
