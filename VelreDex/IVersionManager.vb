' Global.VelreDex places this dual COM interface in the VelreDex namespace, whatever the project's
' root namespace is. It reports the build's version and build date, checks whether the version is
' at least a given one, tests or lists named features, and gathers version details into a
' DictionaryCOM through GetInfo.
Namespace Global.VelreDex
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("1A4E3609-4610-4DD5-854E-6F3877253117")>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface IVersionManager
        ' ========== Get - 获取信息 ==========
        ''' <summary>获取当前版本号</summary>
        Function GetCurrentVersion() As String

        ''' <summary>获取编译日期</summary>
        Function GetBuildDate() As String

        ' ========== Check - 检查条件 ==========
        ''' <summary>检查当前版本是否 >= 指定版本</summary>
        Function IsAtLeast(version As String) As Boolean


        ' ========== Has - 检查能力 ==========
        ''' <summary>检查是否支持指定功能</summary>
        Function HasFeature(featureName As String) As Boolean

        ''' <summary>获取所有支持的功能列表</summary>
        Function GetFeatureList() As ListCOM.ListCOM

        ' ========== Get - 获取信息 ==========
        ''' <summary>获取版本信息字典</summary>
        Function GetInfo() As DictionaryCOM.DictionaryCOM
    End Interface
End Namespace
