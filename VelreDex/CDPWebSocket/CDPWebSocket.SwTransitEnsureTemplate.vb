' Makes sure a writable copy of the transit import template workbook is open in a spreadsheet host
' (Excel or WPS), and stores that host and workbook in the shared _transitApp and _transitWb
' fields so later generation runs can reuse them. It first resolves the path, then looks for the
' file already open: by progId through the running object table, then across all instances through
' TrFindWbAcrossInstances. A read-only copy is closed and reopened in the same instance. If
' nothing is found, it takes an existing host or creates one, opens the file in the background,
' and retries once if the copy is read-only. Every return reports through the dictionary's
' "status" key, either "ok" or an "error:" message. Option Strict Off is what allows the
' late-bound calls on the Object-typed COM handles.
Option Strict Off
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net.Http
Imports System.Net.WebSockets
Imports System.Runtime.InteropServices
Imports VelreDex.CDPWebSocket.CDPWebSocket.CDPResponse
Imports VelreDex.CDPWebSocket.CDPWebSocket.MaclMessages
Imports VelreDex.CDPWebSocket.CDPWebSocket.eventKinds
Imports VelreDex.CDPWebSocket.CDPWebSocket.sendCommand
Imports itextsharp.text
Imports itextsharp.text.pdf
Imports itextsharp.text.xml
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json.Linq
Imports WebSocket4Net

Namespace CDPWebSocket
Partial Public Class CDPWebSocket

