Imports System.Runtime.InteropServices

''' <summary>
''' This is a dual interface, so member order sets the vtable layout and new members go last. GetUrl
''' and GetDeclarationUrl default region to Region.Standard (0), so omitting it means Standard.
''' GetCategoryByUrl's Unknown result is 0, the same as an unset UrlCategory, so a failed lookup and
''' a never-assigned variable look alike. SwUrlOp takes query, region_ and returnAll as Object, so
''' nothing checks them at compile time.
''' </summary>
<ComVisible(True)>
<Guid("4C0C88F0-FF01-4B3A-9695-445C0E2AC306")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface ISwUrlMapping
    ''' <summary>
    ''' 根据URL分类和地区获取具体URL
    ''' <para>category: 分类 UrlCategory</para>
    ''' <para>region: 地区，默认为标准 Region</para>
    ''' <para>twoStep: 是否为两步报关 </para>
    ''' </summary>
    ''' <returns>大多数地区URL相同,返回普通URL,重庆报关单以及全国首页分负载4个地址,不同地区返回不同</returns>
    Function GetUrl(
          ByVal category As UrlCategory _
        , Optional ByVal region As Region = Region.Standard _
        , Optional ByVal twoStep As Boolean = False
        ) As String

    ''' <summary>
    ''' 新的基于 DeclarationCategory 和 Region 的 URL 获取方法
    ''' 参数验证在 SwUrlOp 组件内部进行
    ''' </summary>
    ''' <param name="declarationCategory">查询Url分类</param>
    ''' <param name="region">地区，默认为标准</param>
    ''' <param name="returnLabel">是否返回标头vba数组,true时返回列表的模拟二维列表["key","url"](key=标准key，url=报关单url,可以用于表头key存储),否则false或漏掉时只返回url值</param>
    ''' <returns></returns>
    Function GetDeclarationUrl(
          declarationCategory As DeclarationCategory _
        , Optional ByVal region As Region = Region.Standard _
        , Optional ByVal returnLabel As Boolean = False) As String

    ''' <summary>
    ''' 获取核单通知书预览URL
    ''' </summary>
    ''' <param name="preEntryNo">预录入编号</param>
    ''' <param name="billType">票据类型<see cref="NuclearBillType"/></param>
    ''' <param name="ieType">进口或出口<see cref="IeType"/></param>
    ''' <returns></returns>
    Function GetNuclearNotePreviewUrl(ByVal preEntryNo As String,
                                   ByVal billType As NuclearBillType,
                                   ByVal ieType As IeType
                                   ) As String

    ''' <summary>
    ''' 根据URL获取对应的UrlCategory枚举值
    ''' </summary>
    ''' <param name="url">目标URL</param>
    ''' <returns>返回对应的UrlCategory,未找到返回UrlCategory.Unknown</returns>
    Function GetCategoryByUrl(url As String) As UrlCategory

    ''' <summary>
    ''' 一维数组，无地区, 索引 URL分类，字典键的名称， URL
    ''' </summary>
    ''' <returns>
    ''' 返回一个数组，包含所有UrlCategory的索引,字典键的名称， 以及对应的URL
    ''' </returns>
    Function GetAllUrlsAsArray() As Object()

    ''' <summary>
    ''' 返回指定地区的基础URL
    ''' </summary>
    ''' <param name="region">地区，使用Region枚举值</param>
    ''' <returns style="100%">string: 基础URL</returns>
    Function GetRegionBaseUrl(region As Region) As String

    ''' <summary>
    ''' 根据索引,标准名称和参数,返回一个相应的url值即1个DictionaryCOM: 索引(int),标准名称(DictionaryKey)和url(String)
    ''' </summary>
    ''' <param name="query">int查UrlCategory，String查键名称</param>
    ''' <param name="region_">地区，默认为标准</param>
    ''' <param name="returnAll">是否返回全部四个键、值</param>
    ''' <returns style="100%"></returns>
    Function SwUrlOp(query As Object _
             , Optional region_ As Object = Nothing _
             , Optional returnAll As Object = Nothing) As Object

End Interface
