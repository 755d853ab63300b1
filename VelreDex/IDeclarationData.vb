Imports System.Runtime.InteropServices

''' <summary>
''' This is a dual interface. VBA can call a member by name through IDispatch, or bind early to
''' vtable slots in declaration order. Add new members at the end and keep the Guid, because
''' reordering members or changing a signature breaks compiled clients. GetGoodsCount gives the
''' valid range for the row-based members GetGoodsObject, GetGoodsValue, SetGoodsValue and
''' GetGoodsDictionary. Check the index from AddGoodsRow for -1 before using it as a row. Field
''' names are plain strings, so the compiler never checks a misspelt name.
''' </summary>
<ComVisible(True)>
<Guid("4B790C2E-9EF9-4095-924E-686D7EFC09F7")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IDeclarationData

#Region "表头信息"
    ''' <summary>
    ''' 获取表头对象
    ''' </summary>
    ''' <returns>表头对象</returns>
    Function GetHeadObject() As Object

    ''' <summary>
    ''' 获取表头字段值
    ''' </summary>
    ''' <param name="fieldName">字段名称</param>
    ''' <returns></returns>
    Function GetHeadValue(fieldName As String) As String

    ''' <summary>
    ''' 设置表头字段值
    ''' </summary>
    ''' <param name="fieldName">字段名称</param>
    ''' <param name="value">字段值</param>
    ''' <returns>是否设置成功</returns>
    Function SetHeadValue(fieldName As String, value As String) As Boolean
#End Region

#Region "商品信息"
    ''' <summary>
    ''' 获取商品数量
    ''' </summary>
    ''' <returns>商品数量</returns>
    Function GetGoodsCount() As Integer

    ''' <summary>
    ''' 获取指定商品的对象
    ''' </summary>
    ''' <param name="rowIndex">行索引(从0开始)</param>
    ''' <returns>商品对象</returns>
    Function GetGoodsObject(rowIndex As Integer) As Object

    ''' <summary>
    ''' 获取指定商品的字段的值
    ''' </summary>
    ''' <param name="rowIndex">行索引(从0开始)</param>
    ''' <param name="fieldName">字段名称</param>
    ''' <returns>字段值</returns>
    Function GetGoodsValue(rowIndex As Integer, fieldName As String) As String

    ''' <summary>
    ''' 设置指定商品的字段的值
    ''' </summary>
    ''' <param name="rowIndex">行索引(从0开始)</param>
    ''' <param name="fieldName">字段名称</param>
    ''' <param name="value">字段值</param>
    ''' <returns>是否设置成功</returns>
    Function SetGoodsValue(rowIndex As Integer, fieldName As String, value As String) As Boolean

    ''' <summary>
    ''' 添加一行商品
    ''' </summary>
    ''' <returns>新行的索引用来设置值,若设置失败则为-1</returns>
    Function AddGoodsRow() As Integer

    ''' <summary>
    ''' 获取所有商品对象的ListCOM
    ''' </summary>
    ''' <returns>ListCOM对象包含所有商品</returns>
    Function GetGoodsList() As ListCOM.ListCOM
#End Region

#Region "集装箱，许可证，错误信息"
    ''' <summary>
    ''' 获取所有集装箱对象的ListCOM
    ''' </summary>
    ''' <returns>ListCOM对象包含所有集装箱</returns>
    Function GetContainers() As ListCOM.ListCOM

    ''' <summary>
    ''' 获取所有许可证对象的ListCOM
    ''' </summary>
    ''' <returns>ListCOM对象包含所有许可证</returns>
    Function GetLicenses() As ListCOM.ListCOM

    ''' <summary>
    ''' 获取所有错误对象的ListCOM
    ''' </summary>
    ''' <returns>ListCOM对象包含所有错误信息</returns>
    Function GetErrors() As ListCOM.ListCOM
#End Region

#Region "字典，JSON序列化; (表头，商品),(字段模式)只读"
    ''' <summary>
    ''' 获取表头中文名称字典(所有中文名称对应JY字段值)
    ''' 只读，不可改,修改值将无效,不影响原数据
    ''' </summary>
    ''' <returns>表头中文名称字典(所有中文名称对应JY字段值)</returns>
    Function GetHeadDictionary() As DictionaryCOM.DictionaryCOM

    ''' <summary>
    ''' 获取指定商品的中文名称字典(所有中文名称对应JY字段值)
    ''' </summary>
    ''' <param name="rowIndex">行索引(从0开始)</param>
    ''' <returns>商品字典</returns>
    Function GetGoodsDictionary(rowIndex As Integer) As DictionaryCOM.DictionaryCOM

    ''' <summary>
    ''' 获取所有表头和商品内容的JSON
    ''' </summary>
    ''' <returns></returns>
    Function ToJsonString() As String

    ''' <summary>
    ''' 获取指定分区的模式,只读
    ''' </summary>
    ''' <param name="sectionName">分区名称</param>
    ''' <returns></returns>
    Function GetSectionSchema(sectionName As String) As DictionaryCOM.DictionaryCOM

    ''' <summary>
    ''' 获取字段所属类别
    ''' </summary>
    ''' <param name="fieldName">字段名称</param>
    ''' <param name="section">数据分区 <see cref="FieldMapping.DataSection"/></param>
    ''' <returns></returns>
    Function GetFieldCategory(fieldName As String, section As FieldMapping.DataSection) As String
#End Region

End Interface
