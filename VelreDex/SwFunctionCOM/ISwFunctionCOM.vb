Imports System.Runtime.InteropServices

Namespace SwFunctionCOM
    ''' <summary>
    ''' COM 接口：项目专用函数。
    ''' </summary>
    <ComVisible(True)>
    <Guid("88D54DB1-B32E-4ADC-9380-C1AD9FF70F0F")>
    Public Interface ISwFunctionCOM
        ' ========== 基础信息 ==========
        <DispId(1)> Function Version() As String

        ' ========== 读卡器方法 ==========

        ''' <summary>
        ''' 获取读卡器是否存活。
        ''' </summary>
        ''' <returns>1=存活，0=断开</returns>
        <DispId(2)> Function CardAlive() As Integer

        ''' <summary>
        ''' 打开读卡器串口。用于获取身份证数据。
        ''' </summary>
        ''' <returns>成功返回空；失败返回错误信息。</returns>
        <DispId(3)> Function CardOpen() As String

        ''' <summary>
        ''' 关闭读卡器串口。
        ''' </summary>
        <DispId(4)> Function CardClose() As String

        ''' <summary>
        ''' 获取读卡器当前卡片信息（文本显示版）。
        ''' </summary>
        ''' <returns>JSON 字符串</returns>
        <DispId(5)> Function CardGetInfoText() As String

        ''' <summary>
        ''' 获取读卡器当前卡片信息（原始数据版）。
        ''' </summary>
        <DispId(6)> Function CardGetInfoData() As Object

        ''' <summary>
        ''' 有效期格式化为文本显示格式。
        ''' </summary>
        ''' <returns>格式化后的有效期文本</returns>
        <DispId(7)> Function CardValidTimeText() As String

        ' ========== 计算工具 ==========

        ''' <summary>
        ''' 计算文件的摘要值。
        ''' </summary>
        ''' <param name="filePath">文件全路径</param>
        ''' <param name="algorithm">算法类型。为空时使用默认配置。</param>
        ''' <returns>摘要值</returns>
        <DispId(8)> Function FileHash(filePath As String, Optional algorithm As String = "") As String

        ''' <summary>
        ''' 通用调用入口：按方法名调用公开方法。
        ''' </summary>
        ''' <param name="methodName">方法名</param>
        ''' <param name="argsJson">参数列表 JSON 数组，如 ["a", 1, true]。不传参时留空。</param>
        ''' <returns>返回值字符串</returns>
        <DispId(9)> Function CallRaw(methodName As String, Optional argsJson As String = "") As String

        ' ========== 属性 ==========

        ''' <summary>
        ''' 获取最后一个错误信息。
        ''' </summary>
        <DispId(10)> ReadOnly Property LastError As String

        ''' <summary>
        ''' There is no InterfaceType attribute, so this interface is dual by default. The explicit
        ''' DispIds 1 to 20 are what late-bound callers bind to, and the vtable follows declaration
        ''' order. Keep each DispId with its member, and add new members at the end with new
        ''' numbers. The argument here is a single JSON text.
        ''' </summary>
        <DispId(11)> Function PdfFileBatchCheck(argsJson As String) As String

        ''' <summary>
        ''' Takes the same single JSON string argument as PdfFileBatchCheck and also returns String.
        ''' </summary>
        <DispId(12)> Function PdfFileBatchCheckAndSign(argsJson As String) As String

        ''' <summary>
        ''' replaceYN is a String flag with default "N", not a Boolean. Every parameter after
        ''' edocCodeNodePath is Optional, so callers may omit any trailing ones.
        ''' </summary>
        <DispId(13)> Function PdfXmlFileAddSign(filePath As String, fileContentNodePath As String, edocCodeNodePath As String, Optional edocNameNodePath As String = "", Optional signTime As String = "", Optional replaceYN As String = "N", Optional suffixRule As String = "", Optional outDir As String = "", Optional passwd As String = "") As String

        ''' <summary>
        ''' Takes the same parameter list and defaults as PdfXmlFileAddSign, with rootPath in place
        ''' of filePath. Change both signatures together so the two entry points stay aligned.
        ''' </summary>
        <DispId(14)> Function PdfXmlDirAddSign(rootPath As String, fileContentNodePath As String, edocCodeNodePath As String, Optional edocNameNodePath As String = "", Optional signTime As String = "", Optional replaceYN As String = "N", Optional suffixRule As String = "", Optional outDir As String = "", Optional passwd As String = "") As String

        <DispId(15)> Function PdfScanInit() As String

        ''' <summary>
        ''' None of these parameters is Optional, so COM callers must pass all four arguments,
        ''' passwd included.
        ''' </summary>
        <DispId(16)> Function PdfScan(edocCode As String, edocName As String, fileFullPath As String, passwd As String) As String

        ' ========== 打印机 ==========

        ''' <summary>
        ''' 获取本机打印机列表。
        ''' </summary>
        <DispId(17)> Function PrinterGetList() As String

        ''' <summary>
        ''' 设置默认打印机。
        ''' </summary>
        <DispId(18)> Function PrinterSetDefault(printerName As String) As String

        ''' <summary>
        ''' 将本地 PDF 文件打印至指定打印机。
        ''' </summary>
        ''' <param name="filePath">PDF 文件完整路径</param>
        ''' <param name="printerName">目标打印机名称</param>
        ''' <param name="ranges">页码范围</param>
        ''' <param name="marginLeft">左边距（默认0）</param>
        ''' <param name="marginTop">上边距（默认0）</param>
        ''' <param name="timeoutMs">超时(毫秒，默认25000)</param>
        <DispId(19)> Function PrinterPrintPdfFile(filePath As String, printerName As String, Optional ranges As String = "", Optional marginLeft As Integer = 0, Optional marginTop As Integer = 0, Optional timeoutMs As Integer = 25000) As String

        ''' <summary>
        ''' 将 Base64 编码的 PDF 内容打印至指定打印机。
        ''' </summary>
        ''' <param name="fileContentBase64">PDF 内容 Base64 字符串</param>
        ''' <param name="printerName">目标打印机名称</param>
        ''' <param name="ranges">页码范围</param>
        ''' <param name="marginLeft">左边距（默认0）</param>
        ''' <param name="marginTop">上边距（默认0）</param>
        ''' <param name="timeoutMs">超时(毫秒，默认25000)</param>
        <DispId(20)> Function PrinterPrintPdfBase64(fileContentBase64 As String, printerName As String, Optional ranges As String = "", Optional marginLeft As Integer = 0, Optional marginTop As Integer = 0, Optional timeoutMs As Integer = 25000) As String

    End Interface

End Namespace
