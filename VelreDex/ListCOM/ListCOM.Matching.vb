Imports System.Reflection
Imports System.Runtime.InteropServices


Namespace ListCOM
Partial Public Class ListCOM

#Region "Matchmode"

    ''' <summary>
    ''' Specifies the matching behavior for string comparisons in Filter operations.
    ''' </summary>
    <ComVisible(True)>
    Public Enum MatchMode
        ''' <summary>Exact match (A-> Only A).</summary>
        Exact = 0

        ''' <summary>Partial match (A-> AAABBB, AAAB and so on).</summary>
        Contains = 1

        ''' <summary>Prefix match (A-> AAA, AAB and so on).</summary>
        StartsWith = 2

        ''' <summary>Suffix match (A-> BAA, BBA and so on).</summary>
        EndsWith = 3

        ''' <summary>Case-insensitive wildcard match with * and ? support.</summary>
        Wildcard = 4

        ''' <summary>Partial match with regular expression.</summary>
        Regex = 5
    End Enum

    ''' <summary>
    ''' Specifies logical combination of multiple column conditions.
    ''' </summary>
    <ComVisible(True)>
    Public Enum ColumnLogic
        ''' <summary>Item is included if ANY column matches (OR logic).</summary>
        MatchAny = 0

        ''' <summary>Item is included only if ALL columns match (AND logic).</summary>
        MatchAll = 1
    End Enum


    ''' <summary>
    ''' Internal per-column matcher that pre-computes patterns for efficient repeated matching.
    ''' </summary>
    Private Class ColumnMatcher
        Public ColumnInd As Integer         ' 1-based column index
        Public MatchMode As ListCOM.MatchMode       ' Match mode for this column
        ''' <summary>
        ''' Only the collection for the chosen mode is created; the other two stay Nothing. IsMatch
        ''' reads only the one that matches MatchMode. With no values, every mode returns False.
        ''' </summary>
        Public ExactSet As HashSet(Of String)                          ' Pre-built set for Exact match (O(1) lookup)
        Public FuzzyPatterns As List(Of String)                        ' Patterns for Contains/StartsWith/EndsWith/Wildcard
        Public RegexPatterns As List(Of System.Text.RegularExpressions.Regex)  ' Compiled Regex objects

        ''' <summary>
        ''' Initializes a ColumnMatcher, pre-processing all comparison values
        ''' according to the specified match mode.
        ''' </summary>
        ''' <param name="colInd">1-based column index to which this matcher applies.</param>
        ''' <param name="values">ListCOM whose items are the reference values for this column.</param>
        ''' <param name="mode">Match mode to apply when testing cell values.</param>
        Public Sub New(colInd As Integer, values As ListCOM, mode As ListCOM.MatchMode)
            Me.ColumnInd = colInd
            Me.MatchMode = mode

            Select Case mode
                Case ListCOM.MatchMode.Exact
                    ' Build a HashSet with OrdinalIgnoreCase comparer for O(1) exact lookups
                    Me.ExactSet = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To values.Count - 1
                        ' A Nothing value becomes "", so it matches Nothing or empty cells.
                        ' Duplicates, including ones that differ only in case, are ignored by the
                        ' set.
                        Me.ExactSet.Add(values(i)?.ToString() & "")
                    Next

                Case ListCOM.MatchMode.Contains, ListCOM.MatchMode.StartsWith, ListCOM.MatchMode.EndsWith, ListCOM.MatchMode.Wildcard
                    ' Store patterns for case-insensitive fuzzy matching
                    Me.FuzzyPatterns = New List(Of String)()
                    For i As Integer = 0 To values.Count - 1
                        ' Empty patterns are kept. An empty pattern matches every cell in
                        ' Contains, StartsWith and EndsWith. In Wildcard mode it becomes "^$" and
                        ' matches only an empty cell.
                        Me.FuzzyPatterns.Add(values(i)?.ToString() & "")
                    Next

                Case ListCOM.MatchMode.Regex
                    ' Pre-compile Regex objects for efficient repeated matching
                    Me.RegexPatterns = New List(Of System.Text.RegularExpressions.Regex)()
                    For i As Integer = 0 To values.Count - 1
                        Dim pat As String = values(i)?.ToString() & ""
                        ' Empty patterns are skipped because an empty regex would match every
                        ' cell. If every value is empty, the list stays empty and no cell matches.
                        ' An invalid pattern throws from the Regex constructor, so the matcher is
                        ' never built.
                        If Not String.IsNullOrEmpty(pat) Then
                            Me.RegexPatterns.Add(New System.Text.RegularExpressions.Regex(pat, System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                        End If
                    Next
            End Select
        End Sub

        ''' <summary>
        ''' Determines whether the specified cell value matches this column's filter criteria.
        ''' </summary>
        ''' <param name="cellValue">The cell value to test (converted to String internally).</param>
        ''' <returns>True if the cell value matches; False otherwise.</returns>
        Public Function IsMatch(cellValue As Object) As Boolean
            ' A Nothing cell is compared as "", the same way Nothing values were stored.
            Dim s As String = If(cellValue?.ToString(), String.Empty)

            Select Case Me.MatchMode
                Case ListCOM.MatchMode.Exact
                    Return Me.ExactSet.Contains(s)

                Case ListCOM.MatchMode.Contains
                    For Each p In Me.FuzzyPatterns
                        If s.IndexOf(p, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
                    Next
                    Return False

                Case ListCOM.MatchMode.StartsWith
                    For Each p In Me.FuzzyPatterns
                        If s.StartsWith(p, StringComparison.OrdinalIgnoreCase) Then Return True
                    Next
                    Return False

                Case ListCOM.MatchMode.EndsWith
                    For Each p In Me.FuzzyPatterns
                        If s.EndsWith(p, StringComparison.OrdinalIgnoreCase) Then Return True
                    Next
                    Return False

                Case ListCOM.MatchMode.Wildcard
                    For Each p In Me.FuzzyPatterns
                        If IsWildcardMatch(s, p) Then Return True
                    Next
                    Return False

                Case ListCOM.MatchMode.Regex
                    For Each re In Me.RegexPatterns
                        If re.IsMatch(s) Then Return True
                    Next
                    Return False
            End Select

            ' This is reached only for a MatchMode value outside the enum. No collection was built
            ' for such a value, so the cell never matches.
            Return False
        End Function

        ''' <summary>
        ''' Determines whether the specified cell value matches the wildcard pattern,
        ''' supporting * (any characters) and ? (single character).
        ''' </summary>
        ''' <param name="input">The cell value string to test.</param>
        ''' <param name="pattern">The wildcard pattern (may contain * and ?).</param>
        ''' <returns>True if the input matches the pattern; False otherwise.</returns>
        Private Function IsWildcardMatch(input As String, pattern As String) As Boolean
            ' Regex.Escape turns * into \* and ? into \?, so these two replacements restore them
            ' as wildcards while every other character stays literal. For example, "A*B?" becomes
            ' "^A.*B.$", which matches "AxyzBq" but not "AB". The anchors make the pattern match
            ' the whole cell, not part of it.
            Dim regexPattern As String = "^" & System.Text.RegularExpressions.Regex.Escape(pattern) _
                .Replace("\*", ".*") _
                .Replace("\?", ".") & "$"
            Return System.Text.RegularExpressions.Regex.IsMatch(input, regexPattern,
                System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        End Function
    End Class

#End Region
#Region "Transform Logic"
    ''' <summary>
    ''' Comparer that compares two objects using a transform function.
    ''' A string transform function (LEFT, RIGHT, MID, TRIM, etc.) is applied to each item
    ''' before comparison. If keyName is set, the value is first extracted from the item
    ''' using ExtractProperty; otherwise the item itself is treated as a string.
    ''' </summary>
    Partial Private Class TextTransformComparer
        Implements IComparer(Of Object)

        ''' <summary>
        ''' Converts the specified object to a string and applies the configured transform
        ''' function (LEFT, RIGHT, MID, LEN, TRIM, LTRIM, RTRIM, LCASE, UCASE, REGEX, etc.).
        ''' If keyName is set, the value is first extracted from the item using ExtractProperty.
        ''' </summary>
        ''' <param name="obj">The item to transform.</param>
        ''' <returns>The transformed string, or an empty string if obj is Nothing.</returns>
        Private Function Transform(obj As Object) As String
            ' First, reduce to string-oriented value
            Dim target As Object = obj
            ' With a key name, the extracted value is transformed instead of the item itself.
            If Not String.IsNullOrEmpty(_keyName) Then
                ' When keyName is specified, treat the item as an object and extract the nested value
                target = ExtractProperty(obj, _keyName)
            End If

            ' A missing item or key, or an empty string, skips the function and yields "".
            If target Is Nothing Then
                Return ""
            End If

            Dim s As String = Convert.ToString(target)
            If String.IsNullOrEmpty(s) Then
                Return ""
            End If

            ' Function names are matched case-sensitively in upper case. An unrecognised name
            ' leaves the text unchanged.
            Select Case _func
                Case "LEFT", "L"
                    ' LEFT(value, length) — extract characters from the beginning
                    Dim len As Integer = Convert.ToInt32(_param)
                    ' Left and Right throw on a negative length, so the length is clamped to
                    ' 0..Len(s). A Nothing parameter converts to 0 and gives "". For example, LEFT
                    ' with 3 on "abcdef" gives "abc".
                    If len < 0 Then len = 0
                    If len > s.Length Then len = s.Length
                    Return Left(s, len)

                Case "RIGHT", "R"
                    ' RIGHT(value, length) — extract characters from the end
                    Dim len As Integer = Convert.ToInt32(_param)
                    If len < 0 Then len = 0
                    If len > s.Length Then len = s.Length
                    Return Right(s, len)

                Case "MID", "M"
                    ' MID(value, start[, length]) — start is 1-based
                    Dim start As Integer = 1
                    ' A length of -1 means the rest of the string from start.
                    Dim length As Integer = -1

                    ' The parameter is either a single start or an array (start, length).
                    ' GetLowerBound is used because VBA arrays may start at 1. For example,
                    ' Array(2, 3) on "abcdef" gives "bcd".
                    If _param IsNot Nothing AndAlso Not TypeOf _param Is Missing Then
                        If TypeOf _param Is Array Then
                            Dim arr As Array = CType(_param, Array)
                            If arr.Length >= 1 Then
                                start = Convert.ToInt32(arr.GetValue(arr.GetLowerBound(0)))
                            End If
                            If arr.Length >= 2 Then
                                length = Convert.ToInt32(arr.GetValue(arr.GetLowerBound(0) + 1))
                            End If
                        Else
                            start = Convert.ToInt32(_param)
                        End If
                    End If

                    ' Mid throws when start is below 1, so smaller values are raised to 1.
                    If start < 1 Then start = 1

                    If length < 0 Then
                        Return Mid(s, start)
                    Else
                        If length > s.Length Then length = s.Length
                        Return Mid(s, start, length)
                    End If

                Case "LEN", "LENGTH"
                    ' LEN(value) — get the character count (returned as string)
                    Return Len(s).ToString()

                Case "TRIM", "T"
                    ' TRIM(value) — remove leading and trailing whitespace
                    Return s.Trim()

                Case "LTRIM", "LT"
                    ' LTRIM(value) — remove leading whitespace
                    Return s.TrimStart()

                Case "RTRIM", "RT"
                    ' RTRIM(value) — remove trailing whitespace
                    Return s.TrimEnd()

                Case "LCASE", "LOWER"
                    ' LCASE(value) — convert to lowercase
                    Return s.ToLowerInvariant()

                Case "UCASE", "UPPER"
                    ' UCASE(value) — convert to uppercase
                    Return s.ToUpperInvariant()

                Case "REGEX", "RX"
                    ' REGEX(pattern) — return the first substring matching the regex
                    Dim pattern As String = ListCOM.ConvertToString(_param, "")
                    ' An empty pattern returns the whole text. Unlike the Regex filter mode, this
                    ' match is case-sensitive.
                    If String.IsNullOrEmpty(pattern) Then
                        Return s
                    End If
                    Try
                        Dim match As System.Text.RegularExpressions.Match =
                        System.Text.RegularExpressions.Regex.Match(s, pattern)
                        If match.Success Then
                            Return match.Value
                        Else
                            Return ""
                        End If
                    Catch ex As System.Text.RegularExpressions.RegexMatchTimeoutException
                        Return ""
                    End Try

                Case Else
                    Return s
            End Select
        End Function

        ''' <summary>
        ''' Extracts the value named keyName from the specified object, looking first for a
        ''' public property, then for a public field, then for a key of an IDictionary.
        ''' </summary>
        ''' <param name="obj">The object to read from.</param>
        ''' <param name="keyName">The property, field or dictionary key name.</param>
        ''' <returns>The extracted value, or Nothing if it is not found.</returns>
        Private Function ExtractProperty(ByVal obj As Object, ByVal keyName As String) As Object
            If obj Is Nothing Then
                Return Nothing
            End If

            Dim t As Type = obj.GetType()

            ' 1. Property (public)
            Dim pi As PropertyInfo = t.GetProperty(keyName)
            ' A public property wins over a field or dictionary key of the same name. The name
            ' lookup is case-sensitive.
            If pi IsNot Nothing Then
                Return pi.GetValue(obj, Nothing)
            End If

            ' 2. Field (public)
            Dim fi As FieldInfo = t.GetField(keyName)
            If fi IsNot Nothing Then
                Return fi.GetValue(obj)
            End If

            ' 3. IDictionary（Dictionary(Of String, Variant) / VBA Collection 等）
            Dim dict As IDictionary = TryCast(obj, IDictionary)
            ' The key test uses the dictionary's own key comparison.
            If dict IsNot Nothing AndAlso dict.Contains(keyName) Then
                Return dict(keyName)
            End If

            Return Nothing
        End Function

    End Class

#End Region

#Region "event delegates"

    Public Delegate Sub ItemAddedEventHandler(index As Integer, item As Object)

    Public Delegate Sub ItemInsertedEventHandler(index As Integer, item As Object)

    Public Delegate Sub ItemRemovedAtEventHandler(index As Integer, item As Object)

    Public Delegate Sub ItemRemovedEventHandler(item As Object)

    Public Delegate Sub ListClearedEventHandler()

#End Region

End Class


#Region "COM interop ComparerAdapter"

    ''' <summary>
    ''' VBA のコンパレータ オブジェクトを IComparer(Of Object) として扱うアダプター
    ''' </summary>
    Friend Class VbaComparerAdapter
        Implements IComparer(Of Object)

        Private _comparer As Object

        Public Sub New(comparer As [Object])
            _comparer = comparer
        End Sub

        Public Function Compare(x As [Object], y As [Object]) As Integer Implements IComparer(Of [Object]).Compare
            ' An omitted VBA optional argument arrives as Missing and is treated like no comparer.
            If _comparer Is Nothing OrElse TypeOf _comparer Is Missing Then
                Return DefaultCompare(x, y)
            End If

            ' .NET の IComparer があるならそれを最優先
            Dim net As IComparer(Of Object) = TryCast(_comparer, IComparer(Of Object))
            ' A .NET comparer is used directly, without the late-bound call.
            If net IsNot Nothing Then
                Return net.Compare(x, y)
            End If

            Try
                ' Any failure, such as no Compare member or a result that cannot be converted,
                ' falls back to DefaultCompare for that pair. Convert.ToInt32 rounds a fractional
                ' result, so 0.4 becomes 0 (equal).
                Return Convert.ToInt32(CallByName(_comparer, "Compare", CallType.Method, x, y))
            Catch ex As Exception
                Return DefaultCompare(x, y)
            End Try
        End Function

        Private Shared Function DefaultCompare(x As [Object], y As [Object]) As Integer
            ' Nothing sorts before any value.
            If x Is Nothing AndAlso y Is Nothing Then
                Return 0
            ElseIf x Is Nothing Then
                Return -1
            ElseIf y Is Nothing Then
                Return 1
            End If

            ' IComparable なら使う（値型など）
            If TypeOf x Is IComparable AndAlso TypeOf y Is IComparable AndAlso x.[GetType]() Is y.[GetType]() Then
                Return (DirectCast(x, IComparable)).CompareTo(y)
            End If

            ' 数値だけ数として比較（ADO Variant / VB 数値限定）
            If IsNumeric(x) AndAlso IsNumeric(y) Then
                ' Mixed numeric types are compared as Decimal. For example, 3 (Integer) against
                ' 2.5 (Double) compares 3D with 2.5D and returns 1.
                Return Convert.ToDecimal(x).CompareTo(Convert.ToDecimal(y))
            End If

            ' それ以外は文字列としてカルチャ比較
            Return [String].Compare(Convert.ToString(x), Convert.ToString(y), StringComparison.CurrentCulture)
        End Function

        Private Shared Function IsNumeric(value As [Object]) As Boolean
            If value Is Nothing Then
                Return False
            End If

            ' Only these types count as numbers. Strings such as "10" and unsigned or SByte values
            ' fall through to culture string comparison.
            Return TypeOf value Is [Byte] OrElse _
                   TypeOf value Is Int16 OrElse _
                   TypeOf value Is Int32 OrElse _
                   TypeOf value Is Int64 OrElse _
                   TypeOf value Is [Single] OrElse _
                   TypeOf value Is [Double] OrElse _
                   TypeOf value Is [Decimal]
        End Function
    End Class

#End Region

End Namespace
