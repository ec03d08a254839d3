' Stand-in for the NetServ.Net.Json library, which no package registry here serves: only the members
' that FluXX calls. The framework's JavaScriptSerializer reads and writes the JSON text.
Imports System.Globalization
Imports System.IO
Imports System.Web.Script.Serialization

''' <summary>A JSON scalar (string, number, boolean or null); ToString gives its plain text.</summary>
Public Class JsonString
    Public ReadOnly Value As Object
    Public Sub New(value As Object)
        Me.Value = value
    End Sub
    Public Overrides Function ToString() As String
        Return Convert.ToString(Value, CultureInfo.InvariantCulture)
    End Function
End Class

Public Class JsonArray
    Inherits List(Of Object)
End Class

Public Class JsonObject
    Inherits Dictionary(Of String, Object)

    Public Sub Write(writer As JsonWriter)
        writer.text.Append(New JavaScriptSerializer().Serialize(Plain(Me)))
    End Sub

    Private Shared Function Plain(value As Object) As Object
        If TypeOf value Is JsonString Then Return CType(value, JsonString).Value
        If TypeOf value Is JsonArray Then Return CType(value, JsonArray).Select(AddressOf Plain).ToArray
        If TypeOf value Is JsonObject Then Return CType(value, JsonObject).ToDictionary(Function(p) p.Key, Function(p) Plain(p.Value))
        Return value
    End Function
End Class

Public Class JsonWriter
    Friend ReadOnly text As New System.Text.StringBuilder
    Public Overrides Function ToString() As String
        Return text.ToString
    End Function
    Public Sub Close()
    End Sub
End Class

Public Class JsonParser
    Private ReadOnly reader As TextReader
    Public Sub New(reader As TextReader, caseSensitive As Boolean)
        Me.reader = reader
    End Sub

    Public Function ParseObject() As JsonObject
        Return CType(Wrap(New JavaScriptSerializer().DeserializeObject(reader.ReadToEnd)), JsonObject)
    End Function

    Private Shared Function Wrap(value As Object) As Object
        If TypeOf value Is Dictionary(Of String, Object) Then
            Dim o As New JsonObject
            For Each p In CType(value, Dictionary(Of String, Object))
                o.Add(p.Key, Wrap(p.Value))
            Next
            Return o
        End If
        If TypeOf value Is Object() Then
            Dim a As New JsonArray
            a.AddRange(CType(value, Object()).Select(AddressOf Wrap))
            Return a
        End If
        ' Numbers, booleans and null all come back as JsonString in this stub, whereas the library
        ' gives them their own JsonNumber, JsonBoolean and JsonNull types.
        Return New JsonString(value)
    End Function
End Class
