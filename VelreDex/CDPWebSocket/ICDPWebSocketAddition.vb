' Extends the same ICDPWebSocket interface declared in ICDPWebSocket.vb, so these members share
' its Guid and dual COM exposure. They cover inventory-list export, body building and import, tab
' and cookie clearing, login and keep-alive, module registration, document downloads, and transit
' template build, write and upload. The registration Subs return nothing, so their effect shows
' only through later calls such as SwLogin.
Option Strict Off
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports VelreDex.JsonCOM
Imports VelreDex.DataFrameCOM
Imports WebSocket4Net
Imports WebSocket = WebSocket4Net.WebSocket
Imports System.Drawing.Imaging
Imports System.IO
Imports VelreDex.CDPWebSocket
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Namespace CDPWebSocket


    Partial Public Interface ICDPWebSocket

        '==============================
        '清单专用
        '==============================
        Function swGetInvtData(part As Integer, Optional appName As String = "") As String

        '一次性导出清单的所有数据
        Function swExportSingleInvt(Optional appName As String = "", Optional ticketSeq As Integer = 1, Optional bodyStartSeq As Integer = 0) As DictionaryCOM.DictionaryCOM
        '通过表体的商品序号，点击对应的单元格跳转到商品信息页面
        Function swExportEnterInvtDetail(idValue As String, Optional waitSeconds As Integer = 40) As Boolean
        '导出清单一览表
        Function swGetInvtQueryList(Optional appName As String = "", Optional fieldList As String = "", Optional No2_所有行1选中行2 As Integer = 1, Optional full As Boolean = False) As DictionaryCOM.DictionaryCOM
        ''' <summary>
        ''' qty is Object, so numbers or text can be passed. The result is a DictionaryCOM.
        ''' </summary>
        Function UnitConvert(qty As Object, unit As String) As DictionaryCOM.DictionaryCOM
        ''' <summary>
        ''' Takes the body as one JSON String and returns a DictionaryCOM.
        ''' </summary>
        Function InvtCalcSummary(bodyJson As String) As DictionaryCOM.DictionaryCOM

        '==============================
        'CDP标签页
        '==============================
        Function CloseCurrentTab() As Boolean
        ''' <summary>
        ''' Parameterless Boolean, alongside the ClearCookies member of the main interface file.
        ''' </summary>
        Function ClearBrowserCookies() As Boolean

        '==============================
        '报关单专用
        '==============================
        Function SwLogin(Optional url As String = "1", Optional clickSidebar As Boolean = True, Optional moduleName As String = "", Optional password As String = "88888888", Optional sidebarTitle As String = "", Optional newTab As Integer = 2, Optional keepCurrent As Boolean = False, Optional No_url As Integer = 1, Optional port As Integer = 0) As Boolean
        '======================举例：
        'cdp.AddSwModuleUrl("报关单", "https://swapp.singlewindow.cn/swob/SwImportDeclareAppOb/list?menu_id=imp002")
        'cdp.SwLogin("报关单")
        '======================
        Sub AddSwModuleIndex(No_url As Integer, url As String, Optional sidebarTitle As String = "")

        '保活登录
        Function EnsurePageHealth(Optional bizUrl As String = "1", Optional stopOnTabClosed As Boolean = False, Optional sidebarTitle As String = "", Optional verbose As Boolean = False, Optional No_url As Integer = 1, Optional password As String = "88888888", Optional forceRelogin As Boolean = False) As Boolean
        '下载单证附件
        Function SwDownloadDocs(Optional code As Object = Nothing, Optional No As Object = "1", Optional path As String = "D:\Chrome下载", Optional rename As Object = "", Optional ie As Object = "I", Optional merge As Boolean = False, Optional watermarkPath As String = "", Optional skipExisting As Boolean = True, Optional perItemMs As Integer = 1500, Optional retryTimes As Integer = 2, Optional password As String = "88888888", Optional appName As String = "", Optional retryFailed As Boolean = False) As DictionaryCOM.DictionaryCOM
        '单证包：基于报关单数据行批量下载单证
        Function SwDownloadPack(Optional sheetData As Object = Nothing, Optional types As String = "", Optional headerRow As Object = Nothing, Optional path As String = "D:\Chrome下载", Optional renameCol As Object = "", Optional merge As Boolean = False, Optional watermarkPath As String = "", Optional skipExisting As Boolean = True, Optional perItemMs As Integer = 1500, Optional retryTimes As Integer = 2, Optional password As String = "88888888", Optional appName As String = "", Optional retryFailed As Boolean = False) As DictionaryCOM.DictionaryCOM
        ''' <summary>
        ''' codes is required and types defaults to empty. The result is a String.
        ''' </summary>
        Function SwSimFailSet(codes As String, Optional types As String = "") As String

        '辅助-其他通用功能
        Sub AddSwModuleUrl(moduleName As String, url As String)

        '=========================
        '表体导入相关
        '=========================
        Function swBuildInvtBodyData(data As Object, Optional appName As String = "", Optional mtnoPrefix As String = "", Optional mtnoStart As Object = Nothing, Optional entryGdsSeqnoOn As Object = Nothing, Optional clyMark As String = "", Optional ieFlag As String = "") As Object

        ''' <summary>
        ''' Takes the same parameters as swBuildInvtBodyData, with append inserted second and
        ''' defaulting to True. A positional argument list written for the builder shifts by one
        ''' here, so named arguments keep them aligned.
        ''' </summary>
        Function swImportInvtBody(data As Object, Optional append As Boolean = True, Optional appName As String = "", Optional mtnoPrefix As String = "", Optional mtnoStart As Object = Nothing, Optional entryGdsSeqnoOn As Object = Nothing, Optional clyMark As String = "", Optional ieFlag As String = "") As Object

        '==============================
        'transit运输：对接多证合一提运单上传的后端服务
        '==============================
        Function SwTransitBuildTemplate(data As Object,
                             Optional regionMode As String = "重庆关区",
                             Optional transitMode As String = "",
                             Optional arriveDate As String = "",
                             Optional specialModel As String = "",
                             Optional boxMode As Integer = 1,
                             Optional allGoods As Boolean = False,
                             Optional withQty As Boolean = False,
                             Optional namePlus As Boolean = True,
                             Optional viaTransName As String = "",
                             Optional shipNo As String = "",
                             Optional trainNo As String = "",
                             Optional engName As String = "",
                             Optional engVoy As String = "",
                             Optional lockNo As String = "",
                             Optional carrierName As String = "",
                             Optional remark As String = "") As Object

        ''' <summary>
        ''' The five data arguments are required Objects in the order header, bills, containers,
        ''' goods, links. tplPath and outPath default to empty.
        ''' </summary>
        Function SwTransitWriteTemplate(header As Object,
                             bills As Object,
                             containers As Object,
                             goods As Object,
                             links As Object,
                             Optional tplPath As String = "",
                             Optional outPath As String = "") As Object

        '将嵌套数组序列化为可读的 JSON 文本，供调试用
        Function SwTransitProbe(arr As Object) As String

        '上传数据给后端
        Function SwTransitUploadTemplate(
                             Optional filePath As String = "",
                             Optional waitSecs As Single = 30) As Object

    End Interface


End Namespace
