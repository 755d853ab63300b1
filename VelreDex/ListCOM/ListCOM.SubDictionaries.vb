' Adds list-wide operations that treat each element as a dictionary and map every source element
' to one entry of a new ListCOM, so result index i lines up with source index i. Each subDic_
' method holds _sync for the whole pass and returns an empty list when the source is Nothing or
' empty. Each DictionaryCOM element is handed to the matching DictionaryCOM method, and nulls,
' other element types and exceptions each become a placeholder. Split reads every element as text
' and keeps one delimited segment. SplitInPlace runs Split under the lock and swaps the resulting
' inner list into the current object.
Option Strict On
Option Explicit On
Imports System.Drawing.Text
Imports System.Windows.Forms
Imports VelreDex.DictionaryCOM

Namespace ListCOM
Partial Public Class ListCOM

#Region "补扩展函数 20260425"
    ''返回每一行（元素）作为键，然后返回这一行的子列表
    ''元素本身可以是任意类型（String, DictionaryCO,CommandObject等）
    '比如说
    ' dicTopForm.Values() 返回的是一个每一控件名对应的列表，这个列表包含4个子列表（每个子列表只有1个元素）
    ' dicTopForm.Keys()   返回的是一个除了控件名称之外字段名组成的列表，
    ' dicTopForm.subDic_Keys() 返回的是一个列表，每个元素就是dicTopForm.Keys()这个列表。
    ' dicTopForm.subDic_Values() 返回的是一个列表，这个列表的每个元素是一个对应的控件名 和该控件的属性值 组成的列表。
    '如果需要返回这个列表在第一个元素添加一个字段或者字段/值的列表，请先执行
    'dicTopForm.AddLine("Findings")  
    'dicTopForm.ToJson() 返回的json更有利于查看int这个字典的结构。
    Public Function subDic_Keys(Optional as2DRow As Boolean = False) As ListCOM Implements IListCOM.subDic_Keys
        ' The whole loop runs under _sync, so other members locking the same object cannot change
        ' _list partway through building the result.
        SyncLock _sync
            Dim result As New ListCOM()

            ' An empty or missing source yields a new empty ListCOM, never Nothing, so callers can
            ' chain calls or read Count without a null check.
            If _list Is Nothing OrElse _list.Count = 0 Then
                Return result
            End If

            For i As Integer = 0 To _list.Count - 1
                Try
                    Dim item As Object = _list(i)
                    Dim itemResult As ListCOM = Nothing

                    ' A null element still adds an empty ListCOM, which keeps later results at the
                    ' same index as their source rows.
                    If item Is Nothing Then
                        itemResult = New ListCOM()
                        result.Add(itemResult)
                        Continue For
                    End If

                    ' TryCast gives Nothing for strings, command objects or any other
                    ' non-dictionary element, which sends them to the Else branch instead of
                    ' throwing.
                    Dim dicItem As DictionaryCOM.DictionaryCOM = TryCast(item, DictionaryCOM.DictionaryCOM)

                    If dicItem IsNot Nothing Then
                        ' as2DRow is passed straight through, and Keys alone decides how it
                        ' changes the returned shape.
                        Dim keysList = dicItem.Keys(as2DRow)
                        If keysList IsNot Nothing Then
                            result.Add(keysList)
                        Else
                            result.Add(New ListCOM())
                        End If
                    Else
                        ' Non-dictionary elements also become an empty ListCOM, so a null element,
                        ' a non-dictionary element, a Nothing key list and a failure all look the
                        ' same in the output.
                        itemResult = New ListCOM()
                        result.Add(itemResult)
                    End If

                Catch ex As Exception
                    ' A failure on one element is swallowed and replaced with an empty ListCOM, so
                    ' one bad row does not stop the rest of the list from being processed.
                    result.Add(New ListCOM())
                End Try
            Next

            Return result
        End SyncLock
    End Function
