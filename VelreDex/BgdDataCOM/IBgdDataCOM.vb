Imports System.Runtime.InteropServices

Namespace BgdDataCOM

    ''' <summary>
    ''' 出运台账查询COM接口
    ''' </summary>
    <ComVisible(True)>
    <Guid("7F030B71-86EA-4981-85A4-CB406A1C9239")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IBgdDataCOM

        ''' <summary>
        ''' 根据海关编号查询出运台账数据
        ''' </summary>
        ''' <param name="dataS">数据源工作表名称(可选,默认使用Bgd_sou)</param>
        ''' <param name="extractCols">提取列号(逗号分隔,可选)</param>
        ''' <param name="judgeCol">海关编号所在列</param>
        ''' <param name="judgeText">海关编号文本(可选,为空时直接返回全部)</param>
        ''' <param name="matchMode">匹配方式(默认1:包含)</param>
        ''' <param name="returnParts">返回部位("0"只返回首项,"1"合并,"01"首项+合并,默认"1")</param>
        ''' <param name="takeNot">取非模式(默认false)</param>
        ''' <param name="returnFirst">返回首项(0/false:本行,1/true:前1行,2:延续判断)</param>
        ''' <param name="concatDelim">链接符(默认制表符)</param>
        ''' <param name="indexOffset">关联索引偏移量(默认0，正数偏移，负数偏移)</param>
        ''' <param name="autoExpand">关联行索引是否自动扩展范围(默认false)</param>
        ''' <param name="includeHeader">是否包含表头(默认False)</param>
        ''' <param name="presetCols">目标表预设列数(0表示自动计算,默认0)</param>
        ''' <returns>查询结果ListCOM对象</returns>
        Function GetBgdData(Optional ByVal dataS As Object = Nothing,
                            Optional ByVal extractCols As String = "",
                            Optional ByVal judgeCol As String = "海关编号",
                            Optional ByVal judgeText As String = "",
                            Optional ByVal matchMode As Integer = 1,
                            Optional ByVal returnParts As String = "1",
                            Optional ByVal takeNot As Boolean = False,
                            Optional ByVal returnFirst As Integer = 2,
                            Optional ByVal concatDelim As String = "tab",
                            Optional ByVal indexOffset As Integer = 0,
                            Optional ByVal autoExpand As Boolean = False,
                            Optional ByVal includeHeader As Boolean = False,
                            Optional ByVal presetCols As Integer = 0) As ListCOM.ListCOM

        ''' <summary>
        ''' 根据海关编号查询出运台账数据 GetBgdData的快速版本,使用GetBgdDataByRows实现，性能优化版本（64最大列适用）
        ''' </summary>
        ''' <param name="dataS">数据源工作表名称(可选,默认使用Bgd_sou)</param>
        ''' <param name="extractCols">提取列号(逗号分隔,可选)</param>
        ''' <param name="judgeCol">海关编号所在列</param>
        ''' <param name="judgeText">海关编号文本(可选,为空时直接返回全部)</param>
        ''' <param name="matchMode">匹配方式(默认1:包含)</param>
        ''' <param name="returnParts">返回部位("0"只返回首项,"1"合并,"01"首项+合并,默认"1")</param>
        ''' <param name="takeNot">取非模式(默认false)</param>
        ''' <param name="returnFirst">返回首项(0/false:本行,1/true:前1行,2:延续判断)</param>
        ''' <param name="concatDelim">链接符(默认制表符)</param>
        ''' <param name="indexOffset">关联索引偏移量(默认0，正数偏移，负数偏移)</param>
        ''' <param name="autoExpand">关联行索引是否自动扩展范围(默认false)</param>
        ''' <param name="includeHeader">是否包含表头(默认False)</param>
        ''' <param name="presetCols">目标表预设列数(0表示自动计算,默认0)</param>
        ''' <returns>查询结果ListCOM对象</returns>
        Function GetBgdDataFast(Optional ByVal dataS As Object = Nothing,
                            Optional ByVal extractCols As String = "",
                            Optional ByVal judgeCol As String = "海关编号",
                            Optional ByVal judgeText As String = "",
                            Optional ByVal matchMode As Integer = 1,
                            Optional ByVal returnParts As String = "1",
                            Optional ByVal takeNot As Boolean = False,
                            Optional ByVal returnFirst As Integer = 2,
                            Optional ByVal concatDelim As String = "tab",
                            Optional ByVal indexOffset As Integer = 0,
                            Optional ByVal autoExpand As Boolean = False,
                            Optional ByVal includeHeader As Boolean = False,
                            Optional ByVal presetCols As Integer = 0) As ListCOM.ListCOM

        ''' <summary>
        ''' 多条件组合筛选 - 支持逗号分隔多个文本和多列
        ''' </summary>
        ''' <param name="dataS">数据源工作表名称(可选,默认使用Bgd_sou)</param>
        ''' <param name="extractCols">提取列号(逗号分隔,可选)</param>
        ''' <param name="judgeCol">判断列号(支持逗号分隔多列)</param>
        ''' <param name="judgeText">等于文本(支持逗号分隔多项)</param>
        ''' <param name="matchMode">匹配方式(默认1)</param>
        ''' <param name="takeNot">取非模式(默认false)</param>
        ''' <param name="colLogic">与/或模式("AND"或"OR"，默认"AND")</param>
        ''' <param name="autoExpand">是否自动展开延续行(默认false)</param>
        ''' <param name="includeHeader">是否包含表头(默认False)</param>
        ''' <param name="presetCols">目标表预设列数(0表示自动计算,默认0)</param>
        ''' <returns>查询结果ListCOM对象</returns>
        Function GetBgdDataMulti(Optional ByVal dataS As Object = Nothing, Optional ByVal extractCols As String = "",
                                 Optional ByVal judgeCol As String = "", Optional ByVal judgeText As String = "",
                                 Optional ByVal matchMode As Object = 1,
                                 Optional ByVal takeNot As Boolean = False, Optional ByVal colLogic As String = "AND",
                                 Optional ByVal autoExpand As Boolean = False, Optional ByVal includeHeader As Boolean = False,
                                 Optional ByVal presetCols As Integer = 0) As ListCOM.ListCOM

        ''' <summary>
        ''' 清除主表数据COM实例缓存。当源数据更新后需要刷新时调用，下次查询时将重新加载数据并重建缓存。
        ''' </summary>
        Sub ClearCache()

        ''' <summary>
        ''' 根据行规则查询出运台账数据
        ''' </summary>
        ''' <param name="rowSpec">行规格(可选,默认第一行)
        ''' 支持扩展表达式: "5"取第5行,"2+'-'+4"取第2和第4行用-连接,"2+'-'+4*2"取第2行和间隔为2的行,
        ''' "{'100','200'}*0"表头列,"f8"非空+从第8行,"f8=填充"非空或包含填充+从第8行,
        ''' "关联行不同表头部位匹配和编码和文本都非空的所有行" 等复杂规则见说明</param>
        ''' <param name="extractCols">提取列号(逗号分隔,可选,为空则返回所有列)</param>
        ''' <param name="dataS">数据源工作表名称(可选,默认使用Bgd_sou)</param>
        ''' <param name="includeHeader">是否包括表头(默认False)</param>
        ''' <param name="concatDelim">链接符(如tab或空格，默认tab)</param>
        ''' <param name="returnParts">返回部位(小于-9首列所有数和后面的0/1/2/12/正负数间隔/指定列表，-9首列所有数和,-3首列前三行多列,-2首列前两行多列，-10间隔行连接,-1首行多列,，-100列表最后一行，0无连接只保留首行,1一行合并,2倒2行合并,12奇偶合并,-2、-1代表倒数合并数，负数方向合并+源数据方向连行,2列表指定列指定部位合并，默认1 全合一行)</param>
        ''' <param name="expandJudge">扩展行关联判断字符串，如"20250902AK"表示同时包含该编码和含AK的行,宏名则判断该宏返回号码串(不含AK"行为附加过来的其他关联判断,默认串"0"判断retundIndex不为0代表匹配)</param>
        ''' <param name="expandMode">扩展关联行模式:"diff"表示关联行与原行只是表头不同，就展开添加关联行，默认"same"表示基于同一行扩展,"exp"表示展开对比标识，"expOld"表示旧模式，
        ''' "[0-2;f5]"表示前3行+第1列，下推第5行判断以下的行(12忽略同列重复，3自动忽略同列重复)，"[所有;f5]"表示所有行+第1列下推第5行扩展范围，"[5;0]"表示只用第5行判断扩展路径。但范围代表;左右代表paths规模数范围，
        ''' "[0:2]"首列值未重复的首行串行，不指定列与比较则判断全部行的同指定列同行不重复就取并依次串行</param>
        ''' <returns>查询结果ListCOM对象</returns>
        Function GetBgdDataByRows(ByVal rowSpec As Object, Optional ByVal extractCols As String = "",
                                  Optional ByVal dataS As Object = "[报关自动化助手]合并导出数据", Optional ByVal includeHeader As Boolean = False,
                                  Optional ByVal concatDelim As String = "tab", Optional ByVal returnParts As String = "1",
                                  Optional ByVal expandJudge As Object = Nothing, Optional ByVal expandMode As String = "same", Optional ByVal rowOffset As Integer = 0) As ListCOM.ListCOM

        ''' <summary>
        ''' 根据单元格主键查询出运台账数据（按列判定，支持扩展行、前缀映射、正则/镜像转换、多列拆分重组规则）
        ''' </summary>
        ''' <param name="judgeText">待判断的文本,逗号分隔多项希望返回同一组数据</param>
        ''' <param name="judgeCol">主键列号规则(列号,首行置灰的文本映射列号,正则转换,镜像行规则)，镜像行和转换文本可以混用,默认"海关编号"</param>
        ''' <param name="matchMode">匹配方式(0:包含,1:相等,2:开头,3:结尾)</param>
        ''' <param name="extractCols">提取列号(逗号分隔,可选,为空则返回所有列)</param>
        ''' <param name="dataS">数据源工作表名称(可选,默认使用Bgd_sou)</param>
        ''' <param name="autoExpand">自动扩展对应另一类型的匹配判断行+提取相关行(默认False)</param>
        ''' <param name="includeHeader">是否包括表头(默认False)</param>
        ''' <param name="concatDelim">映射行-唯一键-断点替换符合项行关联判断链接符(tab或n空格/全角空格等，默认tab制表符)</param>
        ''' <param name="returnParts">返回部位(小于-9首列所有数和后面的0/1/2/12/正负数间隔/指定列表，-9首列所有数和,-3首列前三行多列,-2首列前两行多列，-10间隔行连接,-1首行多列,，-100列表最后一行，0无连接只保留首行,1一行合并,2倒2行合并,12奇偶合并,-2、-1代表倒数合并数，负数方向合并+源数据方向连行,2列表指定列指定部位合并，默认1 全合一行)</param>
        ''' <param name="takeNot">取非模式(默认false)</param>
        ''' <param name="expandTicket">扩展票据号关联判断串链接(默认false)</param>
        ''' <param name="returnFirst">首层提取列去重关联行(0-不获取关联行,1-主键列直接匹配,2-映射-唯一，3-映射-镜像，默认2)</param>
        ''' <returns>查询结果ListCOM对象</returns>
        ''' <remarks>
        ''' judgeCol是列规则 列号,映射行可选，二处:(映射行文本,镜像行规则),改进addrst情况下行不重复(活用占位符[]%_-)
        ''' 规则置灰或均没匹配到返回原格式，其中主体命中指定列值替换无占位符，但有文本的返回"映射行文本[值]"，镜像行以客户映射为例规则为串类型:"关键键值/维一键值/客户无1,客户有2,其他4"等整体处理情况，满足条件olny+and，（满足几个/选几个）any+or 1,0,1,1和2,1,2,3
        ''' 以客户映射为例镜像行规则为字符串地址4*5格式，0结构表示固定列号，4*5表示4行5列的范围,满足条件两行:left+or，右为空的行以左为准+添加，结果第一行左+第二行右+补充行左模式 4*5满足条件,2
        ''' </remarks>
        Function GetBgdDataByKey(ByVal judgeText As String, Optional ByVal judgeCol As String = "海关编号", Optional ByVal matchMode As Integer = 1,
                                  Optional ByVal extractCols As String = "", Optional ByVal dataS As Object = Nothing,
                                  Optional ByVal autoExpand As Boolean = False, Optional ByVal includeHeader As Boolean = False,
                                  Optional ByVal concatDelim As String = "tab", Optional ByVal returnParts As String = "1",
                                  Optional ByVal takeNot As Boolean = False, Optional ByVal expandTicket As Boolean = False, Optional ByVal returnFirst As Integer = 2) As ListCOM.ListCOM

    End Interface

End Namespace
