' Implements the lookup, refresh and bulk-update members of FormControlCache over the cached
' ControlInfo entries in _flatList, with dictionaries keyed by name, caption, value, tag and type
' that allow quick whole-key lookups. The lookup and refresh members call EnsureCache first and
' return Nothing, zero, False or an empty list when it fails. Single-result lookups return the
' first qualifying entry in _flatList order. The Set… members get a ListCOM from the GetBy…
' members and pass it to SetPropertyToList or SetBackColorToList, which assign late-bound and skip
' any control that throws. RefreshValues and RefreshValueByName re-read live values and keep
' _valueIndex in step with each entry's cached Value.
Namespace FormControlCache

    Partial Public Class FormControlCache
        Implements IFormControlCache

        '============================================================================
        '  内部キャッシュ（フラットリスト＋インデックス）
        '============================================================================

        ''' <summary>
        ''' Caption / Value / Tag のいずれかがパターンに一致する最初のコントロールを取得
        ''' </summary>
        Public Function GetControlByShow(showPattern As String, Optional matchMode As Integer = 5) As Object Implements IFormControlCache.GetControlByShow
            ' An empty or Nothing pattern returns Nothing without building or scanning the cache.
            If String.IsNullOrEmpty(showPattern) Then Return Nothing
            If Not EnsureCache() Then Return Nothing

            ' Entries are tried in _flatList order and, within each entry, Caption, then Value,
            ' then Tag, and OrElse stops at the first field that matches. Field order matters only
            ' inside one entry: if entry 1 has Tag "OK" and entry 2 has Caption "OK", entry 1 is
            ' returned.
            For Each ci As ControlInfo In _flatList
                If MatchMultiPattern(ci.Caption, showPattern, matchMode) OrElse
                   MatchMultiPattern(ci.Value, showPattern, matchMode) OrElse
                   MatchMultiPattern(ci.Tag, showPattern, matchMode) Then
                    Return ci.ControlObject
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Show マッチしたコントロールから指定プロパティを取得
        ''' 同じ CtrlId は1件にまとめる
        ''' </summary>
        Public Function GetPropertiesByShow(showPattern As String, propertyName As String,
                                             Optional matchMode As Integer = 5,
                                             Optional returnFirst As Boolean = False) As ListCOM.ListCOM Implements IFormControlCache.GetPropertiesByShow
            Dim result As New ListCOM.ListCOM()
            ' Unlike GetControlByShow, an empty showPattern does not cause an early return and is
            ' passed to MatchMultiPattern as it is. An empty propertyName or a failed EnsureCache
            ' gives an empty list rather than Nothing, so callers can always read Count.
            If String.IsNullOrEmpty(propertyName) OrElse Not EnsureCache() Then Return result

            ' HashSet.Add returns False for an id that has already been added, and that is what
            ' makes the condition below drop repeats.
            Dim processedIds As New HashSet(Of Integer)()

            For Each ci As ControlInfo In _flatList
                If MatchMultiPattern(ci.Caption, showPattern, matchMode) OrElse
                   MatchMultiPattern(ci.Value, showPattern, matchMode) OrElse
                   MatchMultiPattern(ci.Tag, showPattern, matchMode) Then
                    ' CtrlId が設定されている場合は重複排除
                    If ci.CtrlId = 0 OrElse processedIds.Add(ci.CtrlId) Then
                        ' Entries with CtrlId 0 skip the set and are all kept. For a non-zero id,
                        ' only the first matching entry adds a value. Matches with CtrlId 7, 0, 7,
                        ' 0 add three values: the first 7 and both zeros.
                        result.Add(GetPropertyFromInfo(ci, propertyName))
                        ' With returnFirst the list holds at most one value: the first one that
                        ' passed the duplicate check.
                        If returnFirst Then Return result
                    End If
                End If
            Next
            ' The list holds property strings from GetPropertyFromInfo, not control objects, in
            ' _flatList order.
            Return result
        End Function

        ''' <summary>
        ''' ControlInfo から指定プロパティ文字列を取得
        ''' キャッシュ済みフィールド優先、それ以外は遅延バインディング（動的プロパティ対応）
        ''' </summary>
        Private Function GetPropertyFromInfo(info As ControlInfo, propertyName As String) As String
            ' An empty string is returned rather than Nothing, so each value the caller adds to
            ' the ListCOM is a string.
            If info Is Nothing Then Return ""

            ' キャッシュ済みフィールド優先
            Select Case propertyName
                ' These names are answered from the ControlInfo snapshot, so they show the state
                ' when the entry was cached or last refreshed, not the live control. Numeric and
                ' Boolean fields are formatted with ToString; for example, Visible gives "True" or
                ' "False", and CtrlId gives "0" for an entry without an id.
                Case "Name" : Return info.Name
                Case "Caption" : Return info.Caption
                Case "Value" : Return info.Value
                Case "Tag" : Return info.Tag
                Case "TypeName" : Return info.TypeName
                Case "ParentName" : Return info.ParentName
                Case "ParentType" : Return info.ParentType
                Case "ParentId" : Return info.ParentId.ToString()
                Case "CtrlId" : Return info.CtrlId.ToString()
                Case "Visible" : Return info.Visible.ToString()
                Case "DisplayValue" : Return info.DisplayValue
                Case "Left" : Return info.Left.ToString()
                Case "Top" : Return info.Top.ToString()
                Case "Width" : Return info.Width.ToString()
                Case "Height" : Return info.Height.ToString()
                Case "BackColor" : Return info.BackColor.ToString()
                Case "ForeColor" : Return info.ForeColor.ToString()
                Case "FontName" : Return info.FontName
                Case "FontSize" : Return info.FontSize.ToString()
                Case "FontBold" : Return info.FontBold.ToString()
            End Select

            '  未キャッシュのプロパティは遅延バインディングで取得
            Try
                ' Any other name is read live from the control through CallByName with
                ' CallType.Get, so properties that ControlInfo does not store can still be read.
                Dim value As Object = CallByName(info.ControlObject, propertyName, CallType.Get)
                Return CStrSafe(value)
            Catch ex As Exception
                ' A property the control lacks, or a getter that throws, both give "". Callers
                ' therefore cannot tell a failed read from a genuinely empty value.
                Return ""
            End Try
        End Function

        ''' <summary>
        '''  BackColor プロパティを設定（ListCOM 一括）
        ''' </summary>
        Public Sub SetBackColor(typeName As String, colorValue As Object) Implements IFormControlCache.SetBackColor
            ' The type lookup always uses matchMode 0, whatever the caller wants, and the count
            ' returned by SetBackColorToList is discarded.
            Dim matched = GetByType(typeName, 0, False)
            SetBackColorToList(matched, colorValue)
        End Sub

        ''' <summary>
        '''  Caption パターンマッチしたコントロールにプロパティ値をセット（ List ）
        ''' </summary>
        Public Sub SetPropertyByCaption(captionPattern As String, propertyName As String, value As Object, Optional matchMode As Integer = 5) Implements IFormControlCache.SetPropertyByCaption
            ' Matching and setting are separate steps. GetByCaption builds the list, and
            ' SetPropertyToList assigns to each control, skipping silently any control that
            ' throws. The count is dropped, so callers cannot learn how many controls changed. The
            ' default matchMode is 5 here, while the Type and Name variants default to 0.
            Dim matched = GetByCaption(captionPattern, matchMode, False)
            SetPropertyToList(matched, propertyName, value)
        End Sub

        ''' <summary>
        '''  TypeName パターンマッチにプロパティ値をセット（ List ）
        ''' </summary>
        Public Sub SetPropertyByType(typeName As String, propertyName As String, value As Object, Optional matchMode As Integer = 0) Implements IFormControlCache.SetPropertyByType
            ' Same flow as SetPropertyByCaption, matched on TypeName with a default matchMode of
            ' 0.
            Dim matched = GetByType(typeName, matchMode, False)
            SetPropertyToList(matched, propertyName, value)
        End Sub

        ''' <summary>
        ''' Name パターンマッチにプロパティ値をセット（ List ）
        ''' </summary>
        Public Sub SetPropertyByName(namePattern As String, propertyName As String, value As Object, Optional matchMode As Integer = 0) Implements IFormControlCache.SetPropertyByName
            Dim matched = GetByName(namePattern, matchMode, False)
            SetPropertyToList(matched, propertyName, value)
        End Sub

        ''' <summary>
        ''' Tag パターンマッチにプロパティ値をセット（ List ）
        ''' </summary>
        Public Sub SetPropertyByTag(tagPattern As String, propertyName As String, value As Object, Optional matchMode As Integer = 5) Implements IFormControlCache.SetPropertyByTag
            Dim matched = GetByTag(tagPattern, matchMode, False)
            SetPropertyToList(matched, propertyName, value)
        End Sub

        ''' <summary>
        ''' Value パターンマッチにプロパティ値をセット（ List ）
        ''' </summary>
        Public Sub SetPropertyByValue(valuePattern As String, propertyName As String, value As Object, Optional matchMode As Integer = 5) Implements IFormControlCache.SetPropertyByValue
            Dim matched = GetByValue(valuePattern, matchMode, False)
            SetPropertyToList(matched, propertyName, value)
        End Sub

        '============================================================================
        '  GetControlBy～ : 単品取得（キャッシュから取得）
        '============================================================================

        ''' <summary>
        ''' 名前でコントロールオブジェクトを取得
        ''' </summary>
        Public Function GetControlByName(name As String) As Object Implements IFormControlCache.GetControlByName
            If String.IsNullOrEmpty(name) OrElse Not EnsureCache() Then
                Return Nothing
            End If

            Dim ci As ControlInfo = Nothing
            ' The index lookup runs first. The scan below is a fallback that compares with
            ' OrdinalIgnoreCase, so a name the index lookup misses, such as one differing only in
            ' letter case, can still be found.
            If _nameIndex.TryGetValue(name, ci) Then
                Return ci.ControlObject
            End If

            ' The first entry in _flatList order whose Name equals the argument, ignoring case, is
            ' returned.
            For Each info In _flatList
                If String.Equals(info.Name, name, StringComparison.OrdinalIgnoreCase) Then
                    Return info.ControlObject
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Captionでコントロールオブジェクトを取得（ワイルドカード・カンマ対応）
        ''' </summary>
        Public Function GetControlByCaption(pattern As String, Optional matchMode As Integer = 5) As Object Implements IFormControlCache.GetControlByCaption
            If String.IsNullOrEmpty(pattern) OrElse Not EnsureCache() Then
                Return Nothing
            End If

            ' With matchMode 0 and no ',' or ';' in the pattern, the whole pattern is looked up as
            ' one key in _captionIndex and the list is not scanned. A pattern with either
            ' character goes to MatchMultiPattern even in mode 0. For example, "OK" in mode 0 goes
            ' straight to the index, while "OK,Cancel" in mode 0 is scanned.
            If matchMode = 0 AndAlso pattern.IndexOf(","c) < 0 AndAlso pattern.IndexOf(";"c) < 0 Then
                If _captionIndex.ContainsKey(pattern) Then
                    Dim list = _captionIndex(pattern)
                    ' The first element of the bucket is returned. Buckets grow by appending, so a
                    ' control moved by UpdateCaptionIndex is last in its new bucket.
                    If list.Count > 0 Then Return list(0).ControlObject
                End If
                ' A key that is not in the index returns Nothing at once, with none of the
                ' flat-list fallback that GetControlByName uses.
                Return Nothing
            End If

            For Each info In _flatList
                If MatchMultiPattern(info.Caption, pattern, matchMode) Then
                    Return info.ControlObject
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' 値でコントロールオブジェクトを取得（ワイルドカード・カンマ対応）
        ''' </summary>
        Public Function GetControlByValue(valuePattern As String, Optional matchMode As Integer = 5) As Object Implements IFormControlCache.GetControlByValue
            If String.IsNullOrEmpty(valuePattern) OrElse Not EnsureCache() Then
                Return Nothing
            End If

            ' Same whole-key shortcut as GetControlByCaption, using _valueIndex. RefreshValues and
            ' RefreshValueByName add only non-empty values to that index, so a value typed on the
            ' form after the last refresh is not found here until one of them runs.
            If matchMode = 0 AndAlso valuePattern.IndexOf(","c) < 0 AndAlso valuePattern.IndexOf(";"c) < 0 Then
                If _valueIndex.ContainsKey(valuePattern) Then
                    Dim list = _valueIndex(valuePattern)
                    If list.Count > 0 Then Return list(0).ControlObject
                End If
                Return Nothing
            End If

            ' The scan compares against the cached Value, not the live control.
            For Each info In _flatList
                If MatchMultiPattern(info.Value, valuePattern, matchMode) Then
                    Return info.ControlObject
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Tagでコントロールオブジェクトを取得（ワイルドカード・カンマ対応）
        ''' </summary>
        Public Function GetControlByTag(tagPattern As String, Optional matchMode As Integer = 5) As Object Implements IFormControlCache.GetControlByTag
            If String.IsNullOrEmpty(tagPattern) OrElse Not EnsureCache() Then
                Return Nothing
            End If

            ' Same whole-key shortcut, using _tagIndex; a key that is absent returns Nothing
            ' without a scan.
            If matchMode = 0 AndAlso tagPattern.IndexOf(","c) < 0 AndAlso tagPattern.IndexOf(";"c) < 0 Then
                If _tagIndex.ContainsKey(tagPattern) Then
                    Dim list = _tagIndex(tagPattern)
                    If list.Count > 0 Then Return list(0).ControlObject
                End If
                Return Nothing
            End If

            For Each info In _flatList
                If MatchMultiPattern(info.Tag, tagPattern, matchMode) Then
                    Return info.ControlObject
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' タイプ名でコントロールオブジェクトを取得（ワイルドカード・カンマ対応）
        ''' </summary>
        Public Function GetControlByType(typeName As String, Optional matchMode As Integer = 0) As Object Implements IFormControlCache.GetControlByType
            If String.IsNullOrEmpty(typeName) OrElse Not EnsureCache() Then
                Return Nothing
            End If

            ' Because the default matchMode is 0, a single type name with no separators goes to
            ' _typeIndex unless the caller passes another mode.
            If matchMode = 0 AndAlso typeName.IndexOf(","c) < 0 AndAlso typeName.IndexOf(";"c) < 0 Then
                If _typeIndex.ContainsKey(typeName) Then
                    Dim list = _typeIndex(typeName)
                    If list.Count > 0 Then Return list(0).ControlObject
                End If
                Return Nothing
            End If

            For Each info In _flatList
                If MatchMultiPattern(info.TypeName, typeName, matchMode) Then
                    Return info.ControlObject
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' キャッシュから1件のコントロールオブジェクトを取得（複数条件・ワイルドカード対応）
        ''' </summary>
        Public Function GetControlBy(Optional typeName As String = "",
                                     Optional captionPattern As String = "",
                                     Optional valuePattern As String = "",
                                     Optional tagPattern As String = "",
                                     Optional namePattern As String = "",
                                     Optional containerName As String = "",
                                     Optional matchMode As Integer = 5) As Object Implements IFormControlCache.GetControlBy
            If Not EnsureCache() Then
                Return Nothing
            End If

            ' The test is true when any of the five field patterns, or containerName, is
            ' non-empty. A call with all six empty returns Nothing rather than the first cached
            ' control.
            Dim hasCondition As Boolean = Not (String.IsNullOrEmpty(typeName) AndAlso String.IsNullOrEmpty(captionPattern) AndAlso
                                               String.IsNullOrEmpty(valuePattern) AndAlso String.IsNullOrEmpty(tagPattern) AndAlso
                                               String.IsNullOrEmpty(namePattern)) OrElse Not String.IsNullOrEmpty(containerName)
            If Not hasCondition Then Return Nothing

            Dim containerIdSet As HashSet(Of Integer) = Nothing
            ' Collects the CtrlId of every control whose ParentName matches containerName, using
            ' the same matchMode as the other conditions. The main loop then keeps a control only
            ' if its CtrlId is in this set, so any entry sharing a non-zero CtrlId with a matching
            ' control also passes. An entry with CtrlId 0 must match the container by itself.
            If Not String.IsNullOrEmpty(containerName) Then
                containerIdSet = New HashSet(Of Integer)()
                For Each cci As ControlInfo In _flatList
                    If MatchMultiPattern(cci.ParentName, containerName, matchMode) Then
                        containerIdSet.Add(cci.CtrlId)
                    End If
                Next
                ' If no entry's ParentName matches, no control can qualify, so the method returns
                ' before the main loop.
                If containerIdSet.Count = 0 Then
                    Return Nothing
                End If
            End If

            For Each info As ControlInfo In _flatList
                ' A zero-id entry is tested on its own ParentName because the set can hold 0 when
                ' some other zero-id entry matched, and 0 does not identify one control.
                If containerIdSet IsNot Nothing AndAlso Not If(info.CtrlId = 0, MatchMultiPattern(info.ParentName, containerName, matchMode), containerIdSet.Contains(info.CtrlId)) Then
                    Continue For
                End If
                ' Every non-empty condition must hold, each tested with the same matchMode, and
                ' empty conditions are ignored. For example, typeName "TextBox" with tagPattern
                ' "req" returns the first TextBox whose Tag also matches "req".
                If Not String.IsNullOrEmpty(typeName) AndAlso Not MatchMultiPattern(info.TypeName, typeName, matchMode) Then
                    Continue For
                End If
                If Not String.IsNullOrEmpty(captionPattern) AndAlso Not MatchMultiPattern(info.Caption, captionPattern, matchMode) Then
                    Continue For
                End If
                If Not String.IsNullOrEmpty(valuePattern) AndAlso Not MatchMultiPattern(info.Value, valuePattern, matchMode) Then
                    Continue For
                End If
                If Not String.IsNullOrEmpty(tagPattern) AndAlso Not MatchMultiPattern(info.Tag, tagPattern, matchMode) Then
                    Continue For
                End If
                If Not String.IsNullOrEmpty(namePattern) AndAlso Not MatchMultiPattern(info.Name, namePattern, matchMode) Then
                    Continue For
                End If

                ' The first entry in _flatList order that passes every check is returned.
                Return info.ControlObject
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Value を再取得してキャッシュ更新
        ''' </summary>
        Public Function RefreshValues(Optional refreshContainers As Boolean = True) As Integer Implements IFormControlCache.RefreshValues
            If Not EnsureCache() Then Return 0

            Dim count As Integer = 0
            ' The value index is cleared and rebuilt from every entry rather than patched, so
            ' afterwards it holds exactly the re-read values. Entries with a Nothing ControlObject
            ' drop out of it.
            _valueIndex.Clear()

            For Each ci As ControlInfo In _flatList
                If ci.ControlObject IsNot Nothing Then
                    Dim oldValue As String = ci.Value
                    ' GetControlValue reads the current value, using the TypeName cached for the
                    ' entry.
                    Dim newValue As String = GetControlValue(ci.ControlObject, ci.TypeName)

                    ' Only changed values add to count, but an unchanged entry is still indexed
                    ' again below, because the index was cleared.
                    If newValue <> oldValue Then
                        ci.Value = newValue
                        count += 1
                    End If

                    ' Empty values get no bucket, so a control whose value is now empty is not
                    ' reachable through _valueIndex.
                    If Not String.IsNullOrEmpty(newValue) Then
                        Dim list As List(Of ControlInfo) = Nothing
                        If Not _valueIndex.TryGetValue(newValue, list) Then
                            list = New List(Of ControlInfo)()
                            _valueIndex(newValue) = list
                        End If
                        list.Add(ci)
                    End If
                End If
            Next

            ' Caption and Tag are re-read here only for entries whose TypeName IsContainerControl
            ' accepts; other controls keep their cached Caption and Tag. One container can add up
            ' to three to the total: for example, a Frame whose value and caption both changed
            ' adds 2.
            If refreshContainers Then
                For Each ci As ControlInfo In _flatList
                    If IsContainerControl(ci.TypeName) AndAlso ci.ControlObject IsNot Nothing Then
                        Try
                            ' Both properties are read before either is compared. If reading Tag
                            ' throws, the Catch leaves this entry's Caption, Tag and their index
                            ' buckets unchanged.
                            Dim newCaption As String = CStrSafe(ci.ControlObject.Caption)
                            Dim newTag As String = CStrSafe(ci.ControlObject.Tag)

                            If newCaption <> ci.Caption Then
                                ' The index update runs while ci.Caption still holds the old text,
                                ' which UpdateCaptionIndex needs in order to find the old bucket.
                                ' Assigning the new caption first would lose that key.
                                UpdateCaptionIndex(ci, ci.Caption, newCaption)
                                ci.Caption = newCaption
                                count += 1
                            End If

                            If newTag <> ci.Tag Then
                                UpdateTagIndex(ci, ci.Tag, newTag)
                                ci.Tag = newTag
                                count += 1
                            End If
                        Catch
                        End Try
                    End If
                Next
            End If

            Return count
        End Function

        ''' <summary>
        ''' captionインデックスを更新（旧→新）
        ''' </summary>
        Private Sub UpdateCaptionIndex(ci As ControlInfo, oldCaption As String, newCaption As String)
            ' An empty old caption has no bucket, so there is nothing to remove. A bucket that
            ' becomes empty is deleted, so ContainsKey does not find empty lists.
            If Not String.IsNullOrEmpty(oldCaption) Then
                Dim list As List(Of ControlInfo) = Nothing
                If _captionIndex.TryGetValue(oldCaption, list) Then
                    list.Remove(ci)
                    If list.Count = 0 Then
                        _captionIndex.Remove(oldCaption)
                    End If
                End If
            End If
            If Not String.IsNullOrEmpty(newCaption) Then
                Dim list As List(Of ControlInfo) = Nothing
                If Not _captionIndex.TryGetValue(newCaption, list) Then
                    list = New List(Of ControlInfo)()
                    _captionIndex(newCaption) = list
                End If
                ' The control is appended to the end of its new bucket. That changes which control
                ' index lookups return first when several share the caption.
                list.Add(ci)
            End If
        End Sub

        ''' <summary>
        ''' tagインデックスを更新（旧→新）
        ''' </summary>
        Private Sub UpdateTagIndex(ci As ControlInfo, oldTag As String, newTag As String)
            ' Same remove-then-add bucket handling as UpdateCaptionIndex, applied to _tagIndex.
            If Not String.IsNullOrEmpty(oldTag) Then
                Dim list As List(Of ControlInfo) = Nothing
                If _tagIndex.TryGetValue(oldTag, list) Then
                    list.Remove(ci)
                    If list.Count = 0 Then
                        _tagIndex.Remove(oldTag)
                    End If
                End If
            End If
            If Not String.IsNullOrEmpty(newTag) Then
                Dim list As List(Of ControlInfo) = Nothing
                If Not _tagIndex.TryGetValue(newTag, list) Then
                    list = New List(Of ControlInfo)()
                    _tagIndex(newTag) = list
                End If
                list.Add(ci)
            End If
        End Sub

        ''' <summary>
        ''' コンテナコントロール（Frame等）かどうかを判定
        ''' </summary>
        Private Function IsContainerControl(typeName As String) As Boolean
            ' The comparison runs after ToLower, so "Frame" and "FRAME" both count. Any other type
            ' name, including "", is not a container.
            Select Case typeName.ToLower()
                Case "frame", "multipage", "tabstrip", "page", "tab", "userform"
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' 名前を指定して単一コントロールの値を再取得
        ''' </summary>
        Public Function RefreshValueByName(name As String) As Boolean Implements IFormControlCache.RefreshValueByName
            If String.IsNullOrEmpty(name) OrElse Not EnsureCache() Then Return False

            Dim ci As ControlInfo = Nothing
            ' Same lookup order as GetControlByName: the index first, then a case-insensitive scan
            ' that stops at the first match.
            If Not _nameIndex.TryGetValue(name, ci) Then
                For Each info In _flatList
                    If String.Equals(info.Name, name, StringComparison.OrdinalIgnoreCase) Then
                        ci = info
                        Exit For
                    End If
                Next
            End If

            ' Returns False when no entry has the name or its control object is Nothing;
            ' _valueIndex is not touched in either case.
            If ci Is Nothing OrElse ci.ControlObject Is Nothing Then Return False

            Dim oldValue As String = ci.Value
            ' The entry leaves its old bucket before the re-read and joins the new one afterwards,
            ' which keeps _valueIndex in step with ci.Value. A bucket that becomes empty is
            ' removed.
            If Not String.IsNullOrEmpty(oldValue) AndAlso _valueIndex.ContainsKey(oldValue) Then
                _valueIndex(oldValue).Remove(ci)
                If _valueIndex(oldValue).Count = 0 Then _valueIndex.Remove(oldValue)
            End If

            Dim newValue As String = GetControlValue(ci.ControlObject, ci.TypeName)
            ci.Value = newValue

            If Not String.IsNullOrEmpty(newValue) Then
                If Not _valueIndex.ContainsKey(newValue) Then _valueIndex(newValue) = New List(Of ControlInfo)()
                _valueIndex(newValue).Add(ci)
            End If

            ' True means the value was re-read and re-indexed, not that it changed.
            Return True
        End Function

        '============================================================================
        '  Set～ToList : List で受け取ったコントロールに一括設定
        '============================================================================

        ''' <summary>
        ''' List で受け取った各コントロールの BackColor を設定
        ''' </summary>
        Public Function SetBackColorToList(controls As ListCOM.ListCOM, colorValue As Object) As Integer Implements IFormControlCache.SetBackColorToList
            Dim count As Integer = 0
            ' A Nothing list gives 0. Items are read by zero-based index, and each assignment is
            ' late-bound. An item that throws, such as a control without BackColor, is skipped
            ' without stopping the loop. The result counts only successful assignments, and
            ' Nothing items are not counted.
            If controls Is Nothing Then Return 0

            For i As Integer = 0 To controls.Count - 1
                Try
                    Dim obj As Object = controls.Item(i)
                    If obj IsNot Nothing Then
                        obj.BackColor = colorValue
                        count += 1
                    End If
                Catch ex As Exception
                End Try
            Next
            Return count
        End Function

        ''' <summary>
        ''' List で受け取った各コントロールにプロパティ値をセット（汎用）
        ''' </summary>
        Public Function SetPropertyToList(controls As ListCOM.ListCOM, propertyName As String, value As Object) As Integer Implements IFormControlCache.SetPropertyToList
            Dim count As Integer = 0
            ' Same per-item handling as SetBackColorToList, with the property set by name through
            ' CallByName with CallType.Set. An empty propertyName gives 0 without touching any
            ' control.
            If controls Is Nothing OrElse String.IsNullOrEmpty(propertyName) Then Return 0

            For i As Integer = 0 To controls.Count - 1
                Try
                    Dim obj As Object = controls.Item(i)
                    If obj IsNot Nothing Then
                        CallByName(obj, propertyName, CallType.Set, value)
                        count += 1
                    End If
                Catch ex As Exception
                End Try
            Next
            Return count
        End Function

        ''' <summary>
        '''  List に含まれるコントロールで、値がパターンに一致する場合のみ BackColor を設定
        ''' </summary>
        Public Function SetBackColorToListIf(controls As ListCOM.ListCOM, colorValue As Object,
                                              valuePattern As String, Optional matchMode As Integer = 5) As Integer Implements IFormControlCache.SetBackColorToListIf
            Dim count As Integer = 0
            If controls Is Nothing Then Return 0

            ' A map from control object to ControlInfo is built on each call from _flatList; if
            ' two entries share an object, the later one wins. Key equality is the objects' own
            ' Equals and GetHashCode.
            Dim objToInfo As New Dictionary(Of Object, ControlInfo)()
            For Each ci As ControlInfo In _flatList
                If ci.ControlObject IsNot Nothing Then
                    objToInfo(ci.ControlObject) = ci
                End If
            Next

            For i As Integer = 0 To controls.Count - 1
                Try
                    Dim obj As Object = controls.Item(i)
                    If obj Is Nothing Then Continue For

                    ' With an empty valuePattern no value check happens, and every non-Nothing
                    ' item gets the color.
                    If Not String.IsNullOrEmpty(valuePattern) Then
                        Dim currentValue As String = ""
                        Dim ci As ControlInfo = Nothing
                        If objToInfo.TryGetValue(obj, ci) Then
                            currentValue = ci.Value
                        Else
                            ' A control that is not in the cache has its value read live, with the
                            ' type name from GetTypeNameSafe.
                            currentValue = GetControlValue(obj, GetTypeNameSafe(obj))
                        End If
                        ' The test uses MatchString with the caller's matchMode. Cached values
                        ' change only through RefreshValues or RefreshValueByName: a TextBox
                        ' edited after the last refresh is tested against its old text, so refresh
                        ' first to test what is on the form.
                        If Not MatchString(currentValue, valuePattern, matchMode) Then
                            Continue For
                        End If
                    End If

                    obj.BackColor = colorValue
                    count += 1
                Catch ex As Exception
                End Try
            Next
            Return count
        End Function

        ''' <summary>
        '''  List に含まれるコントロールで、値がパターンに一致する場合のみプロパティをセット
        ''' </summary>
        Public Function SetPropertyToListIf(controls As ListCOM.ListCOM, propertyName As String,
                                             value As Object, valuePattern As String,
                                             Optional matchMode As Integer = 5) As Integer Implements IFormControlCache.SetPropertyToListIf
            Dim count As Integer = 0
            If controls Is Nothing OrElse String.IsNullOrEmpty(propertyName) Then Return 0

            ' Same object-to-entry map as SetBackColorToListIf, rebuilt on every call, so cached
            ' controls are tested against their cached Value.
            Dim objToInfo As New Dictionary(Of Object, ControlInfo)()
            For Each ci As ControlInfo In _flatList
                If ci.ControlObject IsNot Nothing Then
                    objToInfo(ci.ControlObject) = ci
                End If
            Next

            For i As Integer = 0 To controls.Count - 1
                Try
                    Dim obj As Object = controls.Item(i)
                    If obj Is Nothing Then Continue For

                    If Not String.IsNullOrEmpty(valuePattern) Then
                        Dim currentValue As String = ""
                        Dim ci As ControlInfo = Nothing
                        If objToInfo.TryGetValue(obj, ci) Then
                            currentValue = ci.Value
                        Else
                            currentValue = GetControlValue(obj, GetTypeNameSafe(obj))
                        End If
                        If Not MatchString(currentValue, valuePattern, matchMode) Then
                            Continue For
                        End If
                    End If

                    ' The property is set only after the value check passes or when no
                    ' valuePattern was given. A setter that throws skips this item without being
                    ' counted.
                    CallByName(obj, propertyName, CallType.Set, value)
                    count += 1
                Catch ex As Exception
                End Try
            Next
            Return count
        End Function

        '============================================================================
        '
        ' その他の便利メソッド
        '
        '============================================================================

        ''' <summary>全コントロールを ListCOM で返す</summary>
        Public Function GetAllControls() As ListCOM.ListCOM Implements IFormControlCache.GetAllControls
            ' One item is added per _flatList entry, in list order and whatever the type. A failed
            ' EnsureCache returns an empty list rather than Nothing.
            Dim result As New ListCOM.ListCOM()
            If Not EnsureCache() Then Return result

            For Each ci As ControlInfo In _flatList
                result.Add(ci.ControlObject)
            Next
            Return result
        End Function

    End Class

End Namespace
