' Declares the dual COM interface for a regular-expression helper meant for VBScript callers, plus
' a separate IDispatch-only event interface. Most operations take the input followed by an
' optional pattern and useKeywords flag. Compile instead takes the pattern and every option flag
' at once and returns IRegexCOM, so calls can be chained, and the read-only properties expose the
' flags Compile accepted. Results come back as Boolean, String, Object arrays, MatchInfo records
' or ListCOM lists depending on the method.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions


Namespace RegexCOM

''' <summary>
''' Dual vtable slots follow declaration order, so members should be added only at the end and the
''' GUID kept. Otherwise compiled clients would call the wrong slot.
''' </summary>
<ComVisible(True)>
<Guid("C7D8E9F0-A213-4C4D-5E6F-708192031426")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IRegexCOM
    ' 只读属性（VBScript 可直接读取，无需调用）
    ReadOnly Property Pattern As String


    ' 方法
    Function IsMatch(ByVal input As String, Optional ByVal pattern As String = "", Optional ByVal useKeywords As Boolean = False) As Boolean
    Function Replace(ByVal input As String, ByVal replacement As String, Optional ByVal pattern As String = "", Optional ByVal useKeywords As Boolean = False) As String
    Function Match(ByVal input As String, Optional ByVal pattern As String = "", Optional ByVal useKeywords As Boolean = False) As String
    ''' <summary>
    ''' Returns an Object array, whereas Split, Groups, Values and GroupsAll return ListCOM.
    ''' </summary>
    Function Matches(ByVal input As String, Optional ByVal pattern As String = "", Optional ByVal useKeywords As Boolean = False) As Object()
    ''' <summary>
    ''' maxSplits, defaulting to -1, comes before pattern here, so positional callers must pass it
    ''' first.
    ''' </summary>
    Function Split(ByVal input As String, Optional ByVal maxSplits As Integer = -1, Optional ByVal pattern As String = "", Optional ByVal useKeywords As Boolean = False) As ListCOM.ListCOM
    Function Version() As String

    ' Compile（默认 IgnoreCase + Multiline + Global）
    Function Compile(ByVal pattern As String, Optional ByVal ignoreCase As Boolean = True, Optional ByVal multiline As Boolean = True, Optional ByVal globalMatch As Boolean = True, Optional ByVal ignorePatternWhitespace As Boolean = False, Optional ByVal singleline As Boolean = False, Optional ByVal rightToLeft As Boolean = False, Optional ByVal useKeywords As Boolean = False) As IRegexCOM

    ' 状态属性（只读，Compile 后可读取当前设置）
    ReadOnly Property IgnoreCase As Boolean
    ''' <summary>
    ''' IgnoreCase through RightToLeft mirror Compile's six option parameters in the same order.
    ''' useKeywords has no matching property.
    ''' </summary>
    ReadOnly Property Multiline As Boolean
    ''' <summary>
    ''' Global is a reserved word in Visual Basic, so the name is bracketed, and COM clients still
    ''' see it as Global.
    ''' </summary>
    ReadOnly Property [Global] As Boolean
    ReadOnly Property IgnorePatternWhitespace As Boolean
    ReadOnly Property Singleline As Boolean
    ReadOnly Property RightToLeft As Boolean

    ' 新增方法
    Function MatchDetail(ByVal input As String) As MatchInfo
    Function MatchDetails(ByVal input As String) As MatchInfo()
    ''' <summary>
    ''' count is required and sits between replacement and the optional pattern.
    ''' </summary>
    Function ReplaceCount(ByVal input As String, ByVal replacement As String, ByVal count As Integer, Optional ByVal pattern As String = "", Optional ByVal useKeywords As Boolean = False) As String
    Function GroupNames() As ListCOM.ListCOM
    ''' <summary>
    ''' Unlike Groups and GroupsAll, Group takes a pattern override but no useKeywords flag.
    ''' </summary>
    Function Group(ByVal input As String, ByVal groupName As String, Optional ByVal pattern As String = "") As String
    Function Groups(ByVal input As String, Optional ByVal pattern As String = "", Optional ByVal useKeywords As Boolean = False) As ListCOM.ListCOM
    Function Values(ByVal input As String, Optional ByVal pattern As String = "", Optional ByVal useKeywords As Boolean = False) As ListCOM.ListCOM
    Function GroupsAll(ByVal input As String, ByVal groupName As String, Optional ByVal pattern As String = "", Optional ByVal useKeywords As Boolean = False) As ListCOM.ListCOM
    Function MatchCount(ByVal input As String, Optional ByVal pattern As String = "", Optional ByVal useKeywords As Boolean = False) As Integer
    Function IsMatchAt(ByVal input As String, ByVal startIndex As Integer, Optional ByVal pattern As String = "", Optional ByVal useKeywords As Boolean = False) As Boolean
    Function Escape(ByVal str As String) As String
    Function UnEscape(ByVal str As String) As String
    Function IsValidPattern(ByVal pattern As String) As Boolean

    ''' <summary>
    ''' corePattern and lookPattern are required, with no instance-pattern fallback. lookfront,
    ''' negate and returnLook all default to False.
    ''' </summary>
    Function Lookaround(ByVal input As String, ByVal corePattern As String, ByVal lookPattern As String, Optional ByVal lookfront As Boolean = False, Optional ByVal negate As Boolean = False, Optional ByVal returnLook As Boolean = False) As ListCOM.ListCOM
    '--------------------------------------------以下是VBScript辅助函数和VBScript新增函数-------------------------------------

    Function GetPatt(ByVal pattern As String, Optional ByVal applyToInstance As Boolean = True) As String
    ''' <summary>
    ''' The separator defaults to "|^|" and extractMode to 2. firstIndexOffset exists only here,
    ''' while ExtractBatch instead accepts Object data and adds returnMode, which defaults to 1.
    ''' </summary>
    Function ExtractMatches(ByVal input As String, ByVal pattern As String, Optional ByVal ignoreCase As Boolean = True, Optional ByVal separator As String = "|^|", Optional ByVal extractMode As Integer = 2, Optional ByVal useKeywords As Boolean = False, Optional ByVal strReplace As String = "", Optional ByVal strTarget As String = "", Optional ByVal returnOriginalIfEmpty As Boolean = False, Optional ByVal firstIndexOffset As Integer = 0) As String
    Function ExtractBatch(ByVal data As Object, ByVal pattern As String, Optional ByVal ignoreCase As Boolean = True, Optional ByVal separator As String = "|^|", Optional ByVal extractMode As Integer = 2, Optional ByVal returnMode As Integer = 1, Optional ByVal useKeywords As Boolean = False, Optional ByVal strReplace As String = "", Optional ByVal strTarget As String = "", Optional ByVal returnOriginalIfEmpty As Boolean = False) As Object()
    Function RegexOp(ByVal text As Object, ByVal pattern As String, Optional ByVal op_ As String = "match", Optional ByVal replacement As String = "", Optional ByVal group_ As String = "", Optional ByVal options_ As String = "i", Optional ByVal count_ As Integer = 0) As Object

End Interface


''' <summary>
''' Exposed only through IDispatch, with explicit DispIds 1 and 2, so sinks bind to these fixed
''' identifiers rather than to declaration order. Any added handler needs its own new DispId.
''' </summary>
<ComVisible(True)>
<Guid("ECBA94F9-FCD7-45C6-820B-C78B40C7267E")>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface IRegexEvents
    <DispId(1)> Sub PatternCompiled(ByVal pattern As String)
    <DispId(2)> Sub MatchFound(ByVal index As Integer, ByVal value As String)
End Interface

End Namespace
