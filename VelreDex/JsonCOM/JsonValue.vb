' Wraps a single Json.NET JValue for COM clients, exposing its raw value, a type name, typed
' conversions and equality. A separate comparer orders JTokens by the value found at a JSON path.
' Differing token types are ordered by type name, and strings use one of four comparison modes
' picked by an integer code.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace JsonCOM

    <ComVisible(True)>
    <Guid("F6A7B8C9-D0E1-2345-6789-012345FABCDE")>
    <ClassInterface(ClassInterfaceType.None)>
    <ProgId("VelreDex.JsonValue")>
    Public Class JsonValue
        Implements IJsonValue

        ''' <summary>
        ''' Setting Value changes this JValue in place, so any other holder of the same instance
        ''' sees the change.
        ''' </summary>
        Private _jvalue As Newtonsoft.Json.Linq.JValue

        ''' <summary>
        ''' COM activation through the ProgId needs this public parameterless constructor. A new
        ''' instance holds JSON null, so ValueType reports "Null".
        ''' </summary>
        Public Sub New()
            _jvalue = JValue.CreateNull()
        End Sub

        ''' <summary>
        ''' Keeps the given token by reference, without copying it, so the caller and this wrapper
        ''' share one JValue.
        ''' </summary>
        Friend Sub New(jvalue As JValue)
            _jvalue = jvalue
        End Sub

        Public Property Value As Object Implements IJsonValue.Value
            Get
                Return _jvalue.Value
            End Get
            Set(value As Object)
                ' JValue re-derives its token type from the assigned object, so ValueType follows
                ' the new value. For example, assigning True turns "Null" into "Boolean".
                _jvalue.Value = value
            End Set
        End Property

        Public ReadOnly Property ValueType As String Implements IJsonValue.ValueType
            Get
                ' Token types without a case here, such as Guid, Uri, TimeSpan or Bytes, report
                ' "Unknown".
                Select Case _jvalue.Type
                    Case JTokenType.String
                        Return "String"
                    Case JTokenType.Integer
                        Return "Integer"
                    Case JTokenType.Float
                        Return "Float"
                    Case JTokenType.Boolean
                        Return "Boolean"
                    Case JTokenType.Date
                        Return "Date"
                    Case JTokenType.Null
                        Return "Null"
                    Case JTokenType.Undefined
                        Return "Undefined"
                    Case Else
                        Return "Unknown"
                End Select
            End Get
        End Property

        Public Overrides Function ToString() As String Implements IJsonValue.ToString
            Return _jvalue.ToString()
        End Function

        ''' <summary>
        ''' The conversion is done by ToObject, so a value it cannot turn into the target type makes
        ''' the call throw.
        ''' </summary>
        Public Function ToInteger() As Integer Implements IJsonValue.ToInteger
            Return _jvalue.ToObject(Of Integer)()
        End Function

        Public Function ToLong() As Long Implements IJsonValue.ToLong
            Return _jvalue.ToObject(Of Long)()
        End Function

        Public Function ToDouble() As Double Implements IJsonValue.ToDouble
            Return _jvalue.ToObject(Of Double)()
        End Function

        Public Function ToBoolean() As Boolean Implements IJsonValue.ToBoolean
            Return _jvalue.ToObject(Of Boolean)()
        End Function

        Public Function ToDate() As Date Implements IJsonValue.ToDate
            Return _jvalue.ToObject(Of Date)()
        End Function

        ''' <summary>
        ''' Only a JsonValue is unwrapped. Any other object is put into a fresh JValue, so comparing
        ''' a wrapped integer 5 with the number 5 goes through DeepEquals on two integer tokens.
        ''' </summary>
        Public Overloads Function Equals(other As Object) As Boolean Implements IJsonValue.Equals
            If other Is Nothing Then Return False
            Dim compareToken As JValue = Nothing
            If TypeOf other Is JsonValue Then
                compareToken = CType(other, JsonValue)._jvalue
            Else
                compareToken = New JValue(other)
            End If
            Return JToken.DeepEquals(_jvalue, compareToken)
        End Function

    End Class

    ''' <summary>
    ''' Orders tokens by the value each one holds at a shared path, not by the tokens themselves.
    ''' </summary>
    Friend Class JsonPathComparer
        Implements IComparer(Of JToken)

        Private ReadOnly _path As String
        ''' <summary>
        ''' The integer code selects the string mode: 0 is ordinal, 1 is ordinal ignoring case, 2 is
        ''' current culture, 3 is current culture ignoring case. Any other code falls back to
        ''' ordinal.
        ''' </summary>
        Private ReadOnly _comparison As Integer

        Public Sub New(path As String, stringComparison As Integer)
            ' An empty or null path becomes "$", the root, so the tokens themselves are compared.
            _path = If(String.IsNullOrEmpty(path), "$", path)
            _comparison = stringComparison
        End Sub

        Public Function Compare(x As JToken, y As JToken) As Integer Implements IComparer(Of JToken).Compare
            ' SelectToken returns Nothing when the path matches nothing and throws when it matches
            ' more than one token.
            Dim a As JToken = x.SelectToken(_path)
            Dim b As JToken = y.SelectToken(_path)
            ' A token lacking the path sorts before one that has it, and two such tokens compare
            ' equal.
            If a Is Nothing AndAlso b Is Nothing Then Return 0
            If a Is Nothing Then Return -1
            If b Is Nothing Then Return 1
            Return CompareTokens(a, b, _comparison)
        End Function

        Private Function CompareTokens(x As JToken, y As JToken, comparisonType As Integer) As Integer
            ' Tokens of different types are ordered by the name of their type, ignoring case. An
            ' Integer therefore sorts before a String, because "Integer" comes before "String".
            If x.Type <> y.Type Then
                Return String.Compare(x.Type.ToString(), y.Type.ToString(), StringComparison.OrdinalIgnoreCase)
            End If

            Select Case x.Type
                Case JTokenType.String
                    Dim xs As String = x.ToString()
                    Dim ys As String = y.ToString()
                    Select Case comparisonType
                        Case 0 : Return String.CompareOrdinal(xs, ys)
                        Case 1 : Return String.Compare(xs, ys, StringComparison.OrdinalIgnoreCase)
                        Case 2 : Return String.Compare(xs, ys, StringComparison.CurrentCulture)
                        Case 3 : Return String.Compare(xs, ys, StringComparison.CurrentCultureIgnoreCase)
                        Case Else : Return String.CompareOrdinal(xs, ys)
                    End Select
                Case JTokenType.Integer, JTokenType.Float
                    ' Both numbers go through Double, so integers beyond 2^53 can lose precision
                    ' and compare equal.
                    Dim xd As Double = x.ToObject(Of Double)()
                    Dim yd As Double = y.ToObject(Of Double)()
                    Return xd.CompareTo(yd)
                Case JTokenType.Boolean
                    Dim xb As Boolean = x.ToObject(Of Boolean)()
                    Dim yb As Boolean = y.ToObject(Of Boolean)()
                    Return xb.CompareTo(yb)
                Case JTokenType.Date
                    Dim xdt As Date = x.ToObject(Of Date)()
                    Dim ydt As Date = y.ToObject(Of Date)()
                    Return xdt.CompareTo(ydt)
                Case JTokenType.Null, JTokenType.Undefined
                    Return 0
                Case Else
                    ' Objects, arrays and other types are compared by their JSON text, ignoring
                    ' case.
                    Return String.Compare(x.ToString(), y.ToString(), StringComparison.OrdinalIgnoreCase)
            End Select
        End Function

    End Class

End Namespace
