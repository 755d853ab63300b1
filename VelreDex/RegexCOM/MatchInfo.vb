' Copies a .NET regex Match into plain public fields that COM clients can read. The parameterless
' constructor leaves every field at its default. The Match constructor fills success, position,
' text and all groups, or sets a fixed failure state.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Namespace RegexCOM
    <ComVisible(True)>
    <Guid("3F2E1A55-9B4C-4FEB-AFEB-1E7C1E8F1234")>
    <ClassInterface(ClassInterfaceType.None)>
    Public Class MatchInfo

        Public Index As Integer
        Public Length As Integer
        Public Value As String

        ' VBScript 可安全访问的 Groups（index 访问）
        Public Groups As New ListCOM.ListCOM   ' Groups(0) = 整体匹配，Groups(1) = 第一个分组...

        Public Success As Boolean

        Public Sub New()
        End Sub

        Public Sub New(match As Match)
            ' A Nothing or failed match gives Success False, Index -1, Length 0, Value "" and an
            ' empty Groups list.
            If match IsNot Nothing AndAlso match.Success Then

                Success = True
                Index = match.Index
                Length = match.Length
                Value = match.Value

                ' —— 拷贝所有分组（含整体匹配）——
                For i As Integer = 0 To match.Groups.Count - 1
                    ' Every group's Value is added in order, with index 0 holding the whole match;
                    ' a group that did not participate adds an empty string.
                    Groups.Add(match.Groups(i).Value)
                Next

            Else
                Success = False
                Index = -1
                Length = 0
                Value = ""
            End If
        End Sub

    End Class
End Namespace
