' Defines the dual COM contract for a single JSON value: a read-write Value, a read-only ValueType
' given as a String, and conversions to String, Integer, Long, Double, Boolean and DateTime, plus
' an Equals taking any object.
Imports System
Imports System.Runtime.InteropServices

Namespace JsonCOM
''' <summary>
''' JSON 值接口 (COM 可见)
''' </summary>
<ComVisible(True)>
<Guid("C3D4E5F6-A7B8-9012-3456-789012CDEFAB")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IJsonValue
    ' 属性
    Property Value As Object
    ReadOnly Property ValueType As String

    ' 方法
    Function ToString() As String
    Function ToInteger() As Integer
    Function ToLong() As Long
    Function ToDouble() As Double
    Function ToBoolean() As Boolean
    Function ToDate() As DateTime
    Function Equals(ByVal other As [Object]) As Boolean
End Interface
End Namespace
