Option Strict Off
Option Explicit On

Imports System
Imports System.Runtime.InteropServices

Namespace StringCOM
    ''' <summary>
    ''' Excel增强的字符串工具库，与Excel公式格式完全兼容，适配COM调用
    ''' </summary>
    <ComVisible(True)>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    <Guid("B07502AB-85F6-471D-9C32-5BD64E532927")>
    Public Interface IStringCOM

        ' =========================================================================
        '  零、与Excel常规函数对应的函数（COM接口名称与Excel函数一致）
        ' =========================================================================

        ' 零.1 文本拆分/合并

        ''' <summary>
        ''' [零.1] 拆分 - 拆分分隔的文本, 返回数组, 如果无分隔符则返回当前文本为唯一元素
        ''' </summary>
        Function Split(ByVal text As String, ByVal separator As String, _
                       Optional ByVal options As Integer = 0) As Object

        ''' <summary>
        ''' [零.1] 拆分数 - 返回拆分后的段数
        ''' </summary>
        Function SplitCount(ByVal text As String, _
                            Optional ByVal separator As String = ",", _
                            Optional ByVal options As Integer = 0) As Integer

        ''' <summary>
        ''' [零.1] 带包围拆分 - 分割字符串后用前后缀包围每段, 用joinSeparator连接
        ''' </summary>
        Function SplitWrap(ByVal text As String, _
                           Optional ByVal separator As String = ",", _
                           Optional ByVal prefix As String = "", _
                           Optional ByVal suffix As String = "", _
                           Optional ByVal joinSeparator As String = "", _
                           Optional ByVal options As Integer = 0) As String

        ''' <summary>
        ''' [零.1] 带分隔合并 - 使用指定的分隔符合并文本
        ''' </summary>
        Function Join(ByVal separator As String, ByVal values As Object) As String

        ''' <summary>
        ''' [零.1] 键值对拼接 - 将键和值配对连接成文本，使用两个分隔符
        ''' </summary>
        Function JoinPairs(ByVal keys As Object, _
                           ByVal values As Object, _
                           Optional ByVal keyValueSeparator As String = vbTab, _
                           Optional ByVal pairSeparator As String = vbLf) As String

        '小.2 文本截取

        ''' <summary>
        ''' [零.2] 修剪 - 返回第一段和最后一段截掉添加中断的字符后的文本
        ''' </summary>
        Function TrimAdvanced(ByVal text As String, Optional ByVal charsToTrim As String = "") As String

        ''' <summary>
        ''' [零.2] 修剪首 - 删除文本中第一个子字符串之前的所有字符
        ''' </summary>
        Function TrimStartAdvanced(ByVal text As String, Optional ByVal charsToTrim As String = "") As String

        ''' <summary>
        ''' [零.2] 修剪尾 - 删除文本中最后一个子字符串之后的所有字符
        ''' </summary>
        Function TrimEndAdvanced(ByVal text As String, Optional ByVal charsToTrim As String = "") As String

        ''' <summary>
        ''' [零.2] 截取 - 从文本中提取指定位置和长度的子文本
        ''' </summary>
        Function Substring(ByVal text As String, ByVal startIndex As Integer, Optional ByVal length As Integer = -1) As String

        ''' <summary>
        ''' [零.2] 左边截取 - 返回文本左侧的子字符串
        ''' </summary>
        Function Left(ByVal text As String, ByVal length As Integer) As String

        ''' <summary>
        ''' [零.2] 右边截取 - 返回文本右侧的子字符串
        ''' </summary>
        Function Right(ByVal text As String, ByVal length As Integer) As String

        ''' <summary>
        ''' [零.2] 切片 - 对文本进行切片，支持步长
        ''' </summary>
        Function Slice(ByVal str As String, _
                       ByVal startIndex As Integer, _
                       ByVal endIndex As Integer, _
                       Optional ByVal stepValue As Integer = 1) As String

        ''' <summary>
        ''' [零.2] 向左填充 - 向文本左侧填充字符以达到指定长度
        ''' </summary>
        Function PadLeft(ByVal text As String, ByVal totalWidth As Integer, Optional ByVal paddingChar As String = " ") As String

        ''' <summary>
        ''' [零.2] 向右填充 - 向文本右侧填充字符以达到指定长度
        ''' </summary>
        Function PadRight(ByVal text As String, ByVal totalWidth As Integer, Optional ByVal paddingChar As String = " ") As String

        '小.3 文本搜索与判断

        ''' <summary>
        ''' [零.3] 搜索 - 在文本中查找子字符串第一次出现的位置
        ''' </summary>
        Function IndexOf(ByVal text As String, ByVal value As String, Optional ByVal startIndex As Integer = 0, Optional ByVal comparisonType As Integer = 0) As Integer

        ''' <summary>
        ''' [零.3] 文本最后出现位置 - 在文本中查找子字符串最后一次出现的位置
        ''' </summary>
        Function LastIndexOf(ByVal text As String, ByVal value As String, Optional ByVal startIndex As Integer = -1, Optional ByVal comparisonType As Integer = 0) As Integer

        ''' <summary>
        ''' [零.3] 是否包含 - 判断文本中是否包含指定的子字符串
        ''' </summary>
        Function Contains(ByVal text As String, ByVal value As String, Optional ByVal comparisonType As Integer = 0) As Boolean

        ''' <summary>
        ''' [零.3] 是否开头 - 判断文本是否以指定的字符串开头
        ''' </summary>
        Function StartsWith(ByVal text As String, ByVal value As String, Optional ByVal comparisonType As Integer = 0) As Boolean

        ''' <summary>
        ''' [零.3] 是否结尾 - 判断文本是否以指定的字符串结尾
        ''' </summary>
        Function EndsWith(ByVal text As String, ByVal value As String, Optional ByVal comparisonType As Integer = 0) As Boolean

        ''' <summary>
        ''' [零.3] 确保以指定字符串开头 - 如果文本不以指定字符串开头，则添加前缀
        ''' </summary>
        Function EnsureStartsWith(ByVal text As String, ByVal prefix As String, Optional ByVal comparisonType As Integer = 0) As String

        ''' <summary>
        ''' [零.3] 确保以指定字符串结尾 - 如果文本不以指定字符串结尾，则添加后缀
        ''' </summary>
        Function EnsureEndsWith(ByVal text As String, ByVal suffix As String, Optional ByVal comparisonType As Integer = 0) As String

        ''' <summary>
        ''' [零.3] 确保包裹 - 如果文本没有被指定的前缀和后缀包裹，则添加
        ''' </summary>
        Function EnsureSurrounded(ByVal text As String, ByVal prefix As String, ByVal suffix As String, Optional ByVal comparisonType As Integer = 0) As String

        ''' <summary>
        ''' [零.3] 模式匹配 - 使用通配符进行模式匹配
        ''' </summary>
        Function MatchesPattern(ByVal input As String, ByVal pattern As String, ByVal matchMode As String) As Boolean

        '小.4 文本修改

        ''' <summary>
        ''' [零.4] 替换 - 将文本中的指定子字符串替换为新的字符串
        ''' </summary>
        Function Replace(ByVal text As String, ByVal oldValue As String, ByVal newValue As String, Optional ByVal comparisonType As Integer = 0) As String

        ''' <summary>
        ''' [零.4] 批量替换 - 按顺序将文本中的多个指定子字符串替换为新的字符串
        ''' </summary>
        Function ReplaceBatch(ByVal text As String, ByVal oldValues As Object, ByVal newValues As Object, Optional ByVal comparisonType As Integer = 0) As String

        ''' <summary>
        ''' [零.4] 批量替换字典 - 使用字符串-字符串字典进行批量替换
        ''' </summary>
        Function ReplaceAll(ByVal text As String, ByVal replacements As Object) As String

        ''' <summary>
        ''' [零.4] 移除 - 移除文本中指定位置和长度的字符串
        ''' </summary>
        Function Remove(ByVal text As String, ByVal startIndex As Integer, Optional ByVal count As Integer = -1) As String

        ''' <summary>
        ''' [零.4] 插入 - 在文本的指定位置插入字符串
        ''' </summary>
        Function Insert(ByVal text As String, ByVal startIndex As Integer, ByVal value As String) As String

        '小.5 正则表达式

        ''' <summary>
        ''' [零.5] 正则匹配是否 - 检查文本是否匹配指定的正则表达式模式
        ''' </summary>
        Function RegexIsMatch(ByVal text As String, ByVal pattern As String, Optional ByVal options As Integer = 0) As Boolean

        ''' <summary>
        ''' [零.5] 正则匹配值 - 在文本中搜索第一个匹配正则表达式模式的子字符串
        ''' </summary>
        Function RegexMatch(ByVal text As String, ByVal pattern As String, Optional ByVal groupIndex As Integer = 0, Optional ByVal options As Integer = 0) As String

        ''' <summary>
        ''' [零.5] 正则匹配集 - 在文本中搜索所有匹配正则表达式模式的子字符串
        ''' </summary>
        Function RegexMatches(ByVal text As String, ByVal pattern As String, Optional ByVal options As Integer = 0) As Object

        ''' <summary>
        ''' [零.5] 正则替换 - 使用正则表达式替换文本中匹配的子字符串
        ''' </summary>
        Function RegexReplace(ByVal text As String, ByVal pattern As String, ByVal replacement As String, Optional ByVal options As Integer = 0) As String

        ''' <summary>
        ''' [零.5] 正则拆分 - 使用正则表达式模式拆分文本
        ''' </summary>
        Function RegexSplit(ByVal text As String, ByVal pattern As String, Optional ByVal options As Integer = 0) As Object

        ''' <summary>
        ''' [零.5] 正则转义 - 转义字符串中的正则表达式特殊字符
        ''' </summary>
        Function RegexEscape(ByVal text As String) As String

        '小.6 字符串处理

        ''' <summary>
        ''' [零.6] 大写 - 返回乘以指定区域设置表示的指定字符串的大写形式
        ''' </summary>
        Function ToUpper(ByVal text As String, Optional ByVal cultureName As String = "") As String

        ''' <summary>
        ''' [零.6] 小写 - 返回乘以指定区域设置表示的指定字符串的小写形式
        ''' </summary>
        Function ToLower(ByVal text As String, Optional ByVal cultureName As String = "") As String

        ''' <summary>
        ''' [零.6] 标题大小写 - 将指定文本转换为标题大小写
        ''' </summary>
        Function ToTitleCase(ByVal text As String, Optional ByVal cultureName As String = "") As String

        ''' <summary>
        ''' [零.6] 规范化空白 - 规范化文本中的空白字符
        ''' </summary>
        Function NormalizeWhitespace(ByVal text As String) As String

        ''' <summary>
        ''' [零.6] 移除变音符号 - 移除文本中的变音符号
        ''' </summary>
        Function RemoveDiacritics(ByVal text As String) As String

        ''' <summary>
        ''' [零.6] 反转 - 反转文本
        ''' </summary>
        Function Reverse(ByVal text As String) As String

        ''' <summary>
        ''' [零.6] 重复 - 重复指定的文本指定次数，可选择在每次重复之间添加分隔符
        ''' </summary>
        Function Repeat(ByVal text As String, ByVal count As Integer, Optional ByVal separator As String = "") As String

        '小.7 编码解码哈希

        ''' <summary>
        ''' [零.7] URL编码 - 对文本进行URL编码
        ''' </summary>
        Function UrlEncode(ByVal text As String, Optional ByVal encodingName As String = "UTF-8") As String

        ''' <summary>
        ''' [零.7] URL解码 - 对URL编码的文本进行解码
        ''' </summary>
        Function UrlDecode(ByVal text As String, Optional ByVal encodingName As String = "UTF-8") As String

        ''' <summary>
        ''' [零.7] HTML编码 - 对文本进行HTML编码
        ''' </summary>
        Function HtmlEncode(ByVal text As String) As String

        ''' <summary>
        ''' [零.7] HTML解码 - 对HTML编码的文本进行解码
        ''' </summary>
        Function HtmlDecode(ByVal text As String) As String

        ''' <summary>
        ''' [零.7] Base64编码 - 将文本编码为Base64字符串
        ''' </summary>
        Function Base64Encode(ByVal text As String, Optional ByVal encodingName As String = "UTF-8") As String

        ''' <summary>
        ''' [零.7] Base64解码 - 将Base64字符串解码为文本
        ''' </summary>
        Function Base64Decode(ByVal text As String, Optional ByVal encodingName As String = "UTF-8") As String

        ''' <summary>
        ''' [零.7] MD5哈希 - 计算文本的MD5哈希值
        ''' </summary>
        Function MD5Hash(ByVal text As String) As String

        ''' <summary>
        ''' [零.7] SHA1哈希 - 计算文本的SHA1哈希值
        ''' </summary>
        Function SHA1Hash(ByVal text As String) As String

        ''' <summary>
        ''' [零.7] SHA256哈希 - 计算文本的SHA256哈希值
        ''' </summary>
        Function SHA256Hash(ByVal text As String) As String

        '小.8 路径文件

        ''' <summary>
        ''' [零.8] 文件名 - 提取文件名（包含扩展名）
        ''' </summary>
        Function GetFileName(ByVal path As String) As String

        ''' <summary>
        ''' [零.8] 不含扩展名文件名 - 提取文件名（不带扩展名）
        ''' </summary>
        Function GetFileNameWithoutExtension(ByVal path As String) As String

        ''' <summary>
        ''' [零.8] 扩展名 - 提取文件扩展名
        ''' </summary>
        Function GetExtension(ByVal path As String) As String

        ''' <summary>
        ''' [零.8] 目录名 - 提取目录名
        ''' </summary>
        Function GetDirectoryName(ByVal path As String) As String

        ''' <summary>
        ''' [零.8] 绝对路径 - 获取绝对路径
        ''' </summary>
        Function GetFullPath(ByVal path As String) As String

        ''' <summary>
        ''' [零.8] 合并路径 - 合并两个路径
        ''' </summary>
        Function CombinePath(ByVal path1 As String, ByVal path2 As String) As String

        ''' <summary>
        ''' [零.8] 更改扩展名 - 更改文件扩展名
        ''' </summary>
        Function ChangeExtension(ByVal path As String, ByVal [extension] As String) As String

        ''' <summary>
        ''' [零.8] 是否有扩展名 - 判断路径是否包含扩展名
        ''' </summary>
        Function PathHasExtension(ByVal path As String) As Boolean

        ''' <summary>
        ''' [零.8] 是否完整路径 - 判断路径是否为绝对路径
        ''' </summary>
        Function IsPathRooted(ByVal path As String) As Boolean

        '小.9 日期与数值

        ''' <summary>
        ''' [零.9] 格式化数字 - 格式化数字
        ''' </summary>
        Function FormatNumber(ByVal value As Double, Optional ByVal decimalPlaces As Integer = 2, Optional ByVal cultureName As String = "") As String

        ''' <summary>
        ''' [零.9] 格式化日期 - 格式化日期
        ''' </summary>
        Function FormatDate(ByVal dateValue As DateTime, Optional ByVal format As String = "yyyy-MM-dd", Optional ByVal cultureName As String = "") As String

        ''' <summary>
        ''' [零.9] 解析日期 - 解析日期字符串
        ''' </summary>
        Function ParseDate(ByVal text As String, Optional ByVal format As String = "", Optional ByVal cultureName As String = "") As DateTime

        ''' <summary>
        ''' [零.9] 是否数字 - 判断字符串是否可以转换为数字
        ''' </summary>
        Function IsNumeric(ByVal text As String) As Boolean

        ''' <summary>
        ''' [零.9] 是否日期 - 判断字符串是否可以转换为日期
        ''' </summary>
        Function IsDate(ByVal text As String) As Boolean

        ''' <summary>
        ''' [零.9] 是否多分段 - 判断参数是否为单值（非数组）
        ''' </summary>
        Function IsSingleValue(ByVal args As Object, Optional ByVal treatDelimitedAsMulti As Boolean = False) As Boolean

        ''' <summary>
        ''' [零.9] 尝试转换为数字 - 尝试将字符串转换为双精度浮点数
        ''' </summary>
        Function TryParseDouble(ByVal text As String, ByRef result As Double) As Boolean

        ''' <summary>
        ''' [零.9] 尝试转换为整数 - 尝试将字符串转换为整数
        ''' </summary>
        Function TryParseInt(ByVal text As String, ByRef result As Integer) As Boolean

        '小.10 文本统计

        ''' <summary>
        ''' [零.10] 词数统计 - 计算文本中的单词数
        ''' </summary>
        Function WordCount(ByVal text As String) As Integer

        ''' <summary>
        ''' [零.10] 行数统计 - 计算文本中的行数
        ''' </summary>
        Function LineCount(ByVal text As String) As Integer

        ''' <summary>
        ''' [零.10] 子字符串计数 - 计算文本中特定子字符串出现的次数
        ''' </summary>
        Function CountSubstring(ByVal text As String, ByVal substring As String, Optional ByVal comparisonType As Integer = 0) As Integer

        ''' <summary>
        ''' [零.10] 获取单词列表 - 获取文本中所有单词的列表
        ''' </summary>
        Function GetWords(ByVal text As String) As Object

        ''' <summary>
        ''' [零.10] 获取行列表 - 获取文本中所有行的列表
        ''' </summary>
        Function GetLines(ByVal text As String, Optional ByVal removeEmpty As Boolean = False) As Object

        ''' <summary>
        ''' [零.10] 按长度拆分 - 将文本按指定长度拆分为多个段
        ''' </summary>
        Function SplitByLength(ByVal text As String, Optional ByVal charsPerSegment As Integer = 1) As Object

        ''' <summary>
        ''' [零.10] 编辑距离（Levenshtein） - 计算编辑距离（Levenshtein 距离） - 两个文本之间的最小编辑操作数（插入,删除,替换）
        ''' 编辑距离为0时，不是空文本'"", 就是和其中一个一样
        ''' </summary>
        Function DistanceLevenshtein(ByVal text1 As String, ByVal text2 As String) As Integer

        ''' <summary>
        ''' [零.10] 相似度 - 计算文本相似度 (0.0 - 1.0), = (maxLemgth - distance) / maxLength
        ''' </summary>
        Function Similarity(ByVal text1 As String, ByVal text2 As String) As Double

        ''' <summary>
        ''' [零.10] 格式化模板 -模板格式化，提供 JSON 中的值，替换 {key}模式
        ''' 格式化VBA json 参数：  OK[{nextSteps:['点下一步']},'点下一步']
        ''' </summary>
        Function FormatTemplate(ByVal template As String, ByVal values As Object) As String

        ' 零.11 版本 添加版本管理方法
        ''' <summary>
        ''' [零.11] 版本 - 获取当前DLL版本信息
        ''' </summary>
        Function Version() As String


    End Interface


End Namespace
