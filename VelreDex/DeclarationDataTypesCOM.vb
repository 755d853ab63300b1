' Declaration data types keep each field of an API record in a string-keyed DictionaryCOM and
' expose it through generic GetValue and SetValue access. ImportRawData replaces the dictionary
' contents and then calls the overridable MapToStrongType hook, so a subclass that fills typed
' properties there must receive its data through ImportRawData. DeclarationGoods adds item
' properties and parses two of its raw JSON text properties into COM lists and dictionaries on
' demand.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq

' 报关数据类型库  |  Declaration Data Types Library
' 基于 API 文档 9.2 数据信息查询 返回示例定义

#Region "报关基础类型扩展基类"


''' <summary>
''' The base class is hidden from COM, while RawData, GetValue and SetValue are individually marked
''' ComVisible(True).
''' </summary>
<ComVisible(False)>
Public MustInherit Class DeclarationSectionBase

    Public Sub New()
        ' Each instance starts with an empty dictionary, but RawData has a public setter and may
        ' later be Nothing, which the methods below guard against.
        Me.RawData = New VelreDex.DictionaryCOM.DictionaryCOM()
    End Sub


    <ComVisible(True)>
    Public Property RawData As VelreDex.DictionaryCOM.DictionaryCOM

    ''' <summary>
    ''' 根据字段名获取值（核心方法）
    ''' </summary>
    <ComVisible(True)>
    Public Function GetValue(fieldName As String) As String
        If RawData Is Nothing Then Return ""
        ' Missing keys and null values both come back as an empty string rather than Nothing.
        If RawData.Exists(fieldName) Then
            Dim val = RawData(fieldName)
            If val IsNot Nothing Then
                Return val.ToString()
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' 根据字段名设置值（核心方法，用于构建API请求）
    ''' </summary>
    <ComVisible(True)>
    Public Function SetValue(fieldName As String, value As String) As Boolean
        Try
            If RawData Is Nothing Then RawData = New VelreDex.DictionaryCOM.DictionaryCOM()
            ' Existing keys are overwritten and new ones added, and any exception from the
            ' dictionary becomes a False result.
            If RawData.Exists(fieldName) Then
                RawData.SetValue(fieldName, value)
            Else
                RawData.Add(fieldName, value, False)
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 批量导入原始数据
    ''' </summary>
    Friend Sub ImportRawData(data As Dictionary(Of String, Object))
        If RawData Is Nothing Then RawData = New VelreDex.DictionaryCOM.DictionaryCOM()
        ' Clearing first makes the dictionary mirror only the incoming record, dropping fields set
        ' earlier through SetValue.
        RawData.Clear()
        For Each kvp As KeyValuePair(Of String, Object) In data
            RawData.Add(kvp.Key, kvp.Value, False)
        Next

        ' 子类重写此方法，将 RawData 映射到强类型属性
        MapToStrongType()
    End Sub

    ''' <summary>
    ''' 将 RawData 映射到强类型属性（由子类重写）
    ''' </summary>
    Protected Overridable Sub MapToStrongType()
        '  base 空实现
    End Sub

End Class

#End Region

#Region "货物子项"

''' <summary>
''' 报关货物项（对应 API 文档 9.2.1 CList）
''' </summary>
<ComVisible(True)>
<Guid("59275E18-FA65-4E47-AC58-1CC526DA65AA")>
<ClassInterface(ClassInterfaceType.AutoDual)>
<ProgId("VelreDex.DeclarationGoods")>
Public Class DeclarationGoods
    Inherits DeclarationSectionBase

    ' 强类型属性暴露
    Public Property GNo As String
    Public Property CodeTs As String
    Public Property GName As String
    Public Property GModel As String
    Public Property GQty As String
    Public Property GUnitName As String
    Public Property DeclPrice As String
    Public Property DeclTotal As String
    Public Property TradeCurrName As String
    Public Property OriginCountryName As String
    Public Property DestinationCountryName As String
    Public Property DutyModeName As String
    ''' <summary>
    ''' The Raw properties hold unparsed JSON text that the methods below turn into collections when
    ''' called.
    ''' </summary>
    Public Property ProductQualificationRaw As String
    Public Property DangerInfoRaw As String
    Public Property TaxDetailsRaw As String

    ''' <summary>
    ''' 解析商品资质列表
    ''' </summary>
    <ComVisible(True)>
    Public Function GetProductQualifications() As VelreDex.ListCOM.ListCOM
        Dim result As New VelreDex.ListCOM.ListCOM()
        ' Empty text returns an empty list, as does text that fails to parse, because the
        ' exception is swallowed.
        If String.IsNullOrEmpty(Me.ProductQualificationRaw) Then Return result

        Try
            Dim jsonArr = JArray.Parse(Me.ProductQualificationRaw)
            For Each item In jsonArr
                ' Only object elements become dictionaries, each property value stored as its JSON
                ' text; other elements are skipped.
                If TypeOf item Is JObject Then
                    Dim dict As New VelreDex.DictionaryCOM.DictionaryCOM()
                    For Each prop In DirectCast(item, JObject).Properties()
                        dict.Add(prop.Name, prop.Value.ToString(), False)
                    Next
                    result.Add(dict)
                End If
            Next
        Catch
        End Try

        Return result
    End Function

    ''' <summary>
    ''' 解析涉及危险货物的详细信息
    ''' </summary>
    <ComVisible(True)>
    Public Function GetDangerInfo() As VelreDex.DictionaryCOM.DictionaryCOM
        Dim result As New VelreDex.DictionaryCOM.DictionaryCOM()
        ' Missing or unparseable text yields an empty dictionary; nested values stay as JSON text.
        If String.IsNullOrEmpty(Me.DangerInfoRaw) Then Return result

        Try
            Dim json = JObject.Parse(Me.DangerInfoRaw)
            For Each prop In json.Properties()
                result.Add(prop.Name, prop.Value.ToString(), False)
            Next
        Catch
        End Try

        Return result
    End Function

End Class

#End Region
