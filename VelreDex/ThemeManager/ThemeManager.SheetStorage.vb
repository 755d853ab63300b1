' Stores the theme state string in one Excel worksheet cell and restores the form from it.
' InitStorage finds or creates a key in column 1 of a named sheet and keeps the cell below it in
' _storageCell. LoadFromSheet and SaveToSheet call InitStorage lazily while that field is unset,
' then read or write the text through Load and Save. LoadFromSheet then reapplies values, colours,
' position and style between FreezeRedraw and UnfreezeRedraw. ApplyPosition sizes the MultiPage
' and form from size pairs kept in the MultiPage's Tag, and the cache members expose the shared
' FormControlCache.
Imports System.Runtime.InteropServices

Namespace ThemeManager
Partial Public Class ThemeManager
    Implements IThemeManager

    ' 状态存储位置

    ' 主控件引用

    ''' <summary>
    ''' 在数据源表第 1 列寻找/创建 (key=keyText) 的单元格位置，
    ''' 目标单元格位于 key 单元格的下一行，供后续 LoadFromSheet / SaveToSheet 读写。
    ''' 新建时将初始值写入目标单元格。
    ''' 
    ''' 用法：设计时只存一个状态字符串到指定单元格。
    '''   ' 先注册（key，初始字符串）
    '''   _theme.InitStorage("数据源", "主题设置", "")
    '''   
    '''   ' UI 变化时，存入完整状态字符串
    '''   _theme.SaveToSheet()
    '''   
    '''   ' 启动时读取单元格
    '''   _theme.LoadFromSheet()
    ''' </summary>
    ''' <param name="sheetName">数据源表名</param>
    ''' <param name="keyText">key 单元格的值（如 "主题设置"）用作唯一标识符</param>
    ''' <param name="initialValue">初始字符串（为空时使用默认状态字符串）</param>
    ''' <returns>是否创建/定位成功</returns>
    Public Function InitStorage(ByVal sheetName As String, ByVal keyText As String, Optional initialValue As String = "") As Boolean Implements IThemeManager.InitStorage
        ' An empty sheet name or key fails at once, before any Excel object is touched.
        If String.IsNullOrEmpty(sheetName) OrElse String.IsNullOrEmpty(keyText) Then Return False
        ' An empty initial value is replaced by the default state, so a newly created storage cell
        ' never starts blank.
        If String.IsNullOrEmpty(initialValue) Then initialValue = GetDefaultStateText()

        Try
            ' 0. 获取 Excel 应用程序引用
            Dim excelApp As Object = Nothing
            Dim workbook As Object = Nothing
            Dim worksheet As Object = Nothing

            ' 若已有 _anchorCell，优先复用
            If _anchorCell IsNot Nothing Then
                ' _anchorCell may hold a range, a worksheet or a workbook; it is first tried as a
                ' range through its late-bound Worksheet property, and failures are swallowed.
                Try
                    worksheet = _anchorCell.Worksheet
                Catch
                End Try
                If worksheet Is Nothing Then
                    ' If the anchor is not a range, it is tried as the worksheet itself and kept
                    ' only if its Parent can be read.
                    Try
                        worksheet = _anchorCell
                    Catch
                    End Try
                    If worksheet IsNot Nothing Then
                        Dim hasParent As Boolean = False
                        Try : hasParent = (worksheet.Parent IsNot Nothing) : Catch : End Try
                        If Not hasParent Then worksheet = Nothing
                    End If
                End If
                ' If no worksheet was resolved, the anchor is tried as a workbook and kept only if
                ' it exposes Worksheets.
                If worksheet Is Nothing Then
                    Try
                        workbook = _anchorCell
                    Catch
                    End Try
                    If workbook IsNot Nothing Then
                        Dim hasWs As Boolean = False
                        Try : hasWs = (workbook.Worksheets IsNot Nothing) : Catch : End Try
                        If Not hasWs Then workbook = Nothing
                    End If
                Else
                    ' When a worksheet was resolved, its Parent is used as the workbook.
                    Try
                        workbook = worksheet.Parent
                    Catch
                    End Try
                End If
            End If

            ' 否则从 ExcelHelper 获取
            If worksheet Is Nothing OrElse workbook Is Nothing Then
                ' This runs if either object is still unresolved. An already resolved worksheet is
                ' kept, and only the workbook comes from the application's ActiveWorkbook. A
                ' missing application or active workbook returns False.
                excelApp = _eh.GetApplication(_anchorCell)
                If excelApp Is Nothing Then Return False
                Try
                    workbook = excelApp.ActiveWorkbook
                Catch
                End Try
                If workbook Is Nothing Then Return False
            End If

            ' 1. 定位 worksheet
            If worksheet Is Nothing Then
                Try
                    ' Indexing Worksheets by a name that does not exist throws, which ends the
                    ' call with False.
                    worksheet = workbook.Worksheets(sheetName)
                Catch
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(workbook)
                    Return False
                End Try
            Else
                ' 若已有 worksheet，验证其名称是否匹配
                Dim actualName As String = ""
                ' A reused worksheet is kept only if its name matches sheetName, ignoring case.
                ' Otherwise the sheet is looked up by name in the workbook.
                Try : actualName = worksheet.Name : Catch : End Try
                If Not String.Equals(actualName, sheetName, StringComparison.OrdinalIgnoreCase) Then
                    worksheet = Nothing
                    Try
                        worksheet = workbook.Worksheets(sheetName)
                    Catch
                    End Try
                    If worksheet Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(workbook)
                        Return False
                    End If
                End If
            End If
            ' _storageSheet is assigned here, before the column and key steps, so it stays set
            ' even if a later step fails.
            _storageSheet = worksheet

            ' 2. 定位 sheet 第 1 列
            Dim usedRng As Object = Nothing
            Try
                ' The whole of column 1 is the search range for both Find calls below.
                usedRng = worksheet.Columns(1)
            Catch
            End Try
            If usedRng Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(worksheet)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(workbook)
                Return False
            End If

            ' 3. 查找是否已有 key
            Dim foundRng As Object = Nothing
            Try
                ' LookAt 1 is xlWhole, so the whole cell must equal keyText, ignoring case. Find
                ' returns Nothing when there is no match, and that leads to the create branch.
                foundRng = usedRng.Find(What:=keyText, LookAt:=1, MatchCase:=False)
            Catch ex As Exception

            End Try

            ' 4. 若未找到，在第 1 列末行下方添加 key，目标单元格在其下一行
            If foundRng Is Nothing Then
                Dim rng As Object = Nothing
                Dim lastRow As Integer = 0
                Try
                    ' Searching for "*" with SearchDirection 2 (xlPrevious) wraps to the bottom
                    ' and returns the last non-empty cell of column 1. An empty column leaves
                    ' lastRow at 0.
                    rng = usedRng.Find(What:="*", SearchDirection:=2)
                    If rng IsNot Nothing Then
                        lastRow = rng.Row
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(rng)
                    End If
                Catch
                End Try
                ' Two blank rows are left below the last used cell. For example, last used row 10
                ' puts the key in row 13 and the state in row 14. An empty column puts them in
                ' rows 3 and 4.
                Dim keyRow As Integer = lastRow + 3
                worksheet.Cells(keyRow, 1).Value = keyText
                _storageCell = worksheet.Cells(keyRow + 1, 1)
                _storageCell.Value = initialValue
            Else
                ' 4. 已找到，key 下一行的第 1 列就是目标单元格
                Dim foundRow As Integer = foundRng.Row
                ' For an existing key, the cell below is reused as is; its current content is kept
                ' and initialValue is ignored.
                _storageCell = worksheet.Cells(foundRow + 1, 1)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(foundRng)
            End If

            ' usedRng and workbook are released here, but worksheet is not, and it stays
            ' referenced by _storageSheet.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(usedRng)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(workbook)
            Return True
        Catch ex As Exception

            ' Any other failure, such as a failed write of the key or value, returns False. If the
            ' value write at the new cell fails, _storageCell has already been assigned.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 从单元格读取状态字符串并恢复所有控件状态
    ''' </summary>
    ''' <param name="anchorCell">Excel 单元格对象</param>
    ''' <returns>是否成功</returns>
    Public Function LoadFromSheet(Optional anchorCell As Object = Nothing) As Boolean Implements IThemeManager.LoadFromSheet
        ' A passed anchor replaces the stored one, but it only matters while _storageCell is
        ' unset. Once the cell is found, later anchors do not move it.
        If anchorCell IsNot Nothing Then _anchorCell = anchorCell
        EnsureReady()
        ' Lazy initialisation always uses the sheet "数据源" and the key "主题设置".
        If _storageCell Is Nothing Then InitStorage("数据源", "主题设置", "")
        If _storageCell Is Nothing Then Return False
        Try
            Dim txt As String = ""
            Try
                Dim cellVal = _storageCell.Value
                ' A null cell value leaves txt empty, and the next block treats that the same as
                ' an empty string.
                If cellVal IsNot Nothing Then txt = CStr(cellVal)
            Catch
            End Try
            If String.IsNullOrEmpty(txt) Then
                txt = GetDefaultStateText()
                ' The default state is written back so the cell is filled next time; a failed
                ' write is ignored and loading continues.
                Try : _storageCell.Value = txt : Catch : End Try
            End If
            ' Load parses the text into the in-memory state that the steps below apply to the
            ' controls.
            Load(txt)
            ' 用 FreezeRedraw/UnfreezeRedraw 包住批量恢复：
            ' 先同步 .Value，再逐个设置颜色，然后设置位置和样式。
            FreezeRedraw()
            ' The Finally block makes sure UnfreezeRedraw runs even if one of the apply steps
            ' throws.
            Try
                ' ---- 第1步：同步 Value 属性 ----
                SyncControlValues()
                Console.WriteLine($"[LoadFromSheet] 应用色卡颜色: _colors.Count={_colors.Count}, _ctrlMap.Count={_ctrlMap.Count}")

                ' ---- 第2步：应用色卡颜色（在位置设置之前）----
                For Each kvp In _colors
                    Dim ctrl As Object = Nothing
                    ' _colors is keyed by the names used in _ctrlMap. Each value holds the back
                    ' colour at index 0 and the fore colour at index 1. Controls that are missing
                    ' or fail are only logged, and the loop continues.
                    Dim found As Boolean = _ctrlMap.TryGetValue(kvp.Key, ctrl)
                    If found AndAlso ctrl IsNot Nothing Then
                        Try
                            ctrl.BackColor = kvp.Value(0)
                            ctrl.ForeColor = kvp.Value(1)
                            Console.WriteLine($"  [OK] {kvp.Key} BackColor={kvp.Value(0)} ForeColor={kvp.Value(1)}")
                        Catch ex As Exception
                            Console.WriteLine($"  [ERR] {kvp.Key} BackColor={kvp.Value(0)}: {ex.Message}")
                        End Try
                    Else
                        Console.WriteLine($"  [SKIP] {kvp.Key} 控件未找到(Found={found})")
                    End If
                Next

                ' ---- 第3步：应用系统颜色 ----
                ApplySystemColors(1)

                ' ---- 第4步：应用位置设置 ----
                ApplyPosition()

                ' ---- 第5步：应用样式 ----
                ApplyStyle()
                ApplySubHeaderLayout()
            Finally
                UnfreezeRedraw()
            End Try
            ' True is returned even when some controls were skipped or failed in the colour step.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 将当前状态字符串写入单元格
    ''' </summary>
    ''' <param name="anchorCell">Excel 单元格对象</param>
    ''' <returns>是否成功</returns>
    Public Function SaveToSheet(Optional anchorCell As Object = Nothing) As Boolean Implements IThemeManager.SaveToSheet
        If anchorCell IsNot Nothing Then _anchorCell = anchorCell
        EnsureReady()
        ' Uses the same lazy storage setup as LoadFromSheet, with the same fixed sheet and key.
        If _storageCell Is Nothing Then InitStorage("数据源", "主题设置", "")
        If _storageCell Is Nothing Then Return False
        Try
            ' The whole cell is overwritten with the full state string from Save.
            _storageCell.Value = Save()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 供 VBA 调用，由内部 FormControlCache 生成 VBA 全局包。
    ''' </summary>
    Public Function BuildVbaGlobals(Optional text As String = "", Optional delimiter As String = "|") As DictionaryCOM.DictionaryCOM Implements IThemeManager.BuildVbaGlobals
        ' EnsureReady runs first so that _cache is available before it is used.
        EnsureReady()
        Return _cache.BuildVbaGlobals(text, delimiter)
    End Function

    ''' <summary>
    ''' 暴露内部 FormControlCache 实例，供外部使用。
    ''' </summary>
    Public Function GetCache() As Object Implements IThemeManager.GetCache
        EnsureReady()
        Return _cache
    End Function

    ''' <summary>
    ''' 设置内部 FormControlCache 实例，供共享场景使用
    ''' </summary>
    Public Sub SetCache(cache As Object) Implements IThemeManager.SetCache
        ' A null argument is ignored, and a non-FormControlCache object makes DirectCast throw.
        If cache IsNot Nothing Then _cache = DirectCast(cache, FormControlCache.FormControlCache)
    End Sub

    ''' <summary>
    ''' 应用位置设置：根据 MultiPage.Tag 中的尺寸值调整 MultiPage 的 Top/Left/TabOrientation 和窗体大小。
    ''' 1. 获取当前位置模式（顶部/底部/左部/右部）
    ''' 2. 获取对应的宽x高值
    ''' 3. 设置 MultiPage 的 TabOrientation、Left、Top 和 Form 的 Size
    ''' 4. 若 Tag 中尺寸值缺失，则从 Form 读取实际宽高作为默认值
    ''' </summary>
    Public Function ApplyPosition() As Boolean Implements IThemeManager.ApplyPosition
        EnsureReady()
        If _mainMultiPage Is Nothing Then Return False

        Try
            ' 1. 获取当前位置模式
            Dim modeName As String = GetChecked("位置")
            ' When no position option is checked, the left layout is used.
            If String.IsNullOrEmpty(modeName) Then modeName = "左部"

            Dim frm As Object = _cache.GetForm()
            If frm Is Nothing Then Return False

            ' 2. 从 MultiPage.Tag 获取各位置的宽x高值
            '    格式: "顶:宽x高;底:宽x高;左:宽x高"
            Dim sizeTag As String = ""
            Try : sizeTag = CStr(_mainMultiPage.Tag) : Catch : End Try

            Dim parts() As String
            ' A missing Tag or one without a colon is rebuilt from the form's current size for all
            ' three entries and stored back, so later calls reuse it. For example, a 400x300 form
            ' gives "顶:400x300;底:400x300;左:400x300".
            If String.IsNullOrEmpty(sizeTag) OrElse Not sizeTag.Contains(":") Then
                Dim defW As Single = 0, defH As Single = 0
                Try
                    defW = CSng(frm.Width)
                    defH = CSng(frm.Height)
                Catch
                    Return False
                End Try
                Dim sizeStr As String = CStr(defW) & "x" & CStr(defH)
                sizeTag = "顶:" & sizeStr & ";底:" & sizeStr & ";左:" & sizeStr
                Try : _mainMultiPage.Tag = sizeTag : Catch : End Try
            End If
            parts = sizeTag.Split(";"c)
            ' Fewer than three segments returns False, and segments after the third are ignored.
            If parts.Length < 3 Then Return False

            ' 2. 将 "顶:00x00;底:00x00;左:00x00" 简化为 {00x00,00x00,00x00}
            Dim sizeArr(2) As String
            Dim iIndex As Integer = 0
            Do
                ' Text up to the first colon is dropped, and a segment without a colon is used
                ' whole.
                Dim colonPos As Integer = parts(iIndex).IndexOf(":"c)
                If colonPos >= 0 Then
                    sizeArr(iIndex) = parts(iIndex).Substring(colonPos + 1)
                Else
                    sizeArr(iIndex) = parts(iIndex)
                End If
                iIndex += 1
            Loop While (iIndex <= 2)

            ' 3. 根据位置模式，获取 MultiPage 和窗体的尺寸及定位
            Dim actualLeft As Single = -2  ' MultiPage.Left
            Dim actualTop As Single = -2   ' MultiPage.Top
            Dim iOrientation As Integer    ' TabOrientation：0-顶部，1-底部，2-左部，3-右部
            Dim wpsOffset As Boolean = IsWPS() ' WPS 兼容标志
            Dim actualW As Single = 0      ' Form 的宽
            Dim actualH As Single = 0      ' Form 的高
            Dim tofH As Single             ' TabFixedHeight：顶部/底部 17，左部/右部 23
            ' Right mode reuses the left entry at index 2. A size without "x" or with non-numeric
            ' text throws, and the Catch block returns False.
            Select Case modeName
                Case "顶部" : iOrientation = 0 : tofH = 17
                    ' 窗体宽高从 MultiPage.Tag 获取
                    Dim subW As Single = CSng(sizeArr(0).Split(CChar("x"))(0)) : Dim subH As Single = CSng(sizeArr(0).Split(CChar("x"))(1))
                    ' The MultiPage width is changed only strictly between 100 and 1000, and the
                    ' height only above 30. actualW and actualH take the raw values regardless.
                    If subW > 100 AndAlso subW < 1000 Then _mainMultiPage.Width = subW
                    If subH > 30 Then _mainMultiPage.Height = subH
                    _mainMultiPage.TabFixedHeight = tofH
                    actualW = subW : actualH = subH
                    actualLeft = -2 : actualTop = 0
                Case "底部" : iOrientation = 1 : tofH = 17
                    Dim subW As Single = CSng(sizeArr(1).Split(CChar("x"))(0)) : Dim subH As Single = CSng(sizeArr(1).Split(CChar("x"))(1))
                    If subW > 100 AndAlso subW < 1000 Then _mainMultiPage.Width = subW
                    ' In bottom mode the MultiPage is 21 shorter than the entry. The form is 3
                    ' taller, or 4 shorter under WPS. For example, height 300 gives a MultiPage of
                    ' 279 and a form of 303, or 296 under WPS.
                    If subH > 30 Then _mainMultiPage.Height = subH - 21
                    _mainMultiPage.TabFixedHeight = tofH
                    actualW = subW
                    If wpsOffset Then actualH = subH - 4 Else actualH = subH + 3
                    actualLeft = -2 : actualTop = -2

                Case "左部" : iOrientation = 2 : tofH = 23
                    Dim subW As Single = CSng(sizeArr(2).Split(CChar("x"))(0)) : Dim subH As Single = CSng(sizeArr(2).Split(CChar("x"))(1))
                    If subW > 100 AndAlso subW < 1000 Then _mainMultiPage.Width = subW
                    If subH > 30 Then _mainMultiPage.Height = subH
                    _mainMultiPage.TabFixedHeight = tofH
                    actualW = subW
                    actualH = subH
                    actualLeft = -2 : actualTop = -2

                Case "右部" : iOrientation = 3 : tofH = 23
                    Dim subW As Single = CSng(sizeArr(2).Split(CChar("x"))(0)) : Dim subH As Single = CSng(sizeArr(2).Split(CChar("x"))(1))
                    If subW > 100 AndAlso subW < 1000 Then _mainMultiPage.Width = subW - 8
                    If subH > 30 Then _mainMultiPage.Height = subH
                    _mainMultiPage.TabFixedHeight = tofH
                    ' Under WPS the right-mode form width loses 8 here and 2 more in the shared
                    ' WPS step below. For example, width 400 becomes 390 under WPS and stays 400
                    ' otherwise.
                    If wpsOffset Then actualW = subW - 8 Else actualW = subW
                    actualH = subH
                    actualLeft = -2 : actualTop = -2

                Case Else
                    Return False
            End Select

            ' WPS 兼容：补偿窗体宽度
            If wpsOffset Then actualW -= 2

            ' 4. 应用 MultiPage 属性
            _mainMultiPage.TabOrientation = iOrientation
            ' Left is -2 in every mode, and Top is 0 only in top mode, otherwise -2.
            _mainMultiPage.Left = actualLeft
            _mainMultiPage.Top = actualTop

            ' 5. 同时设置 Form 的 Size
            If actualW > 100 Then frm.Width = actualW
            ' The form is resized only when the width is above 100 and the height above 30. The
            ' 1000 width cap applies to the MultiPage only.
            If actualH > 30 Then frm.Height = actualH

            ' 6. 扁平风格下，仅在已存在 _headerFrame 时重设表头布局
            Dim styleName As String = GetChecked("风格")
            ' Header layout is redone only for the flat style and only if _headerFrame already
            ' exists; it is never created here.
            If styleName = "扁平" AndAlso _headerFrame IsNot Nothing Then
                ApplyHeaderLayout()
            End If

            Return True
        Catch ex As Exception
            ' Any COM or conversion failure after the early checks ends here as False.
            Return False
        End Try
    End Function

End Class
End Namespace
