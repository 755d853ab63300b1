' Turns JSON text into COM-friendly values for VBA callers, and runs small page scripts to find
' where an element sits among its siblings. JsonParseToVba, JsonToDictionaryCOM, JsonToListCOM and
' JsonTo2DArray each parse the text and pass every token to the recursive ConvertJTokenToVba. That
' converter sends objects to a late-bound Scripting.Dictionary, or to a case-insensitive .NET
' Dictionary fallback, and arrays to zero-based Object arrays. Parse failures are logged and
' returned as Nothing or an empty 2D array instead of being thrown. The index helpers build a
' self-invoking script, run it through ExecuteJS and parse the returned text, with 0 meaning not
' found.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace SWWebView2
Partial Public Class SWWebView2Core

    ' ============================================================
#Region "JSON ↔ VBA型変換"
    ' ============================================================

    ''' <summary>
    ''' JSON → VBA型変換
    ''' Object→Dictionary, Array→配列, 文字列→String等に自動変換
    ''' Note: Dictionary は Scripting.Dictionary として返される（Late Binding）
    ''' </summary>
    Public Function JsonParseToVba(ByVal jsonText As String) As Object
        ' Any parse or conversion error is logged and yields Nothing. The JSON text "null" also
        ' yields Nothing, so callers cannot tell invalid input from a JSON null.
        Try
            Dim token As JToken = JToken.Parse(jsonText)
            Return ConvertJTokenToVba(token)
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>JToken → VBA互換オブジェクトへの再帰変換</summary>
    Private Function ConvertJTokenToVba(ByVal token As JToken) As Object
        If token Is Nothing Then Return Nothing

        Select Case token.Type
            Case JTokenType.Object
                Return ConvertJObjectToVbaDictionary(CType(token, JObject))
            Case JTokenType.Array
                Return ConvertJArrayToVbaArray(CType(token, JArray))
            Case JTokenType.String
                Return token.ToString()
            Case JTokenType.Integer
                ' Whole numbers shrink to Integer when they fit and otherwise stay Long. For
                ' example, 42 becomes Integer 42 and 3000000000 becomes Long. A value beyond Long
                ' range makes ToObject throw, and an enclosing Try handles it.
                Dim longVal As Long = token.ToObject(Of Long)()
                If longVal >= Integer.MinValue AndAlso longVal <= Integer.MaxValue Then
                    Return CInt(longVal)
                End If
                Return longVal
            Case JTokenType.Float
                Return token.ToObject(Of Double)()
            Case JTokenType.Boolean
                Return token.ToObject(Of Boolean)()
            ' A property whose value is null or undefined is still added, with Nothing as its
            ' value.
            Case JTokenType.Null, JTokenType.Undefined
                Return Nothing
            Case Else
                ' Any other token type, such as a string the parser read as a date, comes back as
                ' its ToString text.
                Return token.ToString()
        End Select
    End Function

    ''' <summary>JObject → Scripting.Dictionary（late bound）に変換</summary>
    Private Function ConvertJObjectToVbaDictionary(ByVal jObject As JObject) As Object
        Try
            ' GetTypeFromProgID returns Nothing when the ProgID is not registered, and that case
            ' goes to the .NET fallback below.
            Dim dictType As Type = Type.GetTypeFromProgID("Scripting.Dictionary")
            If dictType IsNot Nothing Then
                Dim dict As Object = Activator.CreateInstance(dictType)
                For Each prop As JProperty In jObject.Properties()
                    ' Add is called late-bound. Scripting.Dictionary compares keys
                    ' case-sensitively by default, so "Id" and "id" stay separate here, unlike in
                    ' the fallback.
                    dictType.InvokeMember("Add", Reflection.BindingFlags.InvokeMethod, Nothing, dict, New Object() {prop.Name, ConvertJTokenToVba(prop.Value)})
                Next

                Return dict
            End If
            Return ConvertToVbaDictionaryFallback(jObject)
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            ' Scripting.Dictionary作成失敗時はフォールバック
            Return ConvertToVbaDictionaryFallback(jObject)
        End Try
    End Function

    ''' <summary>フォールバック: Dictionary(Of String, Object) に変換</summary>
    Private Function ConvertToVbaDictionaryFallback(ByVal jObject As JObject) As Dictionary(Of String, Object)
        ' Keys ignore case and are set through the indexer, so a later "ID" silently overwrites an
        ' earlier "id" instead of throwing.
        Dim dict As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each prop As JProperty In jObject.Properties()
            dict(prop.Name) = ConvertJTokenToVba(prop.Value)
        Next
        Return dict
    End Function

    ''' <summary>JArray → VBA配列（Object()）に変換</summary>
    Private Function ConvertJArrayToVbaArray(ByVal jArray As JArray) As Object()
        ' An empty JSON array becomes a zero-length Object array, not Nothing.
        If jArray Is Nothing OrElse jArray.Count = 0 Then
            Return New Object() {}
        End If

        ' VB declares arrays by upper bound, so Count - 1 gives exactly Count slots, starting at
        ' index 0.
        Dim result(jArray.Count - 1) As Object
        For i As Integer = 0 To jArray.Count - 1
            result(i) = ConvertJTokenToVba(jArray(i))
        Next
        Return result
    End Function

    ''' <summary>JSON文字列 → DictionaryCOM（State Bag用）</summary>
    Public Function JsonToDictionaryCOM(ByVal jsonText As String) As DictionaryCOM.DictionaryCOM
        Try
            ' JObject.Parse rejects any top-level value that is not an object. For example, "[1]"
            ' throws and the method returns Nothing.
            Dim jObj As JObject = JObject.Parse(jsonText)
            Dim result As New DictionaryCOM.DictionaryCOM()

            For Each prop As JProperty In jObj.Properties()
                ' Nested values still go through ConvertJTokenToVba, so inner objects become
                ' Scripting.Dictionary or Dictionary instances, not DictionaryCOM.
                result.Add(prop.Name, ConvertJTokenToVba(prop.Value), False)
            Next

            Return result
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>JSON文字列 → ListCOM（State Bag用）</summary>
    Public Function JsonToListCOM(ByVal jsonText As String) As ListCOM.ListCOM
        Try
            ' Only a top-level JSON array is accepted; object text throws and returns Nothing.
            Dim jArr As JArray = JArray.Parse(jsonText)
            Dim result As New ListCOM.ListCOM()

            For Each token As JToken In jArr
                result.Add(ConvertJTokenToVba(token))
            Next

            Return result
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>JSON配列のネスト → 2次元配列（テーブルデータ等）</summary>
    Public Function JsonTo2DArray(ByVal jsonText As String) As Object
        Try
            Dim outerArray As JArray = JArray.Parse(jsonText)

            ' 空配列の場合
            If outerArray.Count = 0 Then
                ' Object(-1, -1) is an empty 2D array whose bounds in both dimensions are -1, so
                ' callers can still use UBound on it.
                Return New Object(-1, -1) {}
            End If

            ' The first element alone decides the shape. If it is not an array, the whole input is
            ' treated as flat and returned empty.
            Dim firstRow As JArray = TryCast(outerArray(0), JArray)
            If firstRow Is Nothing Then
                ' フラット配列の場合
                Return New Object(-1, -1) {}
            End If

            Dim rows As Integer = outerArray.Count
            Dim cols As Integer = firstRow.Count
            ' The column count comes from the first row. For [[1,2],[3]] the result is 2x2 with
            ' (1,1) left Nothing. For [[1],[2,3]] it is 2x1 and the 3 is dropped.
            Dim result(rows - 1, cols - 1) As Object

            For i As Integer = 0 To rows - 1
                Dim row As JArray = TryCast(outerArray(i), JArray)
                ' A later row that is not an array leaves its whole row as Nothing.
                If row IsNot Nothing Then
                    For j As Integer = 0 To Math.Min(cols, row.Count) - 1
                        result(i, j) = ConvertJTokenToVba(row(j))
                    Next
                End If
            Next

            Return result
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return New Object(-1, -1) {}
        End Try
    End Function

#End Region

    ' ============================================================
#Region "JavaScriptヘルパー"
    ' ============================================================

    ''' <summary>JS実行用文字列のエスケープ</summary>
    Public Function EscapeJsString(ByVal input As String) As String
        If String.IsNullOrEmpty(input) Then Return ""
        ' Backslashes are escaped first so that the backslashes added by the later replacements
        ' are not doubled. For example, a'b becomes a\'b. Both quote kinds are escaped, so the
        ' result can sit inside either kind of quote.
        Return input.Replace("\", "\\").Replace("'", "\'").Replace(Chr(34), "\" & Chr(34)).Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function

    ''' <summary>要素のCSSインデックス取得（親の全children中での位置）</summary>
    Public Function GetElementIndex(ByVal selector As String) As Integer
        Try
            ' JsonConvert.ToString turns the selector into a quoted, escaped JS string literal.
            ' The doubled braces are String.Format escapes. The script returns a 1-based position
            ' among all element children of the parent, or 0 if the element is missing or has no
            ' parent.
            Dim js As String = String.Format(
                "(function(){{ var el=document.querySelector({0}); if(!el) return 0; var children=el.parentElement?el.parentElement.children:[]; for(var i=0;i<children.length;i++){{ if(children[i]===el) return i+1; }} return 0; }})()",
                JsonConvert.ToString(selector))
            Dim result As String = ExecuteJS(js)
            Dim idx As Integer = 0
            ' TryParse leaves idx at 0 when ExecuteJS returns anything other than integer text, so
            ' failure and not-found look the same.
            Integer.TryParse(result, idx)
            Return idx
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>同一タグ間での要素の位置取得（:nth-of-type相当）</summary>
    Public Function GetElementIndexOfType(ByVal selector As String) As Integer
        Try
            ' Only siblings with the same tagName are counted. Under a parent holding div, p, div,
            ' the second div gives 2.
            Dim js As String = String.Format(
                "(function(){{ var el=document.querySelector({0}); if(!el) return 0; var tag=el.tagName; var siblings=el.parentElement?el.parentElement.children:[]; var count=0; for(var i=0;i<siblings.length;i++){{ if(siblings[i].tagName===tag){{ count++; if(siblings[i]===el) return count; }} }} return 0; }})()",
                JsonConvert.ToString(selector))
            Dim result As String = ExecuteJS(js)
            Dim idx As Integer = 0
            Integer.TryParse(result, idx)
            Return idx
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>キー名→キーコード変換（System.Windows.Forms.Keys 準拠）</summary>
    Public Function GetKeyCode(ByVal keyName As String) As Integer
        ' ToUpper makes the lookup case-insensitive. A Nothing keyName throws here because the
        ' method has no Try. Letters and digits map to their uppercase ASCII codes, and F1 to F12
        ' map to 112 to 123.
        Select Case keyName.ToUpper()
            Case "A" : Return 65
            Case "B" : Return 66
            Case "C" : Return 67
            Case "D" : Return 68
            Case "E" : Return 69
            Case "F" : Return 70
            Case "G" : Return 71
            Case "H" : Return 72
            Case "I" : Return 73
            Case "J" : Return 74
            Case "K" : Return 75
            Case "L" : Return 76
            Case "M" : Return 77
            Case "N" : Return 78
            Case "O" : Return 79
            Case "P" : Return 80
            Case "Q" : Return 81
            Case "R" : Return 82
            Case "S" : Return 83
            Case "T" : Return 84
            Case "U" : Return 85
            Case "V" : Return 86
            Case "W" : Return 87
            Case "X" : Return 88
            Case "Y" : Return 89
            Case "Z" : Return 90
            Case "0" : Return 48
            Case "1" : Return 49
            Case "2" : Return 50
            Case "3" : Return 51
            Case "4" : Return 52
            Case "5" : Return 53
            Case "6" : Return 54
            Case "7" : Return 55
            Case "8" : Return 56
            Case "9" : Return 57
            Case "F1" : Return 112
            Case "F2" : Return 113
            Case "F3" : Return 114
            Case "F4" : Return 115
            Case "F5" : Return 116
            Case "F6" : Return 117
            Case "F7" : Return 118
            Case "F8" : Return 119
            Case "F9" : Return 120
            Case "F10" : Return 121
            Case "F11" : Return 122
            Case "F12" : Return 123
            Case "ENTER" : Return 13
            Case "TAB" : Return 9
            ' Several spellings share one code, such as "BS" for BACKSPACE.
            Case "BACKSPACE", "BS" : Return 8
            Case "SPACE" : Return 32
            Case "ESCAPE", "ESC" : Return 27
            Case "DELETE", "DEL" : Return 46
            Case "INSERT", "INS" : Return 45
            Case "UP", "ARROWUP" : Return 38
            Case "DOWN", "ARROWDOWN" : Return 40
            Case "LEFT", "ARROWLEFT" : Return 37
            Case "RIGHT", "ARROWRIGHT" : Return 39
            Case "HOME" : Return 36
            Case "END" : Return 35
            Case "PAGEUP", "PGUP" : Return 33
            Case "PAGEDOWN", "PGDN" : Return 34
            ' Any unknown name returns 0, which is not a valid key code here.
            Case Else : Return 0
        End Select
    End Function

#End Region

End Class
End Namespace
