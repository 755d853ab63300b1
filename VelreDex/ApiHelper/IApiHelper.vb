Imports System.Runtime.InteropServices

Namespace ApiHelper
''' <summary>
''' API客户端模块
''' </summary>
<ComVisible(True)>
<Guid("8E188E91-04C9-42C3-BE21-B0B321117630")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IApiHelper
    Function Init(Optional apiBaseUrl As String = "https://api.example/lw/" _
                  , Optional ByVal appName As String = "",
                  Optional ByVal 初始化API客户端连接参数 As String = "") As IApiHelper

#Region "GET query开头的命令"
    ''' <summary>
    ''' 验证Url预览
    ''' </summary>
    ''' <returns style="100%">Get Url Text</returns>
    Function PreviewValidateUrl() As String

    ''' <summary>
    ''' Parameters and defaults match GetRecord one for one (table, conditions, fields, mode2 = 1).
    ''' Keep the two signatures in step so a preview can be made from exactly the arguments a
    ''' GetRecord call uses.
    ''' </summary>
    Function PreviewQueryUrl(ByVal table As String, ByVal conditions As DictionaryCOM.DictionaryCOM, Optional ByVal fields As String = "*", Optional ByVal mode2 As Integer = 1) As String
#End Region

#Region "一.验证参数查询授权状态"

    ''' <summary>
    ''' 方法一,推荐使用Dictionary类型: <br/>
    ''' 验证API客户端连接参数,只有参数验证通过后才能使用其他方法 <br/>
    ''' 如果未及时校验，查询接口将无法使用，批量运行时测试1或2次 <br/>
    ''' MAC、web_url、company匹配 <br/>
    ''' 使用当前时间戳判断过期以及开始日期缓存，1小时方法内缓存 <br/>
    ''' 需要 SQLitehelper先创建并初始化schedule表
    ''' </summary>
    ''' <param name="appName">可空,软件名称，用于客户端身份验证,标准版无需重复填写,建议在代码开头Init方法中填写</param>
    ''' <param name="sw">开启  Sql - WebResult: SW: 传递False时关闭SW，其他开启</param>
    ''' <returns>验证结果,authorized 字典值代表是否有权限,其余授权明细</returns>
    Function CheckLicenseStatus(Optional ByVal appName As String = "",
                    Optional ByVal sw As Boolean = True,
                    Optional ByVal includeDetail As Boolean = True,
                    Optional ByVal forceRefresh As Boolean = False,
                    Optional ByVal Detail键的值是字典对象 As String = "") As DictionaryCOM.DictionaryCOM

    ''' <summary>
    ''' 方法二,使用JSON类型: 同上返回Json字符串
    ''' </summary>
    ''' <param name="appName"></param>
    ''' <param name="sw"></param>
    ''' <param name="includeDetail"></param>
    ''' <param name="forceRefresh"></param>
    ''' <returns>JSON文本</returns>
    ''' <param name="Detail键的值是字典对象">作为处理Detail值后续变动,最好传入"1"或一个汉字</param>
    Function CheckLicenseStatusJson(Optional ByVal appName As String = "",
                     Optional ByVal sw As Boolean = True,
                     Optional ByVal includeDetail As Boolean = True,
                     Optional ByVal forceRefresh As Boolean = False,
                     Optional ByVal Detail键的值是字典对象 As String = "") As String

    ''' <summary>
    ''' 快速查询遍历,返回状态码,
    ''' </summary>
    ''' <param name="appName">测试应用名称</param>
    ''' <param name="listMode">0测试基类，1字段查询，2基础类包括finer表，3跨境报关基础类(直接调用)，统计的计数类专用4，5跨境查询(forApp模块)，6，9跨境基类等，-1跳过业务类型验证。
    ''' 许可证代码：1字段查询（ListMode=1），2基础类，包含 Finer：（ListMode=2），3跨境报关核心类（ListMode=3），9跨境业务基础类（ListMode=9），0测试专用（ListMode=0），-1跳过业务类型验证（ListMode=-1）。
    ''' </param>
    ''' <param name="ieFlag">0兼容老版本不区分进出口,1进口,2出口</param>
    ''' <param name="forceRefresh">是否强制刷新获取最新数据,false先从缓存中读取</param>
    ''' <param name="sw">开启  Sql - WebResult: SW: 传递False时关闭SW，其他开启</param>
    ''' <returns>是否已授权</returns>
    Function CheckLicenseFast(Optional ByVal appName As String = "",
                    Optional ByVal listMode As Integer = 0,
                    Optional ByVal ieFlag As Integer = 0,
                    Optional ByVal forceRefresh As Boolean = False,
                    Optional ByVal sw As Boolean = True) As Boolean

    ''' <summary>
    ''' 获取许可证字段列表,传入进出口和字段类型1方法返回多个相应列表的合集的字典
    ''' </summary>
    ''' <param name="listMode">字段获取的分区类型</param>
    ''' <param name="importExport">进出口IE标记，默认1</param>
    ''' <param name="forceRefresh">是否强制刷新</param>
    ''' <param name="appName">调用者应用程序名称(可不填，默认空)</param>
    ''' <returns>返回格式为Dictionary: "table" => ["ADD","UPDATE","SELECT"]</returns>
    ''' <remarks>
    ''' 返回结构包含qy_code/qy_name/qy_deny/add/update/select，其中各权限字段对应的表名列表</remarks>
    Function GetSwFields(ByVal listMode As Integer,
                       Optional ByVal importExport As Integer = 1,
                       Optional ByVal forceRefresh As Boolean = False,
                       Optional ByVal appName As String = "") As DictionaryCOM.DictionaryCOM

    ''' <summary>
    ''' 清除缓存
    ''' </summary>
    ''' <param name="listMode">字段获取的分区类型</param>
    ''' <param name="importExport">进出口IE标记</param>
    ''' <remarks></remarks>
    Sub ClearSwFieldsCache(ByVal listMode As Integer,
                          ByVal importExport As Integer)


#End Region

#Region "PostData时需要的配置和日志获取:"


    ''' <summary>
    ''' 从数据库中读取配置项
    ''' </summary>
    ''' <param name="paramName">配置参数名称</param>
    ''' <returns>返回配置值,未找到返回空</returns>
    Function GetParam(ByVal paramName As String) As String


    ''' <summary>
    ''' 获取mac地址
    ''' </summary>
    ''' <returns></returns>
    Function GetMacAddress() As String


    ''' <summary>
    ''' 获取最后一条错误信息
    ''' </summary>
    ''' <returns>返回最后一条API客户端错误信息,未发生错误返回空</returns>
    Function GetLastError() As String

    ''' <summary>
    ''' 获取最后一条SQL文本
    ''' </summary>
    ''' <returns>返回最后一条成功执行的SQL,未执行返回空</returns>
    Function GetLastSql() As String

    ''' <summary>
    ''' 获取最后一条请求完整URL (含查询字符串)
    ''' </summary>
    ''' <returns style="100%">返回最后一条请求完整URL,未请求返回空</returns>
    Function GetLastRequestUrl() As String

    ''' <summary>
    ''' 获取格式化后的最后一条请求URL (完整URL,含查询字符串,参数已解码并格式化换行)
    ''' </summary>
    ''' <returns style="100%">返回格式化后的请求URL，未请求返回空字符串</returns>
    Function GetLastRequestUrlFormatted() As String

    ''' <summary>
    ''' 获取最后一条Post数据
    ''' </summary>
    ''' <param name="Encoding">是否返回Utf8编码后的文本数据，默认返回unicode String</param>
    ''' <returns style="100%">返回最后一条Post数据，未请求返回空字符串</returns>
    Function GetLastPostData(Optional ByVal Encoding As Boolean = False) As String
    ''' <summary>
    ''' 获取最近一次请求的调试信息JSON字符串
    ''' </summary>
    ''' <returns style="100%"></returns>
    Function GetLastRequestDebugInfo() As String

    ''' <summary>
    ''' 用于直关单: 解码Post URL字符串中的百分比编码字符 (如 %7B → { ; %5B → [ 等)<br/>
    ''' 原解码数据过程: 解码后将 " → %22, + → %2B 防止后续误解码，UI 显示前需还原为原始字符
    ''' </summary>
    ''' <param name="encodedUrl">要解码的字符串</param>
    ''' <returns style="100%">解码后的原始字符串,若解码失败或输入为空则返回原始输入 Unicode 字符串</returns>
    Function UrlDecode(ByVal encodedUrl As String) As String

    ''' <summary>
    ''' 解码URL：调试辅助函数
    ''' </summary>
    ''' <param name="fullUrl">输入值,Post或Get的URL字符串</param>
    ''' <returns style="100%">解码后的string是为了对照测试输出而设置</returns>
    Function UrlDecodeForDebug(ByVal fullUrl As String) As String

    ''' <summary>
    ''' 单一窗口专用方法: URL的编码与解码
    ''' </summary>
    ''' <param name="url"></param>
    ''' <param name="mode">编码或解码模式,默认2</param>
    ''' <returns>返回处理后的字符串</returns>
    ''' <remarks>调试注意: 加号空格在不同编码之间相互转换时会根据mode值发生变化</remarks>
    Function SingleWindowUrlCodec(url As String, Optional mode As Integer = 2) As String


#End Region

#Region "CRUD:增删改查插入"

    ''' <summary>
    ''' 查询单条符合条件,第一条
    ''' </summary>
    ''' <param name="table">表名</param>
    ''' <param name="conditions">查询条件</param>
    ''' <param name="fields">查询字段</param>
    ''' <returns style="100%">return {"code":"状态码","message":"响应信息","data":"数据内容"(之一)}</returns>
    Function GetRecord(ByVal table As String _
                       , ByVal conditions As DictionaryCOM.DictionaryCOM _
                       , Optional ByVal fields As String = "*", Optional ByVal mode2 As Integer = 1
                       ) As DictionaryCOM.DictionaryCOM

    ''' <summary>
    ''' 查询单条,根据指定字段和值列表查询单条记录
    ''' </summary>
    ''' <param name="table">数据库表名</param>
    ''' <param name="field">查询字段名</param>
    ''' <param name="values">查询值列表,可调用ListCOM创建和使用</param>
    ''' <param name="fields">返回字段默认全部</param>
    ''' <returns style="100%">返回单条记录的DictionaryCOM, 失败返回包含code,message和sql字段的DictionaryCOM</returns>
    Function GetRecordIn(ByVal table As String, ByVal field As String, ByVal values As ListCOM.ListCOM, Optional ByVal fields As String = "*") As DictionaryCOM.DictionaryCOM

    ''' <summary>
    ''' 查询单条,多个id-value对
    ''' </summary>
    ''' <param name="table">表名</param>
    ''' <param name="strKeys">多个id-value对,字符串类型</param>
    ''' <param name="strValues">多个id-value对,字符串类型</param>
    ''' <param name="fields"></param>
    ''' <param name="mode2"></param>
    ''' <returns style="100%">返回单条记录的DictionaryCOM, 失败返回包含code,message和sql字段的DictionaryCOM</returns>
    Function GetRecordStrKeyValue(ByVal table As String,
                                  Optional ByVal strKeys As String = "",
                                  Optional ByVal strValues As String = "",
                                  Optional ByVal fields As String = "*", Optional ByVal mode2 As Integer = 1) As DictionaryCOM.DictionaryCOM


    ''' <summary>
    ''' 查询列表
    ''' </summary>
    ''' <param name="table">数据库表名</param>
    ''' <param name="conditions">查询条件</param>
    ''' <param name="fields">返回字段</param>
    ''' <param name="orderBy">排序字段</param>
    ''' <param name="limit">返回条数限制</param>
    ''' <returns style="100%">返回ListCOM</returns>
    Function GetRecords(ByVal table As String, ByVal conditions As DictionaryCOM.DictionaryCOM, Optional ByVal fields As String = "*", Optional ByVal orderBy As String = "",
                        Optional ByVal limit As Integer = 0, Optional ByVal mode2 As Integer = 1) As ListCOM.ListCOM


    ''' <summary>
    ''' 查询列表(指定字段,值列表)
    ''' </summary>
    ''' <param name="table">数据库表名</param>
    ''' <param name="field">查询字段名</param>
    ''' <param name="values">查询值列表,可调用ListCOM创建和使用</param>
    ''' <param name="fields">返回字段默认全部</param>
    ''' <param name="orderBy">排序字段</param>
    ''' <param name="limit">返回条数限制</param>
    ''' <param name="offset">偏移</param>
    ''' <returns style="100%">返回ListCOM</returns>
    Function GetRecordsIn(ByVal table As String, ByVal field As String, ByVal values As ListCOM.ListCOM, Optional ByVal fields As String = "*", Optional ByVal orderBy As String = "",
                        Optional ByVal limit As Integer = 0, Optional ByVal offset As Integer = 0) As ListCOM.ListCOM

    ''' <summary>
    ''' 查询列表,多个id-value对
    ''' </summary>
    ''' <param name="table">表名</param>
    ''' <param name="strKeys">多个id-value对,字符串类型</param>
    ''' <param name="strValues">多个id-value对,字符串类型</param>
    ''' <param name="fields"></param>
    ''' <param name="orderBy"></param>
    ''' <param name="limit"></param>
    ''' <param name="mode2"></param>
    ''' <returns style="100%">返回ListCOM</returns>
    Function GetRecordsStrKeyValue(ByVal table As String,
                                  Optional ByVal strKeys As String = "",
                                  Optional ByVal strValues As String = "",
                                  Optional ByVal fields As String = "*",
                                  Optional ByVal orderBy As String = "",
                        Optional ByVal limit As Integer = 0, Optional ByVal mode2 As Integer = 1) As ListCOM.ListCOM


    ''' <summary>
    ''' 查询数据分页列表
    ''' </summary>
    ''' <param name="table">数据库表名</param>
    ''' <param name="conditions">查询条件</param>
    ''' <param name="pageSize">每页数量</param>
    ''' <param name="pageIndex">页码</param>
    ''' <param name="totalRows">返回总记录数</param>
    ''' <param name="fields">返回字段</param>
    ''' <param name="orderBy">排序</param>
    ''' <returns style="100%">返回数据列表</returns>
    Function GetPagedRecords(ByVal table As String, ByVal conditions As DictionaryCOM.DictionaryCOM, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRows As Integer, Optional ByVal fields As String = "*", Optional ByVal orderBy As String = "") As ListCOM.ListCOM

    ''' <summary>
    ''' 获取记录数量
    ''' </summary>
    ''' <param name="table">数据库表名</param>
    ''' <param name="conditions">查询条件</param>
    ''' <returns style="100%">返回符合条件的记录数量</returns>
    Function GetRecordCount(ByVal table As String, ByVal conditions As DictionaryCOM.DictionaryCOM, Optional ByVal mode2 As Integer = 1) As Integer


    ''' <summary>
    ''' 插入数据(只处理单条插入数据),若多条推荐使用InsertRecords方法进行批量插入
    ''' </summary>
    ''' <param name="table">数据库表名</param>
    ''' <param name="data">要插入的数据</param>
    ''' <returns style="100%">返回插入记录的主键ID, 失败返回-1</returns>
    Function InsertRecord(ByVal table As String, data As DictionaryCOM.DictionaryCOM) As Integer


    ''' <summary>
    ''' 批量插入数据
    ''' </summary>
    ''' <param name="table">数据库表名</param>
    ''' <param name="dataList">要插入的数据列表</param>
    ''' <returns style="100%">返回插入成功的记录数量, 失败返回-1</returns>
    Function InsertRecords(ByVal table As String, ByVal dataList As ListCOM.ListCOM) As Integer

#Region "日志与计数"

    ''' <summary>
    ''' 写入试用日志
    ''' </summary>
    ''' <returns></returns>
    Function WriteTrialRecord() As Integer

    ''' <summary>
    ''' 查询和增加使用次数的方法
    ''' </summary>
    ''' <param name="num">次数</param>
    ''' <param name="queryOnly">是否只查询,默认为false，增加</param>
    ''' <returns style="100%"></returns>
    Function RecordVotes(Optional ByVal num As Integer = 0, Optional ByVal queryOnly As Boolean = False) As Integer

    ''' <summary>
    ''' 获取授权明细
    ''' </summary>
    ''' <param name="nums"></param>
    ''' <param name="num"></param>
    ''' <param name="requireCompany">是否要求公司信息，默认true</param>
    ''' <param name="verWorkbook">去掉尾部日期的工作簿Version名称</param>
    ''' <param name="workbookName">是否记录工作簿名称，标准不写记录可空""</param>
    ''' <param name="displayApp">是否记录displayApp应用</param>
    ''' <param name="votesTag">是否记录votes应用标识，标准不写记录可空""</param>
    ''' <param name="authApp">授权应用标记，默认空</param>
    ''' <returns></returns>
    Function RecordAccess(Optional ByVal nums As Integer = 0,
                          Optional ByVal num As Integer = 0,
                          Optional ByVal requireCompany As Boolean = True,
                          Optional ByVal verWorkbook As String = "",
                          Optional ByVal workbookName As String = "",
                          Optional ByVal displayApp As String = "",
                          Optional ByVal votesTag As String = "",
                          Optional ByVal authApp As String = "") As String

    ''' <summary>
    ''' 一次过返回所有授权数据
    ''' </summary>
    ''' <param name="num"></param>
    ''' <param name="requireCompany">是否要求公司信息，默认true</param>
    ''' <param name="verWorkbook">去掉尾部日期的工作簿Version名称</param>
    ''' <param name="workbookName">是否记录工作簿名称，标准不写记录可空""</param>
    ''' <param name="displayApp">是否记录displayApp应用</param>
    ''' <param name="votesTag">是否记录votes应用标识，标准不写记录可空""</param>
    ''' <param name="authApp">授权应用标记，默认空</param>
    ''' <returns style="100%"></returns>
    Function RecordBoth(Optional ByVal num As Integer = 0,
                          Optional ByVal requireCompany As Boolean = True,
                          Optional ByVal verWorkbook As String = "",
                          Optional ByVal workbookName As String = "",
                          Optional ByVal displayApp As String = "",
                          Optional ByVal votesTag As String = "",
                          Optional ByVal authApp As String = "") As ListCOM.ListCOM

