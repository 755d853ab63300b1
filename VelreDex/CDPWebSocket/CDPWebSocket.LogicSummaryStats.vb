' Builds per-row and total figures for a table in which each row carries three value and unit
' pairs. Each unit is sorted into a block through three lookup dictionaries and
' LogicClassifyUnitName, then converted: weight units become kilograms in a weight array, and
' thousand or hundred count units become plain counts in a count array. A weight-per-count ratio
' and a numeric column are gathered per row, and every result is returned in one 1-based Object
' array of nine slots.
Imports System.Drawing.Drawing2D

Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.Odbc
Imports WebSocket4Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports MySql.Data.MySqlClient
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Windows.Forms
Imports System.Net.Http
Imports System.Management
Imports SuperSocket.ClientEngine

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    ''' <summary>
    ''' Rows are read through LogicCell with indexes 1 to rowCount, so a rowCount of 0 gives empty
    ''' arrays, zero totals and Nothing in slot 7. dictD1 is searched only for units containing
    ''' Chinese characters, and dictD2 and dictD3 only for the others.
    ''' </summary>
    Private Shared Function LogicSummaryStats(rows As List(Of Object()), rowCount As Integer, dictD1 As Dictionary(Of String, String), dictD2 As Dictionary(Of String, String), dictD3 As Dictionary(Of String, String)) As Object
        ' 创建和值数组
        Dim SumValuesX As Object = Array.CreateInstance(GetType(Object), New Integer() {rowCount}, New Integer() {1})
        Dim SumValuesW As Object = Array.CreateInstance(GetType(Object), New Integer() {rowCount}, New Integer() {1})
        Dim SumValuesZ As Object = Array.CreateInstance(GetType(Object), New Integer() {rowCount}, New Integer() {1})
        Dim SumValuesY As Object = Array.CreateInstance(GetType(Object), New Integer() {rowCount}, New Integer() {1})
        Dim SumRowCount As Integer = 0 ' 用于存储与参数匹配的行数

        ' 用于存储和值的变量
        Dim SumX As Decimal = 0
        Dim SumW As Decimal = 0
        Dim SumY As Decimal = 0
        ' Reused for every row: index 0, 1 and 2 hold the values from columns 105, 110 and 115.
        Dim values(2) As Decimal
        ' The three blocks are declared outside the loop and cleared at the start of each row, so a
        ' row whose units match no dictionary has an empty block.
        Dim BlockW As String = ""
        Dim BlockX As String = ""
        Dim BlockY As String = ""
        Dim LostRowsList As New List(Of Integer)

        ' 遍历行，计算和值
        For i = 1 To rowCount
            BlockW = ""
            BlockX = ""
            BlockY = ""

            ' 获取数值
            LogicSetCurrency(values, 0, LogicCell(rows, i, 105))
            LogicSetCurrency(values, 1, LogicCell(rows, i, 110))
            LogicSetCurrency(values, 2, LogicCell(rows, i, 115))

            ' 获取单位
            Dim UnitW As String = LogicCell(rows, i, 106)
            Dim UnitX As String = LogicCell(rows, i, 111)
            Dim UnitY As String = LogicCell(rows, i, 116)
            Dim result As String = Nothing

            ' A Chinese unit gets its block from dictD1. Any other unit gets its block from
            ' dictD2, and dictD3 can rename the unit, so the Select Case and the weight-row check
            ' below see the renamed unit.
            If LogicContainsChinese(UnitW) Then
                If dictD1.TryGetValue(UnitW, result) Then
                    BlockW = result
                End If
            Else
                If dictD2.TryGetValue(UnitW, result) Then
                    BlockW = result
                End If
                If dictD3.TryGetValue(UnitW, result) Then
                    UnitW = result
                End If
            End If

            ' A non-empty result from the classifier replaces any block found in the dictionaries.
            Dim BlockUnitW = LogicClassifyUnitName(UnitW)

            If BlockUnitW <> "" Then
                BlockW = BlockUnitW
            End If

            If LogicContainsChinese(UnitX) Then
                If dictD1.TryGetValue(UnitX, result) Then
                    BlockX = result
                End If
            Else
                If dictD2.TryGetValue(UnitX, result) Then
                    BlockX = result
                End If
                If dictD3.TryGetValue(UnitX, result) Then
                    UnitX = result
                End If
            End If

            Dim BlockUnitX = LogicClassifyUnitName(UnitX)

            If BlockUnitX <> "" Then
                BlockX = BlockUnitX
            End If

            If LogicContainsChinese(UnitY) Then
                If dictD1.TryGetValue(UnitY, result) Then
                    BlockY = result
                End If
            Else
                If dictD2.TryGetValue(UnitY, result) Then
                    BlockY = result
                End If
                If dictD3.TryGetValue(UnitY, result) Then
                    UnitY = result
                End If
            End If

            Dim BlockUnitY = LogicClassifyUnitName(UnitY)

            If BlockUnitY <> "" Then
                BlockY = BlockUnitY
            End If
            ' 转换第一组数据
            Select Case UnitW
                ' Weights are turned into kilograms. For example, 2500 克 gives 2.5, 3 斤 gives 1.5
                ' and 4 两 gives 0.2. Thousand and hundred units scale into the count array, so 2
                ' 千个 gives 2000.
                Case "千克"
                    SumValuesW(i) = values(0)
                Case "克"
                    SumValuesW(i) = LogicDiv(values(0), 1000.0)
                Case "吨"
                    SumValuesW(i) = values(0) * 1000
                Case "斤"
                    SumValuesW(i) = LogicMulD(values(0), 0.5)
                Case "两"
                    SumValuesW(i) = LogicMulD(values(0), 0.05)
                Case "千个", "千块", "千只", "千盒", "千枝", "千张", "千支", "千粒"
                    SumValuesX(i) = values(0) * 1000
                Case "百副", "百支", "百把", "百个", "百片", "百枝"
                    SumValuesX(i) = values(0) * 100
                Case Else
                    ' Any other unit counts as a plain quantity only when its block is 数量 and its
                    ' value is non-zero.
                    If BlockW = "数量" AndAlso values(0) <> 0 Then
                        SumValuesX(i) = values(0)
                    End If
            End Select
            ' 转换第二组数据
            Select Case UnitX
                ' A weight unit or scaled count unit in this group overwrites what the first group
                ' stored, so the later group wins.
                Case "千克"
                    SumValuesW(i) = values(1)
                Case "克"
                    SumValuesW(i) = LogicDiv(values(1), 1000.0)
                Case "吨"
                    SumValuesW(i) = values(1) * 1000
                Case "斤"
                    SumValuesW(i) = LogicMulD(values(1), 0.5)
                Case "两"
                    SumValuesW(i) = LogicMulD(values(1), 0.05)
                Case "千个", "千块", "千只", "千盒", "千枝", "千张", "千支", "千粒"
                    SumValuesX(i) = values(1) * 1000
                Case "百副", "百支", "百把", "百个", "百片", "百枝"
                    SumValuesX(i) = values(1) * 100
                Case Else
                    ' Here a plain quantity fills the count only when the count is still empty, so
                    ' a count from the first group is kept.
                    If BlockX = "数量" AndAlso LogicIsEmpty(SumValuesX(i)) AndAlso values(1) <> 0 Then
                        SumValuesX(i) = values(1)
                    End If
                    ' When neither of the first two groups gave a weight, the row's weight becomes
                    ' 0D instead of Nothing.
                    If LogicIsEmpty(SumValuesW(i)) Then
                        SumValuesW(i) = 0D
                    End If
            End Select
            ' 转换第三组数据
            If UnitY <> "" AndAlso UnitY <> "-" Then
                Select Case UnitY
                    Case "千克"
                        SumValuesW(i) = values(2)
                    Case "克"
                        SumValuesW(i) = LogicDiv(values(2), 1000.0)
                    Case "吨"
                        SumValuesW(i) = values(2) * 1000
                    Case "斤"
                        SumValuesW(i) = LogicMulD(values(2), 0.5)
                    Case "两"
                        SumValuesW(i) = LogicMulD(values(2), 0.05)
                    Case "千个", "千块", "千只", "千盒", "千枝", "千张", "千支", "千粒"
                        SumValuesX(i) = values(2) * 1000
                    Case "百副", "百支", "百把", "百个", "百片", "百枝"
                        SumValuesX(i) = values(2) * 100
                    Case Else
                        If BlockY = "数量" AndAlso LogicIsEmpty(SumValuesX(i)) AndAlso values(2) <> 0 Then
                            SumValuesX(i) = values(2)
                        End If
                End Select
            End If

            ' 处理数值和位置列的和值
            SumValuesZ(i) = Val(LogicCell(rows, i, 108))
            Try
                Dim weightValue As Double = CDbl(SumValuesW(i))
                Dim countValue As Double = CDbl(SumValuesX(i))
                ' The ratio is weight divided by count, rounded to three places. For example, 3 kg
                ' over 7 items gives 0.429. When the count is zero or unset, the ratio stays
                ' Nothing.
                If countValue <> 0 Then SumValuesY(i) = Math.Round(weightValue / countValue, 3)
            Catch ex As Exception
                ' 跳过无法计算的行
            End Try

            ' 累加数量
            Try
                ' A row with no count adds 0, because CDec of Nothing is 0.
                SumX += CDec(SumValuesX(i))
            Catch ex As Exception
                ' 跳过无法累加的值
            End Try

            ' 累加重量
            Try
                SumW += CDec(SumValuesW(i))
            Catch ex As Exception
                ' 跳过无法累加的值
            End Try
            Try
                ' This total adds the per-row value, which uses Val. Text such as "12 kg" is 12
                ' in the row and here.
                SumY += CDec(SumValuesZ(i))
            Catch ex As Exception
                ' 跳过无法累加的值
            End Try

            ' 检查含重量单位的行
            Dim requiredSet As String = "|千克|克|吨|斤|两|"
            ' The pipes around each name force an exact match, so "克" does not match inside
            ' another word. An empty unit builds "||", which is not in the set. The units checked
            ' here may already have been renamed by dictD3.
            If (requiredSet.Contains("|" & UnitW & "|") OrElse requiredSet.Contains("|" & UnitX & "|")) OrElse requiredSet.Contains("|" & UnitY & "|") Then
                ' SumRowCount and LostRowsList grow together, so the count always equals the
                ' length of the list.
                SumRowCount += 1
                LostRowsList.Add(i)
            End If
        Next

        ' 保存和值结果到指定位置
        Dim summary As Object
        ' The slots run from 1 to 9. Slots 1 to 3 hold the count, weight and column-108 arrays.
        ' Slots 4 to 6 hold their totals. Slots 7 and 8 hold the weight-row numbers and their
        ' count. Slot 9 holds the ratios.
        summary = Array.CreateInstance(GetType(Object), New Integer() {9}, New Integer() {1}) ' 9 个位置所以创建一个大小为 9 的数组
        summary(1) = SumValuesX
        summary(2) = SumValuesW
        summary(3) = SumValuesZ
        summary(4) = SumX
        summary(5) = SumW
        summary(6) = SumY
        ' Slot 7 is Nothing, not an empty array, when no row has a weight unit.
        summary(7) = If(LostRowsList.Count > 0, LostRowsList.ToArray(), Nothing)
        summary(8) = SumRowCount
        summary(9) = SumValuesY

        Return summary ' 返回结果
    End Function

End Class
End Namespace
