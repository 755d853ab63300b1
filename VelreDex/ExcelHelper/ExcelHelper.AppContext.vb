Namespace ExcelHelper
    Partial Public Class ExcelHelper

        ' ===== AppContext：进程内锚定的宿主实例（Excel/WPS），所有 ExcelHelper/RangeCOM 共用 =====
        Private Shared ReadOnly _ctxLock As New Object()
        ''' <summary>
        ''' Holds the anchored host Application. It is Shared, so every ExcelHelper instance sees
        ''' the same anchor, and it is read and written only under _ctxLock.
        ''' </summary>
        Private Shared _ctxApp As Object = Nothing
        Private Shared _ctxHost As String = ""
        Private Shared _ctxSource As String = ""
        ''' <summary>
        ''' Counts successful TryGetAnchoredApp calls since the last AppContextSet or
        ''' AppContextClear. Both of those reset it to 0.
        ''' </summary>
        Private Shared _ctxHits As Long = 0

        ''' <summary>
        ''' 锚定宿主实例。anchor 可为 Range/Worksheet/Workbook/Application/RangeCOM 等对象（取其所在 Application），
        ''' 或字符串 "excel"/"wps"（取本机运行中的实例）。返回宿主 "excel"/"wps"；无效参数或取不到实例时返回空串且不改变现有锚定。
        ''' </summary>
        Public Function AppContextSet(anchor As Object) As String Implements IExcelHelper.AppContextSet
            Try
                Dim app As Object = Nothing
                Dim source As String
                ' For object anchors, hint stays "excel" and becomes the DetectAppHost fallback
                ' when the Application name is not recognised.
                Dim hint As String = "excel"
                If TypeOf anchor Is String Then
                    hint = CStr(anchor).Trim().ToLower()
                    ' The anchor string is validated before any lookup. " WPS " passes after Trim
                    ' and ToLower, while "et" returns "" and leaves the existing anchor untouched.
                    If hint <> "excel" AndAlso hint <> "wps" Then Return ""
                    Dim progIds As String() = If(hint = "wps",
                        New String() {"ET.Application", "Ket.Application", "KWPS.Application", "Excel.Application"},
                        New String() {"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"})
                    ' Each ProgID that throws or yields Nothing moves the loop to the next one.
                    ' The first live instance wins, so "excel" can still anchor a WPS instance
                    ' when Excel is not running.
                    For Each progId In progIds
                        Try
                            app = GetActiveObject(progId)
                            If app IsNot Nothing Then Exit For
                        Catch
                        End Try
                    Next
                    source = "字符串:" & hint
                Else
                    Dim anchorObj As Object = ExtractRange(anchor)
                    ' ExtractRange passes Nothing through, so a Nothing anchor ends here with "".
                    If anchorObj Is Nothing Then Return ""
                    app = GetAppFromAnchor(anchorObj)
                    source = "对象:" & TypeName(anchorObj)
                End If
                ' Shared state is only replaced after an Application is found. Any earlier return
                ' or exception keeps the previous anchor.
                If app Is Nothing Then Return ""
                Dim host As String = DetectAppHost(app, hint)
                ' All four fields are written in one lock. A reader therefore never pairs the new
                ' Application with the old host or source.
                SyncLock _ctxLock
                    _ctxApp = app
                    _ctxHost = host
                    _ctxSource = source
                    _ctxHits = 0
                End SyncLock
                Return host
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 取消锚定。存在锚定时返回 True，否则 False。
        ''' </summary>
        Public Function AppContextClear() As Boolean Implements IExcelHelper.AppContextClear
            SyncLock _ctxLock
                ' The previous state is captured inside the same lock that clears it, so the
                ' return value matches what was actually removed.
                Dim had As Boolean = _ctxApp IsNot Nothing
                _ctxApp = Nothing
                _ctxHost = ""
                _ctxSource = ""
                _ctxHits = 0
                Return had
            End SyncLock
        End Function

        ''' <summary>
        ''' 锚定状态：已锚定、宿主、来源、当前工作簿名（无打开工作簿时为空串）、命中次数。
        ''' </summary>
        Public Function AppContextGet() As DictionaryCOM.DictionaryCOM Implements IExcelHelper.AppContextGet
            Dim d As New DictionaryCOM.DictionaryCOM()
            Dim app As Object
            SyncLock _ctxLock
                ' The reference is copied under the lock, and ActiveWorkbook is read after the
                ' lock is released. A slow COM call then does not block other callers.
                app = _ctxApp
                d.Add("已锚定", app IsNot Nothing, False)
                d.Add("宿主", _ctxHost, False)
                d.Add("来源", _ctxSource, False)
                d.Add("命中次数", _ctxHits, False)
            End SyncLock
            Dim wbName As String = ""
            If app IsNot Nothing Then
                Try
                    Dim awb = app.ActiveWorkbook
                    If awb IsNot Nothing Then wbName = CStr(awb.Name)
                Catch
                End Try
            End If
            d.Add("当前工作簿名", wbName, False)
            Return d
        End Function

        ''' <summary>
        ''' 取已锚定的宿主实例。未锚定，或锚定的实例已不可用（读 Name 失败）时返回 False（后者同时取消锚定）。
        ''' 每次命中计数加一。
        ''' </summary>
        Public Shared Function TryGetAnchoredApp(ByRef app As Object) As Boolean
            Dim ctx As Object
            SyncLock _ctxLock
                ctx = _ctxApp
            End SyncLock
            If ctx Is Nothing Then Return False
            Try
                ' The Name read serves only as a liveness probe. Any exception is treated as the
                ' host being gone.
                Dim probe As String = CStr(ctx.Name)
            Catch
                SyncLock _ctxLock
                    ' The anchor is cleared only if it is still the probed object, so an anchor
                    ' set meanwhile by AppContextSet survives. _ctxHits is not reset on this path.
                    If _ctxApp Is ctx Then _ctxApp = Nothing : _ctxHost = "" : _ctxSource = ""
                End SyncLock
                Return False
            End Try
            SyncLock _ctxLock
                ' The counter rises only after the probe succeeds.
                _ctxHits += 1
            End SyncLock
            app = ctx
            Return True
        End Function

        ''' <summary>
        ''' 识别宿主程序：Application.Name 含 "Excel" 为 "excel"，含 WPS/ET/金山 为 "wps"；识别不了时返回 fallback。
        ''' </summary>
        Public Shared Function DetectAppHost(app As Object, fallback As String) As String
            If app Is Nothing Then Return fallback
            Dim name As String = ""
            Try
                name = CStr(app.Name)
            Catch
                Return fallback
            End Try
            ' Matching ignores case, and "excel" is tested first. "Microsoft Excel" gives "excel",
            ' and a bare "ET" after Trim gives "wps".
            Dim n As String = name.ToLower()
            If n.Contains("excel") Then Return "excel"
            If n.Contains("wps") OrElse n.Contains("kingsoft") OrElse n.Contains("金山") OrElse n.Trim() = "et" OrElse n.Contains("表格") Then Return "wps"
            Return fallback
        End Function

        ''' <summary>
        ''' 按 ProgID 取运行中的实例（Marshal.GetActiveObject）。没有运行对象表的平台（Mono）上，
        ''' 改由该 ProgID 注册的宿主类给出进程内唯一的运行实例；没有这个类时照样抛出，调用方按"未运行"处理。
        ''' </summary>
        Friend Shared Function GetActiveObject(progId As String) As Object
            Try
                Return System.Runtime.InteropServices.Marshal.GetActiveObject(progId)
            Catch ex As NotImplementedException
                Return CreateObject(progId)
            End Try
        End Function

        ''' <summary>
        ''' 锚点若是 RangeCOM，取其内部的 Range 对象；其他值（Range 等宿主对象、字符串、Nothing）原样返回。
        ''' </summary>
        Private Function ExtractRange(anchor As Object) As Object
            ' Only RangeCOM is unwrapped. Host objects, strings and Nothing come back unchanged.
            If TypeOf anchor Is RangeCOM.RangeCOM Then Return DirectCast(anchor, RangeCOM.RangeCOM).GetInternalRange()
            Return anchor
        End Function

        ''' <summary>
        ''' 从已取得的 Application 对象取当前选区；取不到时依次退回活动表的 UsedRange、A1。
        ''' 该 Application 归调用方（锚定）所有，这里不释放。
        ''' </summary>
        Private Function GetSelectionFromAppObject(appObj As Object) As Object
            If appObj Is Nothing Then Return Nothing
            Try
                Dim sel = appObj.Selection
                ' The current Selection is preferred, and any failure falls through to the active
                ' sheet.
                If sel IsNot Nothing Then Return sel
            Catch
            End Try
            Try
                Dim sheet = appObj.ActiveSheet
                If sheet IsNot Nothing Then
                    Dim used = sheet.UsedRange
                    ' The sheet reference is released before returning its UsedRange. The returned
                    ' range is a separate COM object that the caller owns.
                    If used IsNot Nothing Then ReleaseComObject(sheet) : Return used
                    Dim a1 = sheet.Range("A1")
                    ReleaseComObject(sheet)
                    Return a1
                End If
            Catch
            End Try
            ' Nothing is returned when there is no active sheet or every read fails.
            Return Nothing
        End Function

    End Class
End Namespace
