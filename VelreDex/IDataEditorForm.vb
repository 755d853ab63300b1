' COM-visible form contract: two loaders take data as Object, two getters return results as
' Object, plus show and close.
Imports System.Runtime.InteropServices

''' <summary>
''' 数据编辑窗体接口
''' </summary>
<ComVisible(True)>
<Guid("A127F2AF-8508-4D70-938F-E1B9323C75C1")>
Public Interface IDataEditorForm
    Sub LoadListCOM(data As Object)
    Sub LoadDictionaryCOM(data As Object)
    Function GetResultListCOM() As Object
    Function GetResultDictionaryCOM() As Object
    Sub ShowModeless()
    Sub CloseForm()
End Interface