#End Region

    ''返回每一行（元素）作为键，然后返回这一行的子列表
    ''元素本身可以是任意类型（String, DictionaryCO,CommandObject等）
    '比如说
    ' dicTopForm.Values() 返回的是一个每一控件名对应的列表，这个列表包含4个子列表（每个子列表只有1个元素）
    ' dicTopForm.Keys()   返回的是一个除了控件名称之外字段名组成的列表，数值为包含顺序的0,1,2,3,4,5
    ' dicTopForm.subDic_Keys() 返回的是一个列表，每个元素就是dicTopForm.Keys()这个列表。
    ' dicTopForm.subDic_Values() 返回的是一个列表，这个列表的每个元素是一个对应的控件名 和该控件的属性值 组成的列表。
    '如果需要返回这个列表在第一个元素添加一个字段或者字段/值的列表，请先执行
    'dicTopForm.AddLine("Findings")
    Public Function subDic_Values(Optional as2DRow As Boolean = False, Optional fieldList As String = "", Optional includeTitle As Boolean = False) As ListCOM Implements IListCOM.subDic_Values
        SyncLock _sync
            Dim result As New ListCOM()

            If _list Is Nothing OrElse _list.Count = 0 Then
                Return result
            End If

            ' 添加标题（如果需要）
            If includeTitle Then
                ' Three separators are accepted: the ASCII comma, the vertical bar and the
                ' full-width comma, so mixed input such as "Name|Text，Top" gives three titles.
                Dim separators As Char() = {","c, "|"c, "，"c}
                Dim titles As String()
                ' StringSplitOptions.None keeps empty entries, so "Name,,Text" gives
                ' {"Name","","Text"} and an empty fieldList gives a single "" title. This split
                ' runs outside the per-element Try, so an exception here leaves the method.
                titles = fieldList.Split(separators, StringSplitOptions.None)
                ' The title row is a String array rather than a ListCOM and becomes result(0),
                ' which shifts every data row to source index + 1 when includeTitle is True.
                result.Add(titles)
            End If

            For i As Integer = 0 To _list.Count - 1
                Try
                    Dim item As Object = _list(i)
                    Dim itemResult As ListCOM = Nothing

                    If item Is Nothing Then
                        itemResult = New ListCOM()
                        result.Add(itemResult)
                        Continue For
                    End If

                    Dim dicItem As DictionaryCOM.DictionaryCOM = TryCast(item, DictionaryCOM.DictionaryCOM)

                    If dicItem IsNot Nothing Then
                        ' The same fieldList string drives both the title row and each row's
                        ' Values call, so titles and value columns come from one field selection.
                        Dim valuesList = dicItem.Values(as2DRow, fieldList)
                        If valuesList IsNot Nothing Then
                            result.Add(valuesList)
                        Else
                            result.Add(New ListCOM())
                        End If
                    Else
                        itemResult = New ListCOM()
                        result.Add(itemResult)
                    End If

                Catch ex As Exception
                    result.Add(New ListCOM())
                End Try
            Next

            Return result
        End SyncLock
    End Function
    ''<summary>
    ''返回每一行（元素）作为键，然后返回这一行的子列表
    ''元素本身可以是任意类型（String, DictionaryCOM,CommandObject等）
    '' 对于每个子列表中的每一个DictionaryCOM，返回Keys字符串
    ''</summary>
    Public Function subDic_KeysStr(Optional separator As String = ",") As ListCOM Implements IListCOM.subDic_KeysStr
        SyncLock _sync
            Dim result As New ListCOM()

            If _list Is Nothing OrElse _list.Count = 0 Then
                Return result
            End If

            For i As Integer = 0 To _list.Count - 1
                Try
                    Dim item As Object = _list(i)
                    Dim itemResult As ListCOM = Nothing

                    If item Is Nothing Then
                        itemResult = New ListCOM()
                        result.Add(itemResult)
                        Continue For
                    End If

                    Dim dicItem As DictionaryCOM.DictionaryCOM = TryCast(item, DictionaryCOM.DictionaryCOM)
                    If dicItem IsNot Nothing Then
                        ' Each dictionary gives one joined string, for example its keys joined
                        ' with "," by default, instead of a nested list.
                        Dim KeysStr As String = dicItem.KeysStr(separator)
                        ' A Nothing string is stored as "", so dictionary rows are always String,
                        ' while null and non-dictionary rows stay empty ListCOM objects. Callers
                        ' must handle both types.
                        If KeysStr IsNot Nothing Then
                            result.Add(KeysStr)
                        Else
                            result.Add("")
                        End If
                    Else
                        ' A non-dictionary element gives an empty ListCOM here, not "", which
                        ' keeps the placeholder rule the same as in subDic_Keys.
                        itemResult = New ListCOM()
                        result.Add(itemResult)
                    End If

                Catch ex As Exception
                    result.Add(New ListCOM())
                End Try
            Next

            Return result
        End SyncLock
    End Function
    ''<summary>
    ''返回每一行（元素）作为键，然后返回这一行的子列表
    ''元素本身可以是任意类型（String, DictionaryCO,CommandObject等）
    '' 对于每个子列表中的每一个DictionaryCOM，返回Values字符串，并用指定的分隔符分隔。
    ''</summary>
    Public Function subDic_ValuesStr(Optional separator As String = ",") As ListCOM Implements IListCOM.subDic_ValuesStr
        SyncLock _sync
            Dim result As New ListCOM()

            If _list Is Nothing OrElse _list.Count = 0 Then
                Return result
            End If

            For i As Integer = 0 To _list.Count - 1
                Try
                    Dim item As Object = _list(i)
                    Dim itemResult As ListCOM = Nothing

                    If item Is Nothing Then
                        itemResult = New ListCOM()
                        result.Add(itemResult)
                        Continue For
                    End If

                    Dim dicItem As DictionaryCOM.DictionaryCOM = TryCast(item, DictionaryCOM.DictionaryCOM)
                    If dicItem IsNot Nothing Then
                        ' The separator is passed to ValuesStr unchanged, and a Nothing result
                        ' becomes "" on the next lines, just as in subDic_KeysStr.
                        Dim ValuesStr As String = dicItem.ValuesStr(separator)
                        If ValuesStr IsNot Nothing Then
                            result.Add(ValuesStr)
                        Else
                            result.Add("")
                        End If
                    Else
                        itemResult = New ListCOM()
                        result.Add(itemResult)
                    End If

                Catch ex As Exception
                    result.Add(New ListCOM())
                End Try
            Next

            Return result
        End SyncLock
    End Function
    ''<summary>
    ''返回每一行（元素）作为键，然后返回这一行的子列表
    ''元素本身可以是任意类型（String, DictionaryCO,CommandObject等）
    '' 对于每个子列表中的每一个DictionaryCOM,根据Key选择匹配模式返回把选中子Dic添加到结果列表中。
    ''</summary>
    Public Function subDic_FilterByKey(pattern As String, Optional matchMode As String = "Contains") As ListCOM Implements IListCOM.subDic_FilterByKey
        SyncLock _sync
            Dim result As New ListCOM()

            If _list Is Nothing OrElse _list.Count = 0 Then
                Return result
            End If

            For i As Integer = 0 To _list.Count - 1
                Try
                    Dim item As Object = _list(i)
                    Dim itemResult As ListCOM = Nothing

                    If item Is Nothing Then
                        itemResult = New ListCOM()
                        result.Add(itemResult)
                        Continue For
                    End If

                    Dim dicItem As DictionaryCOM.DictionaryCOM = TryCast(item, DictionaryCOM.DictionaryCOM)

                    If dicItem IsNot Nothing Then
                        ' Only pattern and matchMode come from the caller. The third argument is a
                        ' fixed text listing the mode names, and FilterByKey decides how it is
                        ' used.
                        Dim dicFiltered As DictionaryCOM.IDictionaryCOM = dicItem.FilterByKey(pattern, matchMode, "Contains/StartsWith/EndsWith/Regex")
                        If dicFiltered IsNot Nothing Then
                            result.Add(dicFiltered)
                        Else
                            ' A Nothing filter result is kept as a Nothing entry, so that row's
                            ' position is still kept.
                            result.Add(Nothing)
                        End If
                    Else
                        ' Non-dictionary elements give Nothing here, while null elements and
                        ' failures give an empty ListCOM, so callers checking for "no result" must
                        ' test for both.
                        itemResult = Nothing
                        result.Add(itemResult)
                    End If

                Catch ex As Exception
                    result.Add(New ListCOM())
                End Try
            Next

            Return result
        End SyncLock
    End Function

    ''<summary>
    ''返回每一行（元素）作为键，然后返回这一行的子列表
    ''元素本身可以是任意类型（String, DictionaryCO,CommandObject等）
    '' 对于每个子列表中的每一个DictionaryCOM,根据Value 选择匹配模式返回把选中子Dic添加到结果列表中。
    ''</summary>
    Public Function subDic_FilterByValue(pattern As String, Optional matchMode As String = "Contains") As ListCOM Implements IListCOM.subDic_FilterByValue
        SyncLock _sync
            Dim result As New ListCOM()

            If _list Is Nothing OrElse _list.Count = 0 Then
                Return result
            End If

            For i As Integer = 0 To _list.Count - 1
                Try
                    Dim item As Object = _list(i)
                    Dim itemResult As ListCOM = Nothing

                    If item Is Nothing Then
                        itemResult = New ListCOM()
                        result.Add(itemResult)
                        Continue For
                    End If

                    Dim dicItem As DictionaryCOM.DictionaryCOM = TryCast(item, DictionaryCOM.DictionaryCOM)

                    If dicItem IsNot Nothing Then
                        ' This is the same scheme as subDic_FilterByKey, but the match runs
                        ' against values: matchMode defaults to "Contains", and a fixed mode-list
                        ' text is passed as the third argument.
                        Dim dicFiltered As DictionaryCOM.IDictionaryCOM = dicItem.FilterByValue(pattern, matchMode, "Contains/StartsWith/EndsWith/Regex")
                        If dicFiltered IsNot Nothing Then
                            result.Add(dicFiltered)
                        Else
                            result.Add(Nothing)
                        End If
                    Else
                        itemResult = Nothing
                        result.Add(itemResult)
                    End If

                Catch ex As Exception
                    result.Add(New ListCOM())
                End Try
            Next

            Return result
        End SyncLock
    End Function
    ''<summary>
    ''返回每一行（元素）作为键，然后返回这一行的子列表
    ''元素本身可以是任意类型（String, DictionaryCO,CommandObject等）
    '' 对于每个子列表中的每一个DictionaryCOM,返回值子列表添加到结果列表中。
    ''</summary>
    Public Function subDic_ToArray(Optional fieldList As String = "", Optional transpose As Boolean = False) As ListCOM Implements IListCOM.subDic_ToArray
        SyncLock _sync
            Dim result As New ListCOM()

            If _list Is Nothing OrElse _list.Count = 0 Then
                Return result
            End If

            For i As Integer = 0 To _list.Count - 1
                Try
                    Dim item As Object = _list(i)
                    Dim itemResult As ListCOM = Nothing

                    If item Is Nothing Then
                        itemResult = New ListCOM()
                        result.Add(itemResult)
                        Continue For
                    End If

                    Dim dicItem As DictionaryCOM.DictionaryCOM = TryCast(item, DictionaryCOM.DictionaryCOM)

                    If dicItem IsNot Nothing Then
                        ' The third and fourth arguments are fixed as "" and 1, so only fieldList
                        ' and transpose can be changed by the caller.
                        Dim values = dicItem.ToArray(fieldList, transpose, "", 1)
                        If values IsNot Nothing Then
                            result.Add(values)
                        Else
                            result.Add(Nothing)
                        End If
                    Else
                        ' Non-dictionary elements give Nothing, while null elements give an empty
                        ' ListCOM, as in the filter methods.
                        itemResult = Nothing
                        result.Add(itemResult)
                    End If

                Catch ex As Exception
                    result.Add(New ListCOM())
                End Try
            Next

            Return result
        End SyncLock
    End Function
    ''<summary>
    ''返回每一行（元素）作为键，然后返回这一行的子列表
    ''元素本身可以是任意类型（String, DictionaryCO,CommandObject等）
    '' 对于每个子列表中的每一个DictionaryCOM,根据fieldList选择匹配模式 把DicCOM的Json字符串添加到结果列表中。
    ''</summary>
    Public Function subDic_ToJson(Optional fieldList As String = "") As ListCOM Implements IListCOM.subDic_ToJson
        SyncLock _sync
            Dim result As New ListCOM()

            If _list Is Nothing OrElse _list.Count = 0 Then
                Return result
            End If

            For i As Integer = 0 To _list.Count - 1
                Try
                    Dim item As Object = _list(i)
                    Dim itemResult As ListCOM = Nothing

                    If item Is Nothing Then
                        itemResult = New ListCOM()
                        result.Add(itemResult)
                        Continue For
                    End If

                    Dim dicItem As DictionaryCOM.DictionaryCOM = TryCast(item, DictionaryCOM.DictionaryCOM)

                    If dicItem IsNot Nothing Then
                        ' Each dictionary gives one JSON string limited by fieldList, so the
                        ' result is a list of independent JSON texts, not one JSON array.
                        Dim json As String = dicItem.ToJson(fieldList)
                        If json IsNot Nothing Then
                            result.Add(json)
                        Else
                            result.Add(Nothing)
                        End If
                    Else
                        itemResult = Nothing
                        result.Add(itemResult)
                    End If

                Catch ex As Exception
                    result.Add(New ListCOM())
                End Try
            Next

            Return result
        End SyncLock
    End Function
    ''' <summary>
    ''' Changes each source dictionary in place and adds the same instance to the result, so the
    ''' returned list and the source list share those objects and later edits through either list
    ''' show in both.
    ''' </summary>
    Public Function subDic_ReplaceKeys(pattern As String, replacement As String) As ListCOM Implements IListCOM.subDic_ReplaceKeys
        SyncLock _sync
            Dim result As New ListCOM()

            If _list Is Nothing OrElse _list.Count = 0 Then
                Return result
            End If

            For i As Integer = 0 To _list.Count - 1
                Try
                    Dim item As Object = _list(i)
                    Dim itemResult As ListCOM = Nothing

                    If item Is Nothing Then
                        itemResult = New ListCOM()
                        result.Add(itemResult)
                        Continue For
                    End If

                    Dim dicItem As DictionaryCOM.DictionaryCOM = TryCast(item, DictionaryCOM.DictionaryCOM)

                    If dicItem IsNot Nothing Then
                        ' The return value of ReplaceKeys is not kept, and the element itself, now
                        ' changed, is what goes into the result.
                        dicItem.ReplaceKeys(pattern, replacement)
                        If dicItem IsNot Nothing Then
                            result.Add(dicItem)
                        Else
                            result.Add(Nothing)
                        End If
                    Else
                        itemResult = Nothing
                        result.Add(itemResult)
                    End If

                Catch ex As Exception
                    result.Add(New ListCOM())
                End Try
            Next

            Return result
        End SyncLock
    End Function


    ''' <summary>
    ''' Works like subDic_ReplaceKeys but on values: source dictionaries are changed in place and
    ''' shared with the returned list, and non-dictionary elements give Nothing.
    ''' </summary>
    Public Function subDic_ReplaceValues(pattern As String, replacement As String) As ListCOM Implements IListCOM.subDic_ReplaceValues
        SyncLock _sync
            Dim result As New ListCOM()

            If _list Is Nothing OrElse _list.Count = 0 Then
                Return result
            End If

            For i As Integer = 0 To _list.Count - 1
                Try
                    Dim item As Object = _list(i)
                    Dim itemResult As ListCOM = Nothing

                    If item Is Nothing Then
                        itemResult = New ListCOM()
                        result.Add(itemResult)
                        Continue For
                    End If

                    Dim dicItem As DictionaryCOM.DictionaryCOM = TryCast(item, DictionaryCOM.DictionaryCOM)

                    If dicItem IsNot Nothing Then
                        ' ReplaceValues runs on the live element inside _list, so the source list
                        ' already holds the replaced values before this method returns.
                        dicItem.ReplaceValues(pattern, replacement)
                        If dicItem IsNot Nothing Then
                            result.Add(dicItem)
                        Else
                            result.Add(Nothing)
                        End If
                    Else
                        itemResult = Nothing
                        result.Add(itemResult)
                    End If

                Catch ex As Exception
                    result.Add(New ListCOM())
                End Try
            Next

            Return result
        End SyncLock
    End Function
#Region "Split 拆分函数 20260513"
    ' ==========================================
    ' 将List中的每个字符串按分隔符拆分，取指定段，生成新List
    ' ==========================================
    Public Function Split(delimiter As String, fieldIndex As Integer) As ListCOM Implements IListCOM.Split
        ' Unlike the subDic_ methods, Split takes no lock of its own and reads _list directly. It
        ' is protected only when called through SplitInPlace.
        If _list.Count = 0 Then Return New ListCOM()
        ' An empty or null delimiter returns an empty list rather than the input unchanged, so the
        ' result then has fewer rows than the source.
        If String.IsNullOrEmpty(delimiter) Then Return New ListCOM()

        Dim newList As New List(Of Object)()

        For i As Integer = 0 To _list.Count - 1
            Dim raw = _list(i)
            ' Convert.ToString turns a null element into "", which splits to {""}, so index 0
            ' gives "" and any other index also gives "".
            Dim lineStr As String = Convert.ToString(raw)
            Dim value As String

            Try
                ' The delimiter is matched as a whole string, not as separate characters, and
                ' empty segments are kept. For example, "a||b" split on "|" gives {"a","","b"} and
                ' index 2 gives "b", while split on "||" it gives {"a","b"} and index 1 gives "b".
                Dim parts As String() = lineStr.Split(New String() {delimiter}, StringSplitOptions.None)

                ' A negative or too-large fieldIndex gives "" instead of throwing, so short lines
                ' just yield blank cells.
                If fieldIndex >= 0 AndAlso fieldIndex < parts.Length Then
                    value = parts(fieldIndex)
                    ' Only source indices 0, 1 and 2 are written to _debugLog, so the log stays
                    ' the same size however long the list is.
                    If i < 3 Then
                        _debugLog.AppendLine($"  [{i}] [{lineStr}] -> [{value}] (共{parts.Length}段)")
                    End If

                Else
                    value = ""
                End If

            Catch ex As Exception
                ' A failure becomes the text "[Error:message]" in that row, so the output keeps
                ' one entry per source element.
                value = $"[Error:{ex.Message}]"
            End Try

            newList.Add(value)
        Next

        Dim result As New ListCOM()
        ' The new List(Of Object) is assigned directly to the result's inner list, and every
        ' element is a String.
        result._list = newList
        Return result
    End Function

    ' ==========================================
    ' 原地拆分：直接修改当前对象，不返回新对象
    ' ==========================================
    Public Function SplitInPlace(delimiter As String, fieldIndex As Integer) As ListCOM Implements IListCOM.SplitInPlace
        SyncLock _sync
            ' SyncLock allows the same thread to enter again, so taking _sync here and calling
            ' Split while holding it does not deadlock.
            Dim temp As ListCOM = Me.Split(delimiter, fieldIndex)
            ' Only the inner list reference is swapped, so anyone holding the old List object
            ' keeps the unsplit data.
            Me._list = temp._list
        End SyncLock
        ' Returning Me lets calls be chained. The return happens after the lock is released.
        Return Me
    End Function
#End Region

End Class
End Namespace
