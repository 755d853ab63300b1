' Declares the COM-visible dual mapping contract between Chinese names and field ids for each data
' section. Import or export is chosen by an isImport flag that defaults to True. Typed members
' take a FieldMapping.DataSection, while Convert, ConvertJson and FieldOp accept section as
' Object. ResolveSection and ResolveDirection map Object values to DataSection and
' BusinessCategory. A parallel Trn family mirrors the lookups without any isImport flag.
Imports System.Runtime.InteropServices

''' <summary>
''' 主映射的mapping方法
''' </summary>
<ComVisible(True)>
<Guid("3B47A1B1-A7F1-49D3-928A-A450B26718C0")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IFieldMapping
    ''' <summary>
    ''' GetChineseName, GetAllChineseNames and GetFieldCount take only the section, with no isImport
    ''' flag.
    ''' </summary>
    Function GetFieldId(fieldName As String, section As FieldMapping.DataSection, Optional isImport As Boolean = True) As String
    Function GetChineseName(fieldId As String, section As FieldMapping.DataSection) As String
    Function GetAllChineseNames(section As FieldMapping.DataSection) As ListCOM.ListCOM
    Function GetAllFieldIds(section As FieldMapping.DataSection, Optional isImport As Boolean = True) As ListCOM.ListCOM
    Function GetFieldMap(section As FieldMapping.DataSection, Optional isImport As Boolean = True) As DictionaryCOM.DictionaryCOM
    Function GetFieldMapReverse(section As FieldMapping.DataSection, Optional isImport As Boolean = True) As DictionaryCOM.DictionaryCOM
    Function IsValidFieldId(fieldId As String, section As FieldMapping.DataSection, Optional isImport As Boolean = True) As Boolean
    Function GetFieldCount(section As FieldMapping.DataSection) As Integer
    ''' <summary>
    ''' section and direction default to the strings "表头" and "进口" even though typed Object;
    ''' notFoundMode defaults to 0 and returnOriginalIfNotFound to False.
    ''' </summary>
    Function Convert(Optional args As Object = Nothing, Optional section As Object = "表头", Optional direction As Object = "进口", Optional notFoundMode As Integer = 0, Optional returnOriginalIfNotFound As Boolean = False) As Object
    ''' <summary>
    ''' Shares those defaults, adds nameToId, default True, and returns a String.
    ''' </summary>
    Function ConvertJson(json As String, Optional section As Object = "表头", Optional direction As Object = "进口", Optional nameToId As Boolean = True, Optional notFoundMode As Integer = 0) As String
    Function AddAlias(section As FieldMapping.DataSection, fieldName As String, aliasName As String) As Boolean
    Function ResolveSection(section As Object) As FieldMapping.DataSection
    Function ResolveDirection(direction As Object) As FieldMapping.BusinessCategory
    Function GetSections() As ListCOM.ListCOM
    Function GetDirections() As ListCOM.ListCOM
    Function GetAliasMap(section As FieldMapping.DataSection) As DictionaryCOM.DictionaryCOM
    Function GetFieldMapWithAlias(section As FieldMapping.DataSection, Optional isImport As Boolean = True) As DictionaryCOM.DictionaryCOM
    Function GetParamType(section As FieldMapping.DataSection, fieldName As String) As Object
    Function GetParamTypeMap(section As FieldMapping.DataSection) As DictionaryCOM.DictionaryCOM
    Function GetTrnFieldMap(section As FieldMapping.DataSection) As DictionaryCOM.DictionaryCOM
    Function GetTrnFieldMapReverse(section As FieldMapping.DataSection) As DictionaryCOM.DictionaryCOM
    Function GetTrnFieldId(fieldName As String, section As FieldMapping.DataSection) As String
    Function GetTrnChineseName(fieldId As String, section As FieldMapping.DataSection) As String
    Function GetAllTrnChineseNames(section As FieldMapping.DataSection) As ListCOM.ListCOM
    Function GetAllTrnFieldIds(section As FieldMapping.DataSection) As ListCOM.ListCOM
    Function GetTrnFieldCount(section As FieldMapping.DataSection) As Integer
    Function IsValidTrnFieldId(fieldId As String, section As FieldMapping.DataSection) As Boolean
    ''' <summary>
    ''' Takes section as Object and an op_ String, with query empty, isImport True and includeAlias
    ''' False by default.
    ''' </summary>
    Function FieldOp(section As Object, op_ As String, Optional query As String = "", Optional isImport As Boolean = True, Optional includeAlias As Boolean = False) As Object
End Interface
