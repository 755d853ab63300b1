Imports LC = VelreDex.ListCOM
Imports DC = VelreDex.DictionaryCOM
Imports JC = VelreDex.JsonCOM
Imports SC = VelreDex.StringCOM
Imports RC = VelreDex.RegexCOM

''' <summary>Nucleus: ListCOM, DictionaryCOM, JsonCOM, StringCOM/StringChain and RegexCOM through the
''' library's own classes, then the library's own TestMode checks of these classes.</summary>
Public Class NucleusTests

    ' ---------- ListCOM ----------

    <Fact>
    Public Sub ListCOM_BuildsFiltersSortsAndExports()
        Dim list As New LC.ListCOM()
        ' AddString splits on commas, trims each piece and drops the empty one; Distinct removes
        ' the second pear, and Sort gives apple, fig, pear.
        list.AddString(" pear, apple ,pear,, fig").Distinct().Sort()
        Assert.Equal("[""apple"",""fig"",""pear""]", list.ToJson())
        ' Each comma piece of the filter acts as a substring: "app" keeps apple, "ear" keeps pear,
        ' and fig matches neither.
        Assert.Equal(New String() {"apple", "pear"}, list.FilterByText("app,ear").ToArrayOfStrings())
        ' The default base 1 gives a 1-based array, also for nested lists inside To2DArray.
        Assert.Equal("apple", CType(list.ToArray1D(), Array).GetValue(1))
        Dim nested As New LC.ListCOM()
        ' nested holds one row ["k", ["v"]]; To2DArray(1,2) is that row's second cell, itself
        ' turned into a 1-based array, so GetValue(1) is "v".
        nested.Add(New LC.ListCOM().Add("k").Add(New LC.ListCOM().Add("v")))
        Assert.Equal("v", CType(nested.To2DArray()(1, 2), Array).GetValue(1))
    End Sub

    <Fact>
    Public Sub ListCOM_DefaultIndexerToleratesOutOfRange_ItemsThrows()
        Dim list As New LC.ListCOM()
        list.Add("a").Add("b")
        ' The default indexer is 0-based, so list(1) is the second item.
        Assert.Equal("b", list(1))
        ' Reading past the end gives Nothing, and the write on the next line is ignored, so the
        ' count stays 2; Items, by contrast, throws.
        Assert.Null(list(5))
        list(5) = "x"
        Assert.Equal(2, list.Count)
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() list.Items(5))
    End Sub

    <Fact>
    Public Sub ListCOM_SyncSortKeepsRowsTogether()
        Dim names As New LC.ListCOM(), qty As New LC.ListCOM()
        names.Add("b").Add("c").Add("a")
        qty.Add(2).Add(3).Add(1)
        Dim lists As New LC.ListCOM()
        lists.Add(names).Add(qty)
        ' The lists are packed, sorted on column 0 with True, and unpacked; names b, c, a come out
        ' c, b, a, and qty follows row by row as 3, 2, 1.
        Dim sorted = lists.UnpackListBoxLists(lists.SyncSortListBoxLists(lists.PackToListBoxLists(lists), 0, True))
        Assert.Equal(New String() {"c", "b", "a"}, CType(sorted(0), LC.ListCOM).ToArrayOfStrings())
        Assert.Equal(New String() {"3", "2", "1"}, CType(sorted(1), LC.ListCOM).ToArrayOfStrings())
    End Sub

    <Fact>
    Public Sub ListCOM_AddRangeCX_RefusedWithoutLicence()
        Dim list As New LC.ListCOM()
        list.Add("keep")
        ' AddRangeCX returns an empty result and leaves the existing item as the only one.
        Dim result = list.AddRangeCX(New Object() {"x", "y"})
        Assert.Equal(0, result.Count)
        Assert.Equal(1, list.Count)
    End Sub

    ' ---------- DictionaryCOM ----------

    <Fact>
    Public Sub DictionaryCOM_IndexesThroughInterfaceAndRoundTripsVbaDictionary()
        Dim d As DC.IDictionaryCOM = New DC.DictionaryCOM()
        d.Add("a", 1).Add("b", "two")
        ' The key " c " is trimmed, so the read under "c" finds 3.5.
        d(" c ") = 3.5
        Assert.Equal(3.5, d("c"))
        ' A missing key reads as Nothing instead of throwing.
        Assert.Null(d("missing"))
        Assert.Equal(3, d.Count)

        ' ToDictionary returns a late-bound VBA-style dictionary, so Count and the copy below go
        ' through late binding.
        Dim vba As Object = d.ToDictionary()
        Assert.Equal(3, CInt(vba.Count))
        Dim copy As New DC.DictionaryCOM()
        copy.AddFromVbaDict(vba)
        Assert.Equal("two", copy("b"))
        Assert.True(copy.Exists("c"))
    End Sub

    <Fact>
    Public Sub DictionaryCOM_AddCX_RefusedWithoutLicence()
        Dim d As New DC.DictionaryCOM()
        ' No key is stored and the result is empty.
        Dim result = d.AddCX("k", 1)
        Assert.Equal(0, result.Count)
        Assert.False(d.Exists("k"))
    End Sub

    ' ---------- JsonCOM ----------

    <Fact>
    Public Sub JsonCOM_SetsReadsDeletesAndSortsByPath()
        Dim j As New JC.JsonCOM()
        Dim json = j.SetJsonValue("{""a"":{}}", "a.b", "7")
        Assert.Equal("7", j.GetJsonValue(json, "a.b"))
        Assert.True(j.ExistsPath(json, "a.b"))
        ' DeleteJsonValue returns new text; json itself still holds a.b.
        Assert.False(j.ExistsPath(j.DeleteJsonValue(json, "a.b"), "a.b"))

        ' A record without the path sorts first; the others follow by number.
        Dim sorted = j.SortJsonArray("[{""n"":2,""id"":""x""},{""id"":""y""},{""n"":1,""id"":""z""}]", "$.n")
        Assert.Equal("y,z,x", String.Join(",", Newtonsoft.Json.Linq.JArray.Parse(sorted).Select(Function(t) CStr(t("id")))))

        ' A wildcard path takes "v1|v2" or a ListCOM one value per matched node.
        Assert.Equal("{""u"":[{""s"":""90""},{""s"":""95""}]}", j.SetJsonValues("{""u"":[{""s"":0},{""s"":0}]}", "u[*].s", "90|95"))
        Assert.Equal("{""u"":[{""s"":""a""},{""s"":""b""}]}", j.SetJsonValues("{""u"":[{""s"":0},{""s"":0}]}", "u[*].s", New LC.ListCOM().Add("a").Add("b")))
    End Sub

    <Fact>
    Public Sub JsonCOM_HasCacheIsFalseForAClearedOrUnknownSlot()
        Dim j As New JC.JsonCOM()
        j.SetCache("{}", "C", "t")
        Assert.True(j.HasCache("C"))
        j.ClearCache("C")
        Assert.False(j.HasCache("C"))
        ' A slot that was never set reads False rather than throwing.
        Assert.False(j.HasCache("X"))
    End Sub

    <Fact>
    Public Sub JsonCOM_VbaDictionaryConversionsAndErrors()
        Dim j As New JC.JsonCOM()
        Dim vba As Object = j.JsonTo("{""k"":""v"",""n"":1}", "vbadict")
        ' The keys keep their JSON order, k then n.
        Assert.Equal(New Object() {"k", "n"}, CType(vba.Keys(), Object()))
        ' The round trip gives the same text, with n still a number.
        Assert.Equal("{""k"":""v"",""n"":1}", j.DictionaryToJson(vba))
        ' A JSON array is no object and a plain Object is no dictionary; both raise
        ' ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() j.JsonToDictionary("[1,2]"))
        Assert.Throws(Of ArgumentException)(Function() j.DictionaryToJson(New Object()))
    End Sub

    ' ---------- StringCOM / StringChain ----------

    <Fact>
    Public Sub StringChain_ChainsAndStopsAtFirstError()
        Dim chain As New SC.StringChain()
        ' Trim gives "Hello World", Replace gives "Hello VB", and ToUpperCase gives the result.
        Assert.Equal("HELLO VB", chain.Load("  Hello World ").Trim().Replace("World", "VB").ToUpperCase().Value)

        ' "(" is no valid regex, so RegexReplace fails, Wrap is not applied, Value keeps "ABC"
        ' from before the failure, and LastError carries the failing step's name.
        Dim failed = chain.Load("abc").ToUpperCase().RegexReplace("(", "x").Wrap("<", ">")
        Assert.True(failed.HasError)
        Assert.StartsWith("[RegexReplace]", failed.LastError)
        Assert.Equal("ABC", failed.Value)
    End Sub

    <Fact>
    Public Sub StringCOM_ReplaceBatchAndMatchesPattern()
        Dim s As New SC.StringCOM()
        ' The comma-split find list pairs by position with the array: a becomes 1, b becomes 2,
        ' and c is untouched.
        Assert.Equal("1-2-c", s.ReplaceBatch("a-b-c", "a,b", New Object() {"1", "2"}))
        ' Mode "S" matches "invoice" against "Invoice-2024" regardless of case.
        Assert.True(s.MatchesPattern("Invoice-2024", "invoice", "S"))
        Assert.True(s.MatchesPattern("A12", "^a\d+$", "regex"))
        ' An invalid regex gives False instead of an exception, and empty input gives False in
        ' mode "C".
        Assert.False(s.MatchesPattern("A12", "(", "regex"))
        Assert.False(s.MatchesPattern("", "x", "C"))
    End Sub

    ' ---------- RegexCOM ----------

    <Fact>
    Public Sub RegexCOM_KeywordPatternWithValueFilter()
        Dim r As New RC.RegexCOM()
        ' GetPatt also sets r's pattern and value filter: the returned regex alone matches "5",
        ' but r.IsMatch rejects 5 and accepts 12.
        Dim pattern = r.GetPatt("数字+大于10", True)
        Assert.True(New System.Text.RegularExpressions.Regex(pattern).IsMatch("5"))
        Assert.False(r.IsMatch("qty 5"))
        Assert.True(r.IsMatch("qty 12"))
        ' Every \d+ match is replaced, both 1 and 22.
        Assert.Equal("a-#-#", r.Replace("a-1-22", "#", "\d+"))
    End Sub

    <Fact>
    Public Sub RegexCOM_NoPatternAndInvalidPattern()
        Dim r As New RC.RegexCOM()
        ' With no pattern set, IsMatch throws.
        Assert.Throws(Of InvalidOperationException)(Function() r.IsMatch("abc"))
        Assert.False(r.IsValidPattern("(ab"))
        Assert.True(r.IsValidPattern("(ab)"))
    End Sub

    <Fact>
    Public Sub RegexCOM_ConstructorKeepsOptionsThatHaveNoFlag()
        ' ECMAScript limits \w to ASCII letters, digits and the underscore.
        Assert.False(New RC.RegexCOM("^\w+$", System.Text.RegularExpressions.RegexOptions.ECMAScript).IsMatch("é"))
    End Sub

    ' ---------- the library's own checks (TestMode) ----------

    <Fact>
    Public Sub TestListData_Passes()
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf VelreDex.TestMode.TestListData.Main))
    End Sub

    <Fact>
    Public Sub TestDictData_Passes()
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf VelreDex.TestMode.TestDictData.Main))
    End Sub

    <Fact>
    Public Sub TestJsonData_Passes()
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf VelreDex.TestMode.TestJsonData.Main))
    End Sub

    <Fact>
    Public Sub TestStringData_Passes()
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf VelreDex.TestMode.TestStringData.Main))
    End Sub

    <Fact>
    Public Sub TestRegexData_Passes()
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf VelreDex.TestMode.TestRegexData.Main))
    End Sub

    ' ---------- DictionaryCOM, JsonCOM: rules and error paths ----------

    <Fact>
    Public Sub DictionaryCOM_AddJsonKeepsDateTextAndReplaceKeysLosesNoValue()
        Dim d As New DC.DictionaryCOM()
        ' A date-like string stays text and is not turned into a date.
        d.AddJSON("{""t"":""2024-01-02T03:04:05""}")
        Assert.Equal("2024-01-02T03:04:05", d("t"))
        d.Add("a1", 1).Add("a2", 2)
        ' Removing digits turns a1 and a2 into the same key, yet the count stays 3, so neither
        ' value is lost.
        d.ReplaceKeys("\d", "")
        Assert.Equal(3, d.Count)
    End Sub

    <Fact>
    Public Sub JsonCOM_CopyArrayItemsCopiesNamedItemsInOrder()
        Dim j As New JC.JsonCOM()
        ' Traced as sequential inserts: a copy of item 0 at index 1 gives a,a,b,c; then a copy of
        ' item 2 at index 0 gives c,a,a,b,c.
        Assert.Equal("[""c"",""a"",""a"",""b"",""c""]", j.CopyArrayItems("[""a"",""b"",""c""]", "$", "0,2", "1,0"))
        ' A position of -1 appends the copies at the end in the listed order.
        Assert.Equal("[""a"",""b"",""c"",""a"",""b"",""c""]", j.CopyArrayItems("[""a"",""b"",""c""]", "$", "0,1,2", -1))
    End Sub

    <Fact>
    Public Sub JsonCOM_ExtractAndRemoveNestedField()
        ' Only the nested data.user is removed; the top-level user stays, and the result's
        ' ModifiedJson entry holds the new text.
        Dim r = New JC.JsonCOM().CMExtractAndRemoveFields("[{""user"":""u"",""data"":{""user"":""a"",""pw"":1}}]", "data.user")
        Assert.Equal("[{""user"":""u"",""data"":{""pw"":1}}]", r("ModifiedJson"))
    End Sub

    <Fact>
    Public Sub JsonCOM_ReadsSingleValueLargeIntegerAndQuotedText()
        Dim j As New JC.JsonCOM()
        ' GetJsonValuePure returns a collection whose first element here is the number 5.
        Assert.Equal(5.0, CDbl(j.GetJsonValuePure("{""a"":5}", "a")(0)))
        ' 3000000000 is beyond Int32, yet it comes back as the same numeric value.
        Assert.Equal(3000000000.0, CDbl(j.GetJsonValueAny("{""n"":3000000000}", "n")))
        ' s holds the JSON text of an object whose only field a is 5 followed by a quote; the
        ' result puts that value straight under s, with the quote still escaped.
        Assert.Equal("{""s"":""5\""""}", j.FlattenObjectString("{""s"":""{\""a\"":\""5\\\""\""}""}", "s"))
    End Sub

    ' ---------- ListCOM, RegexCOM, StringCOM: rules and error paths ----------

    <Fact>
    Public Sub ListCOM_InsertColumnsKeepsShortRowsInPlace()
        Dim table As New LC.ListCOM()
        table.Add(New LC.ListCOM().Add("a").Add("b").Add("c")).Add(New LC.ListCOM().Add("d"))
        ' One "x" column goes in as the second cell; the one-cell row is padded to the table's
        ' width of three, giving d, x, "", "".
        table.InsertColumns(2, 1, "x")
        Assert.Equal(New String() {"a", "x", "b", "c"}, CType(table(0), LC.ListCOM).ToArrayOfStrings())
        Assert.Equal(New String() {"d", "x", "", ""}, CType(table(1), LC.ListCOM).ToArrayOfStrings())
    End Sub

    <Fact>
    Public Sub ListCOM_ForEachCallsBackForEveryItem()
        Dim list As New LC.ListCOM()
        list.Add("a").Add("b")
        Dim seen As New List(Of Object)
        ' The action runs once per item, in list order.
        list._ForEach(New Action(Of Object)(AddressOf seen.Add))
        Assert.Equal(New Object() {"a", "b"}, seen.ToArray())
    End Sub

    <Fact>
    Public Sub ListCOM_UnionAndExceptGiveDistinctValuesWithoutEmpties()
        Dim list As New LC.ListCOM()
        list.Add("a").Add("A").Add("").Add("a")
        Dim other As New LC.ListCOM()
        other.Add("b")
        ' With these flags, "a", "A" and the repeated "a" collapse into one value, and the empty
        ' string is dropped.
        Assert.Equal(New String() {"a", "b"}, list.Union(other, True, False, True).ToArrayOfStrings())
        Assert.Equal(New String() {"a"}, list.Except(other, True, False, True).ToArrayOfStrings())
    End Sub

    <Fact>
    Public Sub ListCOM_TextReplaceIgnoringCaseInsertsDollarTextAsGiven()
        Dim list As New LC.ListCOM()
        list.Add("Shipping: free")
        ' "FREE" matches "free" ignoring case, and "$0.50" goes in literally rather than being
        ' read as a group reference.
        Assert.Equal("Shipping: $0.50", list.TextReplace("FREE", "$0.50", True)(0))
    End Sub

    <Fact>
    Public Sub RegexCOM_ReplaceCountNegativeWithFilterReplacesEveryPassingMatch()
        Dim r As New RC.RegexCOM()
        ' Count -1 applies to every match, but the filter passes only 200 and 500, so 50 and 30
        ' stay.
        Assert.Equal("50 X 30 X", r.ReplaceCount("50 200 30 500", "X", -1, "数字+大于100", True))
    End Sub

    <Fact>
    Public Sub RegexCOM_FailedCompileOrExtractLeavesEarlierStateInPlace()
        Dim r As New RC.RegexCOM()
        r.Compile("数字+大于10", useKeywords:=True)
        ' The failed Compile leaves the earlier pattern "[0-9]+" and its filter in place, so "qty
        ' 5" still fails.
        Assert.ThrowsAny(Of ArgumentException)(Function() r.Compile("("))
        Assert.Equal("[0-9]+", r.Pattern)
        Assert.False(r.IsMatch("qty 5"))
        r.Compile("\d+")
        ' The bad pattern makes ExtractMatches return "" while the earlier \d+, compiled without a
        ' filter, stays, so "qty 5" now matches.
        Assert.Equal("", r.ExtractMatches("qty 5", "(\d+大于10"))
        Assert.True(r.IsMatch("qty 5"))
    End Sub

    <Fact>
    Public Sub RegexCOM_RegexOpReadsOneBasedSheetColumn()
        ' Two rows by one column with lower bounds 1, shaped like a sheet range.
        Dim cells = Array.CreateInstance(GetType(Object), New Integer() {2, 1}, New Integer() {1, 1})
        cells.SetValue("a1", 1, 1)
        cells.SetValue("b22", 2, 1)
        ' Each cell contributes its \d+ match, giving 1 and 22.
        Dim res = CType(New RC.RegexCOM().RegexOp(cells, "\d+"), LC.ListCOM)
        Assert.Equal(New String() {"1", "22"}, res.ToArrayOfStrings())
    End Sub

    <Fact>
    Public Sub StringCOM_SliceBackwardFromPastTheEndAndRemovePastTheEnd()
        Dim s As New SC.StringCOM()
        ' Start 99 is clamped to the last character, and step -1 walks back until it stops before
        ' index 0, so h is left out.
        Assert.Equal("olle", s.Slice("hello", 99, 0, -1))
        ' Removing 10 characters from index 3 is clamped to the end of the string, leaving "hel".
        Assert.Equal("hel", s.Remove("hello", 3, 10))
    End Sub

End Class
