' Declares the COM-visible regex wrapper: its pattern, options and flag fields, the
' PatternCompiled and MatchFound events the other methods raise, and its constructors. The flag
' fields default to IgnoreCase, Multiline and global matching on, and CompileRegex turns them into
' RegexOptions.
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Namespace RegexCOM
<ComVisible(True)>
<Guid("8D6FF0E6-7648-4FCB-80C2-ABAA318391C8")>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("VelreDex.RegexCOM")>
<ComSourceInterfaces(GetType(IRegexEvents))>
Public Partial Class RegexCOM
    Implements IRegexCOM

    ' ==================== 私有字段 ====================
    Private _pattern As String = ""
    Private _options As RegexOptions = RegexOptions.None
    Private _regex As Regex = Nothing

    ' ==================== 正则标志字段 ====================
    Private _ignoreCase As Boolean = True
    Private _multiline As Boolean = True
    Private _global As Boolean = True
    Private _ignorePatternWhitespace As Boolean = False
    Private _singleline As Boolean = False
    Private _rightToLeft As Boolean = False

    ' ==================== 事件声明 ====================
    Public Event PatternCompiled(pattern As String)
    Public Event MatchFound(index As Integer, value As String)

    ' ==================== 构造函数 ====================
    Public Sub New()
    End Sub

    Public Sub New(pattern As String)
        Compile(pattern)
    End Sub

    ''' <summary>
    ''' Flag fields are derived from the option bits so that CompileRegex rebuilds the same flags.
    ''' _global keeps its default of True, and bits with no flag field, such as Compiled, survive
    ''' through CompileRegex's mask.
    ''' </summary>
    Public Sub New(pattern As String, options As RegexOptions)
        _pattern = pattern
        _options = options

        _ignoreCase = (options And RegexOptions.IgnoreCase) = RegexOptions.IgnoreCase
        _multiline = (options And RegexOptions.Multiline) = RegexOptions.Multiline
        _ignorePatternWhitespace = (options And RegexOptions.IgnorePatternWhitespace) = RegexOptions.IgnorePatternWhitespace
        _singleline = (options And RegexOptions.Singleline) = RegexOptions.Singleline
        _rightToLeft = (options And RegexOptions.RightToLeft) = RegexOptions.RightToLeft

        CompileRegex()
    End Sub
    ' ==================== 编译过滤上下文 ====================
    Private Class PattFilter
        Public FilterType As String
        Public FilterValue As String
    End Class
    Private Class PattContext
        Public Regex As String
        Public Filter As PattFilter
    End Class
    ''' <summary>
    ''' Shared by every instance and keyed by the raw keyword pattern with ordinal comparison.
    ''' GetPatt locks on it for cache access, and InitKeyMap locks on it as well.
    ''' </summary>
    Private Shared _pattCache As New Dictionary(Of String, PattContext)(StringComparer.Ordinal)
    ''' <summary>
    ''' Per-instance filter read by PassFilter; GetPatt sets it and non-keyword compiles clear it.
    ''' </summary>
    Private _pendingFilter As PattFilter = Nothing
End Class
End Namespace
