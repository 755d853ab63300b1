' Reports to COM callers the running assembly's version, the last-write time of its file, and a
' fixed list of feature names, for compatibility checks. IsAtLeast pads both version strings to
' four parts through Normalize before comparing them as System.Version values. HasFeature,
' GetFeatureList and GetInfo all read the same shared _features list.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Global.VelreDex
''' <summary>
''' 版本管理 COM 类
''' ProgID: VelreDex.VersionManager
''' 用于更新时检查版本兼容性
''' </summary>
<ComVisible(True)>
<Guid("2D19D329-A4A4-44FA-B00B-BE0D75C3094A")>
<ProgId("VelreDex.VersionManager")>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class VersionManager
    Implements IVersionManager

    ''' <summary>
    ''' Fixed when the type loads; HasFeature uses List.Contains, so matching is exact and
    ''' case-sensitive.
    ''' </summary>
    Private Shared ReadOnly _features As New List(Of String) From {
        "Base", "FieldMapping", "CDPWebSocket", "TableQuery",
        "FormQuery", "SwUrlMapping", "AutoRelogin", "JsonPathV2",
        "ListCOMSort", "RangeCOM"
    }

    <ComVisible(True)>
    Public Function GetCurrentVersion() As String Implements IVersionManager.GetCurrentVersion
        Return Assembly.GetExecutingAssembly().GetName().Version.ToString()
    End Function

    <ComVisible(True)>
    Public Function GetBuildDate() As String Implements IVersionManager.GetBuildDate
        ' Location is empty when the assembly was loaded from bytes, and in that case "" is
        ' returned.
        Dim loc = Assembly.GetExecutingAssembly().Location
        If Not String.IsNullOrEmpty(loc) AndAlso File.Exists(loc) Then
            ' This is the file's local last-write time, which changes if the DLL is copied or
            ' touched.
            Return File.GetLastWriteTime(loc).ToString("yyyy-MM-dd HH:mm")
        End If
        Return ""
    End Function

    <ComVisible(True)>
    Public Function IsAtLeast(version As String) As Boolean Implements IVersionManager.IsAtLeast
        Try
            Dim current As New System.Version(Normalize(GetCurrentVersion()))
            Dim target As New System.Version(Normalize(version))
            Return current >= target
        Catch
            Return False
        End Try
    End Function

    <ComVisible(True)>
    Public Function HasFeature(featureName As String) As Boolean Implements IVersionManager.HasFeature
        Return _features.Contains(featureName)
    End Function

    <ComVisible(True)>
    Public Function GetFeatureList() As Global.VelreDex.ListCOM.ListCOM Implements IVersionManager.GetFeatureList
        Dim result As New Global.VelreDex.ListCOM.ListCOM()
        For Each f In _features
            result.Add(f)
        Next
        Return result
    End Function

    <ComVisible(True)>
    Public Function GetInfo() As Global.VelreDex.DictionaryCOM.DictionaryCOM Implements IVersionManager.GetInfo
        Dim result As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
        result.Add("Version", GetCurrentVersion(), False)
        result.Add("BuildDate", GetBuildDate(), False)
        ' Features are joined into one comma-separated string here, unlike GetFeatureList, which
        ' returns a ListCOM.
        result.Add("Features", String.Join(",", _features), False)
        Return result
    End Function

    Private Shared Function Normalize(ver As String) As String
        If String.IsNullOrEmpty(ver) Then Return "0.0.0.0"
        Dim parts = ver.Split("."c)
        ReDim Preserve parts(3)
        For i = 0 To 3
            If String.IsNullOrEmpty(parts(i)) Then
                parts(i) = "0"
            End If
        Next
        Return String.Join(".", parts)
    End Function
End Class
End Namespace