''' <summary>
''' 模板保簿：先在已运行的表格宿主（Excel/WPS）中查找已打开的模板簿并复用（只读副本则关闭后同实例重开）；
''' 未找到则取得宿主实例后台打开模板簿备用，仍只读时报告文件被锁定。
''' </summary>
Public Shared Function SwTransitEnsureTemplate(
                                       Optional ByVal tplPath As String = "",
                                       Optional ByVal outPath As String = "") As DictionaryCOM.DictionaryCOM
    ' Every return path below sets result("status"), so callers can always read that key.
    Dim result As New DictionaryCOM.DictionaryCOM()
    Dim wbApp As Object = Nothing
    Dim wbWorkbook As Object = Nothing
    Try
        If tplPath Is Nothing Then tplPath = ""
        tplPath = tplPath.Trim()
        If tplPath = "" Then tplPath = "C:\.cqxx\单一窗口平台转关单数据导入模板（2007版）.xlsx"
        If outPath Is Nothing Then outPath = ""
        outPath = outPath.Trim()
        If outPath = "" Then outPath = tplPath
        ' A blank or missing outPath silently falls back to tplPath, so an error is returned only
        ' when the template path itself does not exist.
        If Not File.Exists(outPath) Then outPath = tplPath
        If Not File.Exists(outPath) Then
            TrLog("保簿失败：文件不存在 " & outPath)
            result("status") = "error:未找到转关导入模版【" & outPath & "】"
            Return result
        End If
        result("模版路径") = outPath
        ' Host workbooks report an absolute FullName, so the comparison below needs the absolute
        ' path; a relative "tpl.xlsx" would never match.
        Dim fileKey As String = IO.Path.GetFullPath(outPath)
        TrLog("保簿开始 " & fileKey)

        ' --- 阶段1：经 ROT 在已运行的表格宿主中找已开簿，能借到句柄就复用 ---
        ' 宿主 progId 集合：阶段1 不分类型（任一宿主同文件已开即命中）
        Dim _rotProgIds() As String = {"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"}
        Dim _hitApp As Object = Nothing, _hitWb As Object = Nothing
        For Each _pid As String In _rotProgIds
            Try
                ' GetActiveObject throws when no instance of this progId is running; the empty
                ' Catch swallows that and any COM failure during the scan, and the loop moves on
                ' to the next progId.
                Dim _ex As Object = Marshal.GetActiveObject(_pid)
                If _ex Is Nothing Then Continue For
                Dim _wbs As Object = _ex.Workbooks
                Dim _cnt As Integer = _wbs.Count
                ' COM Workbooks collections are 1-based, so the scan runs from 1 to Count.
                For i As Integer = 1 To _cnt
                    Dim _ti As Object = _wbs.Item(i)
                    If String.Compare(Convert.ToString(_ti.FullName), fileKey, StringComparison.OrdinalIgnoreCase) = 0 Then
                        _hitWb = _ti : _hitApp = _ex : TrLog("阶段1 命中 " & _pid) : Exit For
                    End If
                Next
            Catch
            End Try
            ' The inner Exit For only leaves the workbook loop; this check is what stops the
            ' progId loop after a hit.
            If _hitWb IsNot Nothing Then Exit For
        Next
        If _hitWb Is Nothing Then TrLog("阶段1 未命中（ROT 逐 " & _rotProgIds.Length & " progId）")
        ' 阶段1c：跨所有实例在实例 Workbooks 里扫目标簿
        '   命中则把这个实例的 Application 当 _hitApp 用
        Dim _g As Integer = 0
        If _hitWb Is Nothing Then
            _hitWb = TrFindWbAcrossInstances(fileKey, _g)
            ' Taking the workbook's own Application keeps any reopen below in the same instance
            ' that held the file.
            If _hitWb IsNot Nothing Then _hitApp = _hitWb.Application : TrLog("阶段1c 命中")
        End If
        If _hitWb IsNot Nothing Then
            ' 命中副本为只读：关只读句柄→同实例重开
            If Convert.ToBoolean(_hitWb.ReadOnly) Then
                TrLog("命中副本为只读——关只读句柄后同实例重开")
                ' Close(False) discards the read-only copy without saving, so no prompt blocks the
                ' reopen.
                Try : _hitWb.Close(False) : Catch : End Try
                _hitWb = Nothing
                Try
                    Dim _wbs2 As Object = _hitApp.Workbooks
                    _hitWb = _wbs2.Open(fileKey, UpdateLinks:=0, ReadOnly:=False)
                Catch ex3 As Exception
                    TrLog("重开异常:" & ex3.Message)
                End Try
            End If
            ' This covers both a reopen that threw, which leaves Nothing, and a reopen that still
            ' came back read-only.
            If _hitWb Is Nothing OrElse Convert.ToBoolean(_hitWb.ReadOnly) Then
                _hitWb = Nothing
                TrLog("保簿失败：命中/重开仍只读")
                result("status") = "error:模版文件被以只读打开且重开无效——文件正被其他进程锁定：请关闭查看该文件的其他 Excel/WPS 窗口后重跑；若仍失败=任务管理器结束残留 EXCEL.EXE/WPS 进程后重跑"
                Return result
            End If
            ' 命中可写簿 → 复用
            _transitApp = _hitApp
            _transitWb = _hitWb
            result("说明") = "模版簿已打开，直接复用"
            result("status") = "ok"
            TrLog("保簿完成：复用已开簿")
            Return result
        End If

        ' --- 阶段2：取得宿主实例后台打开备用（自起实例 Visible/DisplayAlerts=false）---
        Dim _backGuardApp As New ExcelHelper.ExcelHelper
        ' A window-found instance is preferred, then ExcelHelper's "excel" instance; _ownsApp
        ' becomes True only when this method creates the instance itself.
        Dim app As Object = ExcelHelper.ExcelHelper.FindBestAppViaWindows()
        If app Is Nothing Then app = _backGuardApp.GetApplication("excel")
        TrLog("阶段2 GetApplication 现役=" & (app IsNot Nothing))
        Dim _ownsApp As Boolean = False
        '   仍无现役实例才兜底：按 progId 顺序试建首个可创实例
        If app Is Nothing Then
            ' The same progId order is reused: the first progId whose type is registered and whose
            ' CreateInstance succeeds wins, and an unregistered type is logged and skipped.
            For Each _hpid As String In _rotProgIds
                Try
                    Dim _ht As Type = Type.GetTypeFromProgID(_hpid)
                    If _ht Is Nothing Then TrLog("阶段2 " & _hpid & " 未安装") : Continue For
                    app = Activator.CreateInstance(_ht)
                    If app IsNot Nothing Then _ownsApp = True : TrLog("阶段2 起实例 " & _hpid) : Exit For
                Catch hex As Exception
                    TrLog("阶段2 " & _hpid & " 起实例异常:" & hex.Message)
                End Try
            Next
        End If
        If app Is Nothing Then
            TrLog("保簿失败：各宿主均无法取得实例")
            result("status") = "error:模版簿打开失败（各表格宿主均未成功）——请确认 C:\.cqxx 下模版文件可访问后重跑"
            Return result
        End If
        ' Only a self-created instance is hidden and silenced; an instance the user already has
        ' open is left as it is.
        If _ownsApp Then
            Try : app.Visible = False : Catch : End Try
            Try : app.DisplayAlerts = False : Catch : End Try
        End If
        wbWorkbook = Nothing
        Try
            Dim wbs3 As Object = app.Workbooks
            wbWorkbook = wbs3.Open(fileKey, UpdateLinks:=0, ReadOnly:=False)
            TrLog("阶段2 Open 后 wb=" & (wbWorkbook IsNot Nothing) & " 只读=" & If(wbWorkbook IsNot Nothing AndAlso Convert.ToBoolean(wbWorkbook.ReadOnly), "是", "否"))
        Catch ex3 As Exception
            TrLog("阶段2 Open 异常:" & ex3.Message)
        End Try
        ' A failed or read-only open gets one close-and-reopen attempt in the same instance before
        ' the method gives up.
        If wbWorkbook Is Nothing OrElse Convert.ToBoolean(wbWorkbook.ReadOnly) Then
            Dim _retStr As String = "-"
            Try
                _retStr = If(wbWorkbook IsNot Nothing AndAlso Convert.ToBoolean(wbWorkbook.ReadOnly), "是", "-")
            Catch
            End Try
            TrLog("阶段2 Open 后 wb=" & (wbWorkbook IsNot Nothing) & " 只读=" & _retStr)
            If wbWorkbook IsNot Nothing Then
                Try : wbWorkbook.Close(False) : Catch : End Try
                wbWorkbook = Nothing
                Try
                    Dim _wbs4 As Object = app.Workbooks
                    wbWorkbook = _wbs4.Open(fileKey, UpdateLinks:=0, ReadOnly:=False)
                Catch : End Try
            End If
            If wbWorkbook Is Nothing OrElse Convert.ToBoolean(wbWorkbook.ReadOnly) Then
                ' 重开仍只读 → 独占测试诊断后中止
                Dim _dbgRo As String = ""
                Try
                    ' Opening with FileShare.None succeeds only if no other handle holds the file.
                    ' The outcome is written only to the log and does not change the returned
                    ' status.
                    Dim _tmpfs As New FileStream(fileKey, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    _tmpfs.Close()
                    _dbgRo = "独占测试通过=文件未被任何进程锁"
                Catch dexx As Exception
                    _dbgRo = "独占测试失败=文件确实被锁:" & dexx.Message
                End Try
                TrLog("阶段2 仍只读。" & _dbgRo)
                Try : wbWorkbook.Close(False) : Catch : End Try
                ' Quit runs only on an instance this method created, so a user's running host is
                ' never closed here.
                If _ownsApp Then
                    Try : app.Quit() : Catch : End Try
                End If
                wbWorkbook = Nothing : wbApp = Nothing
                result("status") = "error:模版文件被以只读打开——文件正被其他进程锁定：请关闭查看该文件的其他 Excel/WPS 窗口后重跑；若仍失败=任务管理器结束残留 EXCEL.EXE/WPS 进程后重跑（诊断日志 %TEMP%\VelreDex_TransitTemplate.log）"
                Return result
            End If
        End If

        ' 阶段2 后台打开的簿句柄留作转关生成复用
        _transitApp = app
        _transitWb = wbWorkbook
        result("说明") = "模版簿后台打开备用（下次生成零开簿开销）"
        result("status") = "ok"
        TrLog("保簿完成：后台打开备用")
    Catch ex As Exception
        TrLog("保簿异常:" & ex.Message & " @ " & ex.StackTrace)
        result("status") = "error:模版保簿失败：" & ex.Message
    End Try
    Return result
End Function

End Class
End Namespace
