' Declares the dual COM interface of a fluent string processor: transforming members return
' IStringChain so calls can be chained, while Value, IsEmpty, Length, LastError and HasError
' expose the current text and error state. Members under headers marked 不改 Value return plain
' Boolean, Integer, Double or String results instead, and members that yield several results
' return Object so they cross COM as Variants. Option and comparison arguments are plain Integer
' codes, so late-bound clients can pass them without .NET enum types. No member carries a DispId,
' so DISPIDs and the vtable both follow declaration order; inserting or reordering members shifts
' them for existing clients.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.IO

Namespace StringCOM
    ''' <summary>
    ''' COM组件接口：字符串处理。
    ''' </summary>
    <ComVisible(True)>
    <Guid("74E30889-B8E4-4A90-ABD0-A4D6569AB006")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IStringChain
        ' ========== 属性 ==========
        ReadOnly Property Value As String
        ReadOnly Property IsEmpty As Boolean
        ReadOnly Property Length As Integer
        ''' <summary>
        ''' Transforming methods return the chain object rather than a status, so a script checks
        ''' LastError or HasError after a chain to learn whether a step failed.
        ''' </summary>
        ReadOnly Property LastError As String
        ReadOnly Property HasError As Boolean

        ' ========== 截取方法 ==========
        Function From(text As String) As IStringChain
        Function Load(text As String) As IStringChain
        Function Reset(resetValue As String) As IStringChain
        ''' <summary>用分隔符拆分字符串，返回首个片段。options: 0=默认, 1=忽略空。—— Properties: 输出ele（IStringChain），返回IStringChain</summary>
        Function Split(separator As String, Optional options As Integer = 0) As IStringChain
        ''' <summary>
        ''' values is Object so a COM array or collection can arrive as a Variant; the compiler
        ''' checks nothing about its elements.
        ''' </summary>
        Function Join(values As Object) As IStringChain
        Function Trim() As IStringChain
        ''' <summary>
        ''' The characters to trim arrive as one String rather than a Char array; TrimStartAdvanced
        ''' and TrimEndAdvanced take the same form.
        ''' </summary>
        Function TrimAdvanced(charsToTrim As String) As IStringChain
        Function TrimStart() As IStringChain
        Function TrimEnd() As IStringChain
        ''' <summary>截取子串。length=-1 表示到末尾。—— Properties: 输出ele（IStringChain），返回IStringChain</summary>
        Function Substring(startIndex As Integer, Optional length As Integer = -1) As IStringChain
        Function Left(length As Integer) As IStringChain
        Function Right(length As Integer) As IStringChain
        ''' <summary>
        ''' paddingChar is a String because VBA and script clients have no Char type; the default is
        ''' a single space.
        ''' </summary>
        Function PadLeft(totalWidth As Integer, Optional paddingChar As String = " ") As IStringChain
        Function PadRight(totalWidth As Integer, Optional paddingChar As String = " ") As IStringChain
        Function Truncate(maxLength As Integer, Optional suffix As String = "...") As IStringChain

        ' ========== 替换方法 ==========
        ''' <summary>替换子串。comparisonType: 0=Ordinal, 1=CurrentCulture, 2=CurrentCultureIgnoreCase。—— Properties: 输出ele（IStringChain），返回IStringChain</summary>
        Function Replace(oldValue As String, newValue As String, Optional comparisonType As Integer = 0) As IStringChain
        ''' <summary>
        ''' ReplaceAll takes one replacements Object while ReplaceBatch takes separate oldValues and
        ''' newValues Objects; as Variants, the signature cannot enforce matching lengths.
        ''' </summary>
        Function ReplaceAll(replacements As Object) As IStringChain
        Function ReplaceBatch(oldValues As Object, newValues As Object, Optional comparisonType As Integer = 0) As IStringChain
        ''' <summary>
        ''' options is a raw Integer; per RegexMatch's summary these are RegexOptions values, which
        ''' combine as bit flags, e.g. IgnoreCase 1 plus Multiline 2 gives 3.
        ''' </summary>
        Function RegexReplace(pattern As String, replacement As String, Optional options As Integer = 0) As IStringChain
        Function Remove(startIndex As Integer, Optional count As Integer = -1) As IStringChain
        Function Insert(startIndex As Integer, value As String) As IStringChain

        ' ========== 确保方法 ==========
        Function EnsureStartsWith(prefix As String, Optional comparisonType As Integer = 0) As IStringChain
        ''' <summary>
        ''' comparisonType uses the same codes as Replace, defaulting to 0 (Ordinal), so comparison
        ''' is case-sensitive unless the caller passes 2.
        ''' </summary>
        Function EnsureEndsWith(suffix As String, Optional comparisonType As Integer = 0) As IStringChain
        Function EnsureSurrounded(prefix As String, suffix As String, Optional comparisonType As Integer = 0) As IStringChain

        ' ========== 转换方法 ==========
        Function ToUpperCase(Optional cultureName As String = "") As IStringChain
        Function ToLowerCase(Optional cultureName As String = "") As IStringChain
        Function ToTitleCase(Optional cultureName As String = "") As IStringChain
        Function NormalizeSpace() As IStringChain
        Function RemoveDiacritics() As IStringChain
        Function Reverse() As IStringChain
        Function Wrap(prefix As String, Optional suffix As String = "") As IStringChain
        ''' <summary>
        ''' Unwrap's suffix defaults to Nothing while Wrap's defaults to an empty string, so
        ''' implementing code receives distinguishable values for an omitted suffix.
        ''' </summary>
        Function Unwrap(prefix As String, Optional suffix As String = Nothing) As IStringChain
        ''' <summary>
        ''' The encoding is chosen by name as a String, defaulting to UTF-8, so a COM client does
        ''' not need a .NET Encoding object; the Base64 members follow the same pattern.
        ''' </summary>
        Function UrlEncode(Optional encodingName As String = "UTF-8") As IStringChain
        Function UrlDecode(Optional encodingName As String = "UTF-8") As IStringChain
        Function HtmlEncode() As IStringChain
        Function HtmlDecode() As IStringChain
        Function Base64Encode(Optional encodingName As String = "UTF-8") As IStringChain
        Function Base64Decode(Optional encodingName As String = "UTF-8") As IStringChain
        Function RegexEscape() As IStringChain
        ''' <summary>
        ''' SplitCount returns Integer, which ends a chain, and unlike Split it defaults separator
        ''' to a comma.
        ''' </summary>
        Function SplitCount(Optional separator As String = ",", Optional options As Integer = 0) As Integer
        ''' <summary>
        ''' separator and joinSeparator are separate arguments, so the output delimiter can differ
        ''' from the input one.
        ''' </summary>
        Function SplitWrap(separator As String, prefix As String, suffix As String, Optional joinSeparator As String = "", Optional options As Integer = 0) As IStringChain

        ' ========== 判断方法（不改 Value） ==========
        Function Contains(value As String, Optional comparisonType As Integer = 0) As Boolean
        Function StartsWith(value As String, Optional comparisonType As Integer = 0) As Boolean
        Function EndsWith(value As String, Optional comparisonType As Integer = 0) As Boolean
        Function IndexOf(value As String, Optional startIndex As Integer = 0, Optional comparisonType As Integer = 0) As Integer
        ''' <summary>
        ''' Defaults startIndex to -1 where IndexOf uses 0; -1 is not a valid character index, so it
        ''' acts as a sentinel for the implementing class.
        ''' </summary>
        Function LastIndexOf(value As String, Optional startIndex As Integer = -1, Optional comparisonType As Integer = 0) As Integer
        Function RegexIsMatch(pattern As String, Optional options As Integer = 0) As Boolean
        ''' <summary>提取匹配结果。groupIndex=0 为整体匹配；options=RegexOptions 值。—— Properties: 输出ele（String），返回String</summary>
        Function RegexMatch(pattern As String, Optional groupIndex As Integer = 0, Optional options As Integer = 0) As String
        ''' <summary>
        ''' Typed Object so the match results cross COM as a Variant that callers inspect at
        ''' runtime, unlike RegexMatch's single String.
        ''' </summary>
        Function RegexMatches(pattern As String, Optional options As Integer = 0) As Object
        ''' <summary>用分隔符拆分，每段生成独立 StringChain。—— Properties: 输出ele（IStringChain 数组），返回Object</summary>
        Function SplitToArray(separator As String, Optional options As Integer = 0) As Object
        ''' <summary>用正则表达式拆分，每段生成独立 StringChain。—— Properties: 输出ele（IStringChain 数组），返回Object</summary>
        Function RegexSplitToArray(pattern As String, Optional options As Integer = 0) As Object
        ''' <summary>将 Value 按每 charsPerSegment 个字符拆分为数组。—— Properties: 输出ele（IStringChain 数组），返回Object</summary>
        Function ChunkToArray(Optional charsPerSegment As Integer = 1) As Object
        Function GetLines(Optional removeEmpty As Boolean = False) As Object
        Function GetWords() As Object
        Function WordCount() As Integer
        Function LineCount() As Integer
        ''' <summary>
        ''' Returns Integer and takes the same comparisonType codes as Contains.
        ''' </summary>
        Function Count(substring As String, Optional comparisonType As Integer = 0) As Integer

        ' ========== 模糊比较（不改 Value） ==========
        Function SimilarityTo(otherText As String) As Double
        ''' <summary>
        ''' DistanceTo returns Integer while SimilarityTo returns Double; both end a chain.
        ''' </summary>
        Function DistanceTo(otherText As String) As Integer

        ' ========== 文件路径 ==========
        Function FileName() As IStringChain
        ''' <summary>
        ''' The path members return IStringChain, so an extracted path part can be processed further
        ''' in the same chain, while PathHasExtension and IsPathRooted return Boolean.
        ''' </summary>
        Function FileNameWithoutExtension() As IStringChain
        Function Extension() As IStringChain
        Function DirectoryName() As IStringChain
        Function FullPath() As IStringChain
        Function CombinePath(path As String) As IStringChain
        Function ChangeExtension(extension As String) As IStringChain
        Function PathHasExtension() As Boolean
        Function IsPathRooted() As Boolean

        ' ========== 调试 ==========
        Function DebugDump(Optional label As String = "[StringChain]") As IStringChain

        ' ========== IfThen ==========
        ''' <summary>条件执行列表中的方法，如 ('ToUpperCase','RegexReplace')。args传递方法参数。—— Properties: 输出ele（IStringChain），返回IStringChain</summary>
        Function IfThen(condition As Boolean, trueAction As String, ParamArray args() As Object) As IStringChain
        ''' <summary>
        ''' Both return the chain, so they can sit mid-chain like any transforming method.
        ''' </summary>
        Function IfEmpty(defaultValue As String) As IStringChain
        Function IfMatchReplace(pattern As String, replacement As String) As IStringChain

        ' ========== Slice / TakeSteps ==========
        ''' <summary>按步进截取子串。startIndex=起始，endIndex=结束(-1=末尾)，stepValue=步进。—— Properties: 输出ele（IStringChain），返回IStringChain</summary>
        Function Slice(startIndex As Integer, endIndex As Integer, Optional stepValue As Integer = 1) As IStringChain
        ''' <summary>重复 Value count 次，用 separator 分隔。—— Properties: 输出ele（IStringChain），返回IStringChain</summary>
        Function Repeat(count As Integer, Optional separator As String = "") As IStringChain

        ' ========== 高级 Trim 扩展 ==========
        Function TrimStartAdvanced(charsToTrim As String) As IStringChain
        Function TrimEndAdvanced(charsToTrim As String) As IStringChain

        ' ========== 哈希计算（不改 Value） ==========
        Function MD5() As String
        ''' <summary>
        ''' The hash members return String rather than the chain, so a hash call ends a chain.
        ''' </summary>
        Function SHA1() As String
        Function SHA256() As String

        ' ========== 数字/日期判断（不改 Value） ==========
        Function IsNumeric() As Boolean
        Function IsDate() As Boolean
        ''' <summary>
        ''' result is ByRef, so the parsed number comes back through the argument while the Boolean
        ''' reports success; a COM caller must pass a variable, not a literal, to receive it.
        ''' </summary>
        Function TryParseDouble(ByRef result As Double) As Boolean
        Function TryParseInt(ByRef result As Integer) As Boolean

        ' ========== 格式化输出 ==========
        ''' <summary>将 Value 格式化为数字，保留指定小数位。—— Properties: 输出ele（IStringChain），返回IStringChain</summary>
        Function FormatNumber(Optional decimalPlaces As Integer = 2, Optional cultureName As String = "") As IStringChain
        Function FormatDate(Optional format As String = "yyyy-MM-dd", Optional cultureName As String = "") As IStringChain
        ''' <summary>
        ''' ParseDate takes separate input format and outputFormat strings, so one call can convert
        ''' text from one date layout to another.
        ''' </summary>
        Function ParseDate(Optional format As String = "", Optional cultureName As String = "", Optional outputFormat As String = "yyyy-MM-dd HH:mm:ss") As IStringChain
        ''' <summary>
        ''' values is Object, so a dictionary or array may arrive as a Variant; the signature does
        ''' not fix which.
        ''' </summary>
        Function FormatTemplate(values As Object) As IStringChain
        ''' <summary>
        ''' Returns String, not the chain; keyValueSeparator defaults to a tab and pairSeparator to
        ''' a line feed.
        ''' </summary>
        Function JoinPairs(keys As Object, values As Object, Optional keyValueSeparator As String = vbTab, Optional pairSeparator As String = vbLf) As String

        ''' <summary>
        ''' Returns one IStringChain, unlike RegexSplitToArray's Object result, and is declared
        ''' outside any section header.
        ''' </summary>
        Function RegexSplit(pattern As String, Optional options As Integer = 0) As IStringChain

        ' ========== 版本 ==========
        Function Version() As String
    End Interface

End Namespace
