' Wraps one string in a COM-visible object whose transforming methods each return a new chain, so
' script callers can write calls one after another and read the result from Value or ToString. The
' string work itself is delegated to a single StringCOM instance kept in a Shared field, created
' by the first chain constructed and reused by all later ones. A failing step returns a fresh
' chain with HasError set, a LastError prefixed with the step name, and the value from before that
' step; every later transforming call on it returns that same object. Query methods end the chain
' and return neutral defaults on error.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

Namespace StringCOM
''' <summary>
''' 链式调用包装类 - 支持方法调用后可继续链式调用
''' 错误处理：遇到错误后不再执行后续操作，停留在最后一个有效结果
''' </summary>
<ComVisible(True)>
<Guid("7C887E22-AB7E-473C-9FD7-43603E982460")>
<ProgId("VelreDex.StringChain")>
<ClassInterface(ClassInterfaceType.None)>
Public Class StringChain
    Implements IStringChain

    '<summary>
    '内部字符串值
    '</summary>
    Private _value As String

    '<summary>
    '共享的 StringCOM 实例（用于提高性能）
    '</summary>
    Private Shared _stringCom As IStringCOM

    '<summary>
    '错误状态 - 记录最后一个错误
    '</summary>
    Private _lastError As String

    '<summary>
    '是否有错误
    '</summary>
    Private _hasError As Boolean

    '<summary>
    '错误发生的步骤
    '</summary>
    Private _errorStep As String


    '<summary>
    '构造函数及初始化
    '</summary>
    Public Sub New()
        ' COM creation through the ProgId goes through this public parameterless constructor, so a
        ' newly created object holds an empty string and no error. The shared helper is ensured
        ' before anything else, because every method but the local trims reaches the string logic
        ' through it.
        InitializeStringCOM()
        _value = ""
        _lastError = ""
        _hasError = False
        _errorStep = ""
    End Sub

    ''' <summary>
    ''' Used by From and CloneWithValue to build the result of each step. Each result starts with no
    ''' error, so a successful step always hands back a clean chain. initialValue may be Nothing;
    ''' Length, IsEmpty and the local trims handle that case.
    ''' </summary>
    Private Sub New(initialValue As String)
        InitializeStringCOM()
        _value = initialValue
        _lastError = ""
        _hasError = False
        _errorStep = ""
    End Sub

    '<summary>
    '初始化 StringCOM（如果未初始化）
    '</summary>
    Private Sub InitializeStringCOM()
        ' The helper is created only while the Shared field is still Nothing. Every constructor
        ' runs this check, so after the first construction all chains in the process use one
        ' StringCOM object.
        If _stringCom Is Nothing Then
            _stringCom = New StringCOM
        End If
    End Sub

    ''' <summary>
    ''' 获取当前值
    ''' </summary>
    Public ReadOnly Property Value() As String Implements IStringChain.Value
        Get
            ' Returns the stored text as is. It is Nothing when Nothing was passed to From, Load
            ' or Reset, or produced by a step.
            Return _value
        End Get
    End Property

    ''' <summary>
    ''' 判断是否为空
    ''' </summary>
    Public ReadOnly Property IsEmpty() As Boolean Implements IStringChain.IsEmpty
        Get
            ' Whitespace-only text counts as empty, so "   " gives True here while Length gives 3.
            ' IfEmpty applies the same test.
            Return String.IsNullOrWhiteSpace(_value)
        End Get
    End Property

    ''' <summary>
    ''' 长度
    ''' </summary>
    Public ReadOnly Property Length() As Integer Implements IStringChain.Length
        Get
            ' A Nothing value reports 0 instead of raising NullReferenceException.
            Return If(String.IsNullOrEmpty(_value), 0, _value.Length)
        End Get
    End Property

    ''' <summary>
    ''' 获取最后错误信息
    ''' </summary>
    Public ReadOnly Property LastError() As String Implements IStringChain.LastError
        Get
            ' Empty while the chain is clean; after a failure it reads "[Step] message", for
            ' example "[Substring] " followed by the exception text.
            Return _lastError
        End Get
    End Property

    ''' <summary>
    ''' 是否有错误
    ''' </summary>
    Public ReadOnly Property HasError() As Boolean Implements IStringChain.HasError
        Get
            ' Only CreateError-built objects carry True here; Load and Reset set it back to False
            ' on the same object.
            Return _hasError
        End Get
    End Property

    ''' <summary>
    ''' 从字符串创建链对象
    ''' 调用方式: StringChain.From("text")
    ''' </summary>
    Public Function From(ByVal text As String) As IStringChain Implements IStringChain.From
        ' Being an instance member, it can be reached from COM clients, which cannot call Shared
        ' members. It returns a separate chain, so this object's value and error state stay as
        ' they were.
        Return New StringChain(text)
    End Function

    ''' <summary>
    ''' 加载初始值并清除错误状态
    ''' 调用方式: StringChain.Load("text")
    ''' </summary>
    Public Function Load(ByVal text As String) As IStringChain Implements IStringChain.Load
        ' Unlike the transforming methods, this changes the current object and returns Me, so
        ' every variable referring to it sees the new text. Clearing the flag, step and message
        ' together is what lets a flagged object be reused instead of being discarded.
        _value = text
        _hasError = False
        _lastError = ""
        _errorStep = ""
        Return Me
    End Function

    ''' <summary>
    ''' 重置当前对象的值并清除错误状态
    ''' </summary>
    ''' <param name="resetValue">要重置的新值</param>
    Public Function Reset(ByVal resetValue As String) As IStringChain Implements IStringChain.Reset
        ' Has the same effect as Load. Step and message are cleared along with the flag, so
        ' LastError never describes an earlier failure after a reset.
        _value = resetValue
        _hasError = False
        _lastError = ""
        _errorStep = ""
        Return Me
    End Function


    ''' <summary>
    ''' 克隆当前对象并设置新值（内部使用）
    ''' </summary>
    Private Function CloneWithValue(ByVal newValue As String) As StringChain
        ' Every successful step ends here. Results are therefore new objects with no error, and
        ' the source keeps its text: after b = a.Trim(), a still holds the untrimmed value.
        Return New StringChain(newValue)
    End Function

    ''' <summary>
    ''' 创建错误对象
    ''' </summary>
    Private Function CreateError(ByVal stepName As String, ByVal message As String) As StringChain
        ' Built through the public constructor, then the private fields are set directly, which is
        ' allowed inside the class.
        Dim errorObj As New StringChain()
        errorObj._hasError = True
        errorObj._errorStep = stepName
        ' The step name is repeated inside the message, so LastError alone tells which step
        ' failed.
        errorObj._lastError = $"[{stepName}] {message}"
        ' Copies this chain's text, which is the input to the step that failed. Failing steps
        ' never reach CloneWithValue, so this is the last value that was produced without error.
        errorObj._value = _value ' 保留最后一个有效值
        Return errorObj
    End Function

