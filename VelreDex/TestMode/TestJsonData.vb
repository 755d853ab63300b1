' Runs a console self-check of the JsonCOM component without any VBA host, in three groups:
' path-based reading and editing of JSON text, the JsonTo converter that turns JSON into
' dictionary, list, array, string and data-frame objects, and the JsonFrom serializer that goes
' the other way. Every check calls one shared JsonCOM instance with two constant fixtures and
' passes its outcome to PassIf or Fail, which print a marker and bump the pass or fail counter
' that Main holds and passes by reference. A failed check does not stop the run, but only the
' unsupported-keyword check is wrapped in Try, so an exception thrown anywhere else ends Main
' before the summary is printed. The summary totals both counters and then waits for Enter.
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports VelreDex.JsonCOM

Namespace TestMode

    ''' <summary>
    ''' JsonCOM.VB 的 VBA Function Name As Datatype 方法测试用例运行类
    ''' 直接运行此程序即可完成全部功能验证，无需依赖 VBA 环境。
    ''' </summary>
    Public Module TestJsonData

        ''' <summary>
        ''' Object fixture covering a string, a number, a string array and a nested object, with
        ''' non-ASCII values so each read-back also checks that Chinese text survives parsing and
        ''' serialization; edits return new strings, so every later test still sees this original
        ''' text.
        ''' </summary>
        Private Const TEST_JSON As String = "{""name"":""张三"",""age"":30,""city"":""重庆"",""hobbies"":[""reading"",""coding""],""address"":{""street"":""解放碑"",""zip"":""400000""}}"
        ''' <summary>
        ''' Array fixture of three objects whose names are A, B, A; the repeated A lets the count
        ''' checks below show that duplicate values are kept, and three elements means three rows or
        ''' items in every array and list conversion.
        ''' </summary>
        Private Const TEST_ARRAY_JSON As String = "[{""id"":1,""name"":""A""},{""id"":2,""name"":""B""},{""id"":3,""name"":""A""}]"

        Public Sub Main()
            ' Every check in Main calls this one instance.
            Dim j As New JsonCOM.JsonCOM()
            ' Both counters are handed ByRef to PassIf and Fail, which are the only places that
            ' change them.
            Dim passCount As Integer = 0
            Dim failCount As Integer = 0

            Console.WriteLine("========== JsonCOM 全面功能测试 ==========")
            Console.WriteLine()

            ' ==========================================================
            ' 以下为原有 JSON 操作测试
            ' ==========================================================

            ' ==============================
            ' 1. GetJsonType
            ' ==============================
            Console.WriteLine("--- 测试1：GetJsonType ----")
            ' Expects lowercase type names, and an empty string rather than an exception for text
            ' that is not JSON.
            PassIf(j.GetJsonType(TEST_JSON) = "object", passCount, failCount, "Object类型")
            PassIf(j.GetJsonType(TEST_ARRAY_JSON) = "array", passCount, failCount, "Array类型")
            PassIf(j.GetJsonType("not json") = "", passCount, failCount, "非JSON返回空")
            Console.WriteLine()

            ' ==============================
            ' 2. IsJsonString
            ' ==============================
            Console.WriteLine("--- 测试2：IsJsonString ----")
            PassIf(j.IsJsonString(TEST_JSON) = True, passCount, failCount, "有效JSON=True")
            PassIf(j.IsJsonString("hello") = False, passCount, failCount, "非JSON=False")
            ' A Nothing argument is expected to give False; if it threw instead, the run would end
            ' here because this call is not in a Try.
            PassIf(j.IsJsonString(Nothing) = False, passCount, failCount, "Nothing=False")
            Console.WriteLine()

            ' ==============================
            ' 3. ParseObject
            ' ==============================
            Console.WriteLine("--- 测试3：ParseObject ----")
            ' Only a non-Nothing result is checked; the parsed content is not inspected.
            Dim jo_ As IJsonObject = j.ParseObject(TEST_JSON)
            PassIf(jo_ IsNot Nothing, passCount, failCount, "ParseObject成功")
            Console.WriteLine()

            ' ==============================
            ' 4. ParseArray
            ' ==============================
            Console.WriteLine("--- 测试4：ParseArray ----")
            Dim ja_ As IJsonArray = j.ParseArray(TEST_ARRAY_JSON)
            PassIf(ja_ IsNot Nothing, passCount, failCount, "ParseArray成功")
            Console.WriteLine()

            ' ==============================
            ' 5. CreateObject + Add
            ' ==============================
            Console.WriteLine("--- 测试5：CreateObject + Add ----")
            Dim newObj As IJsonObject = j.CreateObject()
            ' One string value and one integer value under distinct keys, so the expected Count is
            ' 2.
            newObj.Add("key1", "value1")
            newObj.Add("key2", 123)
            PassIf(newObj.Count = 2, passCount, failCount, "2个键")
            Console.WriteLine()

            ' ==============================
            ' 6. CreateArray
            ' ==============================
            Console.WriteLine("--- 测试6：CreateArray ----")
            Dim newArr As IJsonArray = j.CreateArray()
            PassIf(newArr.Count = 0, passCount, failCount, "空数组Count=0")
            Console.WriteLine()

            ' ==============================
            ' 7. Get_
            ' ==============================
            Console.WriteLine("--- 测试7：Get_ ----")
            ' A bare key reads a top-level member.
            Dim nameVal As String = j.Get_(TEST_JSON, "name")
            PassIf(nameVal = "张三", passCount, failCount, "Get_(name)='张三'")
            Console.WriteLine()

            ' ==============================
            ' 8. Get_ 嵌套
            ' ==============================
            Console.WriteLine("--- 测试8：Get_ 嵌套 ----")
            ' A dotted path walks into the nested address object.
            Dim streetVal As String = j.Get_(TEST_JSON, "address.street")
            PassIf(streetVal = "解放碑", passCount, failCount, "Get_(address.street)='解放碑'")
            Console.WriteLine()

            ' ==============================
            ' 9. Get_ 数组
            ' ==============================
            Console.WriteLine("--- 测试9：Get_ 数组 ----")
            ' Bracket indexes count from zero: hobbies[0] is expected to be reading, the first
            ' element of the array.
            Dim hobbyVal As String = j.Get_(TEST_JSON, "hobbies[0]")
            PassIf(hobbyVal = "reading", passCount, failCount, "Get_(hobbies[0])='reading'")
            Console.WriteLine()

            ' ==============================
            ' 10. Set_
            ' ==============================
            Console.WriteLine("--- 测试10：Set_ ----")
            ' Set_ returns new JSON text that is read back with Get_, so this check also fails if
            ' Get_ is broken.
            Dim setResult As String = j.Set_(TEST_JSON, "name", "李四", True, True, 0)
            Dim checkName As String = j.Get_(setResult, "name")
            PassIf(checkName = "李四", passCount, failCount, "Set_后name='李四'")
            Console.WriteLine()

            ' ==============================
            ' 11. Set_ 新建
            ' ==============================
            Console.WriteLine("--- 测试11：Set_ 新建 ----")
            ' The same call on a key absent from the fixture is expected to add it rather than
            ' fail.
            Dim newResult As String = j.Set_(TEST_JSON, "newField", "newValue", True, True, 0)
            Dim newValCheck As String = j.Get_(newResult, "newField")
            PassIf(newValCheck = "newValue", passCount, failCount, "Set_新建newField")
            Console.WriteLine()

            ' ==============================
            ' 12. ExistsPath
            ' ==============================
            Console.WriteLine("--- 测试12：ExistsPath ----")
            PassIf(j.ExistsPath(TEST_JSON, "name") = True, passCount, failCount, "存在name=True")
            PassIf(j.ExistsPath(TEST_JSON, "address.zip") = True, passCount, failCount, "存在address.zip=True")
            ' A missing top-level key is expected to give False, not an exception.
            PassIf(j.ExistsPath(TEST_JSON, "notexist") = False, passCount, failCount, "不存在=False")
            Console.WriteLine()

            ' ==============================
            ' 13. DeleteJsonValue
            ' ==============================
            Console.WriteLine("--- 测试13：DeleteJsonValue ----")
            ' The deletion is verified only through ExistsPath, so a FAIL here can come from
            ' either method.
            Dim afterDel As String = j.DeleteJsonValue(TEST_JSON, "age")
            PassIf(j.ExistsPath(afterDel, "age") = False, passCount, failCount, "删除后age不存在")
            Console.WriteLine()

            ' ==============================
            ' 14. SelectJsonValues
            ' ==============================
            Console.WriteLine("--- 测试14：SelectJsonValues ----")
            ' The wildcard path selects name from each of the three elements; expecting 3 (A, B,
            ' A) rather than 2 shows the duplicate is not merged.
            Dim selResult As ListCOM.ListCOM = j.SelectJsonValues(TEST_ARRAY_JSON, "$[*].name")
            PassIf(selResult.Count = 3, passCount, failCount, "SelectJsonValues 3个")
            Console.WriteLine()

            ' ==============================
            ' 15. ClearJsonValues
            ' ==============================
            Console.WriteLine("--- 测试15：ClearJsonValues ----")
            ' After clearing the address object, street is expected to read back as an empty
            ' string; the check passes whether the value is blanked or the member is removed and
            ' Get_ returns an empty string for a missing path.
            Dim cleared As String = j.ClearJsonValues(TEST_JSON, "$.address")
            Dim clearCheck As String = j.Get_(cleared, "address.street")
            PassIf(clearCheck = "", passCount, failCount, "Clear后address.street为空字符串")
            Console.WriteLine()

            ' ==============================
            ' 16. ToCompactJson
            ' ==============================
            Console.WriteLine("--- 测试16：ToCompactJson ----")
            ' Spaces appear only between tokens and never inside a string, so the no-space check
            ' below can only pass once every one of them is removed.
            Dim pretty As String = "{ ""a"" : 1 , ""b"" : 2 }"
            Dim compact As String = j.ToCompactJson(pretty, "")
            PassIf(compact.Contains(" ") = False, passCount, failCount, "紧凑无空格")
            Console.WriteLine()

            ' ==============================
            ' 17. SerializeObject
            ' ==============================
            Console.WriteLine("--- 测试17：SerializeObject ----")
            Dim serialized As String = j.SerializeObject(TEST_JSON, False, "")
            PassIf(serialized.Contains("张三") AndAlso serialized.Contains("重庆"), passCount, failCount, "Serialize原样返回JSON")
            Console.WriteLine()

            ' ==============================
            ' 18. FromVbaObject
            ' ==============================
            Console.WriteLine("--- 测试18：FromVbaObject(数组) ----")
            Dim arr_ As Integer() = New Integer() {1, 2, 3}
            ' An Integer array is passed; only a non-Nothing result is checked.
            Dim convertedJo As Object = j.FromVbaObject(arr_)
            PassIf(convertedJo IsNot Nothing, passCount, failCount, "FromVbaObject数组成功")
            Console.WriteLine()

            ' ==============================
            ' 19. Get_ 通配
            ' ==============================
            Console.WriteLine("--- 测试19：Get_ 通配 ----")
            ' The wildcard path over the array is expected to return one string holding all
            ' matched ids; only 1 and 2 are looked for, not 3.
            Dim wildId As String = j.Get_(TEST_ARRAY_JSON, "$[*].id")
            PassIf(wildId.Contains("1") AndAlso wildId.Contains("2"), passCount, failCount, "通配id含1和2")
            Console.WriteLine()

            ' ==========================================================
            ' 以下为 JsonTo 万能转换器测试
            ' ==========================================================
            Console.WriteLine("====== JsonTo 万能转换器 ======")
            Console.WriteLine()

            ' to=dict
            Console.WriteLine("--- JsonTo(obj, ""dict"") → DictionaryCOM ---")
            ' The TypeOf check comes before the CType below, so a wrong result type records one
            ' FAIL instead of throwing InvalidCastException and ending the run.
            Dim dictResult As Object = j.JsonTo(TEST_JSON, "dict", "")
            PassIf(TypeOf dictResult Is DictionaryCOM.DictionaryCOM, passCount, failCount, "dict → DictionaryCOM类型")
            If TypeOf dictResult Is DictionaryCOM.DictionaryCOM Then
                Dim d As DictionaryCOM.DictionaryCOM = CType(dictResult, DictionaryCOM.DictionaryCOM)
                ' Values come back through the dictionary default indexer and are compared as text
                ' via ToString.
                PassIf(d("name").ToString() = "张三", passCount, failCount, "dict name=张三")
                PassIf(d("city").ToString() = "重庆", passCount, failCount, "dict city=重庆")
            End If
            Console.WriteLine()

            ' to=dic (别名)
            Console.WriteLine("--- JsonTo(obj, ""dic"") 别名 → DictionaryCOM ---")
            ' An alias keyword is expected to give the same result type as dict.
            Dim dicResult As Object = j.JsonTo(TEST_JSON, "dic", "")
            PassIf(TypeOf dicResult Is DictionaryCOM.DictionaryCOM, passCount, failCount, "dic 别名 → DictionaryCOM")
            Console.WriteLine()

            ' to=vbadict
            Console.WriteLine("--- JsonTo(obj, ""vbadict"") → VBA Dictionary ---")
            ' Only a non-Nothing result is checked; its type is not tested.
            Dim vbaDictResult As Object = j.JsonTo(TEST_JSON, "vbadict", "")
            PassIf(vbaDictResult IsNot Nothing, passCount, failCount, "vbadict 非空")
            Console.WriteLine()

            ' to=obj
            Console.WriteLine("--- JsonTo(obj, ""obj"") → IJsonObject ---")
            ' obj and the json alias below are both expected to return the parsed object through
            ' the IJsonObject interface.
            Dim objResult As Object = j.JsonTo(TEST_JSON, "obj", "")
            PassIf(TypeOf objResult Is IJsonObject, passCount, failCount, "obj → IJsonObject类型")
            Console.WriteLine()

            ' to=json (别名)
            Console.WriteLine("--- JsonTo(obj, ""json"") 别名 ---")
            Dim jsonResult As Object = j.JsonTo(TEST_JSON, "json", "")
            PassIf(TypeOf jsonResult Is IJsonObject, passCount, failCount, "json 别名 → IJsonObject")
            Console.WriteLine()

            ' to=jarr
            Console.WriteLine("--- JsonTo(arr, ""jarr"") → IJsonArray ---")
            ' Array-shaped JSON converted to the IJsonArray interface.
            Dim jarrResult As Object = j.JsonTo(TEST_ARRAY_JSON, "jarr", "")
            PassIf(TypeOf jarrResult Is IJsonArray, passCount, failCount, "jarr → IJsonArray类型")
            Console.WriteLine()

            ' to=list
            Console.WriteLine("--- JsonTo(arr, ""list"") → ListCOM ---")
            ' The list form is expected to hold one item per array element, 3 for the fixture.
            Dim listResult As Object = j.JsonTo(TEST_ARRAY_JSON, "list", "")
            PassIf(TypeOf listResult Is ListCOM.ListCOM, passCount, failCount, "list → ListCOM类型")
            If TypeOf listResult Is ListCOM.ListCOM Then
                Dim lc As ListCOM.ListCOM = CType(listResult, ListCOM.ListCOM)
                ' The actual count is printed in the label so a FAIL shows the real value.
                PassIf(lc.Count = 3, passCount, failCount, $"list Count=3 实际={lc.Count}")
            End If
            Console.WriteLine()

            ' to=lc (别名)
            Console.WriteLine("--- JsonTo(arr, ""lc"") 别名 ---")
            Dim lcResult As Object = j.JsonTo(TEST_ARRAY_JSON, "lc", "")
            PassIf(TypeOf lcResult Is ListCOM.ListCOM, passCount, failCount, "lc 别名 → ListCOM")
            Console.WriteLine()

            ' to=2d
            Console.WriteLine("--- JsonTo(arr, ""2d"") → 二维数组 ---")
            ' Each array element is expected to become one row: 3 objects give GetLength(0) = 3
            ' and Rank 2; a non-array result takes the Else branch and records a FAIL.
            Dim twoDResult As Object = j.JsonTo(TEST_ARRAY_JSON, "2d", "")
            If TypeOf twoDResult Is Array Then
                Dim arr2d As Array = CType(twoDResult, Array)
                PassIf(arr2d.Rank = 2, passCount, failCount, "2d → 二维")
                PassIf(arr2d.GetLength(0) = 3, passCount, failCount, $"2d 行数=3 实际={arr2d.GetLength(0)}")
            Else
                Fail(passCount, failCount, "2d 非数组")
            End If
            Console.WriteLine()

            ' to=array (别名)
            Console.WriteLine("--- JsonTo(arr, ""array"") 别名 ---")
            Dim arrAliasResult As Object = j.JsonTo(TEST_ARRAY_JSON, "array", "")
            ' The array alias is only checked for being two-dimensional, not for its row count.
            If TypeOf arrAliasResult Is Array Then
                PassIf(CType(arrAliasResult, Array).Rank = 2, passCount, failCount, "array 别名 → 二维")
            Else
                Fail(passCount, failCount, "array 别名 非数组")
            End If
            Console.WriteLine()

            ' to=2d with fieldList
            Console.WriteLine("--- JsonTo(arr, ""2d"", ""name"") 指定列 ---")
            ' The third argument limits the columns; naming only name is expected to give exactly
            ' one column, GetLength(1) = 1.
            Dim fieldListResult As Object = j.JsonTo(TEST_ARRAY_JSON, "2d", "name")
            If TypeOf fieldListResult Is Array Then
                Dim partialArr As Array = CType(fieldListResult, Array)
                PassIf(partialArr.GetLength(1) = 1, passCount, failCount, $"fieldList=name 列数=1 实际={partialArr.GetLength(1)}")
            Else
                Fail(passCount, failCount, "fieldList 非数组")
            End If
            Console.WriteLine()

            ' to=diclist
            Console.WriteLine("--- JsonTo(arr, ""diclist"") → ListCOM套Dict ---")
            ' Expected to give one dictionary per array element inside a list, 3 items in all.
            Dim diclistResult As Object = j.JsonTo(TEST_ARRAY_JSON, "diclist", "")
            PassIf(TypeOf diclistResult Is ListCOM.ListCOM, passCount, failCount, "diclist → ListCOM类型")
            If TypeOf diclistResult Is ListCOM.ListCOM Then
                Dim ldic As ListCOM.ListCOM = CType(diclistResult, ListCOM.ListCOM)
                PassIf(ldic.Count = 3, passCount, failCount, $"diclist Count=3 实际={ldic.Count}")
                ' The list is indexed from zero, so ldic(0) is the first element's dictionary.
                PassIf(TypeOf ldic(0) Is DictionaryCOM.DictionaryCOM, passCount, failCount, "diclist 首元素是DictionaryCOM")
            End If
            Console.WriteLine()

            ' to=str
            Console.WriteLine("--- JsonTo(arr, ""str"") → 字符串 ---")
            ' The whole array is expected back as a single string; containing A is the only
            ' content check.
            Dim strResult As Object = j.JsonTo(TEST_ARRAY_JSON, "str", "")
            PassIf(TypeOf strResult Is String, passCount, failCount, "str → String类型")
            If TypeOf strResult Is String Then
                Dim strVal As String = CStr(strResult)
                PassIf(strVal.Contains("A"), passCount, failCount, "str 含A")
            End If
            Console.WriteLine()

            ' to=string (别名)
            Console.WriteLine("--- JsonTo(arr, ""string"") 别名 ---")
            Dim strAliasResult As Object = j.JsonTo(TEST_ARRAY_JSON, "string", "")
            PassIf(TypeOf strAliasResult Is String, passCount, failCount, "string 别名 → String")
            Console.WriteLine()

            ' to=coll (VBA Collection)
            Console.WriteLine("--- JsonTo(arr, ""coll"") → VBA Collection ---")
            ' Only a non-Nothing result is checked.
            Dim collResult As Object = j.JsonTo(TEST_ARRAY_JSON, "coll", "")
            PassIf(collResult IsNot Nothing, passCount, failCount, "coll 非空")
            Console.WriteLine()

            ' to=df (DataFrameCOM)
            Console.WriteLine("--- JsonTo(arr, ""df"") → DataFrameCOM ---")
            ' DataFrameCOM is named by its full namespace because it is not among the imports at
            ' the top.
            Dim dfResult As Object = j.JsonTo(TEST_ARRAY_JSON, "df", "")
            PassIf(TypeOf dfResult Is DataFrameCOM.DataFrameCOM, passCount, failCount, "df → DataFrameCOM类型")
            Console.WriteLine()

            ' to=dataframe (别名)
            Console.WriteLine("--- JsonTo(arr, ""dataframe"") 别名 ---")
            Dim dfAliasResult As Object = j.JsonTo(TEST_ARRAY_JSON, "dataframe", "")
            PassIf(TypeOf dfAliasResult Is DataFrameCOM.DataFrameCOM, passCount, failCount, "dataframe 别名 → DataFrameCOM")
            Console.WriteLine()

            ' to=dict（默认值）
            Console.WriteLine("--- JsonTo(obj) 省略 to_ → 默认dict ---")
            ' The keyword dict is passed explicitly here, so this makes the same call as the first
            ' dict conversion above.
            Dim defaultResult As Object = j.JsonTo(TEST_JSON, "dict", "")
            PassIf(TypeOf defaultResult Is DictionaryCOM.DictionaryCOM, passCount, failCount, "默认to_=dict → DictionaryCOM")
            Console.WriteLine()

            ' 错误测试：不支持的关键字
            Console.WriteLine("--- JsonTo(obj, ""xyz"") 不支持 → 异常 ---")
            ' If JsonTo returns normally the next line records a FAIL; the bare Catch counts any
            ' exception of any type as the expected outcome.
            Try
                j.JsonTo(TEST_JSON, "xyz", "")
                Fail(passCount, failCount, "不支持的关键字 应抛异常")
            Catch
                PassIf(True, passCount, failCount, "不支持的关键字 抛异常")
            End Try
            Console.WriteLine()

            ' ==========================================================
            ' 以下为 JsonFrom 万能序列化器测试
            ' ==========================================================
            Console.WriteLine("====== JsonFrom 万能序列化器 ======")
            Console.WriteLine()

            ' --- JsonFrom: 一维数组 (VBA Array) ---
            Console.WriteLine("--- JsonFrom(1D数组, ""1d"") → JSON数组 ---")
            ' Declared As Object holding a String array, so JsonFrom receives it the same way as
            ' other untyped values; the same array is reused for the arr alias check.
            Dim arr1 As Object = New String() {"A", "B", "C"}
            Dim jsonArrFromArr As String = j.JsonFrom(arr1, "1d")
            PassIf(jsonArrFromArr.Contains("["), passCount, failCount, "1d→JSON 含[")
            PassIf(jsonArrFromArr.Contains("A") AndAlso jsonArrFromArr.Contains("B"), passCount, failCount, "1d→JSON 含A和B")
            Console.WriteLine()

            ' --- JsonFrom: 二维数组 ---
            Console.WriteLine("--- JsonFrom(2D数组, ""2d"") → JSON嵌套数组 ---")
            ' VB array bounds are inclusive, so Object(1, 1) is a 2 by 2 array: row 0 holds X and
            ' Y, row 1 holds 1 and 2.
            Dim arr2d_ As Object(,) = New Object(1, 1) {}
            arr2d_(0, 0) = "X" : arr2d_(0, 1) = "Y"
            arr2d_(1, 0) = 1 : arr2d_(1, 1) = 2
            Dim jsonArr2d As String = j.JsonFrom(arr2d_, "2d")
            ' Looking for [[ expects the first row's array directly after the outer bracket, with
            ' no whitespace between them.
            PassIf(jsonArr2d.Contains("[["), passCount, failCount, "2d→JSON 含[[嵌套")
            PassIf(jsonArr2d.Contains("X"), passCount, failCount, "2d→JSON 含X")
            Console.WriteLine()

            ' --- JsonFrom: ListCOM (自动识别) ---
            Console.WriteLine("--- JsonFrom(ListCOM) 自动识别 ---")
            Dim lc2 As New ListCOM.ListCOM()
            lc2.Add("P") : lc2.Add("Q")
            ' An empty keyword leaves the input type to decide the output; a ListCOM is expected
            ' to become a JSON array.
            Dim jsonLc As String = j.JsonFrom(lc2, "")
            PassIf(jsonLc.Contains("["), passCount, failCount, "list→JSON 含[")
            PassIf(jsonLc.Contains("P") AndAlso jsonLc.Contains("Q"), passCount, failCount, "list→JSON 含P和Q")
            Console.WriteLine()

            ' --- JsonFrom: DictionaryCOM / IJsonObject ---
            Console.WriteLine("--- JsonFrom(DictionaryCOM) 自动识别 ---")
            Dim dc2 As New DictionaryCOM.DictionaryCOM()
            dc2.Add("name", "张三", False) : dc2.Add("age", 30, False)
            ' A DictionaryCOM with an empty keyword is expected to become a JSON object holding
            ' both key names and values.
            Dim jsonDc As String = j.JsonFrom(dc2, "")
            PassIf(jsonDc.Contains("{"), passCount, failCount, "dict→JSON 含{")
            PassIf(jsonDc.Contains("张三"), passCount, failCount, "dict→JSON 含张三")
            PassIf(jsonDc.Contains("name"), passCount, failCount, "dict→JSON 含name字段")
            Console.WriteLine()

            ' --- JsonFrom: 普通字符串 ---
            Console.WriteLine("--- JsonFrom(字符串) 自动识别 ---")
            ' A plain string that is not JSON is expected to come back as a quoted JSON string;
            ' StartsWith checks the leading double quote.
            Dim jsonStr As String = j.JsonFrom("hello", "")
            PassIf(jsonStr.Contains("hello"), passCount, failCount, "str→JSON 含hello")
            PassIf(jsonStr.StartsWith(""""), passCount, failCount, "str→JSON 带引号")
            Console.WriteLine()

            ' --- JsonFrom: 已是JSON原样返回 ---
            Console.WriteLine("--- JsonFrom(有效JSON) 原样返回 ---")
            Dim jsonOriginal As String = j.JsonFrom("[""a"",""b""]", "")
            ' Exact equality means valid JSON input must come back with no reformatting or added
            ' whitespace.
            PassIf(jsonOriginal = "[""a"",""b""]", passCount, failCount, "有效JSON原样返回")
            Console.WriteLine()

            ' --- JsonFrom: to_="arr" 别名 ---
            Console.WriteLine("--- JsonFrom(1D, ""arr"") 别名 ---")
            Dim jsonArrAlias As String = j.JsonFrom(arr1, "arr")
            PassIf(jsonArrAlias.Contains("["), passCount, failCount, "arr别名 含[")
            Console.WriteLine()

            ' --- JsonFrom: to_="array" 别名 ---
            Console.WriteLine("--- JsonFrom(2D, ""array"") 别名 ---")
            ' The array alias applied to the 2 by 2 fixture is expected to give the same nested
            ' form as 2d.
            Dim jsonArr2dAlias As String = j.JsonFrom(arr2d_, "array")
            PassIf(jsonArr2dAlias.Contains("[["), passCount, failCount, "array别名 含[[")
            Console.WriteLine()

            ' ==========================================================
            ' 测试汇总
            ' ==========================================================
            Console.WriteLine("============================================")
            ' Each PassIf or Fail call raises exactly one counter by one, so the sum is the number
            ' of checks that ran.
            Console.WriteLine($"测试完成：{passCount} PASS / {failCount} FAIL / 共 {passCount + failCount} 项")
            If failCount = 0 Then
                Console.WriteLine("★ 全部通过")
            Else
                Console.WriteLine($"!! {failCount} 项失败，请检查上方 [FAIL] 标记")
            End If
            Console.WriteLine("============================================")
            ' Keeps the console window open until Enter is pressed.
            Console.ReadLine()
        End Sub

        ''' <summary>
        ''' Takes the counters ByRef so the increments reach Main's locals; passed ByVal, the
        ''' summary would always show 0 and 0.
        ''' </summary>
        Private Sub PassIf(cond As Boolean, ByRef passCount As Integer, ByRef failCount As Integer, label As String)
            If cond Then
                Console.WriteLine($"  [PASS] {label}")
                passCount += 1
            Else
                Console.WriteLine($"  [FAIL] {label}")
                failCount += 1
            End If
        End Sub

        ''' <summary>
        ''' Used where there is no condition to test, such as a result of the wrong type or a
        ''' missing exception; it only ever raises failCount.
        ''' </summary>
        Private Sub Fail(ByRef passCount As Integer, ByRef failCount As Integer, label As String)
            Console.WriteLine($"  [FAIL] {label}")
            failCount += 1
        End Sub

    End Module

End Namespace
