' Wraps one late-bound spreadsheet range held in _range and offers fluent edit, clipboard and
' formatting calls that each return the same instance so they can be chained. Each call first
' makes sure a range exists, either through EnsureRange when _range is unset or through
' EnsureUsableRange. It then makes its COM call inside Try and writes any exception to the console
' instead of throwing. Sub-objects such as Font, Interior, Borders, EntireRow, Columns and Rows
' are fetched, changed and then handed to ReleaseComObjectInternal. Active-cell lookup tries three
' sources in turn: the application reached from an anchor range, then ExcelHelper's anchored
' application, then running spreadsheet programs found by ProgID.
Imports System.Runtime.InteropServices
Imports VelreDex.ExcelHelper
Imports VelreDex.WordHelper

Namespace RangeCOM
Partial Public Class RangeCOM
    Implements IRangeCOM

    ''' <summary>
    ''' 选择 Range
    ''' </summary>
    ''' <returns></returns>
    Public Function SelectRange() As RangeCOM Implements IRangeCOM.SelectRange
        ' EnsureRange is consulted only when _range is Nothing. If it reports failure, the call
        ' does nothing and returns the unchanged instance.
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            _range.Select()
        Catch ex As Exception
            ' Failures are logged rather than rethrown, so a caller chaining further calls keeps
            ' going. The same pattern repeats in every edit and format method below.
            Console.WriteLine("[RangeCOM.SelectRange] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    ''' <summary>
    ''' 选择当前单元格(单元格)
    ''' </summary>
    ''' <returns></returns>
    Public Function ActivateCell() As RangeCOM Implements IRangeCOM.ActivateCell
        ' Unlike SelectRange, an unbound instance is bound here to whatever cell is active in a
        ' running spreadsheet application. The fixed anchor "excel" makes the ProgID fallback try
        ' Excel first. After this, the instance keeps pointing at that cell for all later calls.
        If _range Is Nothing Then
            Dim cellRaw = GetActiveCellCOM("excel")
            If cellRaw Is Nothing Then Return Me
            _range = cellRaw
        End If
        Try
            _range.Activate()
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.ActivateCell] 异常: " & ex.Message)
        End Try
        Return Me
    End Function
#Region "ExcelCOM的RangeCOM中"
    ''' <summary>
    ''' 获取当前活动单元格(通过ExcelCOM创建)
    ''' <para>原始(COM)获取当前活动单元格提取到此模块，以后便于维护和兼容处理</para>
    ''' </summary>
    ''' <returns>创建好的 RangeCOM，失败返回 Nothing </returns>
    Public Function GetActiveCell(Optional ByVal anchorRange As Object = "excel") As RangeCOM Implements IRangeCOM.GetActiveCell
        ' The anchor may be a RangeCOM, a raw COM range or a program-name string. GetActiveCellCOM
        ' decides how each kind is resolved.
        Dim activeCellRaw As Object = GetActiveCellCOM(anchorRange)
        ' On failure this still returns a RangeCOM that wraps Nothing, so callers always receive
        ' an object. Later calls on it fall back to EnsureRange or EnsureUsableRange.
        If activeCellRaw Is Nothing Then
            Return New RangeCOM(CObj(Nothing))
        End If
        Return New RangeCOM(activeCellRaw)
    End Function

    ''' <summary>
    ''' Returns the raw ActiveCell COM object, or Nothing. The application is looked for in order:
    ''' first the one reached from a non-string anchor, then the one ExcelHelper.TryGetAnchoredApp
    ''' supplies, then running instances looked up by ProgID.
    ''' </summary>
    Private Function GetActiveCellCOM(ByVal anchor As Object) As Object
        ' A wrapper is unwrapped to its inner range, so that the late-bound Application and Parent
        ' calls below reach the COM object itself.
        If anchor IsNot Nothing AndAlso TypeOf anchor Is RangeCOM Then
            anchor = DirectCast(anchor, RangeCOM).GetInternalRange()
        End If
        ' 如果 anchor 是 Range 对象，优先从其 Parent 自动推断 App（精准路径）
        If anchor IsNot Nothing AndAlso Not TypeOf anchor Is String Then
            Try
                ' These are late-bound calls, so an anchor without an Application member throws,
                ' and the empty Catch drops to the default lookup. A reachable app whose
                ' ActiveCell is Nothing also falls through to that lookup.
                Dim app As Object = anchor.Application
                If app Is Nothing Then
                    ' Parent.Application is a second route for anchors whose Application comes
                    ' back Nothing. The parent is released straight after use.
                    Dim parent As Object = anchor.Parent
                    If parent IsNot Nothing Then
                        app = parent.Application
                        ReleaseComObjectInternal(parent)
                    End If
                End If
                If app IsNot Nothing Then
                    Dim cell As Object = app.ActiveCell
                    ReleaseComObjectInternal(app)
                    If cell IsNot Nothing Then Return cell
                End If
            Catch
                ' anchor 无 Parent/Application（如从 Sheet 创建的 Range），回退默认进程查找
            End Try
        End If

        ' 默认进程查找（String anchor 路径 或 Parent 取不到时）
        Dim appType As String = ""
        ' Only a string anchor sets appType. A RangeCOM or raw range that failed above, or a
        ' Nothing anchor, leaves appType empty and gets the Excel-first order. For example, "  WPS
        ' " trims and lowercases to "wps".
        If anchor IsNot Nothing AndAlso TypeOf anchor Is String Then
            appType = CType(anchor, String).Trim().ToLower()
        End If

        ' 优先：复用 ExcelHelper 的统一进程接入策略
        Dim app2 As Object = Nothing
        ' When ExcelHelper reports an anchored application, its ActiveCell decides the result. A
        ' missing cell or an exception returns Nothing without trying the ProgID list.
        If Global.VelreDex.ExcelHelper.ExcelHelper.TryGetAnchoredApp(app2) Then
            Try
                Dim activeCell As Object = app2.ActiveCell
                If activeCell IsNot Nothing Then Return activeCell
            Catch
            End Try
            Return Nothing
        End If

        Dim progIds As New List(Of String)
        ' The string only chooses the search order: "wps" tries ET, Ket and KWPS before Excel, and
        ' any other value tries Excel first. The same four ProgIDs are searched either way.
        If appType = "wps" Then
            progIds.AddRange(New String() {
                "ET.Application",
                "Ket.Application",
                "KWPS.Application",
                "Excel.Application"})
        Else
            progIds.AddRange(New String() {
                "Excel.Application",
                "ET.Application",
                "Ket.Application",
                "KWPS.Application"})
        End If

        ' A ProgID with no running instance, or an app whose ActiveCell access fails, is swallowed
        ' so the loop moves on. The first non-Nothing cell wins, and Nothing is returned once
        ' every ProgID has been tried.
        For Each progId As String In progIds
            Try
                Dim app3 As Object = ExcelHelper.ExcelHelper.GetActiveObject(progId)
                If app3 IsNot Nothing Then
                    Dim cell = app3.ActiveCell
                    ReleaseComObjectInternal(app3)
                    If cell IsNot Nothing Then Return cell
                End If
            Catch
            End Try
        Next

        Return Nothing
    End Function

#End Region

    Public Function ClearContents() As RangeCOM Implements IRangeCOM.ClearContents
        ' These structural edits always call EnsureUsableRange, even when _range is already set.
        ' The formatting calls further down call EnsureRange only when _range is Nothing.
        If Not EnsureUsableRange() Then Return Me
        Try
            _range.ClearContents()
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.ClearContents] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    ''' <summary>
    ''' Clear removes formats as well as values, while ClearContents above keeps the formatting.
    ''' </summary>
    Public Function Clear() As RangeCOM Implements IRangeCOM.Clear
        If Not EnsureUsableRange() Then Return Me
        Try
            _range.Clear()
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.Clear] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    ''' <summary>
    ''' Shift is passed to Range.Delete unchanged. The default xlShiftUp moves the cells below up
    ''' into the gap.
    ''' </summary>
    Public Function Delete(Optional ByVal shift As Integer = xlShiftUp) As RangeCOM Implements IRangeCOM.Delete
        If Not EnsureUsableRange() Then Return Me
        Try
            _range.Delete(shift)
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.Delete] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function Merge() As RangeCOM Implements IRangeCOM.Merge
        If Not EnsureUsableRange() Then Return Me
        Try
            _range.Merge()
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.Merge] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function UnMerge() As RangeCOM Implements IRangeCOM.UnMerge
        If Not EnsureUsableRange() Then Return Me
        Try
            _range.UnMerge()
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.UnMerge] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    ''' <summary>
    ''' Copy places the range on the clipboard, and a later PasteSpecial on another instance pastes
    ''' it there. The two calls must therefore come in that order.
    ''' </summary>
    Public Function Copy() As RangeCOM Implements IRangeCOM.Copy
        If Not EnsureUsableRange() Then Return Me
        Try
            _range.Copy()
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.Copy] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    ''' <summary>
    ''' The four arguments go positionally in Excel's Paste, Operation, SkipBlanks, Transpose order.
    ''' Reordering them here would change which option each value sets.
    ''' </summary>
    Public Function PasteSpecial(Optional ByVal paste As Integer = xlPasteAll, Optional ByVal operation As Integer = xlPasteSpecialOperationNone, Optional ByVal skipBlanks As Boolean = False, Optional ByVal transpose As Boolean = False) As RangeCOM Implements IRangeCOM.PasteSpecial
        If Not EnsureUsableRange() Then Return Me
        Try
            _range.PasteSpecial(paste, operation, skipBlanks, transpose)
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.PasteSpecial] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    ''' <summary>
    ''' The default xlShiftDown pushes existing cells down to make room for the inserted ones.
    ''' </summary>
    Public Function Insert(Optional ByVal shift As Integer = xlShiftDown) As RangeCOM Implements IRangeCOM.Insert
        If Not EnsureUsableRange() Then Return Me
        Try
            _range.Insert(shift)
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.Insert] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function SetRowHidden(ByVal hidden As Boolean) As RangeCOM Implements IRangeCOM.SetRowHidden
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            ' EntireRow widens the target, so hiding a single cell hides every row it spans. The
            ' row object is released after the change.
            Dim entireRow As Object = _range.EntireRow
            If entireRow IsNot Nothing Then
                entireRow.Hidden = hidden
                ReleaseComObjectInternal(entireRow)
            End If
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetRowHidden] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function SetColumnHidden(ByVal hidden As Boolean) As RangeCOM Implements IRangeCOM.SetColumnHidden
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            ' As with rows, hiding one cell hides every column the range touches.
            Dim entireColumn As Object = _range.EntireColumn
            If entireColumn IsNot Nothing Then
                entireColumn.Hidden = hidden
                ReleaseComObjectInternal(entireColumn)
            End If
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetColumnHidden] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function SetNumberFormat(ByVal format As String) As RangeCOM Implements IRangeCOM.SetNumberFormat
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            ' The format string is handed to the application as-is. An unknown format makes the
            ' setter throw, and the only result is a console message.
            _range.NumberFormat = format
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetNumberFormat] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function GetNumberFormat() As String Implements IRangeCOM.GetNumberFormat
        If _range Is Nothing AndAlso Not EnsureRange() Then Return ""
        Try
            ' A value CStr cannot turn into text lands in the Catch and yields an empty string.
            ' One example is the Null a multi-cell range with mixed formats reports. This is the
            ' same result as an unusable range.
            Return CStr(_range.NumberFormat)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function SetFontName(ByVal name As String) As RangeCOM Implements IRangeCOM.SetFontName
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            ' Font is fetched fresh on each call and released once its single property is set. The
            ' size, bold and color setters below follow the same sequence.
            Dim font As Object = _range.Font
            If font IsNot Nothing Then
                font.Name = name
                ReleaseComObjectInternal(font)
            End If
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetFontName] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function SetFontSize(ByVal size As Double) As RangeCOM Implements IRangeCOM.SetFontSize
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            Dim font As Object = _range.Font
            If font IsNot Nothing Then
                font.Size = size
                ReleaseComObjectInternal(font)
            End If
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetFontSize] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function SetFontBold(ByVal bold As Boolean) As RangeCOM Implements IRangeCOM.SetFontBold
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            Dim font As Object = _range.Font
            If font IsNot Nothing Then
                font.Bold = bold
                ReleaseComObjectInternal(font)
            End If
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetFontBold] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function SetFontColor(ByVal rgb As Integer) As RangeCOM Implements IRangeCOM.SetFontColor
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            Dim font As Object = _range.Font
            If font IsNot Nothing Then
                ' The value is stored as Excel's Color number, which packs red into the low byte.
                ' For example, pure red is 255 and pure blue is 255*65536 = 16711680.
                font.Color = rgb
                ReleaseComObjectInternal(font)
            End If
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetFontColor] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function SetInteriorColor(ByVal rgb As Integer) As RangeCOM Implements IRangeCOM.SetInteriorColor
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            Dim interior As Object = _range.Interior
            If interior IsNot Nothing Then
                ' This uses the same Color encoding as SetFontColor, but fills the cell background
                ' instead of the text.
                interior.Color = rgb
                ReleaseComObjectInternal(interior)
            End If
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetInteriorColor] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function SetHorizontalAlignment(ByVal align As Integer) As RangeCOM Implements IRangeCOM.SetHorizontalAlignment
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            ' align is passed through as the application's alignment constant, with no range check
            ' here.
            _range.HorizontalAlignment = align
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetHorizontalAlignment] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function SetVerticalAlignment(ByVal align As Integer) As RangeCOM Implements IRangeCOM.SetVerticalAlignment
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            _range.VerticalAlignment = align
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetVerticalAlignment] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function SetColumnWidth(ByVal width As Double) As RangeCOM Implements IRangeCOM.SetColumnWidth
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            ' ColumnWidth is measured in character widths of the standard font, whereas RowHeight
            ' below is in points.
            _range.ColumnWidth = width
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetColumnWidth] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function SetRowHeight(ByVal height As Double) As RangeCOM Implements IRangeCOM.SetRowHeight
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            _range.RowHeight = height
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetRowHeight] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function AutoFitColumns() As RangeCOM Implements IRangeCOM.AutoFitColumns
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            ' AutoFit works on the Columns collection, so each column in the range is sized to its
            ' widest content.
            Dim columns As Object = _range.Columns
            If columns IsNot Nothing Then
                columns.AutoFit()
                ReleaseComObjectInternal(columns)
            End If
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.AutoFitColumns] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function AutoFitRows() As RangeCOM Implements IRangeCOM.AutoFitRows
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            ' Rows are fitted in the same way, by content height.
            Dim rows As Object = _range.Rows
            If rows IsNot Nothing Then
                rows.AutoFit()
                ReleaseComObjectInternal(rows)
            End If
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.AutoFitRows] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function SetWrapText(ByVal wrap As Boolean) As RangeCOM Implements IRangeCOM.SetWrapText
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            _range.WrapText = wrap
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetWrapText] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function SetBorders(ByVal lineStyle As Integer, Optional ByVal weight As Integer = xlThin, Optional ByVal color As Integer = 0) As RangeCOM Implements IRangeCOM.SetBorders
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        Try
            Dim borders As Object = _range.Borders
            If borders IsNot Nothing Then
                ' LineStyle and Weight are always written, so calling SetBorders(xlContinuous)
                ' alone gives continuous thin borders.
                borders.LineStyle = lineStyle
                borders.Weight = weight
                ' A color of 0 is treated as not given, so the border keeps whatever color it
                ' already has.
                If color <> 0 Then borders.Color = color
                ReleaseComObjectInternal(borders)
            End If
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetBorders] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

End Class

End Namespace
