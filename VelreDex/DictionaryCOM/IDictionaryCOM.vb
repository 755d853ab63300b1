' Declares the COM dual interface of a dictionary object for VBA-style clients. Entries can be
' added from single pairs, strings, 1-D and 2-D arrays, JSON or a VBA dictionary. Entries are read
' by key or by position, filtered by key or value patterns, and exported as strings, arrays, JSON
' or lists. Most members return DictionaryCOM, so calls chain, and several return ListCOM from the
' sibling namespace. Keys are typed String in most members, while Set_ and the default Item
' property take an Object key.
Option Explicit On
Imports System.Runtime.InteropServices

Namespace DictionaryCOM

''' <summary>
''' The fixed Guid sets this interface's IID; as a dual interface its vtable follows declaration
''' order, so adding members anywhere but the end shifts the slots that early-bound clients were
''' compiled against.
''' </summary>
<ComVisible(True)>
<Guid("62B9B855-CC0B-4482-A228-E41D327C5194")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IDictionaryCOM
    Property IgnoreCase As Boolean
    Sub CompareMode(Optional No As Integer = 1, Optional ByVal _区分大小写0_不区分大小写1 As String = "") ' /各种版本的Scripting库中，compareMode属性都被定义为只读（get only），其值通常设置为自动处理键的大小写敏感性,设Filter函数未加，上个未忽略大小写，保留兼容留空区分
    ReadOnly Property Count As Integer
    ReadOnly Property IsEmpty As Boolean
    ''' <summary>
    ''' The property's type is a .NET generic Dictionary(Of String, Object), which COM interop does
    ''' not expose to COM clients, so only .NET callers can use it.
    ''' </summary>
    ReadOnly Property dicObject As Dictionary(Of String, Object)
    ''' <summary>
    ''' trimValue defaults to False in both Add and AddCX, and both return DictionaryCOM, so calls
    ''' such as d.Add("a", 1).Add("b", 2) chain.
    ''' </summary>
    Function Add(key As String, value As Object, Optional trimValue As Boolean = False) As DictionaryCOM
    Function AddCX(ByVal key As String, ByVal value As Object, Optional trimValue As Boolean = False) As DictionaryCOM
    ''' <summary>
    ''' Every AddString parameter is optional, so a caller names only the ones it supplies.
    ''' </summary>
    Function AddString(Optional ByVal strKeys As String = "", Optional ByVal strValues As String = "", Optional ByVal strKeyValue As String = "", Optional trimValues As Boolean = False) As DictionaryCOM
    Function AddRange1D(keys As Object, values As Object, Optional trimValues As Boolean = False) As DictionaryCOM
    ''' <summary>
    ''' keyColumn and valueColumn are Object, so any VARIANT can be passed; byRow defaults to False.
    ''' </summary>
    Function AddRange2D(data As Object, keyColumn As Object, valueColumn As Object, Optional trimValues As Boolean = False, Optional byRow As Boolean = False) As DictionaryCOM
    Function AddJSON(jsonString As String) As DictionaryCOM
    ''' <summary>
    ''' GetByIndex and SetByIndex address entries by position; SetByIndex returns Boolean rather
    ''' than the dictionary, so it cannot be chained.
    ''' </summary>
    Function GetByIndex(index As Integer) As Object
    Function Peek(count As Integer) As Object
    Function SetByIndex(index As Integer, value As Object) As Boolean
    Function Set_(rawKey As Object, value As Object) As DictionaryCOM
    Function Remove(key As String) As DictionaryCOM
    Function RemoveAll() As DictionaryCOM
    Function Clear() As DictionaryCOM
    Function Exists(ByVal key As String) As Boolean
    Function ExistsValue(value As Object) As Boolean
    ''' <summary>
    ''' Keys, Items and Values default as2DRow to False and return Object, so an array can reach COM
    ''' as a VARIANT.
    ''' </summary>
    Function Keys(Optional ByVal as2DRow As Boolean = False) As Object
    Function KeysAsList() As VelreDex.ListCOM.ListCOM
    Function Items(Optional ByVal as2DRow As Boolean = False) As Object
    Function Values(Optional ByVal as2DRow As Boolean = False, Optional ByVal fieldList As String = "") As Object
    Function ValuesAsList(Optional ByVal fieldList As String = "") As VelreDex.ListCOM.ListCOM
    Function KeysStr(Optional ByVal separator As String = ",") As String
    Function ItemStr(Optional ByVal separator As String = ",") As String
    Function ValuesStr(Optional ByVal separator As String = ",") As String
    Function ToJson(Optional ByVal fieldList As String = "") As String
    Function ToDictionary(Optional 转为vba字典 As String = "") As Object
    ''' <summary>
    ''' These defaults are the literal text "chr(9)" and "chr(10)", not tab and line-feed
    ''' characters; the signature performs no conversion.
    ''' </summary>
    Function KeyValueStr(Optional ByVal keyValueSeparator As String = "chr(9)", Optional ByVal pairSeparator As String = "chr(10)") As String
    Function GetSortedKeys(ByVal sortByValue As Boolean, ByVal ascending As Boolean) As Object
    ''' <summary>
    ''' overwriteExisting defaults to False, so a caller must pass True explicitly to get the other
    ''' behaviour.
    ''' </summary>
    Function Merge(ByVal otherDict As DictionaryCOM, Optional ByVal overwriteExisting As Boolean = False) As DictionaryCOM
    Function Clone() As DictionaryCOM
    ''' <summary>
    ''' All ToArray parameters are optional; groupsPerRow defaults to 1 and transpose to False.
    ''' </summary>
    Function ToArray(Optional ByVal fieldList As String = "", Optional ByVal transpose As Boolean = False, Optional ByVal layout As String = "", Optional ByVal groupsPerRow As Integer = 1) As Object
    Function Version() As String

    ' 新增功能接口
    Function ReplaceKeys(pattern As String, replacement As String) As Integer
    ''' <summary>
    ''' ReplaceValues, like ReplaceKeys, returns an Integer instead of the dictionary, so it ends a
    ''' chain.
    ''' </summary>
    Function ReplaceValues(pattern As String, replacement As String) As Integer
    Function ItemFuzzy(pattern As String, Optional matchMode As String = "Contains") As Object
    ''' <summary>
    ''' In each pattern member, matchMode defaults to "Contains". The extra 模式 parameter defaults to
    ''' the whole text "Contains/StartsWith/EndsWith/Regex".
    ''' </summary>
    Function FindKeys(pattern As String, Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As VelreDex.ListCOM.ListCOM
    Function FilterByKey(pattern As String, Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM
    Function FilterByValue(pattern As String, Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM
    Function FilterNotByKey(pattern As String, Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM
    Function FilterNotByValue(pattern As String, Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM
    ''' <summary>
    ''' The Multi variants take one criteria string; andDelimiter defaults to ";" and orDelimiter to
    ''' ",", and any other characters must be passed explicitly.
    ''' </summary>
    Function FilterByKeyMulti(searchCriteria As String, Optional andDelimiter As String = ";", Optional orDelimiter As String = ",", Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM
    Function FilterByValueMulti(searchCriteria As String, Optional andDelimiter As String = ";", Optional orDelimiter As String = ",", Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM
    Function FilterNotByKeyMulti(searchCriteria As String, Optional andDelimiter As String = ";", Optional orDelimiter As String = ",", Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM
    Function FilterNotByValueMulti(searchCriteria As String, Optional andDelimiter As String = ";", Optional orDelimiter As String = ",", Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM
    ''' <summary>
    ''' endIndex defaults to -1 and step_ to 1; the underscore in step_ avoids the VB keyword Step.
    ''' </summary>
    Function Slice(startIndex As Integer, Optional endIndex As Integer = -1, Optional step_ As Integer = 1) As DictionaryCOM
    Function SortedByKey(Optional ignoreCase As Boolean = True) As DictionaryCOM
    Function ReverseByKey(Optional ignoreCase As Boolean = True) As DictionaryCOM
    Function JoinValues(Optional delimiter As String = ",") As DictionaryCOM
    ''' <summary>
    ''' Defaults apply when omitted: keyDelimiter "-", valueMode "last", valueDelimiter "," and
    ''' addRowIndex False; valueColumns defaults to Nothing.
    ''' </summary>
    Function From2DArray(data As Object, keyColumns As Object, Optional valueColumns As Object = Nothing, Optional keyDelimiter As String = "-", Optional valueMode As String = "last", Optional valueDelimiter As String = ",", Optional addRowIndex As Boolean = False) As DictionaryCOM
    ''' <summary>
    ''' includeHeader defaults to False, and keyTitle and valueTitles are optional strings.
    ''' </summary>
    Function To2DArray(Optional includeHeader As Boolean = False, Optional keyTitle As String = "", Optional valueTitles As String = "") As Object

    ' 统一转换方法
    Function DCTo(Optional to_ As String = "2d", Optional fieldList As String = "", Optional sep_ As String = ",") As Object
    ''' <summary>
    ''' DCFrom and DCTo are single entry points whose behaviour is chosen by a selector string;
    ''' DCTo's to_ defaults to "2d", and DCFrom's extra defaults to Nothing and trim_ to False.
    ''' </summary>
    Function DCFrom(data As Object, Optional from_ As String = "", Optional extra As Object = Nothing, Optional trim_ As Boolean = False) As DictionaryCOM

    ' 新增：兼容VBA字典的方法
    Function AddFromVbaDict(vbaDict As Object, Optional overwrite As Boolean = False) As DictionaryCOM
    ''' <summary>
    ''' Default makes Item the member a client reaches with d(key) syntax; its key is Object, unlike
    ''' the String keys of Add, Remove and Exists.
    ''' </summary>
    Default Property Item(Key As Object) As Object

End Interface

End Namespace
