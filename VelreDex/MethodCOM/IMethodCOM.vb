' Declares the dual COM contract for a set of standalone helpers: rendering data as text, pattern
' and text matching, string and list extraction, expression evaluation, process queries, and color
' and font pickers. No member returns this interface, so calls do not chain. ExtractList is the
' only member that takes and returns ListCOM, and it shares ExtractString's marker, charCount and
' mode defaults.
Imports System.Runtime.InteropServices

Namespace MethodCOM
<ComVisible(True)>
<Guid("88484F4E-583C-4EB4-B20D-A31AF049407B")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IMethodCOM

    ''' <summary>
    ''' PrintVba and PrintNet share their separator defaults, but only PrintVba takes lineSep, which
    ''' defaults to vbCr.
    ''' </summary>
    Function PrintVba(data As Object, Optional data2 As Object = Nothing, Optional data3 As Object = Nothing, Optional innerSep As String = vbTab, Optional secondarySep As String = "|", Optional lineSep As String = vbCr, Optional arraySep As String = " □ ", Optional horizontal As Boolean = False) As String
    Function PrintNet(data As Object, Optional data2 As Object = Nothing, Optional data3 As Object = Nothing, Optional innerSep As String = vbTab, Optional secondarySep As String = "|", Optional arraySep As String = " □ ", Optional horizontal As Boolean = False) As String
    Function IsInputSafe(data As Object) As Boolean
    Function Match(data As Object, pattern As Object, mode As Integer) As Object
    Function Version() As String
    Function GetProcesses(Optional nameFilter As String = "", Optional pathFilter As String = "") As Object(,)
    Function ProcessExists(processName As String, Optional cacheSeconds As Double = 5.0) As Boolean
    ''' <summary>
    ''' Every mode parameter of MatchTexts is an Object defaulting to Nothing, so a VBA caller may
    ''' omit any of them or pass a Variant of any type.
    ''' </summary>
    Function MatchTexts(texts As Object, conditions As Object, Optional matchMode As Object = Nothing, Optional logicMode As Object = Nothing, Optional caseMode As Object = Nothing, Optional returnMode As Object = Nothing, Optional engineMode As Object = Nothing, Optional delimiter As String = ",", Optional invert As Boolean = False) As Object
    ''' <summary>
    ''' charCount and mode are Strings defaulting to "1" rather than numeric parameters.
    ''' </summary>
    Function ExtractString(input As String, Optional marker As String = "|^|", Optional charCount As String = "1", Optional mode As String = "1", Optional returnOriginalIfEmpty As Boolean = False) As String
    Function ExtractList(input As Global.VelreDex.ListCOM.ListCOM, Optional marker As String = "|^|", Optional charCount As String = "1", Optional mode As String = "1", Optional returnOriginalIfEmpty As Boolean = False) As Global.VelreDex.ListCOM.ListCOM
    Function MyEvaluate(expression As String, Optional param1 As String = "", Optional param2 As String = "") As String
    Function ShowColorPicker(Optional defaultColor As Object = -1, Optional returnFormat As Short = 1) As Object
    Function ShowFontPicker(Optional defaultFont As String = "", Optional defaultSize As Single = 0.0F, Optional defaultColor As Object = -1, Optional showColor As Boolean = True) As Object

End Interface
End Namespace
