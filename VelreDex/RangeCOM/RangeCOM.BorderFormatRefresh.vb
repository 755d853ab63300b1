' Applies border, number-format, fill, font and recalculation settings to the wrapped Excel range
' through late-bound COM, and each public method returns Me so calls can be chained. Every public
' method first makes sure _range is available through EnsureRange, does its work inside a Try that
' only logs failures, and releases the intermediate COM objects it fetches. ResolveFormatMode
' turns English or Chinese mode names into canonical keys that SetRangeFormat and
' ConvertRangeFormat both switch on. Both methods then read each area's Value, may convert it with
' ConvertArrayElementsByMode, and write it back. SetRefreshMode works on the Application object
' reached through the range.
Imports System.Runtime.InteropServices
Imports System.Globalization

Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Windows.Forms

Namespace RangeCOM
Partial Public Class RangeCOM
    Implements IRangeCOM

#Region "公共函数 - OpenBorder"
    ''' <summary>
    ''' 设置边框（按索引）
    ''' </summary>
    Public Function SetBorder(borderIndex As Integer, lineStyle As Integer, Optional weight As Integer = xlThin, Optional color As Integer = 0) As RangeCOM Implements IRangeCOM.SetBorder
        ' EnsureRange is only tried when no range is held yet; if it fails, the call is a no-op
        ' that still returns Me, so a chain keeps running without effect.
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me

        Try
            Dim borders = _range.Borders
            If borders IsNot Nothing Then
                ' borderIndex is passed to Borders.Item unchecked, so an invalid index throws into
                ' the Catch below and nothing is changed.
                Dim border = borders.Item(borderIndex)
                If border IsNot Nothing Then
                    border.LineStyle = lineStyle
                    border.Weight = weight
                    border.Color = color
                    ' The child border is released before its parent Borders collection.
                    ReleaseComObjectInternal(border)
                End If
                ReleaseComObjectInternal(borders)
            End If
        Catch ex As Exception
            ' Errors are only written to the console; the caller gets Me back either way and
            ' cannot tell that the call failed.
            Console.WriteLine("[RangeCOM.SetBorder] 异常: " & ex.Message)
        End Try

        Return Me
    End Function

#End Region
#Region "公共函数 - OpenFormat"

    Public Function SetRangeFormat(mode As String, Optional refill As Boolean = False, Optional text As String = "") As RangeCOM Implements IRangeCOM.SetRangeFormat
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me

        Dim fmt As String = ResolveFormatMode(mode)

        Try
            ' A Nothing pattern leaves the existing number format untouched, so modes such as
            ' no_borders change only what their branch below does.
            Dim pattern As String = ResolveFormatPattern(fmt, text)
            If pattern IsNot Nothing Then
                _range.NumberFormatLocal = pattern
            End If

            ' At most one of these three branches runs, chosen by the canonical mode.
            If fmt = "no_borders" Then
                Dim borders = _range.Borders
                If borders IsNot Nothing Then
                    borders.LineStyle = -4142
                    ReleaseComObjectInternal(borders)
                End If
            ElseIf fmt = "no_fill" Then
                Dim interior = _range.Interior
                If interior IsNot Nothing Then
                    interior.ColorIndex = -4142
                    ReleaseComObjectInternal(interior)
                End If
            ElseIf fmt = "font_size" Then
                ' Font size comes from the text argument; empty or unparsable text is silently
                ' ignored.
                If Not String.IsNullOrEmpty(text) Then
                    Dim fontSize As Double
                    ' The invariant culture makes "12.5" parse as 12.5 on any locale, but
                    ' NumberStyles.Any also allows group separators, so "10,5" reads as 105.
                    If Double.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, fontSize) Then
                        Dim font = _range.Font
                        If font IsNot Nothing Then
                            font.Size = fontSize
                            ReleaseComObjectInternal(font)
                        End If
                    End If
                End If
            End If

            If refill Then
                ' Areas are walked one by one because a multi-area range's Value covers only its
                ' first area.
                Dim areas = _range.Areas
                If areas IsNot Nothing Then
                    Try
                        Dim areaCount As Integer = Convert.ToInt32(areas.Count)
                        ' COM collections are 1-based, so the loop runs from 1 to Count.
                        For areaIdx As Integer = 1 To areaCount
                            Dim comArea As Object = areas.Item(areaIdx)
                            Try
                                Dim arr = comArea.Value
                                ' Empty areas are skipped; Continue For still runs the Finally, so
                                ' the area is released.
                                If arr Is Nothing Then Continue For
                                If fmt = "text" Then
                                    ConvertArrayElementsByMode(arr, "text")
                                    comArea.Value = arr
                                ElseIf fmt = "date_cn" Then
                                    ConvertArrayElementsByMode(arr, "date_cn")
                                    comArea.Value = arr
                                Else
                                    ' Other modes write the same values back unchanged, so Excel
                                    ' re-enters them under the format just set.
                                    comArea.Value = arr
                                End If
                            Finally
                                ReleaseComObjectInternal(comArea)
                            End Try
                        Next
                    Finally
                        ReleaseComObjectInternal(areas)
                    End Try
                End If
            End If
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetRangeFormat] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

#End Region

#Region "单元格格式转换"

    ''' <summary>
    ''' 转换单元格格式（064 旧指令 convert_range_format 的 COM 移植）
    ''' 对齐旧实现: 先设置 NumberFormatLocal，再逐 Area 转换值
    ''' </summary>
    Public Function ConvertRangeFormat(mode As String, Optional dateMode As String = "date", Optional customMode As String = "num_to_cn_upper") As RangeCOM Implements IRangeCOM.ConvertRangeFormat
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me

        Dim fmt As String = ResolveFormatMode(mode)
        ' Only a dateMode equal to "text" (any case) swaps every date pattern for the text format
        ' "@". Any other value, including Nothing, keeps the date pattern.
        Dim isTextDateMode As Boolean = String.Equals(dateMode, "text", StringComparison.OrdinalIgnoreCase)

        Try
            Dim pattern As String = Nothing
            Select Case fmt
                Case "text" : pattern = "@"
                ' These patterns use the Chinese-locale keywords that NumberFormatLocal expects,
                ' such as G/通用格式 and [红色].
                Case "number" : pattern = "0.00_);[红色](0.00)"
                Case "general" : pattern = "G/通用格式"
                Case "date_slash" : pattern = If(isTextDateMode, "@", "yyyy/mm/dd")
                Case "date_dash" : pattern = If(isTextDateMode, "@", "yyyy-mm-dd")
                Case "date_cn" : pattern = If(isTextDateMode, "@", "yyyy""年""mm""月""dd""日""")
                Case "date_num" : pattern = If(isTextDateMode, "@", "yyyymmdd")
                ' A customMode other than num_to_cn_upper sets no pattern, but the values are
                ' still converted below.
                Case "custom"
                    If String.Equals(customMode, "num_to_cn_upper", StringComparison.OrdinalIgnoreCase) Then
                        pattern = "[DBNum2][$-zh-CN] G/通用格式"
                    End If
            End Select
            If pattern IsNot Nothing Then
                _range.NumberFormatLocal = pattern
            End If

            Dim areas = _range.Areas
            ' Every resolved mode, including names that ResolveFormatMode passed through
            ' unchanged, reaches ConvertArrayElementsByMode. SetRangeFormat converts only text and
            ' date_cn.
            If areas Is Nothing Then Return Me
            Try
                Dim areaCount As Integer = Convert.ToInt32(areas.Count)
                For areaIdx As Integer = 1 To areaCount
                    Dim comArea As Object = areas.Item(areaIdx)
                    Try
                        Dim arr = comArea.Value
                        If arr Is Nothing Then Continue For

                        Dim targetMode As String = fmt
                        ' Custom values are converted as numbers, so the DBNum2 pattern has
                        ' numeric cells to show as Chinese uppercase numerals.
                        If fmt = "custom" Then targetMode = "number"
                        ConvertArrayElementsByMode(arr, targetMode)

                        comArea.Value = arr
                    Finally
                        ReleaseComObjectInternal(comArea)
                    End Try
                Next
            Finally
                ReleaseComObjectInternal(areas)
            End Try
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.ConvertRangeFormat] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

#End Region

#Region "刷新模式"

    ''' <summary>
    ''' 设置应用程序刷新模式（067 旧指令 set_refresh_mode 的 COM 移植）
    ''' off: 禁用屏幕更新/自动计算/警告提示
    ''' on: 恢复
    ''' 与旧逻辑一致：工作簿名含“转关数据录入”且宿主为 Excel 时跳过开启
    ''' </summary>
    Public Function SetRefreshMode(mode As String) As RangeCOM Implements IRangeCOM.SetRefreshMode
        ' The range is only needed here to reach its Application.
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me

        Try
            Dim app = _range.Application
            If app Is Nothing Then Return Me

            Try
                ' The mode is matched without regard to case; any other value, Nothing included,
                ' changes nothing but still releases app.
                If String.Equals(mode, "off", StringComparison.OrdinalIgnoreCase) Then
                    app.ScreenUpdating = False
                    app.Calculation = -4135
                    app.DisplayAlerts = False

                ElseIf String.Equals(mode, "on", StringComparison.OrdinalIgnoreCase) Then
                    ' 与旧逻辑一致：检查工作簿名称和 host 类型
                    Dim wbName As String = ""
                    ' If reading the active workbook fails, for example when none is open, wbName
                    ' stays empty, so the skip test below fails and the settings are restored.
                    Try
                        Dim activeWb As Object = app.ActiveWorkbook
                        If activeWb IsNot Nothing Then
                            wbName = CStr(activeWb.Name)
                            ReleaseComObjectInternal(activeWb)
                        End If
                    Catch
                    End Try

                    ' The marker is found as a case-insensitive ordinal substring anywhere in the
                    ' workbook name.
                    Dim wbIsTransfer = wbName.IndexOf("转关数据录入", StringComparison.OrdinalIgnoreCase) >= 0
                    Dim hostIsExcel As Boolean = False
                    Try
                        ' A failed host detection counts as not Excel, which lets the restore go
                        ' ahead.
                        hostIsExcel = (ExcelHelper.ExcelHelper.DetectAppHost(app, "") = "excel")
                    Catch
                    End Try
                    ' Only when both conditions hold are the settings left as an earlier "off"
                    ' call set them.
                    If wbIsTransfer AndAlso hostIsExcel Then
                        ' 与旧逻辑一致：跳过开启
                    Else
                        app.DisplayAlerts = True
                        app.ScreenUpdating = True
                        app.Calculation = -4105
                    End If
                End If

            Finally
                ReleaseComObjectInternal(app)
            End Try
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetRefreshMode] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

#End Region

    ''' <summary>
    ''' Trims and lowercases the input with the invariant culture, then maps English or Chinese
    ''' aliases to one English key. For example, "  TEXT " gives "text", and "设为TEXT格式" lowercases
    ''' to match "设为text格式", giving "format_text". Unknown names come back normalized, so "Foo"
    ''' gives "foo". Nothing or empty gives "", which matches no branch in either caller.
    ''' </summary>
    Private Function ResolveFormatMode(mode As String) As String
        If String.IsNullOrEmpty(mode) Then Return ""
        Dim normalized = mode.Trim().ToLowerInvariant()
        Select Case normalized
            Case "text", "文本" : Return "text"
            Case "number", "数值" : Return "number"
            Case "general", "常规" : Return "general"
            Case "date_slash", "日期斜杠" : Return "date_slash"
            Case "date_dash", "日期横杠" : Return "date_dash"
            Case "date_cn", "日期年月日" : Return "date_cn"
            Case "date_num", "日期纯数字" : Return "date_num"
            Case "no_borders", "无框线" : Return "no_borders"
            Case "no_fill", "无填充色" : Return "no_fill"
            Case "format_text", "设为text格式" : Return "format_text"
            Case "thousands_decimal", "千位分隔符小数" : Return "thousands_decimal"
            Case "thousands_general", "千位分隔符常规" : Return "thousands_general"
            Case "font_size", "字号" : Return "font_size"
            Case "upper", "字母大写" : Return "upper"
            Case "lower", "字母小写" : Return "lower"
            Case "capitalize", "首字母大写" : Return "capitalize"
            Case "custom", "自定义格式" : Return "custom"
            Case Else : Return normalized
        End Select
    End Function

End Class
End Namespace