#End Region

    ''' <summary>
    ''' 更新数据
    ''' </summary>
    ''' <param name="table">表名</param>
    ''' <param name="data">更新数据</param>
    ''' <param name="conditions">更新条件</param>
    ''' <returns style="100%">返回更新的记录数量,失败返回-1</returns>
    Function UpdateRecord(ByVal table As String, ByVal data As DictionaryCOM.DictionaryCOM, ByVal conditions As DictionaryCOM.DictionaryCOM) As Integer

    ''' <summary>
    ''' 删除数据
    ''' </summary>
    ''' <param name="table">表名</param>
    ''' <param name="conditions">删除条件</param>
    ''' <returns style="100%">返回删除的记录数量,失败返回-1</returns>
    Function DeleteRecord(ByVal table As String, ByVal conditions As DictionaryCOM.DictionaryCOM) As Integer

#End Region

#Region "自定义SQL查询执行"

    ''' <summary>
    ''' 执行自定义SQL查询
    ''' </summary>
    ''' <param name="sql">自定义SQL语句</param>
    ''' <param name="params">查询参数</param>
    ''' <returns style="100%">返回查询结果列表 </returns>
    Function QuerySql(ByVal sql As String, ByVal params As DictionaryCOM.DictionaryCOM) As ListCOM.ListCOM

    ''' <summary>
    ''' strKey多id查询
    ''' </summary>
    ''' <param name="sql">原始SQL查询语句</param>
    ''' <param name="strValues"></param>
    ''' <returns style="100%"></returns>
    Function QuerySqlStrKeyValue(ByVal sql As String, Optional ByVal strValues As String = "") As ListCOM.ListCOM

    ''' <summary>
    ''' 执行已合法的原生SQL查询
    ''' </summary>
    ''' <param name="sql">已合法的原生SQL查询语句</param>
    ''' <returns style="100%">返回查询结果列表</returns>
    Function QuerySqlRaw(ByVal sql As String) As ListCOM.ListCOM

    ''' <summary>
    ''' 智能SQL查询构建器
    ''' </summary>
    ''' <param name="baseSql">基础SQL模板</param>
    ''' <param name="whereConditions">WHERE条件参数集合(可选)</param>
    ''' <param name="orderBy">排序字段(可选)</param>
    ''' <param name="limit">返回条数限制(可选)</param>
    ''' <param name="offset">偏移量(可选)默认0</param>
    ''' <param name="mode2">查询结果类型</param>
    ''' <returns style="100%">返回查询结果列表</returns>
    Function QuerySqlBuilder(ByVal baseSql As String,
                            Optional ByVal whereConditions As DictionaryCOM.DictionaryCOM = Nothing,
                            Optional ByVal orderBy As String = "",
                            Optional ByVal limit As Integer = 0,
                            Optional ByVal offset As Integer = 0,
                            Optional ByVal mode2 As Integer = 1) As ListCOM.ListCOM

    ''' <summary>
    ''' 执行自定义非查询SQL(INSERT/UPDATE/DELETE)
    ''' </summary>
    ''' <param name="sql">非查询SQL语句</param>
    ''' <returns style="100%">影响的行数,失败返回-1</returns>
    Function ExecuteNonQuery(ByVal sql As String) As Integer

#End Region

#Region " 特殊权限/保密数据部分:"

    ''' <summary>
    ''' 校验API客户端连接参数是否通过, true则已通过验证,可执行校验后的查询
    ''' </summary>
    ''' <param name="appName">应用名称，默认""</param>
    ''' <returns></returns>
    Function EnsureValidated(Optional ByVal appName As String = "") As Boolean

    ''' <summary>
    ''' 获取授权相关的敏感参数值(从baowei表获取)
    ''' </summary>
    ''' <param name="paramName">参数名称</param>
    ''' <returns>参数值，不存在返回空</returns>
    Function GetCriticalParam(ByVal paramName As String) As String

    ''' <summary>
    ''' 返回包含授权信息的Dictionary
    ''' </summary>
    ''' <returns style="100%">包含授权参数的Dictionary</returns>
    Function GetAllCriticalParams() As DictionaryCOM.DictionaryCOM


#End Region

#Region " 缓存与鉴权过程: 清理校验缓存(api客户端状态)"
    ''' <summary>
    ''' 清理校验缓存
    ''' </summary>
    Sub ClearValidationCache()

    ''' <summary>
    ''' 获取ApiHelper的校验缓存状态
    ''' </summary>
    ''' <returns style="100%">返回包含校验状态的字典</returns>
    Function GetValidationStatus(Optional ByVal appName As String = "") As DictionaryCOM.DictionaryCOM

