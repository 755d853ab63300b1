Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM

Namespace CDPWebSocket
    ''' <summary>
    ''' The interface is dual and has a fixed Guid, so COM clients bind to that identifier; changing
    ''' the Guid or reordering members breaks compiled clients, so add new members at the end.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("98A64D46-6AF8-4835-948B-D11B7D0A600C")>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface IFormQuery
        ' ======== 单字段操作 ========
        Function SetField(field As String, value As String, Optional isSendKeys As Boolean = False) As Boolean '通过name或id指定的字段赋值
        ''' <summary>
        ''' This takes the same arguments as SetField plus an index before value, so in a call by
        ''' position the value is the third argument.
        ''' </summary>
        Function SetFieldIndex(field As String, index As Integer, value As String, Optional isSendKeys As Boolean = False) As Boolean
        Function GetField(field As String) As String
        Function ClearField(field As String, Optional triggerEvent As Boolean = True) As Boolean '清空单字段
        Function HasField(field As String) As Boolean
        Function IsFieldEmpty(field As String) As Boolean
        Function GetFieldType(field As String) As String
        ''' <summary>
        ''' The timeout is in seconds and is a Single, so 2.5 is allowed; unlike the IWebElement
        ''' waits there is no poll interval parameter.
        ''' </summary>
        Function WaitForField(field As String, Optional timeoutSeconds As Single = 10) As Boolean
        Function GetFieldNames() As ListCOM.ListCOM
        Function GetFieldOptions(field As String) As ListCOM.ListCOM
        ''' <summary>
        ''' trySendKeys defaults to True, the opposite of the isSendKeys default on SetField and
        ''' SetFieldIndex.
        ''' </summary>
        Function PickOption(field As String, optionText As String, Optional trySendKeys As Boolean = True) As Boolean '选择指定字段选项
        Function PickRadio(field As String, value As String, Optional mode As Integer = -1, Optional mode_报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28 As String = "") As Boolean
        ''' <summary>
        ''' The checked state is passed as a Boolean, while IWebElement.SetBool takes the string
        ''' "true".
        ''' </summary>
        Function SetCheck(field As String, checked As Boolean) As Boolean
        ' ======== 批量操作 ========
        Function Fill(data As Object, Optional fieldMapping As Object = Nothing, Optional skipEmpty As Boolean = True) As Integer
        ''' <summary>
        ''' This takes the same optional parameters and defaults as Fill but reads its data from a
        ''' JSON string; both return an Integer.
        ''' </summary>
        Function FillFromJson(jsonString As String, Optional fieldMapping As Object = Nothing, Optional skipEmpty As Boolean = True) As Integer
        ''' <summary>
        ''' Unlike Fill, this returns an Object rather than a count, so callers must not treat the
        ''' result as a number.
        ''' </summary>
        Function Import(data As Object, Optional fieldMapping As Object = Nothing, Optional matchStrategy As Integer = 0, Optional triggerFields As String = "") As Object
        ''' <summary>
        ''' triggerEvents and skipNotFound both default to True.
        ''' </summary>
        Function ImportElements(data As Object, Optional triggerEvents As Boolean = True, Optional skipNotFound As Boolean = True) As Object
        ' ======== 操作功能 ========
        Function UploadFile(field As String, filePath As String) As Boolean
        Function ClickButton(buttonText As String, Optional wait As Boolean = False) As Boolean
        ''' <summary>
        ''' triggerEvent defaults to True, as it does for ClearField.
        ''' </summary>
        Function Clear(Optional triggerEvent As Boolean = True) As Integer
        ''' <summary>
        ''' Reset returns a Boolean, while Clear returns an Integer.
        ''' </summary>
        Function Reset() As Boolean
        ''' <summary>
        ''' Submit waits by default, unlike ClickButton, whose wait defaults to False.
        ''' </summary>
        Function Submit(Optional wait As Boolean = True) As Boolean
        ' ======== 验证与导出 ========
        Function Validate(Optional fieldList As String = "") As ListCOM.ListCOM
        ''' <summary>
        ''' Same parameters and defaults as IWebElement.asFormToJSON and asFormToDict.
        ''' </summary>
        Function ToJson(Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True) As String
        ''' <summary>
        ''' The parameters match ToJson, but the result is typed as DictionaryCOM, whereas
        ''' asFormToDict returns Object.
        ''' </summary>
        Function ToDictionary(Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True) As DictionaryCOM.DictionaryCOM
        ''' <summary>
        ''' This takes only fieldList, with no hidden or disabled flags.
        ''' </summary>
        Function GetEmptyTemplate(Optional fieldList As String = "") As DictionaryCOM.DictionaryCOM
    End Interface
End Namespace
