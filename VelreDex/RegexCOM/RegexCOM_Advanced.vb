' Adds detail, counting, group and lookaround queries on top of the instance's compiled _regex.
' Methods that take a pattern argument recompile from it first, and methods that use the instance
' regex turn a Nothing input into an empty string and throw InvalidOperationException while
' nothing is compiled. When GetPatt has left a keyword filter in _pendingFilter, ReplaceCount,
' MatchCount and IsMatchAt walk the matches themselves and test each value with PassFilter;
' otherwise they hand the work to Regex directly. When _global is False, MatchDetails, Values,
' GroupsAll and unfiltered MatchCount stop after one match.
Imports System.Text
Imports System.Text.RegularExpressions
Namespace RegexCOM
Partial Public Class RegexCOM

    ' ==================== MatchDetail / MatchDetails ====================
    Public Function MatchDetail(input As String) As MatchInfo Implements IRegexCOM.MatchDetail
        If input Is Nothing Then input = ""
        If _regex Is Nothing Then Throw New InvalidOperationException("请先调用 Compile 方法编译正则表达式。")
        ' Only the first match is examined, and neither _global nor _pendingFilter is consulted.
        ' MatchFound fires only on success, but a MatchInfo is returned either way, wrapping the
        ' failed match.
        Dim m As Match = _regex.Match(input)
        If m.Success Then
            RaiseEvent MatchFound(m.Index, m.Value)
        End If
        Return New MatchInfo(m)
    End Function

    Public Function MatchDetails(input As String) As MatchInfo() Implements IRegexCOM.MatchDetails
        If input Is Nothing Then input = ""
        If _regex Is Nothing Then Throw New InvalidOperationException("请先调用 Compile 方法编译正则表达式。")
        Dim collection As MatchCollection = _regex.Matches(input)
        ' With _global False at most one match is kept: 3 matches give count 1, and no matches
        ' give 0, which returns an empty array at once. The keyword filter is not applied here.
        Dim count As Integer = If(_global, collection.Count, Math.Min(collection.Count, 1))
        If count = 0 Then Return Array.Empty(Of MatchInfo)()
        Dim results(count - 1) As MatchInfo
        For i As Integer = 0 To count - 1
            results(i) = New MatchInfo(collection(i))
            ' MatchFound fires once per returned match, in collection order, after its MatchInfo
            ' is stored.
            RaiseEvent MatchFound(collection(i).Index, collection(i).Value)
        Next
        Return results
    End Function

    ' ==================== ReplaceCount ====================
    Public Function ReplaceCount(input As String,
                      replacement As String,
                      count As Integer,
                      Optional pattern As String = "",
                      Optional useKeywords As Boolean = False) As String Implements IRegexCOM.ReplaceCount
        CompileIfNeeded(pattern, useKeywords)
        If input Is Nothing Then input = ""
        If replacement Is Nothing Then replacement = ""
        If _regex Is Nothing Then Throw New InvalidOperationException("请先调用 Compile 方法编译正则表达式。")

        ' A keyword filter needs per-match control, so the output is rebuilt by hand. count limits
        ' only matches that pass the filter, and a negative count means no limit: for "5 20 30", a
        ' greater-than filter of 10 and count 1, only "20" is replaced. In this branch the
        ' replacement is appended literally, so $-substitutions are not expanded as they are by
        ' Regex.Replace below.
        If _pendingFilter IsNot Nothing Then
            Dim col As MatchCollection = _regex.Matches(input)
            Dim replaced As Integer = 0
            Dim sb As New StringBuilder()
            Dim lastEnd As Integer = 0
            For Each m As Match In col
                ' Copies the unmatched text between the end of the previous match (lastEnd) and
                ' the start of this one.
                sb.Append(input, lastEnd, m.Index - lastEnd)
                If (count < 0 OrElse replaced < count) AndAlso PassFilter(m.Value) Then
                    sb.Append(replacement)
                    replaced += 1
                Else
                    sb.Append(m.Value)
                End If
                lastEnd = m.Index + m.Length
            Next
            ' Copies everything after the last match; with no matches this is the whole input.
            sb.Append(input, lastEnd, input.Length - lastEnd)
            Return sb.ToString()
        Else
            ' Regex.Replace treats a negative count as replace-all and expands $ substitutions in
            ' replacement.
            Return _regex.Replace(input, replacement, count)
        End If
    End Function

    ' ==================== GroupNames ====================
    Public Function GroupNames() As ListCOM.ListCOM Implements IRegexCOM.GroupNames
        If _regex Is Nothing Then Throw New InvalidOperationException("请先调用 Compile 方法编译正则表达式。")
        Dim result As New ListCOM.ListCOM
        ' GetGroupNames also lists numbered groups as digit strings, and TryParse drops them, so
        ' only named groups remain: for "(a)(?<x>b)" the names "0", "1", "x" yield just "x".
        For Each name As String In _regex.GetGroupNames()
            Dim dummy As Integer
            If Not Integer.TryParse(name, dummy) Then result.Add(name)
        Next
        Return result
    End Function

    ' ==================== Group ====================
    Public Function Group(input As String,
               groupName As String,
               Optional pattern As String = "") As String Implements IRegexCOM.Group
        ' There is no keyword option here: a pattern goes through plain Compile, which resets
        ' every flag to its default and clears any keyword filter.
        If Not String.IsNullOrEmpty(pattern) Then
            Compile(pattern)
        End If
        If input Is Nothing Then input = ""
        If groupName Is Nothing Then groupName = ""
        If _regex Is Nothing Then Throw New InvalidOperationException("请先调用 Compile 方法编译正则表达式。")
        Dim m As Match = _regex.Match(input)
        If Not m.Success Then Return ""
        ' An unknown name yields an unsuccessful group rather than Nothing. It therefore ends in
        ' the empty-string return, like a group that did not take part in the match.
        Dim grp As Group = m.Groups(groupName)
        If grp IsNot Nothing AndAlso grp.Success Then
            Return grp.Value
        End If
        Return ""
    End Function

    ' ==================== Groups ====================
    Public Function Groups(input As String,
                Optional pattern As String = "",
                Optional useKeywords As Boolean = False) As ListCOM.ListCOM Implements IRegexCOM.Groups
        CompileIfNeeded(pattern, useKeywords)
        If input Is Nothing Then input = ""
        If _regex Is Nothing Then Throw New InvalidOperationException("请先调用 Compile 方法编译正则表达式。")
        Dim m As Match = _regex.Match(input)
        Dim result As New ListCOM.ListCOM
        If m.Success Then
            ' Group 0, the whole match, comes first: "(\d)-(\d)" on "1-2" gives "1-2", "1", "2".
            ' Groups that did not take part add empty strings, so positions stay aligned with
            ' group numbers.
            For i As Integer = 0 To m.Groups.Count - 1
                result.Add(m.Groups(i).Value)
            Next
        End If
        Return result
    End Function

    ' ==================== Values（修正版）==================== 
    Public Function Values(input As String,
                Optional pattern As String = "",
                Optional useKeywords As Boolean = False) As ListCOM.ListCOM Implements IRegexCOM.Values
        CompileIfNeeded(pattern, useKeywords)
        If input Is Nothing Then input = ""
        If _regex Is Nothing Then Throw New InvalidOperationException("请先调用 Compile 方法编译正则表达式。")
        Dim collection As MatchCollection = _regex.Matches(input)
        ' This uses the same one-match cap as MatchDetails when _global is False, and the keyword
        ' filter is not applied.
        Dim count As Integer = If(_global, collection.Count, Math.Min(collection.Count, 1))
        Dim result As New ListCOM.ListCOM
        For i As Integer = 0 To count - 1
            result.Add(collection(i).Value)
        Next
        Return result
    End Function

    ' ==================== GroupsAll（修正版）==================== 
    Public Function GroupsAll(input As String,
                   groupName As String,
                   Optional pattern As String = "",
                   Optional useKeywords As Boolean = False) As ListCOM.ListCOM Implements IRegexCOM.GroupsAll
        CompileIfNeeded(pattern, useKeywords)
        If input Is Nothing Then input = ""
        If groupName Is Nothing Then groupName = ""
        If _regex Is Nothing Then Throw New InvalidOperationException("请先调用 Compile 方法编译正则表达式。")
        Dim collection As MatchCollection = _regex.Matches(input)
        Dim count As Integer = If(_global, collection.Count, Math.Min(collection.Count, 1))
        Dim result As New ListCOM.ListCOM
        For i As Integer = 0 To count - 1
            Dim m As Match = collection(i)
            Dim grp As Group = m.Groups(groupName)
            ' A match where the group did not take part adds nothing, so the list can be shorter
            ' than the number of matches. When the name lookup fails, the numeric branch retries
            ' by index, for example "1" for the first capture group.
            If grp IsNot Nothing AndAlso grp.Success Then
                result.Add(grp.Value)
            Else
                Dim groupIndex As Integer
                If Integer.TryParse(groupName, groupIndex) AndAlso groupIndex >= 0 AndAlso groupIndex < m.Groups.Count Then
                    If m.Groups(groupIndex).Success Then
                        result.Add(m.Groups(groupIndex).Value)
                    End If
                End If
            End If
        Next
        Return result
    End Function

    ' ==================== MatchCount（修正版）==================== 
    Public Function MatchCount(input As String,
                Optional pattern As String = "",
                Optional useKeywords As Boolean = False) As Integer Implements IRegexCOM.MatchCount
        CompileIfNeeded(pattern, useKeywords)
        If input Is Nothing Then input = ""
        If _regex Is Nothing Then Throw New InvalidOperationException("请先调用 Compile 方法编译正则表达式。")
        Dim collection As MatchCollection = _regex.Matches(input)
        ' With a filter, every passing match is counted whatever _global says. Without one,
        ' _global False turns any number of matches into 0 or 1.
        If _pendingFilter IsNot Nothing Then
            Dim cnt As Integer = 0
            For Each m As Match In collection
                If PassFilter(m.Value) Then cnt += 1
            Next
            Return cnt
        End If

        Return If(_global, collection.Count, Math.Min(collection.Count, 1))
    End Function

    ' ==================== IsMatchAt（修正版）==================== 
    Public Function IsMatchAt(input As String,
                   startIndex As Integer,
                   Optional pattern As String = "",
                   Optional useKeywords As Boolean = False) As Boolean Implements IRegexCOM.IsMatchAt
        CompileIfNeeded(pattern, useKeywords)
        If input Is Nothing Then input = ""
        If _regex Is Nothing Then Throw New InvalidOperationException("请先调用 Compile 方法编译正则表达式。")
        ' startIndex may equal input.Length, where patterns that match empty text, such as "$",
        ' can still succeed.
        If startIndex < 0 OrElse startIndex > input.Length Then
            Throw New ArgumentOutOfRangeException(NameOf(startIndex), "起始索引超出范围。")
        End If

        If _pendingFilter IsNot Nothing Then
            ' Matching begins at startIndex but need not match exactly there; any passing match
            ' from that point on returns True.
            For Each m As Match In _regex.Matches(input, startIndex)
                If PassFilter(m.Value) Then Return True
            Next
            Return False
        End If

        Return _regex.IsMatch(input, startIndex)
    End Function

    ' ==================== Escape / UnEscape ====================
    Public Function Escape(str As String) As String Implements IRegexCOM.Escape
        If str Is Nothing Then Return ""
        Return Regex.Escape(str)
    End Function

    Public Function UnEscape(str As String) As String Implements IRegexCOM.UnEscape
        If str Is Nothing Then Return ""
        Return Regex.Unescape(str)
    End Function

    ' ==================== IsValidPattern ====================
    Public Function IsValidPattern(pattern As String) As Boolean Implements IRegexCOM.IsValidPattern
        ' An empty pattern counts as invalid, in line with CompileRegex, which rejects it.
        ' Validity is checked with default options only.
        If String.IsNullOrEmpty(pattern) Then Return False
        Try
            Dim test As New Regex(pattern)
            Return True
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    ' ==================== Lookaround ====================
    Public Function Lookaround(input As String,
                    corePattern As String,
                    lookPattern As String,
                    Optional lookfront As Boolean = False,
                    Optional negate As Boolean = False,
                    Optional returnLook As Boolean = False) As ListCOM.ListCOM Implements IRegexCOM.Lookaround
        ' 保护：强制 input 不为 Nothing，与 Regex 行为对齐
        If input Is Nothing Then input = ""

        If String.IsNullOrEmpty(corePattern) Then Throw New ArgumentException("corePattern 不能为空", NameOf(corePattern))
        If String.IsNullOrEmpty(lookPattern) Then Throw New ArgumentException("lookPattern 不能为空", NameOf(lookPattern))

        ' lookfront picks a lookbehind placed before the core, otherwise a lookahead placed after
        ' it; negate picks the negative form.
        Dim open As String
        If lookfront Then
            open = If(negate, "(?<!", "(?<=")
        Else
            open = If(negate, "(?!", "(?=")
        End If

        Dim lookSeg As String = "(?<look>" & lookPattern & ")"
        Dim coreSeg As String = "(?<core>" & corePattern & ")"

        Dim combined As String
        ' For core "\d+", look "kg", lookfront False and negate False, the combined pattern is
        ' "(?<core>\d+)(?=(?<look>kg))". With lookfront True it becomes
        ' "(?<=(?<look>kg))(?<core>\d+)".
        If lookfront Then
            combined = open & lookSeg & ")" & coreSeg
        Else
            combined = coreSeg & open & lookSeg & ")"
        End If

        Dim rx As Regex
        Dim result As New ListCOM.ListCOM
        Dim matchList As MatchCollection
        Try
            ' The instance's current _options are reused, but _regex is left untouched, so
            ' Lookaround does not change what later calls match. An invalid core or look pattern
            ' surfaces as an ArgumentException that shows the assembled text.
            rx = New Regex(combined, _options)
        Catch ex As ArgumentException
            Throw New ArgumentException($"组装的正则表达式无效: {combined}" & vbCrLf & ex.Message, ex)
        End Try

        result = New ListCOM.ListCOM
        matchList = rx.Matches(input)
        For Each m As Match In matchList
            If Not m.Success Then
                Continue For
            End If

            Dim core As String = m.Groups("core").Value

            ' With returnLook, each element is a two-item ListCOM holding the core text and the
            ' look text instead of a plain string.
            If returnLook Then
                Dim pair As New ListCOM.ListCOM

                pair.Add(core)
                Dim lookval As String = ""

                ' A negative lookaround succeeds only when its contents fail to match, so its look
                ' group never holds a value and the second item stays empty.
                If Not negate Then
                    Dim lookGroup As Group = m.Groups("look")
                    If lookGroup IsNot Nothing AndAlso lookGroup.Success Then
                        lookval = lookGroup.Value
                    Else
                        lookval = ""
                    End If
                End If

                pair.Add(lookval)
                result.Add(pair)
            Else
                result.Add(core)
            End If
        Next
        Return result
    End Function
End Class
End Namespace