#End Region

#Region "获取表结构信息"
    ''' <summary>
    ''' 获取数据库表结构信息
    ''' </summary>
    ''' <param name="table">表名</param>
    ''' <returns style="100%">返回表列信息</returns>
    Function GetSchema(Optional ByVal table As String = "all") As ListCOM.ListCOM

#End Region

#Region "数据库简化操作:"
    ''' <summary>
    ''' 根据表名或别名和操作参数执行数据库简化操作
    ''' </summary>
    ''' <param name="table">可输入表名或别名</param>
    ''' <param name="op"></param>
    ''' <param name="data"></param>
    ''' <param name="where_"></param>
    ''' <param name="fields"></param>
    ''' <returns style="100%"></returns>
    Function DbOp(Optional ByVal table As String = "mac", Optional ByVal op As String = "查",
                  Optional ByVal data As Object = Nothing,
                  Optional ByVal where_ As Object = Nothing,
                  Optional ByVal fields As String = "*",
                  Optional ByVal orderBy As String = "",
                  Optional ByVal limit As Integer = 0, Optional ByVal mode2 As Integer = 1,
                  Optional ByVal appName As String = ""
                  ) As Object


#End Region

#Region "APP使用说明DevOp"

    ''' <summary>
    ''' 获取指定插件方法函数文档
    ''' </summary>
    ''' <param name="className"></param>
    ''' <param name="methodName">方法名称</param>
    ''' <returns style="100%">返回方法文档</returns>
    Function GetMethodDoc(ByVal className As String, Optional methodName As String = "") As Object

    ''' <summary>
    ''' 公共组件的接口，用于获取指定方法文档、或者检查环境
    ''' </summary>
    ''' <param name="className">指定模块名称</param>
    ''' <param name="methodName">指定方法名称</param>
    ''' <param name="view">返回方式</param>
    ''' <returns style="100%"></returns>
    Function Doc(Optional ByVal className As String = "",
                            Optional ByVal methodName As String = "",
                            Optional ByVal view As String = "") As Object
    ''' <summary>
    ''' 环境检查
    ''' </summary>
    ''' <param name="tag_">输入标记</param>
    ''' <param name="wb">测试工作簿</param>
    ''' <param name="testModeNo">测试序号</param>
    ''' <param name="toClipboard">是否复制到剪贴板，默认True</param>
    ''' <returns style="100%">返回环境检查结果</returns>
    Function EnvCheck(Optional tag_ As String = "",
                Optional wb As Object = Nothing,
                Optional testModeNo As Integer = 0,
                Optional toClipboard As Boolean = True) As String

#End Region

End Interface
End Namespace
