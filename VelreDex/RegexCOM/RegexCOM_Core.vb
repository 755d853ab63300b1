' Compiles the instance regex and runs the basic match, replace and split operations on it.
' Compile snapshots every flag, the pattern, the options and the pending keyword filter, applies
' the new values, and restores all of them if CompileRegex throws. Operations with an optional
' pattern call CompileIfNeeded first: an empty pattern reuses whatever is compiled, and a
' non-empty one recompiles before matching. When a keyword filter is present, IsMatch, Match and
' Matches walk every match and keep only those PassFilter accepts.
Imports System.Text.RegularExpressions
Namespace RegexCOM
Partial Public Class RegexCOM

    ' ==================== 版本信息 ====================
    Public Function Version() As String Implements IRegexCOM.Version
        Return "2026-01-04-终极修正版"
    End Function

    ' ==================== 编译方法 ====================
    Public Function Compile(pattern As String,
                            Optional ignoreCase As Boolean = True,
                            Optional multiline As Boolean = True,
                            Optional globalMatch As Boolean = True,
                            Optional ignorePatternWhitespace As Boolean = False,
                            Optional singleline As Boolean = False,
                            Optional rightToLeft As Boolean = False,
                            Optional useKeywords As Boolean = False) As IRegexCOM Implements IRegexCOM.Compile

        ' Saved before GetPatt can overwrite _pendingFilter, so a failed compile restores the
        ' filter the instance had before.
        Dim prevFilter As PattFilter = _pendingFilter
        If useKeywords AndAlso Not String.IsNullOrEmpty(pattern) Then
            ' With applyToInstance False, GetPatt only converts the keyword text and sets
            ' _pendingFilter from any tail filter; compiling happens below with the flags passed
            ' here. A pattern made of nothing but a filter clause converts to an empty string and
            ' makes CompileRegex throw.
            Dim converted As String = GetPatt(pattern, False)
            pattern = converted
        Else
            _pendingFilter = Nothing
        End If

        Dim prevIgnoreCase As Boolean = _ignoreCase
        Dim prevMultiline As Boolean = _multiline
        Dim prevGlobal As Boolean = _global
        Dim prevIgnorePatternWhitespace As Boolean = _ignorePatternWhitespace
        Dim prevSingleline As Boolean = _singleline
        Dim prevRightToLeft As Boolean = _rightToLeft
        Dim prevPattern As String = _pattern
        Dim prevOptions As RegexOptions = _options
        _ignoreCase = ignoreCase
        _multiline = multiline
        _global = globalMatch
        _ignorePatternWhitespace = ignorePatternWhitespace
        _singleline = singleline
        _rightToLeft = rightToLeft
        _pattern = pattern
        ' Compile sets every option afresh, so options kept from the constructor are dropped here.
        _options = RegexOptions.None
        ' CompileRegex throws on an empty pattern, so Compile("") fails; the previous regex and
        ' its pattern, flags and filter are kept.
        Try
            CompileRegex()
        Catch
            _ignoreCase = prevIgnoreCase
            _multiline = prevMultiline
            _global = prevGlobal
            _ignorePatternWhitespace = prevIgnorePatternWhitespace
            _singleline = prevSingleline
            _rightToLeft = prevRightToLeft
            _pattern = prevPattern
            _options = prevOptions
            _pendingFilter = prevFilter
            Throw
        End Try
        Return Me
    End Function

    ' ==================== 内部辅助：按需编译 ====================
    Private Sub CompileIfNeeded(pattern As String, useKeywords As Boolean)
        ' An empty pattern means the current regex and filter are used as they are.
        If String.IsNullOrEmpty(pattern) Then Return
        If useKeywords Then
            ' 使用关键字模式
            Dim converted As String = GetPatt(pattern, False)
            _pattern = converted
            CompileRegex()
        Else
            ' 清除之前的关键字 filter
            _pendingFilter = Nothing
            ' Compile is called with its default flags, so flags chosen in an earlier Compile call
            ' are lost whenever a pattern is passed to these methods.
            Compile(pattern)
        End If
    End Sub

    ''' <summary>
    ''' The flagged options are rebuilt from the flag fields on every call, so those fields are the
    ''' source of truth for them. Options with no flag field (ExplicitCapture, Compiled,
    ''' CultureInvariant, ECMAScript) are kept from _options. _global has no bit and is only read
    ''' by the callers.
    ''' </summary>
    Private Sub CompileRegex()
        If String.IsNullOrEmpty(_pattern) Then
            Throw New ArgumentException("正则表达式模式不能为空。", NameOf(_pattern))
        End If

        ' For example, _options holding Compiled and IgnoreCase with _ignoreCase False ends up as
        ' Compiled alone.
        _options = _options And (RegexOptions.ExplicitCapture Or RegexOptions.Compiled Or RegexOptions.CultureInvariant Or RegexOptions.ECMAScript)
        If _ignoreCase Then _options = _options Or RegexOptions.IgnoreCase
        If _multiline Then _options = _options Or RegexOptions.Multiline
        If _ignorePatternWhitespace Then _options = _options Or RegexOptions.IgnorePatternWhitespace
        If _singleline Then _options = _options Or RegexOptions.Singleline
        If _rightToLeft Then _options = _options Or RegexOptions.RightToLeft

        Try
            _regex = New Regex(_pattern, _options)
            ' PatternCompiled fires only after the Regex is built, so listeners never see a
            ' pattern that failed to compile.
            RaiseEvent PatternCompiled(_pattern)
        Catch ex As ArgumentException
            Throw New ArgumentException($"无效的正则表达式模式: {ex.Message}", ex)
        End Try
    End Sub

    ' ==================== 属性 ====================
    Public ReadOnly Property Pattern As String Implements IRegexCOM.Pattern
        Get
            Return If(_pattern, "")
        End Get
    End Property

    ' ==================== IsMatch（修正版）==================== 
    Public Function IsMatch(input As String,
                 Optional pattern As String = "",
                 Optional useKeywords As Boolean = False) As Boolean Implements IRegexCOM.IsMatch
        CompileIfNeeded(pattern, useKeywords)
        If input Is Nothing Then input = ""
        If _regex Is Nothing Then Throw New InvalidOperationException("请先调用 Compile 方法编译正则表达式。")

        If _pendingFilter IsNot Nothing Then
            ' Filtering forces full enumeration: True comes from the first match PassFilter
            ' accepts, and False when none does.
            For Each m As Match In _regex.Matches(input)
                If PassFilter(m.Value) Then Return True
            Next
            Return False
        Else
            Return _regex.IsMatch(input)
        End If
    End Function

    ' ==================== Replace ====================
    Public Function Replace(input As String,
                  replacement As String,
                  Optional pattern As String = "",
                  Optional useKeywords As Boolean = False) As String Implements IRegexCOM.Replace
        CompileIfNeeded(pattern, useKeywords)
        If input Is Nothing Then input = ""
        If replacement Is Nothing Then replacement = ""
        If _regex Is Nothing Then Throw New InvalidOperationException("请先调用 Compile 方法编译正则表达式。")
        ' Replace ignores both _global and the keyword filter, so every match is replaced.
        Return _regex.Replace(input, replacement)
    End Function

    ' ==================== Match ====================
    Public Function Match(input As String,
               Optional pattern As String = "",
               Optional useKeywords As Boolean = False) As String Implements IRegexCOM.Match
        CompileIfNeeded(pattern, useKeywords)
        If input Is Nothing Then input = ""
        If _regex Is Nothing Then Throw New InvalidOperationException("请先调用 Compile 方法编译正则表达式。")

        If _pendingFilter IsNot Nothing Then
            ' This returns the first passing match, not simply the first match, and MatchFound
            ' fires only for the one returned.
            For Each m As Match In _regex.Matches(input)
                If PassFilter(m.Value) Then
                    RaiseEvent MatchFound(m.Index, m.Value)
                    Return m.Value
                End If
            Next
            Return ""
        Else
            Dim m As Match = _regex.Match(input)
            If m.Success Then RaiseEvent MatchFound(m.Index, m.Value)
            Return If(m.Success, m.Value, "")
        End If
    End Function

    ' ==================== Matches ====================
    Public Function Matches(input As String,
                 Optional pattern As String = "",
                 Optional useKeywords As Boolean = False) As Object() Implements IRegexCOM.Matches
        CompileIfNeeded(pattern, useKeywords)
        If input Is Nothing Then input = ""
        If _regex Is Nothing Then Throw New InvalidOperationException("请先调用 Compile 方法编译正则表达式。")

        Dim collection As MatchCollection = _regex.Matches(input)

        ' The filtered branch returns every passing match whatever _global says and fires
        ' MatchFound only for those. The unfiltered branch below stops after one match when
        ' _global is False.
        If _pendingFilter IsNot Nothing Then
            Dim allFiltered As New List(Of String)
            For Each m As Match In collection
                If PassFilter(m.Value) Then
                    allFiltered.Add(m.Value)
                    RaiseEvent MatchFound(m.Index, m.Value)
                End If
            Next
            Return allFiltered.ToArray()
        End If

        Dim count As Integer = If(_global, collection.Count, Math.Min(collection.Count, 1))
        If count = 0 Then Return Array.Empty(Of Object)()

        Dim results(count - 1) As Object
        For i As Integer = 0 To count - 1
            results(i) = collection(i).Value
            RaiseEvent MatchFound(collection(i).Index, collection(i).Value)
        Next
        Return results
    End Function

    ' ==================== Split ====================
    Public Function Split(input As String,
               Optional maxSplits As Integer = -1,
               Optional pattern As String = "",
               Optional useKeywords As Boolean = False) As ListCOM.ListCOM Implements IRegexCOM.Split
        CompileIfNeeded(pattern, useKeywords)
        If input Is Nothing Then input = ""
        If _regex Is Nothing Then Throw New InvalidOperationException("请先调用 Compile 方法编译正则表达式。")
        Dim result As New ListCOM.ListCOM
        Dim splitResult() As String
        ' -1 means no limit. Any other value goes to Regex.Split as the maximum number of pieces,
        ' so 2 on "a,b,c" split at commas gives "a" and "b,c".
        If maxSplits = -1 Then
            splitResult = _regex.Split(input)
        Else
            splitResult = _regex.Split(input, maxSplits)
        End If
        For Each item As String In splitResult
            result.Add(item)
        Next
        Return result
    End Function

    ' ==================== 只读属性（无副作用）====================
    Public ReadOnly Property IgnoreCase As Boolean Implements IRegexCOM.IgnoreCase
        Get
            Return _ignoreCase
        End Get
    End Property

    Public ReadOnly Property Multiline As Boolean Implements IRegexCOM.Multiline
        Get
            Return _multiline
        End Get
    End Property

    Public ReadOnly Property [Global] As Boolean Implements IRegexCOM.[Global]
        Get
            Return _global
        End Get
    End Property

    Public ReadOnly Property IgnorePatternWhitespace As Boolean Implements IRegexCOM.IgnorePatternWhitespace
        Get
            Return _ignorePatternWhitespace
        End Get
    End Property

    Public ReadOnly Property Singleline As Boolean Implements IRegexCOM.Singleline
        Get
            Return _singleline
        End Get
    End Property

    Public ReadOnly Property RightToLeft As Boolean Implements IRegexCOM.RightToLeft
        Get
            Return _rightToLeft
        End Get
    End Property

End Class
End Namespace