#Region "数组处理方法"

    ''' <summary>
    ''' 使用分隔符分割为数组并返回其第一项
    ''' 调用方式: StringChain.Load("a,b,c").Split(",")
    ''' </summary>
    Public Function Split(ByVal separator As String, Optional ByVal options As Integer = 0) As IStringChain Implements IStringChain.Split
        ' 如果已有错误，直接返回当前对象
        If CheckError() Then Return Me

        ' An empty or Nothing separator is rejected before the Try block and becomes an error with
        ' step "Split"; the helper is never called in that case.
        If String.IsNullOrEmpty(separator) Then
            Return CreateError("Split", "分隔符不能为空")
        End If

        Try
            ' An empty or Nothing value short-circuits to "" without calling the helper.
            If String.IsNullOrEmpty(_value) Then
                Return CloneWithValue("")
            End If

            ' The helper's result is type-checked below rather than assumed to be an array.
            Dim result = _stringCom.Split(_value, separator, options)

            ' 验证返回值类型
            If TypeOf result Is Array Then
                ' Only the first element survives. If the helper returns {"a","b","c"} for "a,b,c"
                ' with ",", the chain continues with "a".
                Dim arr As Array = DirectCast(result, Array)
                If arr.Length > 0 Then
                    ' If that first element is Nothing, ToString throws, and the Catch turns that
                    ' into a "Split" error that keeps the current text.
                    Return CloneWithValue(arr.GetValue(0).ToString())
                Else
                    ' An empty array yields "" rather than an error.
                    Return CloneWithValue("")
                End If
            Else
                ' A result that is not an array leaves the text unchanged instead of failing the
                ' chain.
                Return CloneWithValue(_value)
            End If

        Catch ex As Exception
            ' Any exception raised by the helper becomes a "Split" error carrying the exception's
            ' message.
            Return CreateError("Split", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 将数组连接为字符串
    ''' 调用方式: StringChain.Load(",").Join(values)
    ''' </summary>
    Public Function Join(ByVal values As Object) As IStringChain Implements IStringChain.Join
        ' The chain's own value is the input here too, but it is passed to the helper as the first
        ' argument of Join.
        If CheckError() Then Return Me

        Try
            ' The current value acts as the separator and values as the collection, so
            ' Load(",").Join(arr) joins arr with commas.
            Dim result = _stringCom.Join(_value, values)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("Join", ex.Message)
        End Try
    End Function

#End Region

#Region "核心方法"

#Region "清理方法"

    ''' <summary>
    ''' 清除首尾空白
    ''' 调用方式: StringChain.Load("  text  ").Trim()
    ''' </summary>
    Public Function Trim() As IStringChain Implements IStringChain.Trim
        ' Error check first, as in every transforming method: a flagged chain is returned
        ' unchanged so the original failure stays visible.
        If CheckError() Then Return Me
        ' Handled locally without the helper. Nothing becomes "", so the result is never Nothing,
        ' and String.Trim cannot throw on a non-null string, so no Try block is needed.
        Return CloneWithValue(If(String.IsNullOrEmpty(_value), "", _value.Trim()))
    End Function

    ''' <summary>
    ''' 修剪字符串前后的指定字符
    ''' 调用方式: StringChain.Load("atextd").TrimAdvanced("ad")
    ''' </summary>
    ''' <param name="charsToTrim">欲修剪的字符 </param>
    Public Function TrimAdvanced(charsToTrim As String) As IStringChain Implements IStringChain.TrimAdvanced
        ' Same error short-circuit; the helper receives charsToTrim as given, whether empty or
        ' Nothing.
        If CheckError() Then Return Me
        Try
            ' Which characters are removed, and what an empty set means, is decided by the helper.
            ' Any exception it raises becomes a "TrimAdvanced" error.
            Dim result As String = _stringCom.TrimAdvanced(_value, charsToTrim)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("TrimAdvanced", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 修剪开头空白
    ''' 调用方式: StringChain.Load("  text  ").TrimStart()
    ''' </summary>
    Public Function TrimStart() As IStringChain Implements IStringChain.TrimStart
        If CheckError() Then Return Me
        ' Like Trim, but only the leading whitespace is removed; Nothing still becomes "".
        Return CloneWithValue(If(String.IsNullOrEmpty(_value), "", _value.TrimStart()))
    End Function

    ''' <summary>
    ''' 修剪结尾空白
    ''' 调用方式: StringChain.Load("  text  ").TrimEnd()
    ''' </summary>
    Public Function TrimEnd() As IStringChain Implements IStringChain.TrimEnd
        If CheckError() Then Return Me
        ' Only the trailing whitespace is removed; Nothing becomes "".
        Return CloneWithValue(If(String.IsNullOrEmpty(_value), "", _value.TrimEnd()))
    End Function

    ''' <summary>
    ''' 截取子字符串
    ''' 调用方式: StringChain.Load("text").Substring(1, 3)
    ''' </summary>
    Public Function Substring(ByVal startIndex As Integer, Optional ByVal length As Integer = -1) As IStringChain Implements IStringChain.Substring
        If CheckError() Then Return Me

        Try
            ' length defaults to -1 and is passed through unchanged. How -1 and out-of-range
            ' indexes are treated belongs to the helper; an exception there becomes a "Substring"
            ' error that keeps the current text.
            Dim result = _stringCom.Substring(_value, startIndex, length)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("Substring", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 获取左边字符
    ''' 调用方式: StringChain.Load("text").Left(2)
    ''' </summary>
    Public Function Left(ByVal length As Integer) As IStringChain Implements IStringChain.Left
        If CheckError() Then Return Me

        Try
            ' The helper decides what a length beyond the text or a negative length yields; a
            ' thrown exception becomes a "Left" error.
            Dim result = _stringCom.Left(_value, length)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("Left", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 获取右边字符
    ''' 调用方式: StringChain.Load("text").Right(2)
    ''' </summary>
    Public Function Right(ByVal length As Integer) As IStringChain Implements IStringChain.Right
        If CheckError() Then Return Me

        Try
            ' Takes characters from the end; exceptions become a "Right" error.
            Dim result = _stringCom.Right(_value, length)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("Right", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 左侧填充字符串到指定长度。
    ''' </summary>
    ''' <param name="totalWidth">目标总长度。</param>
    ''' <param name="paddingChar">填充字符（可选）。</param>
    ''' <returns>填充后的字符串。</returns>
    ''' <remarks>
    ''' 示例：PadLeft(10, " ") 将在左侧添加空格直到长度达到 10。
    ''' </remarks>
    Public Function PadLeft(ByVal totalWidth As Integer, Optional ByVal paddingChar As String = " ") As IStringChain Implements IStringChain.PadLeft
        If CheckError() Then Return Me

        Try
            ' The padding is passed as a String, not a Char, and the helper decides which
            ' character of it is used.
            Dim result = _stringCom.PadLeft(_value, totalWidth, paddingChar)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("PadLeft", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 右侧填充字符串到指定长度。
    ''' </summary>
    ''' <param name="totalWidth">目标总长度。</param>
    ''' <param name="paddingChar">填充字符（可选）。</param>
    ''' <returns>填充后的字符串。</returns>
    ''' <remarks>
    ''' 示例：PadRight(10, "-") 将在右侧添加 '-' 直到长度达到 10。
    ''' </remarks>
    Public Function PadRight(ByVal totalWidth As Integer, Optional ByVal paddingChar As String = " ") As IStringChain Implements IStringChain.PadRight
        If CheckError() Then Return Me

        Try
            ' Same contract as PadLeft, padding on the right.
            Dim result = _stringCom.PadRight(_value, totalWidth, paddingChar)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("PadRight", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 截断字符串，末尾可添加后缀
    ''' 调用方式: StringChain.Load("Hello World").Truncate(5)
    ''' </summary>
    Public Function Truncate(ByVal maxLength As Integer, Optional ByVal suffix As String = "...") As IStringChain Implements IStringChain.Truncate
        If CheckError() Then Return Me

        Try
            ' Empty or Nothing text, and a maxLength of zero or less, give an unchanged copy
            ' rather than an error.
            If String.IsNullOrEmpty(_value) OrElse maxLength <= 0 Then
                Return CloneWithValue(_value)
            End If

            ' Text that already fits is copied without the suffix.
            If _value.Length > maxLength Then
                ' The suffix counts toward maxLength. For "Hello World" with maxLength 5 and
                ' "...", 5 - 3 = 2, giving "He...". A Nothing suffix throws here and becomes a
                ' "Truncate" error.
                Dim truncateLength = maxLength - suffix.Length
                ' Clamping keeps Substring from receiving a negative length: maxLength 2 with
                ' "..." gives -1, clamped to 0, so the result is "..." alone, three characters
                ' long.
                If truncateLength < 0 Then truncateLength = 0
                Return CloneWithValue(_value.Substring(0, truncateLength) + suffix)
            End If

            Return CloneWithValue(_value)
        Catch ex As Exception
            Return CreateError("Truncate", ex.Message)
        End Try
    End Function

#End Region

#Region "修改方法"
    ''' <summary>
    ''' 替换字符串
    ''' 调用方式: StringChain.Load("hello world").Replace("world", "vb.net")
    ''' </summary>
    Public Function Replace(ByVal oldValue As String, ByVal newValue As String, Optional ByVal comparisonType As Integer = 0) As IStringChain Implements IStringChain.Replace
        If CheckError() Then Return Me

        Try
            ' comparisonType is a plain Integer so COM callers can pass it; the helper interprets
            ' it, and 0 is the default used when omitted.
            Dim result = _stringCom.Replace(_value, oldValue, newValue, comparisonType)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("Replace", ex.Message)
        End Try
    End Function

  
    ''' <summary>
    ''' 批量替换字符串
    ''' 调用方式: StringChain.Load("test test test").ReplaceAll("test,aaa")
    ''' </summary>
    Public Function ReplaceAll(ByVal replacements As Object) As IStringChain Implements IStringChain.ReplaceAll
        If CheckError() Then Return Me

        Try
            ' replacements arrives as an untyped Object, and its shape is left entirely to the
            ' helper.
            Dim result = _stringCom.ReplaceAll(_value, replacements)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("ReplaceAll", ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' 批量替换
    ''' 调用方式: StringChain.Load("hello world").ReplaceBatch("hello,world", "hi,python")
    ''' </summary>
    Public Function ReplaceBatch(ByVal oldValues As Object, ByVal newValues As Object, Optional ByVal comparisonType As Integer = 0) As IStringChain Implements IStringChain.ReplaceBatch
        If CheckError() Then Return Me

        Try
            ' The helper pairs oldValues with newValues; comparisonType is forwarded as for
            ' Replace.
            Dim result = _stringCom.ReplaceBatch(_value, oldValues, newValues, comparisonType)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("ReplaceBatch", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 正则替换
    ''' 调用方式: StringChain.Load("hello").RegexReplace("l+", "L")
    ''' </summary>
    Public Function RegexReplace(ByVal pattern As String, ByVal replacement As String, Optional ByVal options As Integer = 0) As IStringChain Implements IStringChain.RegexReplace
        If CheckError() Then Return Me

        Try
            ' Pattern, replacement and options go to the helper unchanged. A pattern that cannot
            ' be parsed produces a "RegexReplace" error if the helper throws for it.
            Dim result = _stringCom.RegexReplace(_value, pattern, replacement, options)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("RegexReplace", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 删除子字符串
    ''' 调用方式: StringChain.Load("hello world").Remove(0, 6)
    ''' </summary>
    Public Function Remove(ByVal startIndex As Integer, Optional ByVal count As Integer = -1) As IStringChain Implements IStringChain.Remove
        If CheckError() Then Return Me

        Try
            ' count defaults to -1 and is passed through unchanged; its meaning belongs to the
            ' helper.
            Dim result = _stringCom.Remove(_value, startIndex, count)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("Remove", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 在指定位置插入子字符串
    ''' 调用方式: StringChain.Load("hello").Insert(5, " world")
    ''' </summary>
    Public Function Insert(ByVal startIndex As Integer, ByVal value As String) As IStringChain Implements IStringChain.Insert
        If CheckError() Then Return Me

        Try
            ' The inserted text is passed as given; index errors raised by the helper become an
            ' "Insert" error.
            Dim result = _stringCom.Insert(_value, startIndex, value)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("Insert", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 确保字符串以指定前缀开头
    ''' 调用方式: StringChain.Load("text").EnsureStartsWith("prefix_")
    ''' </summary>
    Public Function EnsureStartsWith(ByVal prefix As String, Optional ByVal comparisonType As Integer = 0) As IStringChain Implements IStringChain.EnsureStartsWith
        If CheckError() Then Return Me

        Try
            ' The helper decides whether the prefix is already present, using comparisonType for
            ' the check.
            Dim result = _stringCom.EnsureStartsWith(_value, prefix, comparisonType)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("EnsureStartsWith", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 确保字符串以指定后缀结尾
    ''' 调用方式: StringChain.Load("text").EnsureEndsWith("_suffix")
    ''' </summary>
    Public Function EnsureEndsWith(ByVal suffix As String, Optional ByVal comparisonType As Integer = 0) As IStringChain Implements IStringChain.EnsureEndsWith
        If CheckError() Then Return Me

        Try
            ' Mirrors EnsureStartsWith for the end of the text.
            Dim result = _stringCom.EnsureEndsWith(_value, suffix, comparisonType)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("EnsureEndsWith", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 确保字符串被指定的前后缀包围
    ''' 调用方式: StringChain.Load("text").EnsureSurrounded("(", ")")
    ''' </summary>
    Public Function EnsureSurrounded(ByVal prefix As String, ByVal suffix As String, Optional ByVal comparisonType As Integer = 0) As IStringChain Implements IStringChain.EnsureSurrounded
        If CheckError() Then Return Me

        Try
            ' Prefix and suffix are checked and added by the helper; either may be empty.
            Dim result = _stringCom.EnsureSurrounded(_value, prefix, suffix, comparisonType)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("EnsureSurrounded", ex.Message)
        End Try
    End Function

#End Region

#Region "大小写处理"

    ''' <summary>
    ''' 转大写
    ''' 调用方式: StringChain.Load("hello").ToUpperCase()
    ''' </summary>
    Public Function ToUpperCase(Optional ByVal cultureName As String = "") As IStringChain Implements IStringChain.ToUpperCase
        If CheckError() Then Return Me

        Try
            ' Delegates to the helper's ToUpper. The empty default cultureName is forwarded as is,
            ' and the helper decides which culture that selects.
            Dim result = _stringCom.ToUpper(_value, cultureName)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("ToUpperCase", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 转小写
    ''' 调用方式: StringChain.Load("HELLO").ToLowerCase()
    ''' </summary>
    Public Function ToLowerCase(Optional ByVal cultureName As String = "") As IStringChain Implements IStringChain.ToLowerCase
        If CheckError() Then Return Me

        Try
            ' Same as ToUpperCase, but calling the helper's ToLower.
            Dim result = _stringCom.ToLower(_value, cultureName)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("ToLowerCase", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 转标题格式（首字母大写）
    ''' 调用方式: StringChain.Load("hello world").ToTitleCase()
    ''' </summary>
    Public Function ToTitleCase(Optional ByVal cultureName As String = "") As IStringChain Implements IStringChain.ToTitleCase
        If CheckError() Then Return Me

        Try
            ' The helper's ToTitleCase produces the result, so the handling of words that are
            ' already upper case depends on it.
            Dim result = _stringCom.ToTitleCase(_value, cultureName)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("ToTitleCase", ex.Message)
        End Try
    End Function

#End Region

#Region "格式化方法"

    ''' <summary>
    ''' 标准化空白字符（多个空格合并为一个）
    ''' 调用方式: StringChain.Load("hello    world").NormalizeSpace()
    ''' </summary>
    Public Function NormalizeSpace() As IStringChain Implements IStringChain.NormalizeSpace
        If CheckError() Then Return Me

        Try
            ' Calls the helper's NormalizeWhitespace; the chain method has a shorter name.
            Dim result = _stringCom.NormalizeWhitespace(_value)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("NormalizeSpace", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 移除变音符号
    ''' 调用方式: StringChain.Load("café").RemoveDiacritics()
    ''' </summary>
    Public Function RemoveDiacritics() As IStringChain Implements IStringChain.RemoveDiacritics
        If CheckError() Then Return Me

        Try
            ' Any exception from the helper becomes a "RemoveDiacritics" error.
            Dim result = _stringCom.RemoveDiacritics(_value)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("RemoveDiacritics", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 反转字符串
    ''' 调用方式: StringChain.Load("abc").Reverse()
    ''' </summary>
    Public Function Reverse() As IStringChain Implements IStringChain.Reverse
        If CheckError() Then Return Me

        Try
            ' Reversal is done by the helper, so how surrogate pairs or combining marks are
            ' handled depends on it.
            Dim result = _stringCom.Reverse(_value)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("Reverse", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 包裹字符串
    ''' 调用方式: StringChain.Load("text").Wrap("prefix_", "_suffix")
    ''' </summary>
    Public Function Wrap(ByVal prefix As String, Optional ByVal suffix As String = "") As IStringChain Implements IStringChain.Wrap
        If CheckError() Then Return Me

        Try
            ' An empty or Nothing suffix means "use the prefix on both sides": Wrap("*") on "a"
            ' gives "*a*". This method cannot add a prefix alone.
            Dim actualSuffix = If(String.IsNullOrEmpty(suffix), prefix, suffix)
            ' The & operator treats Nothing as "", so a Nothing value gives just prefix plus
            ' suffix.
            Return CloneWithValue(prefix & _value & actualSuffix)
        Catch ex As Exception
            Return CreateError("Wrap", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 去除包裹
    ''' 调用方式: StringChain.Load("prefix_text_suffix").Unwrap("prefix_", "_suffix")
    ''' </summary>
    Public Function Unwrap(ByVal prefix As String, Optional ByVal suffix As String = Nothing) As IStringChain Implements IStringChain.Unwrap
        If CheckError() Then Return Me

        Try
            ' Only Nothing, the default, falls back to the prefix. Passing "" turns suffix removal
            ' off: Unwrap("[", "") on "[a]" gives "a]", while Unwrap("'") on "'a'" gives "a".
            Dim actualSuffix = If(suffix Is Nothing, prefix, suffix)
            Dim result = _value

            ' 去除前缀
            If Not String.IsNullOrEmpty(prefix) AndAlso result.StartsWith(prefix) Then
                ' Each side is stripped at most once: "''a''" with "'" becomes "'a'".
                result = result.Substring(prefix.Length)
            End If

            ' 去除后缀
            If Not String.IsNullOrEmpty(actualSuffix) AndAlso result.EndsWith(actualSuffix) Then
                ' The suffix test runs on what is left after the prefix is removed, so a lone "'"
                ' unwrapped with "'" becomes "" after the first cut, and the suffix is not removed
                ' again.
                result = result.Substring(0, result.Length - actualSuffix.Length)
            End If

            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("Unwrap", ex.Message)
        End Try
    End Function

#End Region

#Region "编码方法"

 
    ''' <summary>
    ''' URL编码
    ''' 调用方式: StringChain.Load("中文 测试").UrlEncode()
    ''' </summary>
    Public Function UrlEncode(Optional ByVal encodingName As String = "UTF-8") As IStringChain Implements IStringChain.UrlEncode
        If CheckError() Then Return Me
        Try
            ' The encoding name defaults to "UTF-8" and is resolved by the helper; whatever the
            ' helper throws becomes a "UrlEncode" error.
            Return CloneWithValue(_stringCom.UrlEncode(_value, encodingName))
        Catch ex As Exception
            Return CreateError("UrlEncode", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' URL解码
    ''' 调用方式: StringChain.Load("%E4%B8%AD%E6%96%87").UrlDecode()
    ''' </summary>
    Public Function UrlDecode(Optional ByVal encodingName As String = "UTF-8") As IStringChain Implements IStringChain.UrlDecode
        If CheckError() Then Return Me
        Try
            ' The same encoding name should be used as for encoding, or the bytes decode
            ' differently; helper exceptions become a "UrlDecode" error.
            Return CloneWithValue(_stringCom.UrlDecode(_value, encodingName))
        Catch ex As Exception
            Return CreateError("UrlDecode", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' HTML编码
    ''' 调用方式: StringChain.Load("<div>").HtmlEncode()
    ''' </summary>
    Public Function HtmlEncode() As IStringChain Implements IStringChain.HtmlEncode
        If CheckError() Then Return Me

        Try
            ' No options are exposed; the helper decides which characters are escaped.
            Dim result = _stringCom.HtmlEncode(_value)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("HtmlEncode", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' HTML解码
    ''' 调用方式: StringChain.Load("&lt;div&gt;").HtmlDecode()
    ''' </summary>
    Public Function HtmlDecode() As IStringChain Implements IStringChain.HtmlDecode
        If CheckError() Then Return Me

        Try
            ' Entity decoding is done entirely by the helper.
            Dim result = _stringCom.HtmlDecode(_value)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("HtmlDecode", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Base64编码
    ''' 调用方式: StringChain.Load("阿里阿多").Base64Encode()
    ''' </summary>
    Public Function Base64Encode(Optional ByVal encodingName As String = "UTF-8") As IStringChain Implements IStringChain.Base64Encode
        If CheckError() Then Return Me
        Try
            ' The text is turned into bytes with the named encoding before Base64 encoding, so the
            ' encoded output depends on that name.
            Return CloneWithValue(_stringCom.Base64Encode(_value, encodingName))
        Catch ex As Exception
            Return CreateError("Base64Encode", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Base64解码
    ''' 调用方式: StringChain.Load("5Lit5paH").Base64Decode()
    ''' </summary>
    Public Function Base64Decode(Optional ByVal encodingName As String = "UTF-8") As IStringChain Implements IStringChain.Base64Decode
        If CheckError() Then Return Me
        Try
            ' Input that is not valid Base64, or bytes that the named encoding rejects, fail
            ' inside the helper and become a "Base64Decode" error keeping the encoded text.
            Return CloneWithValue(_stringCom.Base64Decode(_value, encodingName))
        Catch ex As Exception
            Return CreateError("Base64Decode", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 转义正则表达式特殊字符
    ''' 调用方式: StringChain.Load("a.b*c").RegexEscape()
    ''' </summary>
    Public Function RegexEscape() As IStringChain Implements IStringChain.RegexEscape
        If CheckError() Then Return Me

        Try
            ' The escaped result is meant for use as a literal inside a pattern passed to
            ' RegexReplace or RegexIsMatch.
            Dim result = _stringCom.RegexEscape(_value)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("RegexEscape", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 统计分割后的项数
    ''' 调用方式: StringChain.Load("a,b,c").SplitCount(",")
    ''' </summary>
    Public Function SplitCount(Optional ByVal separator As String = ",", Optional ByVal options As Integer = 0) As Integer Implements IStringChain.SplitCount
        ' Returns an Integer, so the chain ends here. A flagged chain yields 0 instead of an error
        ' object.
        If CheckError() Then Return 0
        ' An empty or Nothing separator yields 0 without calling the helper, unlike Split, which
        ' reports an error.
        If String.IsNullOrEmpty(separator) Then Return 0

        Try
            Return _stringCom.SplitCount(_value, separator, options)
        Catch
            ' Any exception also yields 0, so a result of 0 can stand for failure as well as for a
            ' true count of zero.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 分割并封装字符串
    ''' 调用方式: StringChain.Load("a,b,c").SplitWrap(",", "'", "'", ", ")
    ''' 示例输出: 'a', 'b', 'c'
    ''' </summary>
    Public Function SplitWrap(ByVal separator As String,
                              ByVal prefix As String,
                              ByVal suffix As String,
                              Optional ByVal joinSeparator As String = "",
                              Optional ByVal options As Integer = 0) As IStringChain Implements IStringChain.SplitWrap
        If CheckError() Then Return Me
        ' Separator validation matches Split: checked before the Try block and reported as a
        ' "SplitWrap" error.
        If String.IsNullOrEmpty(separator) Then Return CreateError("SplitWrap", "分隔符不能为空")

        Try
            ' joinSeparator defaults to "", so parts are placed next to each other unless a
            ' separator is given, as ", " is in the documented example.
            Dim result As String = _stringCom.SplitWrap(_value, separator, prefix, suffix, joinSeparator, options)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("SplitWrap", ex.Message)
        End Try
    End Function


#End Region

#End Region

#Region "检查、校验和搜索方法"

#Region "搜索方法"

    ''' <summary>
    ''' 是否包含子字符串
    ''' 调用方式: StringChain.Load("hello world").Contains("world")
    ''' </summary>
    Public Function Contains(ByVal value As String, Optional ByVal comparisonType As Integer = 0) As Boolean Implements IStringChain.Contains
        ' Boolean queries end the chain: a flagged chain and any helper exception both give False,
        ' so False can also mean the check could not run.
        If CheckError() Then Return False

        Try
            Return _stringCom.Contains(_value, value, comparisonType)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 是否以指定字符串开头
    ''' 调用方式: StringChain.Load("hello world").StartsWith("hello")
    ''' </summary>
    Public Function StartsWith(ByVal value As String, Optional ByVal comparisonType As Integer = 0) As Boolean Implements IStringChain.StartsWith
        If CheckError() Then Return False

        Try
            ' comparisonType is forwarded as an Integer; 0 is used when omitted.
            Return _stringCom.StartsWith(_value, value, comparisonType)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 是否以指定字符串结尾
    ''' 调用方式: StringChain.Load("hello world").EndsWith("world")
    ''' </summary>
    Public Function EndsWith(ByVal value As String, Optional ByVal comparisonType As Integer = 0) As Boolean Implements IStringChain.EndsWith
        If CheckError() Then Return False

        Try
            ' Same contract as StartsWith, testing the end of the text.
            Return _stringCom.EndsWith(_value, value, comparisonType)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 返回子字符串首次出现的索引
    ''' 调用方式: StringChain.Load("hello world").IndexOf("world")
    ''' </summary>
    Public Function IndexOf(ByVal value As String, Optional ByVal startIndex As Integer = 0, Optional ByVal comparisonType As Integer = 0) As Integer Implements IStringChain.IndexOf
        ' -1 on error follows the .NET convention for "not found", so callers test failures and
        ' misses the same way.
        If CheckError() Then Return -1

        Try
            Return _stringCom.IndexOf(_value, value, startIndex, comparisonType)
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' 返回子字符串最后出现的索引
    ''' 调用方式: StringChain.Load("hello world hello").LastIndexOf("hello")
    ''' </summary>
    Public Function LastIndexOf(ByVal value As String, Optional ByVal startIndex As Integer = -1, Optional ByVal comparisonType As Integer = 0) As Integer Implements IStringChain.LastIndexOf
        If CheckError() Then Return -1

        Try
            ' startIndex defaults to -1 and is passed through unchanged; its meaning belongs to
            ' the helper.
            Return _stringCom.LastIndexOf(_value, value, startIndex, comparisonType)
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' 是否匹配正则表达式
    ''' 调用方式: StringChain.Load("123").RegexIsMatch("^\d+$")
    ''' </summary>
    Public Function RegexIsMatch(ByVal pattern As String, Optional ByVal options As Integer = 0) As Boolean Implements IStringChain.RegexIsMatch
        If CheckError() Then Return False

        Try
            ' Options are passed as an Integer; a pattern the helper rejects gives False rather
            ' than an error.
            Return _stringCom.RegexIsMatch(_value, pattern, options)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 正则匹配
    ''' 调用方式: StringChain.Load("abc123").RegexMatch("\d+")
    ''' </summary>
    Public Function RegexMatch(ByVal pattern As String, Optional ByVal groupIndex As Integer = 0, Optional ByVal options As Integer = 0) As String Implements IStringChain.RegexMatch
        If CheckError() Then Return ""

        Try
            ' groupIndex 0 is forwarded as given; failures return "" instead of raising an error.
            Return _stringCom.RegexMatch(_value, pattern, groupIndex, options)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 正则匹配所有
    ''' 调用方式: StringChain.Load("a1b2c3").RegexMatches("\d+")
    ''' </summary>
    Public Function RegexMatches(ByVal pattern As String, Optional ByVal options As Integer = 0) As Object Implements IStringChain.RegexMatches
        ' An empty String array is returned rather than Nothing, so COM callers can always read
        ' the bounds of the result.
        If CheckError() Then Return New String() {}

        Try
            Return _stringCom.RegexMatches(_value, pattern, options)
        Catch
            Return New String() {}
        End Try
    End Function

#End Region

#Region "数组方法"

    ''' <summary>
    ''' 使用分隔符分割为数组
    ''' 调用方式: StringChain.Load("a,b,c").SplitToArray(",")
    ''' </summary>
    Public Function SplitToArray(ByVal separator As String, Optional ByVal options As Integer = 0) As Object Implements IStringChain.SplitToArray
        ' Unlike Split, this returns the helper's whole array instead of only the first element.
        If CheckError() Then Return New String() {}

        ' An empty or Nothing separator gives an empty array without calling the helper.
        If String.IsNullOrEmpty(separator) Then
            Return New String() {}
        End If

        Try
            ' The helper's result is returned as is, without the type check Split performs.
            Return _stringCom.Split(_value, separator, options)
        Catch
            Return New String() {}
        End Try
    End Function

    ''' <summary>
    ''' 正则分割为数组
    ''' 调用方式: StringChain.Load("a1b2c").RegexSplitToArray("\d+")
    ''' </summary>
    Public Function RegexSplitToArray(ByVal pattern As String, Optional ByVal options As Integer = 0) As Object Implements IStringChain.RegexSplitToArray
        If CheckError() Then Return New String() {}

        ' An empty or Nothing pattern gives a one-element array holding the current value, which
        ' may itself be Nothing.
        If String.IsNullOrEmpty(pattern) Then Return New String() {_value}

        Try
            Return _stringCom.RegexSplit(_value, pattern, options)
        Catch
            Return New String() {}
        End Try
    End Function


    ''' <summary>
    ''' 按指定长度分割为数组
    ''' 调用方式: StringChain.Load("abcdef").ChunkToArray(2)
    ''' </summary>
    Public Function ChunkToArray(Optional ByVal charsPerSegment As Integer = 1) As Object Implements IStringChain.ChunkToArray
        If CheckError() Then Return New String() {}

        Try
            ' charsPerSegment defaults to 1, so by default the helper's SplitByLength is asked for
            ' one-character pieces.
            Return _stringCom.SplitByLength(_value, charsPerSegment)
        Catch
            Return New String() {}
        End Try
    End Function

    ''' <summary>
    ''' 获取所有行
    ''' 调用方式: StringChain.Load(text).GetLines()
    ''' </summary>
    Public Function GetLines(Optional ByVal removeEmpty As Boolean = False) As Object Implements IStringChain.GetLines
        If CheckError() Then Return New String() {}

        Try
            ' removeEmpty is forwarded to the helper, which decides how line breaks are
            ' recognised.
            Return _stringCom.GetLines(_value, removeEmpty)
        Catch
            Return New String() {}
        End Try
    End Function

    ''' <summary>
    ''' 获取所有单词
    ''' 调用方式: StringChain.Load("hello world").GetWords()
    ''' </summary>
    Public Function GetWords() As Object Implements IStringChain.GetWords
        If CheckError() Then Return New String() {}

        Try
            ' What counts as a word is decided by the helper; failures give an empty array.
            Return _stringCom.GetWords(_value)
        Catch
            Return New String() {}
        End Try
    End Function

    ''' <summary>
    ''' 计算单词数量
    ''' 调用方式: StringChain.Load("hello world").WordCount()
    ''' </summary>
    Public Function WordCount() As Integer Implements IStringChain.WordCount
        If CheckError() Then Return 0

        Try
            ' 0 is returned both for a flagged chain and for a helper exception.
            Return _stringCom.WordCount(_value)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 统计行数
    ''' 调用方式: StringChain.Load(text).LineCount()
    ''' </summary>
    Public Function LineCount() As Integer Implements IStringChain.LineCount
        If CheckError() Then Return 0

        Try
            ' Same contract as WordCount, counting lines through the helper.
            Return _stringCom.LineCount(_value)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 统计子字符串出现次数
    ''' 调用方式: StringChain.Load("abcabcabc").Count("abc")
    ''' </summary>
    Public Function Count(ByVal substring As String, Optional ByVal comparisonType As Integer = 0) As Integer Implements IStringChain.Count
        If CheckError() Then Return 0

        Try
            ' Delegates to the helper's CountSubstring. Whether matches may overlap, as in "aaa"
            ' with "aa", depends on that method.
            Return _stringCom.CountSubstring(_value, substring, comparisonType)
        Catch
            Return 0
        End Try
    End Function

#End Region

#Region "相似度方法"

    ''' <summary>
    ''' 计算相似度
    ''' 调用方式: StringChain.Load("hello").SimilarityTo("hallo")
    ''' </summary>
    Public Function SimilarityTo(ByVal otherText As String) As Double Implements IStringChain.SimilarityTo
        If CheckError() Then Return 0

        Try
            ' Returns 0 on error or exception; the scale of the score is defined by the helper's
            ' Similarity.
            Return _stringCom.Similarity(_value, otherText)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 计算编辑距离
    ''' 调用方式: StringChain.Load("hello").DistanceTo("hallo")
    ''' </summary>
    Public Function DistanceTo(ByVal otherText As String) As Integer Implements IStringChain.DistanceTo
        ' -1 is returned on error or exception. A Levenshtein distance is never negative, so -1
        ' cannot be confused with 0, the distance between identical strings.
        If CheckError() Then Return -1

        Try
            ' The argument order is the current value first, then otherText.
            Return _stringCom.DistanceLevenshtein(_value, otherText)
        Catch
            Return -1
        End Try
    End Function

#End Region

#Region "路径方法"

    ''' <summary>
    ''' 文件名部分
    ''' 调用方式: StringChain.Load("C:\temp\a.txt").FileName()
    ''' </summary>
    Public Function FileName() As IStringChain Implements IStringChain.FileName
        If CheckError() Then Return Me

        Try
            ' Path methods keep the chain going with the extracted part; helper exceptions become
            ' errors named after the step.
            Return CloneWithValue(_stringCom.GetFileName(_value))
        Catch ex As Exception
            Return CreateError("FileName", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 文件名但不带扩展名
    ''' 调用方式: StringChain.Load("C:\temp\a.txt").FileNameWithoutExtension()
    ''' </summary>
    Public Function FileNameWithoutExtension() As IStringChain Implements IStringChain.FileNameWithoutExtension
        If CheckError() Then Return Me

        Try
            ' The extension is removed by the helper; the directory part is dropped as in
            ' FileName.
            Return CloneWithValue(_stringCom.GetFileNameWithoutExtension(_value))
        Catch ex As Exception
            Return CreateError("FileNameWithoutExtension", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 扩展名
    ''' 调用方式: StringChain.Load("C:\temp\a.txt").Extension()
    ''' </summary>
    Public Function Extension() As IStringChain Implements IStringChain.Extension
        If CheckError() Then Return Me

        Try
            ' Whether the leading dot is kept in the result depends on the helper's GetExtension.
            Return CloneWithValue(_stringCom.GetExtension(_value))
        Catch ex As Exception
            Return CreateError("Extension", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 目录部分
    ''' 调用方式: StringChain.Load("C:\temp\a.txt").DirectoryName()
    ''' </summary>
    Public Function DirectoryName() As IStringChain Implements IStringChain.DirectoryName
        If CheckError() Then Return Me

        Try
            ' The result can be empty or Nothing for a bare file name or a root, depending on the
            ' helper.
            Return CloneWithValue(_stringCom.GetDirectoryName(_value))
        Catch ex As Exception
            Return CreateError("DirectoryName", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 绝对路径
    ''' 调用方式: StringChain.Load("C:\temp\a.txt").FullPath()
    ''' </summary>
    Public Function FullPath() As IStringChain Implements IStringChain.FullPath
        If CheckError() Then Return Me

        Try
            ' Expands the current text through the helper's GetFullPath; any exception from it
            ' becomes a "FullPath" error.
            Return CloneWithValue(_stringCom.GetFullPath(_value))
        Catch ex As Exception
            Return CreateError("FullPath", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 组合路径
    ''' 调用方式: StringChain.Load("C:\temp").CombinePath("a.txt")
    ''' </summary>
    Public Function CombinePath(ByVal path As String) As IStringChain Implements IStringChain.CombinePath
        If CheckError() Then Return Me

        Try
            ' The current value is the first part and the argument is appended after it.
            Return CloneWithValue(_stringCom.CombinePath(_value, path))
        Catch ex As Exception
            Return CreateError("CombinePath", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 修改扩展名
    ''' 调用方式: StringChain.Load("C:\temp\a.txt").ChangeExtension(".md")
    ''' </summary>
    Public Function ChangeExtension(ByVal extension As String) As IStringChain Implements IStringChain.ChangeExtension
        If CheckError() Then Return Me

        Try
            ' The new extension is forwarded as given, with or without a leading dot.
            Return CloneWithValue(_stringCom.ChangeExtension(_value, extension))
        Catch ex As Exception
            Return CreateError("ChangeExtension", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 是否包含扩展名
    ''' 调用方式: StringChain.Load("C:\temp\a.txt").PathHasExtension()
    ''' </summary>
    Public Function PathHasExtension() As Boolean Implements IStringChain.PathHasExtension
        If CheckError() Then Return False

        Try
            ' False covers a flagged chain, a helper exception and a path with no extension alike.
            Return _stringCom.PathHasExtension(_value)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 是否为绝对路径
    ''' 调用方式: StringChain.Load("C:\temp\a.txt").IsPathRooted()
    ''' </summary>
    Public Function IsPathRooted() As Boolean Implements IStringChain.IsPathRooted
        If CheckError() Then Return False

        Try
            ' Same neutral-False contract as PathHasExtension.
            Return _stringCom.IsPathRooted(_value)
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "调试方法"

    ''' <summary>
    ''' 输出到调试窗口并返回自身
    ''' 调用方式: StringChain.From("hello").DebugDump()
    ''' </summary>
    Public Function DebugDump(Optional ByVal label As String = "[StringChain]") As IStringChain Implements IStringChain.DebugDump
        ' CheckError is not consulted: the method runs on clean and flagged chains alike, but
        ' writes only when the chain is flagged, so a clean chain produces no output.
        Try
            If _hasError Then
                ' Debug.WriteLine is conditional on the DEBUG symbol, so builds without it write
                ' nothing.
                System.Diagnostics.Debug.WriteLine($"{label} HasError=True Step={_errorStep} Msg={_lastError}")
            End If
        Catch
        End Try
        ' Returns Me, so it can be placed anywhere in a chain without changing the value or the
        ' error state.
        Return Me
    End Function

#End Region

#End Region
#Region "条件处理方法"

    ''' <summary>
    ''' 当条件为真时返回指定的操作结果
    ''' 调用方式: StringChain.Load("hello").IfThen(True, "ToUpper")
    ''' </summary>
    Public Function IfThen(ByVal condition As Boolean, ByVal trueAction As String, ParamArray args() As Object) As IStringChain Implements IStringChain.IfThen
        ' A flagged chain is returned before the action name is even read.
        If CheckError() Then Return Me
        ' A false condition returns a copy, a new object, without checking trueAction or args. An
        ' unknown action name is therefore only reported when the condition is True.
        If Not condition Then Return CloneWithValue(_value)

        Try
            ' ToLower makes the match case-insensitive: "ToUpper", "toupper" and "TOUPPER" all
            ' select ToUpperCase. A Nothing trueAction throws here and becomes an error with step
            ' "IfThen-".
            Select Case trueAction.ToLower()
                ' 无参数方法
                Case "trim" : Return Trim()
                ' Each case calls this object's own method, so the usual result rules apply: a new
                ' chain on success, or an error chain named after that method.
                Case "trimstart" : Return TrimStart()
                Case "trimend" : Return TrimEnd()
                ' Both the chain name and the helper's shorter name are accepted as aliases; the
                ' culture is always the default "".
                Case "touppercase", "toupper" : Return ToUpperCase()
                Case "tolowercase", "tolower" : Return ToLowerCase()
                Case "totitlecase" : Return ToTitleCase()
                Case "normalizespace" : Return NormalizeSpace()
                Case "reverse" : Return Reverse()
                Case "removediacritics" : Return RemoveDiacritics()
                Case "htmlencode" : Return HtmlEncode()
                Case "htmldecode" : Return HtmlDecode()
                ' The optional first argument is the encoding name, converted with CStr; without
                ' it "UTF-8" is used, as for the direct call.
                Case "urlencode" : Return UrlEncode(If(args.Length >= 1, CStr(args(0)), "UTF-8"))
                Case "urldecode" : Return UrlDecode(If(args.Length >= 1, CStr(args(0)), "UTF-8"))
                Case "base64encode" : Return Base64Encode(If(args.Length >= 1, CStr(args(0)), "UTF-8"))
                Case "base64decode" : Return Base64Decode(If(args.Length >= 1, CStr(args(0)), "UTF-8"))
                Case "regexescape" : Return RegexEscape()

                    ' 多参数方法
                Case "replace"
                    ' Only the old and new text are forwarded, so comparisonType stays 0 and
                    ' cannot be chosen through IfThen. With fewer than two arguments the Select
                    ' falls through and an unchanged copy is returned, with no error.
                    If args.Length >= 2 Then
                        Return Replace(CStr(args(0)), CStr(args(1)))
                    End If

                Case "regexreplace"
                    If args.Length >= 2 Then
                        ' Options are not forwarded; the pattern uses the default of 0.
                        Return RegexReplace(CStr(args(0)), CStr(args(1)))
                    End If

                Case "truncate"
                    If args.Length >= 1 Then
                        ' The suffix is fixed to "...", whatever else is in args.
                        Return Truncate(CInt(args(0)), "...")
                    End If

                Case "padleft"
                    If args.Length >= 1 Then
                        ' A second argument, if present, supplies the padding; otherwise a single
                        ' space is used.
                        Return PadLeft(CInt(args(0)), If(args.Length >= 2, CStr(args(1)), " "))
                    End If

                Case "padright"
                    If args.Length >= 1 Then
                        Return PadRight(CInt(args(0)), If(args.Length >= 2, CStr(args(1)), " "))
                    End If

                Case "substring"
                    If args.Length >= 1 Then
                        ' Without a second argument, -1 is passed as the length, the same default
                        ' as calling Substring directly.
                        Return Substring(CInt(args(0)), If(args.Length >= 2, CInt(args(1)), -1))
                    End If

                Case "left"
                    If args.Length >= 1 Then
                        ' Needs at least one argument; with none, the unchanged copy below is
                        ' returned.
                        Return Left(CInt(args(0)))
                    End If

                Case "right"
                    If args.Length >= 1 Then
                        ' Same argument rule as Left.
                        Return Right(CInt(args(0)))
                    End If

                Case "remove"
                    If args.Length >= 1 Then
                        ' count falls back to -1 as in Remove's own default.
                        Return Remove(CInt(args(0)), If(args.Length >= 2, CInt(args(1)), -1))
                    End If

                Case "insert"
                    If args.Length >= 2 Then
                        ' The first argument must convert to an Integer index; a CInt failure ends
                        ' in the Catch below as an "IfThen-insert" style error.
                        Return Insert(CInt(args(0)), CStr(args(1)))
                    End If

                Case "wrap"
                    If args.Length >= 1 Then
                        ' A missing second argument passes "", which Wrap treats as "use the
                        ' prefix on both sides".
                        Return Wrap(CStr(args(0)), If(args.Length >= 2, CStr(args(1)), ""))
                    End If

                Case "unwrap"
                    If args.Length >= 1 Then
                        ' A missing second argument passes Nothing, so a one-argument Unwrap
                        ' strips the same text from both ends.
                        Return Unwrap(CStr(args(0)), If(args.Length >= 2, CStr(args(1)), Nothing))
                    End If

                Case "ensurestartswith"
                    If args.Length >= 1 Then
                        ' comparisonType is not forwarded, so the default of 0 applies.
                        Return EnsureStartsWith(CStr(args(0)))
                    End If

                Case "ensureendswith"
                    If args.Length >= 1 Then
                        ' Same as ensurestartswith, for the end of the text.
                        Return EnsureEndsWith(CStr(args(0)))
                    End If

                Case "ensuresurrounded"
                    If args.Length >= 2 Then
                        ' Both prefix and suffix are required; with fewer, nothing changes.
                        Return EnsureSurrounded(CStr(args(0)), CStr(args(1)))
                    End If

                Case "splitwrap"
                    If args.Length >= 3 Then
                        ' Only separator, prefix and suffix are forwarded, so the join separator
                        ' stays "" and the options stay 0.
                        Return SplitWrap(CStr(args(0)), CStr(args(1)), CStr(args(2)))
                    End If

                Case "repeat"
                    If args.Length >= 1 Then
                        ' A missing separator gives "", so the copies are placed directly next to
                        ' each other.
                        Return Repeat(CInt(args(0)), If(args.Length >= 2, CStr(args(1)), ""))
                    End If

                Case "slice"
                    If args.Length >= 2 Then
                        ' The step defaults to 1 when a third argument is absent.
                        Return Slice(CInt(args(0)), CInt(args(1)), If(args.Length >= 3, CInt(args(2)), 1))
                    End If

                Case "trimadvanced"
                    If args.Length >= 1 Then
                        ' The character set is the first argument, converted with CStr.
                        Return TrimAdvanced(CStr(args(0)))
                    End If

                Case "trimstartadvanced"
                    If args.Length >= 1 Then
                        ' Same as trimadvanced, but only leading characters are removed.
                        Return TrimStartAdvanced(CStr(args(0)))
                    End If


                Case "trimendadvanced"
                    If args.Length >= 1 Then
                        ' Same as trimadvanced, but only trailing characters are removed.
                        Return TrimEndAdvanced(CStr(args(0)))
                    End If

                Case "ifempty"
                    If args.Length >= 1 Then
                        ' Reuses IfEmpty, so whitespace-only text is also replaced.
                        Return IfEmpty(CStr(args(0)))
                    End If

                Case "join"
                    If args.Length >= 1 Then
                        ' The first argument is passed whole as the collection, with the current
                        ' value as the separator.
                        Return [Join](args(0))
                    End If

                Case Else
                    ' Only an unrecognised name becomes an error; a recognised name with too few
                    ' arguments falls through to the unchanged copy returned after the Try block.
                    Return CreateError("IfThen", "Unknown action: " & trueAction)
            End Select

        Catch ex As Exception
            ' The dispatched methods catch their own failures, so what reaches this point is
            ' mostly a CStr or CInt conversion of args, such as CInt("abc"). The step name uses
            ' trueAction as the caller wrote it, not lower-cased.
            Return CreateError("IfThen-" & trueAction, ex.Message)
        End Try

        ' 参数不足时返回当前值
        Return CloneWithValue(_value)
    End Function

    ''' <summary>
    ''' 如果为空则返回默认值
    ''' 调用方式: StringChain.Load("").IfEmpty("default")
    ''' </summary>
    Public Function IfEmpty(ByVal defaultValue As String) As IStringChain Implements IStringChain.IfEmpty
        If CheckError() Then Return Me
        ' Uses the same whitespace-aware test as IsEmpty, so "  " is replaced. The default is
        ' taken as given, even "" or Nothing.
        If String.IsNullOrWhiteSpace(_value) Then
            Return CloneWithValue(defaultValue)
        End If
        ' Non-empty text is copied, so the caller always gets a new object, as with other steps.
        Return CloneWithValue(_value)
    End Function

    ''' <summary>
    ''' 如果匹配正则则替换
    ''' 调用方式: StringChain.Load("hello 123").IfMatchReplace("\d+", "456")
    ''' </summary>
    Public Function IfMatchReplace(ByVal pattern As String, ByVal replacement As String) As IStringChain Implements IStringChain.IfMatchReplace
        If CheckError() Then Return Me

        Try
            ' Uses System.Text.RegularExpressions directly, with default options, instead of the
            ' helper. A Nothing value or pattern, or a malformed pattern, throws and becomes an
            ' "IfMatchReplace" error.
            If Regex.IsMatch(_value, pattern) Then
                Return CloneWithValue(Regex.Replace(_value, pattern, replacement))
            End If
            ' No match gives an unchanged copy rather than an error.
            Return CloneWithValue(_value)
        Catch ex As Exception
            Return CreateError("IfMatchReplace", ex.Message)
        End Try
    End Function

#End Region

#Region "高级字符串操作"

    ''' <summary>
    ''' 切片操作（类似 Python 的 slice）
    ''' 调用方式: StringChain.Load("hello world").Slice(2, 8, 2)
    ''' </summary>
    Public Function Slice(ByVal startIndex As Integer, ByVal endIndex As Integer, Optional ByVal stepValue As Integer = 1) As IStringChain Implements IStringChain.Slice
        If CheckError() Then Return Me

        Try
            ' Start, end and step go to the helper's Slice unchanged, so negative indexes and a
            ' step of zero are handled, or rejected, there.
            Dim result = _stringCom.[Slice](_value, startIndex, endIndex, stepValue)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("Slice", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 重复字符串
    ''' 调用方式: StringChain.Load("ab").Repeat(3, "-")
    ''' </summary>
    Public Function Repeat(ByVal count As Integer, Optional ByVal separator As String = "") As IStringChain Implements IStringChain.Repeat
        If CheckError() Then Return Me

        Try
            ' The helper decides what a count of zero or less gives; a separator goes between
            ' copies, as "ab" with 3 and "-" in the example.
            Dim result = _stringCom.Repeat(_value, count, separator)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("Repeat", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' 修剪开头的指定字符
    ''' 调用方式: StringChain.Load("atextd").TrimStartAdvanced("a")
    ''' </summary>
    Public Function TrimStartAdvanced(charsToTrim As String) As IStringChain Implements IStringChain.TrimStartAdvanced
        If CheckError() Then Return Me
        Try
            ' Helper exceptions become a "TrimStartAdvanced" error that keeps the current text.
            Dim result As String = _stringCom.TrimStartAdvanced(_value, charsToTrim)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("TrimStartAdvanced", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 修剪结尾的指定字符
    ''' 调用方式: StringChain.Load("atextd").TrimEndAdvanced("d")
    ''' </summary>
    Public Function TrimEndAdvanced(charsToTrim As String) As IStringChain Implements IStringChain.TrimEndAdvanced
        If CheckError() Then Return Me
        Try
            ' Helper exceptions become a "TrimEndAdvanced" error that keeps the current text.
            Dim result As String = _stringCom.TrimEndAdvanced(_value, charsToTrim)
            Return CloneWithValue(result)
        Catch ex As Exception
            Return CreateError("TrimEndAdvanced", ex.Message)
        End Try
    End Function
#End Region

#Region "哈希方法"

    ''' <summary>
    ''' 计算MD5哈希
    ''' 调用方式: StringChain.Load("hello world").MD5()
    ''' </summary>
    Public Function MD5() As String Implements IStringChain.MD5
        If CheckError() Then Return ""

        Try
            ' Hashes return a String and end the chain. "" stands for a flagged chain or a helper
            ' exception, and the text encoding and hex format are set by the helper.
            Return _stringCom.MD5Hash(_value)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 计算SHA1哈希
    ''' 调用方式: StringChain.Load("hello world").SHA1()
    ''' </summary>
    Public Function SHA1() As String Implements IStringChain.SHA1
        If CheckError() Then Return ""

        Try
            ' Same contract as MD5, using the helper's SHA1Hash.
            Return _stringCom.SHA1Hash(_value)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 计算SHA256哈希
    ''' 调用方式: StringChain.Load("hello world").SHA256()
    ''' </summary>
    Public Function SHA256() As String Implements IStringChain.SHA256
        If CheckError() Then Return ""

        Try
            ' Same contract as MD5, using the helper's SHA256Hash.
            Return _stringCom.SHA256Hash(_value)
        Catch
            Return ""
        End Try
    End Function

#End Region

#Region "验证方法"

    ''' <summary>
    ''' 检查是否为数字
    ''' 调用方式: StringChain.Load("123.45").IsNumeric()
    ''' </summary>
    Public Function IsNumeric() As Boolean Implements IStringChain.IsNumeric
        If CheckError() Then Return False

        Try
            ' The helper's IsNumeric decides which formats count as numbers; False also covers
            ' failure.
            Return _stringCom.IsNumeric(_value)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 检查是否为有效日期
    ''' 调用方式: StringChain.Load("2026-01-01").IsDate()
    ''' </summary>
    Public Function IsDate() As Boolean Implements IStringChain.IsDate
        If CheckError() Then Return False

        Try
            ' The helper's IsDate decides which formats are accepted; a flagged chain gives False.
            Return _stringCom.IsDate(_value)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 尝试将字符串转换为双精度浮点数
    ''' 调用方式: Dim result As Double : StringChain.Load("123.45").TryParseDouble(result)
    ''' 成功返回True，失败返回False
    ''' </summary>
    Public Function TryParseDouble(ByRef result As Double) As Boolean Implements IStringChain.TryParseDouble
        ' The ByRef result is zeroed before the error check, so the caller's variable holds 0 on
        ' every False path, including a flagged chain.
        result = 0
        If CheckError() Then Return False

        Try
            Return _stringCom.TryParseDouble(_value, result)
        Catch
            ' Zeroed again because the helper may have written to result before throwing.
            result = 0
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 尝试将字符串转换为整数
    ''' 调用方式: Dim result As Integer : StringChain.Load("123").TryParseInt(result)
    ''' 成功返回True，失败返回False
    ''' </summary>
    Public Function TryParseInt(ByRef result As Integer) As Boolean Implements IStringChain.TryParseInt
        ' Same zeroing rule as TryParseDouble, so a False result always comes with 0.
        result = 0
        If CheckError() Then Return False

        Try
            Return _stringCom.TryParseInt(_value, result)
        Catch
            ' Same zeroing as TryParseDouble, in case the helper wrote to result before throwing.
            result = 0
            Return False
        End Try
    End Function

#End Region

#Region "格式化方法"

    ''' <summary>
    ''' 格式化数字
    ''' 调用方式: StringChain.Load("1234.567").FormatNumber(2)
    ''' </summary>
    Public Function FormatNumber(Optional ByVal decimalPlaces As Integer = 2, Optional ByVal cultureName As String = "") As IStringChain Implements IStringChain.FormatNumber
        If CheckError() Then Return Me

        ' The variable exists only to receive the ByRef result of the parse below.
        Dim num As Double
        Try
            ' Parsing goes through the helper's TryParseDouble, so the rules for what counts as a
            ' number match the chain's TryParseDouble.
            If _stringCom.TryParseDouble(_value, num) Then
                Return CloneWithValue(_stringCom.FormatNumber(num, decimalPlaces, cultureName))
            Else
                ' Text that is not a number fails the chain, with the text quoted in the message:
                ' Load("abc").FormatNumber() gives HasError True while Value stays "abc".
                Return CreateError("FormatNumber", "当前值不是有效数字: " & _value)
            End If
        Catch ex As Exception
            Return CreateError("FormatNumber", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 格式化日期
    ''' 调用方式: StringChain.Load("2026-01-01").FormatDate("yyyy/MM/dd")
    ''' </summary>
    Public Function FormatDate(Optional ByVal format As String = "yyyy-MM-dd", Optional ByVal cultureName As String = "") As IStringChain Implements IStringChain.FormatDate
        If CheckError() Then Return Me

        Try
            Dim dt As DateTime
            ' Input is read with DateTime.TryParse under the current thread culture; cultureName
            ' affects only the output formatting, not this parse.
            If DateTime.TryParse(_value, dt) Then
                Return CloneWithValue(_stringCom.FormatDate(dt, format, cultureName))
            Else
                ' Unparseable text fails the chain and names the offending value, which Value also
                ' keeps.
                Return CreateError("FormatDate", "当前值不是有效日期: " & _value)
            End If
        Catch ex As Exception
            Return CreateError("FormatDate", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 解析日期
    ''' 调用方式: StringChain.Load("2026年01月01日").ParseDate("yyyy年MM月dd日")
    ''' </summary>
    Public Function ParseDate(Optional ByVal format As String = "", Optional ByVal cultureName As String = "", Optional ByVal outputFormat As String = "yyyy-MM-dd HH:mm:ss") As IStringChain Implements IStringChain.ParseDate
        If CheckError() Then Return Me

        Try
            Dim dt As DateTime = _stringCom.ParseDate(_value, format, cultureName)
            ' DateTime.MinValue is treated as the helper's failure marker, so text that really
            ' parses to DateTime.MinValue is also reported as an error.
            If dt = DateTime.MinValue Then
                Return CreateError("ParseDate", "当前值不是有效日期: " & _value)
            End If
            ' The same cultureName is used for output. The default output format uses HH, so times
            ' come out on the 24-hour clock.
            Return CloneWithValue(_stringCom.FormatDate(dt, outputFormat, cultureName))
        Catch ex As Exception
            Return CreateError("ParseDate", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 格式化模板
    ''' 调用方式: StringChain.Load("Hello, {name}!").FormatTemplate(values)
    ''' </summary>
    Public Function FormatTemplate(ByVal values As Object) As IStringChain Implements IStringChain.FormatTemplate
        If CheckError() Then Return Me

        Try
            ' The current value is the template and values supplies the substitutions; their form
            ' is interpreted by the helper.
            Return CloneWithValue(_stringCom.FormatTemplate(_value, values))
        Catch ex As Exception
            Return CreateError("FormatTemplate", ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' 将键值对数组转换为格式化字符串（支持对象或数组）
    ''' </summary>
    Public Function JoinPairs(ByVal keys As Object, ByVal values As Object,
                              Optional ByVal keyValueSeparator As String = vbTab,
                              Optional ByVal pairSeparator As String = vbLf) As String Implements IStringChain.JoinPairs
        ' The chain's text is not used at all; only the error flag is checked. Keys and values go
        ' straight to the helper, with tab and line feed as the default separators.
        If CheckError() Then Return ""

        Try
            Return _stringCom.JoinPairs(keys, values, keyValueSeparator, pairSeparator)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 正则分割并以换行符连接所有项
    ''' 调用方式: StringChain.Load("a1b2c3").RegexSplit("\d+")
    ''' </summary>
    Public Function RegexSplit(ByVal pattern As String, Optional ByVal options As Integer = 0) As IStringChain Implements IStringChain.RegexSplit
        If CheckError() Then Return Me

        Try
            ' Unlike RegexSplitToArray, an empty pattern is not special-cased here; it goes
            ' straight to the helper.
            Dim resultObj As Object = _stringCom.RegexSplit(_value, pattern, options)
            ' A Nothing result gives "" rather than an error.
            If resultObj Is Nothing Then Return CloneWithValue("")

            ' CType throws InvalidCastException for a result that is not an array, which the Catch
            ' turns into a "RegexSplit" error.
            Dim arr As Array = CType(resultObj, Array)
            ' 拼接所有项，项之间添加换行符
            Dim sb As New System.Text.StringBuilder()
            ' The loop counts from 0 but reads at the lower bound plus i, so arrays that do not
            ' start at index 0 are read correctly.
            For i As Integer = 0 To arr.Length - 1
                ' Items are separated by a bare line feed, not a carriage return and line feed:
                ' items "a", "b", "c" become "a" LF "b" LF "c".
                If i > 0 Then sb.Append(vbLf)
                ' Nothing items become "" through the two-argument If, so they do not throw in
                ' ToString.
                sb.Append(If(arr.GetValue(arr.GetLowerBound(0) + i), "").ToString())
            Next
            Return CloneWithValue(sb.ToString())
        Catch ex As Exception
            Return CreateError("RegexSplit", ex.Message)
        End Try
    End Function

#End Region

#Region "系统方法"

    ''' <summary>
    ''' 获取版本
    ''' 调用方式: New StringChain().Version()
    ''' </summary>
    Public Function Version() As String Implements IStringChain.Version
        ' There is no error check, so the version can be read even from a flagged chain; an
        ' exception gives "".
        Try
            Return _stringCom.Version()
        Catch
            Return ""
        End Try
    End Function

#End Region

#Region "私有辅助方法"

    ''' <summary>
    ''' 检查是否有错误
    ''' </summary>
    Private Function CheckError() As Boolean
        ' The single test every method consults. It reads only this object's flag, so a fresh
        ' object made by From or Load is clean even after another chain has failed.
        Return _hasError
    End Function

    ''' <summary>
    ''' 设置错误状态
    ''' </summary>
    Private Sub SetError(ByVal stepName As String, ByVal message As String)
        ' Uses the same "[step] message" format as CreateError, but flags this object itself
        ' instead of building a new one.
        _hasError = True
        _errorStep = stepName
        _lastError = $"[{stepName}] {message}"
    End Sub

    ''' <summary>
    ''' ToString 方法 - 返回当前值
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Returns the same text as Value, which may be Nothing, so the chain can be used wherever
        ' .NET converts an object to a string.
        Return _value
    End Function

#End Region

End Class
End Namespace
