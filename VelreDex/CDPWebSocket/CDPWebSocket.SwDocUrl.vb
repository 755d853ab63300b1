' Builds download addresses for numbered document types and turns user-typed type names into those
' numbers. SwDocUrl maps a type number to an address template, fills in the document code and an
' import/export word, and returns a file-name suffix through its ByRef argument. SwDocNoResolve
' looks up text first by exact key, then by substring, in SwDocUserAlias and then SwDocNameToNo.
' When several numbers match, it uses SwDocTypeName to prefer types whose display name lacks the
' 加后缀 marker. An answer that stays ambiguous is returned as "*" followed by space-separated
' numbers.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports iTextSharp.text.pdf
Imports Microsoft.Win32
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Namespace CDPWebSocket
    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket

        ''' <summary>
        ''' Returns an empty string for any number with no Case below, such as 9, 10, 20, 29, 30 or
        ''' anything above 31. Paired cases share one address, and the higher number of a pair
        ''' differs only by also setting suffix.
        ''' </summary>
        Private Function SwDocUrl(
    ByVal no As Integer,
    ByVal docCode As String,
    ByVal ieFlag As String,
    ByRef suffix As String
) As String

            Dim url As String = ""
            ' Cleared first so that numbers which set no suffix (1, 2, 5, 11, 21 to 28) hand back
            ' an empty suffix, not the caller's old value.
            suffix = ""

            Select Case no
                Case 1, 3
                    url = "https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/entries/ftl/1/0/0/{" &
                  "单据编号" & "}.pdf"
                    If no = 3 Then suffix = "报关单"

                Case 2, 4
                    url = "https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/entries/ftl/1/1/0/{" &
                  "单据编号" & "}.pdf"
                    If no = 4 Then suffix = "备案清单"

                Case 5
                    url = "https://swapp.singlewindow.cn/trnserver/sw/trn/print/ftl/1/E/{" &
                  "单据编号" & "}.pdf"

                Case 6
                    url = "https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/entries/ftlGoodsList/3/0/0/{" &
                  "单据编号" & "}.pdf"
                    suffix = "商品附加页"

                Case 7
                    url = "https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/entries/2/01/0/{" &
                  "单据编号" & "}.pdf"
                    suffix = "集装箱号附加页"

                Case 8
                    url = "https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/entries/ciqAdditionPages/6/0/0/{" &
                  "单据编号" & "}.pdf"
                    suffix = "检验检疫信息附加页"

                ' Cases 11 through 18 all build the same address, so the number only changes the
                ' suffix.
                Case 11, 14
                    url = "https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/ftlNotice/ftl/{" &
                  "单据编号" & "}.pdf"
                    ' For 14 the suffix depends on the direction flag; if ieFlag is neither "I"
                    ' nor "E", suffix stays empty.
                    If no = 14 Then
                        If ieFlag = "I" Then
                            suffix = "准许提离通知书"
                        ElseIf ieFlag = "E" Then
                            suffix = "放行通知书"
                        End If
                    End If

                Case 12, 15
                    url = "https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/ftlNotice/ftl/{" &
                  "单据编号" & "}.pdf"
                    If no = 15 Then suffix = "审结通知书"

                Case 13, 16
                    url = "https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/ftlNotice/ftl/{" &
                  "单据编号" & "}.pdf"
                    If no = 16 Then suffix = "查验通知书"

                Case 17, 18
                    url = "https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/ftlNotice/ftl/{" &
                  "单据编号" & "}.pdf"
                    If no = 18 Then suffix = "准予进卡通知书"

                Case 19
                    url = "https://swapp.singlewindow.cn/decserver/sw/dec/acdPrint/agrInfoPrintView/{" &
                  "单据编号" & "}.pdf"
                    suffix = "电子委托"

                ' These templates carry a second placeholder for direction and no ".pdf" ending;
                ' that placeholder is filled in further down from ieFlag.
                Case 21, 22
                    url = "https://swapp.singlewindow.cn/invtwebserver/sw/ems/invt/biz/Sas/{进出口}/print/not-chose/0/0/{" &
                  "单据编号" & "}"

                Case 23, 24
                    url = "https://swapp.singlewindow.cn/invtwebserver/sw/ems/invt/biz/Npts/{进出口}/print/not-chose/0/0/{" &
                  "单据编号" & "}"

                Case 25, 26
                    url = "https://swapp.singlewindow.cn/invtwebserver/sw/ems/invt/biz/Nems/{进出口}/print/not-chose/0/0/{" &
                  "单据编号" & "}"

                Case 27, 28
                    url = "https://swapp.singlewindow.cn/invtwebserver/sw/ems/invt/biz/Bws/{进出口}/print/not-chose/0/0/{" &
                  "单据编号" & "}"

                Case 31
                    url = "https://i.chinaport.gov.cn/rtxwebserver/sw/rtx/decDetail/preview/{" &
                      "单据编号" & "},1"
                    suffix = "退税联"

            End Select

            ' An unknown number exits here, so the caller gets "" for the address and "" for
            ' suffix.
            If url = "" Then Return ""

            ' Example: no=3 with docCode "X1" gives the case-1 address ending in "/X1.pdf" and
            ' sets suffix.
            url = url.Replace("{" & "单据编号" & "}", docCode)

            ' Any other ieFlag leaves the direction placeholder in the address as literal text.
            If ieFlag = "I" Then
                url = url.Replace("{进出口}", "import")
            ElseIf ieFlag = "E" Then
                url = url.Replace("{进出口}", "export")
            End If

            Return url
        End Function

        ''' <summary>
        ''' Resolution order is: numeric input as is, exact alias, exact name, keys containing the
        ''' input, and only then keys contained in the input.
        ''' </summary>
        Private Function SwDocNoResolve(ByVal s As String) As String

            ' Nothing is treated as empty, and surrounding spaces are removed before any lookup.
            Dim v As String = If(s, "").Trim()
            If v = "" Then Return v
            Dim num As Integer = 0
            ' A numeric string is returned unchanged even if no type has that number; "99" gives
            ' "99".
            If Integer.TryParse(v, num) Then
                Return v
            End If
            Dim resolved As String = Nothing
            ' The alias table is checked before the name table, so an alias wins when both hold
            ' the same key.
            If SwDocUserAlias.TryGetValue(v, resolved) Then
                Return resolved
            End If
            If SwDocNameToNo.TryGetValue(v, resolved) Then
                Return resolved
            End If

            Dim hits As New List(Of String)
            For Each nameKey In SwDocUserAlias.Keys
                If nameKey.Contains(v) Then
                    SwDocAddUniqueNo(hits, SwDocUserAlias(nameKey))
                End If
            Next
            For Each nameKey In SwDocNameToNo.Keys
                If nameKey.Contains(v) Then
                    SwDocAddUniqueNo(hits, SwDocNameToNo(nameKey))
                End If
            Next

            ' This reverse test runs only when no key contained the input, for example when the
            ' user typed a longer phrase that includes a whole name.
            If hits.Count = 0 Then
                For Each nameKey In SwDocUserAlias.Keys
                    If v.Contains(nameKey) Then
                        SwDocAddUniqueNo(hits, SwDocUserAlias(nameKey))
                    End If
                Next
                For Each nameKey In SwDocNameToNo.Keys
                    If v.Contains(nameKey) Then
                        SwDocAddUniqueNo(hits, SwDocNameToNo(nameKey))
                    End If
                Next
            End If

            ' With no match at all, the trimmed input comes back unchanged, just like a numeric
            ' input.
            If hits.Count = 0 Then
                Return v
            End If

            If hits.Count = 1 Then
                Return hits(0)
            End If

            ' Example: hits {"1","3"}; the name for 3 ends with the marker, so only "1" remains
            ' and it is returned alone.
            Dim noSuffix As New List(Of String)
            For Each no In hits
                If Not SwDocTypeName(no).EndsWith("加后缀") Then
                    noSuffix.Add(no)
                End If
            Next
            ' If every hit carries the marker, all of them are kept rather than returning nothing.
            If noSuffix.Count = 0 Then
                noSuffix = hits
            End If

            If noSuffix.Count = 1 Then
                Return noSuffix(0)
            End If
            ' Sorting is numeric, so {"11","2"} gives "*2 11". Every hit must parse as an Integer
            ' here, or Parse throws.
            noSuffix.Sort(Function(a, b) Integer.Parse(a).CompareTo(Integer.Parse(b)))
            Return "*" & String.Join(" ", noSuffix)
        End Function

        ''' <summary>
        ''' Preserves the order in which numbers were first found and drops repeats.
        ''' </summary>
        Private Sub SwDocAddUniqueNo(ByVal lst As List(Of String), ByVal noV As String)
            If Not lst.Contains(noV) Then
                lst.Add(noV)
            End If
        End Sub

        Private Function SwDocTypeName(ByVal noStr As String) As String

            Select Case noStr.Trim()
                Case "1" : Return "报关单"
                Case "2" : Return "备案清单"
                Case "3" : Return "报关单加后缀"
                Case "4" : Return "备案清单加后缀"
                Case "5" : Return "出口转关单"
                Case "6" : Return "商品附加页"
                Case "7" : Return "集装箱号附加页"
                Case "8" : Return "检验检疫信息附加页"
                Case "11" : Return "放行通知书"
                Case "12" : Return "审结通知书"
                Case "13" : Return "查验通知书"
                Case "14" : Return "放行通知书加后缀"
                Case "15" : Return "审结通知书加后缀"
                Case "16" : Return "查验通知书加后缀"
                Case "17" : Return "准予进卡通知书"
                Case "18" : Return "准予进卡加后缀"
                Case "19" : Return "电子委托"
                Case "21" : Return "核注清单特区"
                Case "22" : Return "核注清单特区加后缀"
                Case "23" : Return "核注清单手册"
                Case "24" : Return "核注清单手册加后缀"
                Case "25" : Return "核注清单账册"
                Case "26" : Return "核注清单账册加后缀"
                Case "27" : Return "核注清单保税"
                Case "28" : Return "核注清单保税加后缀"
                Case "31" : Return "退税联"
                Case Else : Return "类型" & noStr.Trim()
            End Select
        End Function

    End Class

End Namespace
