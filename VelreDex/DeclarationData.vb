' DeclarationExtractor hands out new, empty DeclarationData containers to COM clients. Each
' container holds one head, an ordered list of goods rows and a list of error strings. COM clients
' read and write these by field name, and goods rows by a 1-based row number. Collection getters
' build a fresh ListCOM from each item's RawData on every call. The schema and category methods
' work on names and IDs from FieldMapping: a type label comes from the field ID and a UI group
' from keywords in the Chinese name. A goods row must be added with AddGoodsRow or
' AddGoodsInternal before its values can be set.
Imports System.Runtime.InteropServices
Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM

''' <summary>
''' 数据提取器
''' </summary>
<ComVisible(True)>
<Guid("A1B2C3D4-E5F6-7890-1234-567890ABCDEF")>
<ClassInterface(ClassInterfaceType.AutoDual)>
<ProgId("VelreDex.DeclarationExtractor")>
Public Class DeclarationExtractor
    ''' <summary>
    ''' 创建空数据容器
    ''' </summary>
    <ComVisible(True)>
    Public Function CreateData() As DeclarationData
        ' Each call gives an independent container with an empty head and no goods or errors, so
        ' containers share no state.
        Return New DeclarationData()
    End Function

    ''' <summary>
    ''' 返回新的空数据容器
    ''' </summary>
    <ComVisible(True)>
    Public Function ParseFromJson(jsonString As String) As DeclarationData
        Return New DeclarationData()
    End Function
End Class

''' <summary>
''' 报关数据容器
''' </summary>
<ComVisible(True)>
<Guid("F9072207-A82E-4D83-83D3-77DE006507B9")>
<ClassInterface(ClassInterfaceType.AutoDual)>
<ProgId("VelreDex.DeclarationData")>
Public Class DeclarationData
    Implements IDeclarationData

    ''' <summary>
    ''' Assigned only in the constructor, so the Nothing checks below are guards that make accessors
    ''' return an empty value or False instead of failing.
    ''' </summary>
    Private _head As DeclarationHead
    ''' <summary>
    ''' Rows are kept in insertion order and this class only appends, so a row's public number is
    ''' always its list index plus one.
    ''' </summary>
    Private _goodsInternal As New List(Of DeclarationGoods)
    ''' <summary>
    ''' Filled only through AddErrorInternal; GetErrors copies it out and ToJsonString reports only
    ''' its count.
    ''' </summary>
    Private _errorsInternal As New List(Of String)
    ''' <summary>
    ''' Per-container mapper that supplies the Chinese field names and field IDs for each section to
    ''' the name-list and schema methods.
    ''' </summary>
    Private _fieldMapper As New FieldMapping  ' 字段映射管理器

    Public Sub New()
        _head = New DeclarationHead()
    End Sub

    ''' <summary>
    ''' 获取 Head 对象 (供 COM 属性穿透)
    ''' </summary>
    <ComVisible(True)>
    Public Function GetHeadObject() As Object Implements IDeclarationData.GetHeadObject
        ' Returns the live head instance, so changes made through it are seen by GetHeadValue,
        ' GetHeadDictionary and ToJsonString.
        Return _head
    End Function

    ''' <summary>
    ''' 获取表头值
    ''' </summary>
    <ComVisible(True)>
    Public Function GetHeadValue(ByVal fieldName As String) As String Implements IDeclarationData.GetHeadValue
        ' 如果 Head 为空则返回空
        If _head Is Nothing Then Return ""

        ' 直接查询 (不进行二次映射)
        Return _head.GetValue(fieldName)
    End Function

    ''' <summary>
    ''' 设置表头值
    ''' </summary>
    <ComVisible(True)>
    Public Function SetHeadValue(ByVal fieldName As String, ByVal value As String) As Boolean Implements IDeclarationData.SetHeadValue
        ' Without a head nothing can be stored, so this reports False; otherwise it passes on what
        ' DeclarationHead.SetValue returns for the field.
        If _head Is Nothing Then Return False
        Return _head.SetValue(fieldName, value)
    End Function

    ''' <summary>
    ''' 获取表头整体数据
    ''' </summary>
    <ComVisible(True)>
    Public Function GetHeadDictionary() As DictionaryCOM.DictionaryCOM Implements IDeclarationData.GetHeadDictionary
        ' Falls back to a fresh empty dictionary when the head or its RawData is Nothing, so COM
        ' callers get an object rather than Nothing.
        If _head IsNot Nothing AndAlso _head.RawData IsNot Nothing Then
            Return _head.RawData
        End If
        Return New DictionaryCOM.DictionaryCOM()
    End Function

    ''' <summary>
    ''' 获取商品总条数
    ''' </summary>
    <ComVisible(True)>
    Public Function GetGoodsCount() As Integer Implements IDeclarationData.GetGoodsCount
        ' Counts every row, including rows whose RawData is Nothing, so it can exceed the number
        ' of items GetGoodsList returns.
        Return _goodsInternal.Count
    End Function

    ''' <summary>
    ''' 获取指定商品对象
    ''' </summary>
    <ComVisible(True)>
    Public Function GetGoodsObject(ByVal rowIndex As Integer) As Object Implements IDeclarationData.GetGoodsObject
        ' Row numbers are 1-based: with three rows, 1 maps to list index 0 and 3 to index 2, while
        ' 0 or 4 give Nothing instead of an out-of-range exception.
        If rowIndex < 1 OrElse rowIndex > _goodsInternal.Count Then
            Return Nothing
        End If
        Return _goodsInternal(rowIndex - 1)
    End Function

    ''' <summary>
    ''' 获取商品字段值
    ''' </summary>
    <ComVisible(True)>
    Public Function GetGoodsValue(ByVal rowIndex As Integer, ByVal fieldName As String) As String Implements IDeclarationData.GetGoodsValue
        ' Reuses the 1-based bounds check, so an out-of-range row gives an empty string rather
        ' than an error.
        Dim goods = GetGoodsObject(rowIndex)
        If goods Is Nothing Then Return ""

        Dim declGoods = TryCast(goods, DeclarationGoods)
        If declGoods Is Nothing Then Return ""

        Return declGoods.GetValue(fieldName)
    End Function

    ''' <summary>
    ''' 设置商品字段值
    ''' </summary>
    <ComVisible(True)>
    Public Function SetGoodsValue(ByVal rowIndex As Integer, ByVal fieldName As String, ByVal value As String) As Boolean Implements IDeclarationData.SetGoodsValue
        ' Out-of-range rows return False and no row is created, so callers must add rows first.
        Dim goods = GetGoodsObject(rowIndex)
        If goods Is Nothing Then Return False

        Dim declGoods = TryCast(goods, DeclarationGoods)
        If declGoods Is Nothing Then Return False

        Return declGoods.SetValue(fieldName, value)
    End Function

    ''' <summary>
    ''' 添加商品行 (返回新增行号，从一开始的索引)
    ''' </summary>
    <ComVisible(True)>
    Public Function AddGoodsRow() As Integer Implements IDeclarationData.AddGoodsRow
        Dim newGoods As New DeclarationGoods()

        _goodsInternal.Add(newGoods)
        ' The new row is last, so Count is its 1-based number; with two existing rows this returns
        ' 3, the number the Get/Set goods methods expect.
        Return _goodsInternal.Count ' 返回最后一行行号
    End Function

    ''' <summary>
    ''' 获取单个商品的字典
    ''' </summary>
    <ComVisible(True)>
    Public Function GetGoodsDictionary(ByVal rowIndex As Integer) As DictionaryCOM.DictionaryCOM Implements IDeclarationData.GetGoodsDictionary
        ' Uses the same 1-based lookup; missing rows and rows without RawData both yield a fresh
        ' empty dictionary.
        Dim goods = GetGoodsObject(rowIndex)
        If goods Is Nothing Then
            Return New DictionaryCOM.DictionaryCOM()
        End If

        Dim declGoods = TryCast(goods, DeclarationGoods)
        If declGoods IsNot Nothing AndAlso declGoods.RawData IsNot Nothing Then
            Return declGoods.RawData
        End If

        Return New DictionaryCOM.DictionaryCOM()
    End Function

    ''' <summary>
    ''' 获取所有商品数据 (列表集合)
    ''' </summary>
    <ComVisible(True)>
    Public Function GetGoodsList() As ListCOM.ListCOM Implements IDeclarationData.GetGoodsList
        ' Rows whose RawData is Nothing are skipped, so if such rows exist a list position need
        ' not equal the row number minus one.
        Dim list As New ListCOM.ListCOM()
        For Each item In _goodsInternal
            If item.RawData IsNot Nothing Then
                list.Add(item.RawData)
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' 获取集装箱信息
    ''' </summary>
    <ComVisible(True)>
    Public Function GetContainers() As ListCOM.ListCOM Implements IDeclarationData.GetContainers
        ' Containers and licenses hang off the head, not off goods rows; without a head the result
        ' is an empty list, and items lacking RawData are left out.
        Dim list As New ListCOM.ListCOM()
        If _head IsNot Nothing Then
            For Each item In _head.ContainersInternal
                If item.RawData IsNot Nothing Then
                    list.Add(item.RawData)
                End If
            Next
        End If
        Return list
    End Function

    ''' <summary>
    ''' 获取许可证信息
    ''' </summary>
    <ComVisible(True)>
    Public Function GetLicenses() As ListCOM.ListCOM Implements IDeclarationData.GetLicenses
        Dim list As New ListCOM.ListCOM()
        If _head IsNot Nothing Then
            For Each item In _head.LicensesInternal
                If item.RawData IsNot Nothing Then
                    list.Add(item.RawData)
                End If
            Next
        End If
        Return list
    End Function

    ''' <summary>
    ''' 获取校验错误信息
    ''' </summary>
    <ComVisible(True)>
    Public Function GetErrors() As ListCOM.ListCOM Implements IDeclarationData.GetErrors
        ' Copying into a new ListCOM means callers adding or removing items do not change the
        ' container's own error list.
        Dim list As New ListCOM.ListCOM()
        For Each err As String In _errorsInternal
            list.Add(err)
        Next
        Return list
    End Function

    ''' <summary>
    ''' 输出为 JSON 字符串 (供调试和前端展示)
    ''' </summary>
    <ComVisible(True)>
    Public Function ToJsonString() As String Implements IDeclarationData.ToJsonString
        ' Only a summary is serialized: three head fields, the row count and the error count, not
        ' the goods or error contents. Any exception becomes a one-key JSON object carrying the
        ' message instead of being thrown to the COM caller.
        Try
            Dim data As New DictionaryCOM.DictionaryCOM()

            ' 表头
            If _head IsNot Nothing Then
                data.Add("Head_CustomsCiqNo", _head.CustomsCiqNo, False)
                data.Add("Head_EntryId", _head.EntryId, False)
                data.Add("Head_TradeName", _head.TradeName, False)
            Else
                data.Add("Head_CustomsCiqNo", "", False)
                data.Add("Head_EntryId", "", False)
                data.Add("Head_TradeName", "", False)
            End If

            ' 商品数量
            data.Add("GoodsCount", GetGoodsCount(), False)

            ' 异常信息
            data.Add("ErrorsCount", _errorsInternal.Count, False)

            Return Newtonsoft.Json.JsonConvert.SerializeObject(data, Newtonsoft.Json.Formatting.Indented)
        Catch ex As Exception
            Return "{""Error"":""" & ex.Message & """}"
        End Try
    End Function

    ''' <summary>
    ''' 获取 Head 部分的所有可用字段名称列表
    ''' </summary>
    <ComVisible(True)>
    Public Function GetHeadPropertyNames() As ListCOM.ListCOM
        Return _fieldMapper.GetAllChineseNames(FieldMapping.DataSection.Head)
    End Function

    ''' <summary>
    ''' 获取 Goods 部分的所有可用字段名称列表
    ''' </summary>
    <ComVisible(True)>
    Public Function GetGoodsPropertyNames() As ListCOM.ListCOM
        Return _fieldMapper.GetAllChineseNames(FieldMapping.DataSection.Goods)
    End Function

    ''' <summary>
    ''' 获取所有数据段名称
    ''' </summary>
    <ComVisible(True)>
    Public Function GetDataSections() As ListCOM.ListCOM
        ' Lists four sections, while GetSectionSchema also accepts Tax and Element.
        Dim list As New ListCOM.ListCOM()
        list.Add("Head")
        list.Add("Goods")
        list.Add("Container")
        list.Add("License")
        Return list
    End Function

    ''' <summary>
    ''' 获取指定 section 的所有字段列表（中文名 + 数据类型）
    ''' </summary>
    <ComVisible(True)>
    Public Function GetSectionSchema(ByVal sectionName As String) As DictionaryCOM.DictionaryCOM Implements IDeclarationData.GetSectionSchema
        Dim schema As New DictionaryCOM.DictionaryCOM()

        ' 将 section 名称转换为枚举
        Dim dataSection As FieldMapping.DataSection
        ' Any name other than the six cases ends here with an empty schema, and the mapper is not
        ' queried.
        Select Case sectionName
            Case "Head" : dataSection = FieldMapping.DataSection.Head
            Case "Goods" : dataSection = FieldMapping.DataSection.Goods
            Case "Container" : dataSection = FieldMapping.DataSection.Container
            Case "License" : dataSection = FieldMapping.DataSection.License
            Case "Tax" : dataSection = FieldMapping.DataSection.Tax
            Case "Element" : dataSection = FieldMapping.DataSection.Element
            Case Else : Return schema  ' 无效 section，返回空字典
        End Select

        ' 获取所有中文名和字段ID
        Dim chineseNames = _fieldMapper.GetAllChineseNames(dataSection)
        ' Names and IDs are paired by position, so both mapper lists must be in the same order and
        ' fieldIds must have at least as many entries as chineseNames.
        Dim fieldIds = _fieldMapper.GetAllFieldIds(dataSection, True)

        ' 构建 Schema：中文名 -> 数据类型
        For i As Integer = 0 To chineseNames.Count - 1
            Dim chineseName = CStr(chineseNames(i))
            Dim fieldId = CStr(fieldIds(i))

            ' 根据 fieldId 推断数据类型（启发式规则）
            Dim dataType = InferTypeFromId(fieldId)

            schema.Add(chineseName, dataType, False)
        Next

        Return schema
    End Function

    ''' <summary>
    ''' 获取字段分类（用于 UI 展示分组）
    ''' </summary>
    <ComVisible(True)>
    Public Function GetFieldCategory(ByVal fieldName As String, ByVal section As FieldMapping.DataSection) As String Implements IDeclarationData.GetFieldCategory
        ' Head 部分分类
        If section = FieldMapping.DataSection.Head Then
            ' Rules run top to bottom and the first match wins: 启运港代码 contains 港 and returns 地域信息
            ' before the 代码 rule is reached. fieldName must not be Nothing for Head or Goods,
            ' since Contains is called on it.
            If fieldName.Contains("单位") OrElse fieldName.Contains("企业") Then Return "企业信息"
            If fieldName.Contains("运输") OrElse fieldName.Contains("航次") OrElse fieldName.Contains("提运") Then Return "运输信息"
            If fieldName.Contains("国") OrElse fieldName.Contains("港") Then Return "地域信息"
            If fieldName.Contains("代码") Then Return "代码类"
            If fieldName.Contains("费") OrElse fieldName.Contains("价") OrElse fieldName.Contains("重") Then Return "数值类"
            Return "基本信息"
        End If

        ' Goods 部分分类
        If section = FieldMapping.DataSection.Goods Then
            ' Goods use the same first-match order: 商品编号 contains 号 and is 编号类, while 成交单位 has no
            ' 号 and becomes 计量类.
            If fieldName.Contains("号") OrElse fieldName.Contains("序号") Then Return "编号类"
            If fieldName.Contains("单位") OrElse fieldName.Contains("数量") Then Return "计量类"
            If fieldName.Contains("价") OrElse fieldName.Contains("币") Then Return "价格类"
            If fieldName.Contains("国") Then Return "国别类"
            Return "商品信息"
        End If

        ' Every section other than Head and Goods ends here without looking at fieldName.
        Return "其他"
    End Function

    ' 内部使用的添加方法 (供 COM 接口之外，内部填充使用)
    Friend Sub AddGoodsInternal(ByVal goods As DeclarationGoods)
        ' Appends without checks; after the call the new row's number is Count, just as for a row
        ' from AddGoodsRow.
        _goodsInternal.Add(goods)
    End Sub

    Friend Sub AddErrorInternal(ByVal err As String)
        _errorsInternal.Add(err)
    End Sub

    ''' <summary>
    ''' Gives internal code the live head, so it can fill head fields and the container and license
    ''' lists read by GetContainers and GetLicenses.
    ''' </summary>
    Friend ReadOnly Property HeadInternal As DeclarationHead
        Get
            Return _head
        End Get
    End Property

    ''' <summary>
    ''' 根据字段ID推断数据类型（用于Schema输出）
    ''' </summary>
    Private Function InferTypeFromId(ByVal fieldId As String) As String
        ' Rules run in order and the first match decides, so suffix rules beat substring rules:
        ' UnitPriceCode ends in Code and is String before the Price rule is checked, while
        ' EntryDate reaches rule 3 and is Date.
        If String.IsNullOrEmpty(fieldId) Then Return "String"

        ' 规则1: 名称类字段 (以Name结尾) → String
        If fieldId.EndsWith("Name") Then Return "String"

        ' 规则2: 代码编号类字段 (以Code/Id/No结尾) → String
        If fieldId.EndsWith("Code") OrElse fieldId.EndsWith("Id") OrElse fieldId.EndsWith("No") Then
            Return "String"
        End If

        ' 规则3: 日期类字段 (包含Date/Dt) → Date
        If fieldId.Contains("Date") OrElse fieldId.Contains("Dt") Then Return "Date"

        ' 规则4: 数值类字段 (包含Qty/Wt/Rate/Price/Total) → Number
        If fieldId.Contains("Qty") OrElse fieldId.Contains("Wt") OrElse _
           fieldId.Contains("Rate") OrElse fieldId.Contains("Price") OrElse _
           fieldId.Contains("Total") Then
            ' The checks are case-sensitive, so GrossWt gives Number but grosswt falls through to
            ' the default String.
            Return "Number"
        End If

        ' 规则5: 标志类字段 (包含Flag/Mark) → Boolean/Flag
        If fieldId.Contains("Flag") OrElse fieldId.Contains("Mark") Then
            Return "Boolean/Flag"
        End If

        ' 默认兜底：String
        Return "String"
    End Function

End Class
