' Provides COM clients with read-only strings for keyboard keys and helpers that join them into
' one chord string. Named keys come back as braced tokens such as {ENTER} or {ARROWUP`}`, while
' CONTROL, SHIFT, ALT and META/COMMAND come back as the single prefix characters ^, +, % and #.
' CHORD sorts each argument by comparing it with those prefix properties and appends the one
' non-modifier key last. The three single-modifier helpers join a prefix to a braced character, so
' changing any returned string changes every chord built from it. AutoDual exposes all public
' members on a dual interface, for early- or late-bound calls.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace CDPWebSocket

    ''' <summary>
    ''' 键盘按键常量类，把各种按键转换为WebSocket可用的key格式
    ''' COM友好，所有常量可直接使用
    ''' </summary>
    <ComVisible(True)>
    <Guid("9E31850C-DA18-482C-B76B-0BFC6907430F")>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    <ProgId("VelreDex.KeysCOM")>
    Public Class KeysCOM
        ''' <summary>ENTER按键</summary>
        Public ReadOnly Property ENTER As String
            Get
                ' Named-key properties return the key name wrapped in braces. CHORD recognises
                ' this shape by its leading { and trailing } and passes such tokens through
                ' unchanged, so a new key added here should keep the same shape.
                Return "{ENTER}"
            End Get
        End Property

        ''' <summary>TAB按键</summary>
        Public ReadOnly Property TAB As String
            Get
                Return "{TAB}"
            End Get
        End Property

        ''' <summary>BACKSPACE退格键</summary>
        Public ReadOnly Property BACKSPACE As String
            Get
                Return "{BACKSPACE}"
            End Get
        End Property

        ''' <summary>DELETE删除键</summary>
        Public ReadOnly Property DELETE As String
            Get
                Return "{DELETE}"
            End Get
        End Property

        ''' <summary>空格键</summary>
        Public ReadOnly Property SPACE As String
            Get
                Return "{SPACE}"
            End Get
        End Property

        ''' <summary>ESCAPE退出键</summary>
        Public ReadOnly Property ESCAPE As String
            Get
                Return "{ESCAPE}"
            End Get
        End Property

        ''' <summary>上方向键</summary>
        Public ReadOnly Property UP As String
            Get
                ' The four arrow properties are named UP, DOWN, LEFT and RIGHT but return
                ' ARROW-prefixed tokens. Callers use the short name while the emitted string
                ' carries the longer one.
                Return "{ARROWUP}"
            End Get
        End Property

        ''' <summary>下方向键</summary>
        Public ReadOnly Property DOWN As String
            Get
                Return "{ARROWDOWN}"
            End Get
        End Property

        ''' <summary>左方向键</summary>
        Public ReadOnly Property LEFT As String
            Get
                Return "{ARROWLEFT}"
            End Get
        End Property

        ''' <summary>右方向键</summary>
        Public ReadOnly Property RIGHT As String
            Get
                Return "{ARROWRIGHT}"
            End Get
        End Property

        ''' <summary>HOME键</summary>
        Public ReadOnly Property HOME As String
            Get
                Return "{HOME}"
            End Get
        End Property

        ''' <summary>END键</summary>
        Public ReadOnly Property [END] As String
            Get
                ' END is a reserved word in Visual Basic, hence the bracketed property name; the
                ' returned token itself is plain.
                Return "{END}"
            End Get
        End Property

        ''' <summary>PAGEUP向上翻页键</summary>
        Public ReadOnly Property PAGE_UP As String
            Get
                Return "{PAGEUP}"
            End Get
        End Property

        ''' <summary>PAGEDOWN向下翻页键</summary>
        Public ReadOnly Property PAGE_DOWN As String
            Get
                Return "{PAGEDOWN}"
            End Get
        End Property

        ''' <summary>INSERT插入键</summary>
        Public ReadOnly Property INSERT As String
            Get
                Return "{INSERT}"
            End Get
        End Property

        ''' <summary>F1键</summary>
        Public ReadOnly Property F1 As String
            Get
                Return "{F1}"
            End Get
        End Property

        ''' <summary>F2键</summary>
        Public ReadOnly Property F2 As String
            Get
                Return "{F2}"
            End Get
        End Property

        ''' <summary>F3键</summary>
        Public ReadOnly Property F3 As String
            Get
                Return "{F3}"
            End Get
        End Property

        ''' <summary>F4键</summary>
        Public ReadOnly Property F4 As String
            Get
                Return "{F4}"
            End Get
        End Property

        ''' <summary>F5键</summary>
        Public ReadOnly Property F5 As String
            Get
                Return "{F5}"
            End Get
        End Property

        ''' <summary>F6键</summary>
        Public ReadOnly Property F6 As String
            Get
                Return "{F6}"
            End Get
        End Property

        ''' <summary>F7键</summary>
        Public ReadOnly Property F7 As String
            Get
                Return "{F7}"
            End Get
        End Property

        ''' <summary>F8键</summary>
        Public ReadOnly Property F8 As String
            Get
                Return "{F8}"
            End Get
        End Property

        ''' <summary>F9键</summary>
        Public ReadOnly Property F9 As String
            Get
                Return "{F9}"
            End Get
        End Property

        ''' <summary>F10键</summary>
        Public ReadOnly Property F10 As String
            Get
                Return "{F10}"
            End Get
        End Property

        ''' <summary>F11键</summary>
        Public ReadOnly Property F11 As String
            Get
                Return "{F11}"
            End Get
        End Property

        ''' <summary>F12键</summary>
        Public ReadOnly Property F12 As String
            Get
                Return "{F12}"
            End Get
        End Property

        ''' <summary>CONTROL键（其他键前加上，如CONTROL+SHIFT+C）</summary>
        Public ReadOnly Property CONTROL As String
            Get
                ' Modifier properties return a single prefix character rather than a braced token.
                ' CHORD identifies modifiers by comparing each argument to these exact values, so
                ' editing one of them changes how CHORD classifies input.
                Return "^"
            End Get
        End Property

        ''' <summary>SHIFT键（其他键前加上，如CONTROL+SHIFT+C）</summary>
        Public ReadOnly Property SHIFT As String
            Get
                Return "+"
            End Get
        End Property

        ''' <summary>ALT键（其他键前加上，如ALT+TAB）</summary>
        Public ReadOnly Property [ALT] As String
            Get
                Return "%"
            End Get
        End Property

        ''' <summary>META键（macOS上为Command键，加在其他键前，如COMMAND+SHIFT+R）</summary>
        Public ReadOnly Property [META] As String
            Get
                ' META and COMMAND return the same character, so either name produces an identical
                ' chord and CHORD treats both as modifiers.
                Return "#"
            End Get
        End Property

        ''' <summary>META键的别名（macOS上为Command键，加在其他键前，如COMMAND+SHIFT+R）</summary>
        Public ReadOnly Property [COMMAND] As String
            Get
                Return "#"
            End Get
        End Property

        ''' <summary>
        ''' 组装组合键
        ''' </summary>
        ''' <param name="keys">传入的组合键，如KeysCOM.CHORD(KeysCOM.CONTROL, KeysCOM.SHIFT, "C")</param>
        ''' <returns>组合键字符串，如"^+{C}"</returns>
        Public Function CHORD(ParamArray keys As String()) As String
            ' A Nothing or empty argument array yields an empty string rather than an exception.
            If keys Is Nothing OrElse keys.Length = 0 Then Return ""

            Dim result As New StringBuilder()
            ' Holds the single non-modifier key. If several non-modifier arguments are passed,
            ' each overwrites the previous one and only the last survives. If none are passed it
            ' stays empty and the result is just the modifier prefixes, e.g. CHORD("^", "+") gives
            ' "^+".
            Dim actualKey As String = ""

            For i As Integer = 0 To keys.Length - 1
                Dim k As String = keys(i)
                ' Null or empty entries are skipped, so optional arguments passed as empty strings
                ' do not disturb the result.
                If String.IsNullOrEmpty(k) Then Continue For

                ' 按顺序添加修饰键（CONTROL、SHIFT、ALT、META、COMMAND）
                If Not (k <> CONTROL AndAlso k <> SHIFT AndAlso k <> ALT AndAlso k <> META) OrElse k = COMMAND Then
                    ' Modifiers are appended in the order the caller passes them, not sorted:
                    ' CHORD("+", "^", "C") gives "+^{C}".
                    result.Append(k)
                Else
                    ' 非修饰键，作为实际按键
                    If k.StartsWith("{") AndAlso k.EndsWith("}") Then
                        ' 已经是{KEY}格式，直接使用
                        actualKey = k
                    Else
                        ' 普通字符，统一转为{KEY}格式
                        actualKey = "{" & k & "}"
                    End If
                End If
            Next

            ' 把实际按键加在最后
            result.Append(actualKey)
            ' Worked example: CHORD("^", "+", "C") appends "^" then "+", sets actualKey to "{C}",
            ' and returns "^+{C}". CHORD("%", "{TAB}") keeps the braces already present and
            ' returns "%{TAB}".
            Return result.ToString()
        End Function

        ''' <summary>
        ''' 组装CONTROL+字符组合键
        ''' </summary>
        ''' <param name="key">字符键，如"A"</param>
        ''' <returns>组合键字符串，如"^{A}"</returns>
        Public Function CONTROL_CHAR([key] As String) As String
            ' Unlike CHORD, this wraps the argument in braces without checking, so pass a bare
            ' character: "A" gives "^{A}", while an already braced token such as "{ENTER}" would
            ' come out double-braced.
            Return CONTROL & "{" & [key] & "}"
        End Function

        ''' <summary>
        ''' 组装ALT+字符组合键
        ''' </summary>
        ''' <param name="key">字符键，如"A"</param>
        ''' <returns>组合键字符串，如"%{A}"</returns>
        Public Function [ALT_CHAR]([key] As String) As String
            ' Same shape as CONTROL_CHAR with the ALT prefix: "x" gives "%{x}".
            Return [ALT] & "{" & [key] & "}"
        End Function

        ''' <summary>
        ''' 组装SHIFT+字符组合键
        ''' </summary>
        ''' <param name="key">字符键，如"A"</param>
        ''' <returns>组合键字符串，如"+{A}"</returns>
        Public Function SHIFT_CHAR([key] As String) As String
            ' SHIFT prefix plus braced key: "a" gives "+{a}", with the letter's case passed
            ' through as given.
            Return SHIFT & "{" & [key] & "}"
        End Function
    End Class

End Namespace
