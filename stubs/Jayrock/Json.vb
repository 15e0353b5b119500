' Stand-in for the Jayrock JSON library (not served by any registry here): only the members that
' clsManualShiftAnalysis calls. Parsing and writing hand on to System.Text.Json.

Namespace Jayrock.Json
    ''' <summary>A JSON number, kept as the text it was read from.</summary>
    Public Class JsonNumber
        Private ReadOnly vText As String
        Public Sub New(ByVal text As String)
            vText = text
        End Sub
        Public Overrides Function ToString() As String
            Return vText
        End Function
    End Class

    ''' <summary>A JSON array; ToString gives its JSON text.</summary>
    Public Class JsonArray
        Inherits List(Of Object)
        Public ReadOnly Property Length As Integer
            Get
                Return Count
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Conversion.JsonConvert.ExportToString(Me)
        End Function
    End Class

    ''' <summary>A JSON object in member order; a missing member reads as Nothing. ToString gives its JSON text.</summary>
    Public Class JsonObject
        Inherits Dictionary(Of String, Object)
        Default Public Shadows Property Item(ByVal name As String) As Object
            Get
                Dim value As Object = Nothing
                TryGetValue(name, value)
                Return value
            End Get
            Set(ByVal value As Object)
                MyBase.Item(name) = value
            End Set
        End Property
        Public Overrides Function ToString() As String
            Return Conversion.JsonConvert.ExportToString(Me)
        End Function
    End Class
End Namespace

Namespace Jayrock.Json.Conversion
    Public NotInheritable Class JsonConvert
        ''' <summary>JSON text as JsonObject, JsonArray, String, JsonNumber, Boolean or Nothing.</summary>
        Public Shared Function Import(ByVal text As String) As Object
            Using doc As JsonDocument = JsonDocument.Parse(text)
                Return FromElement(doc.RootElement)
            End Using
        End Function

        Private Shared Function FromElement(ByVal e As JsonElement) As Object
            Select Case e.ValueKind
                Case JsonValueKind.Object
                    Dim o As New JsonObject
                    For Each p As JsonProperty In e.EnumerateObject()
                        o(p.Name) = FromElement(p.Value)
                    Next
                    Return o
                Case JsonValueKind.Array
                    Dim a As New JsonArray
                    For Each item As JsonElement In e.EnumerateArray()
                        a.Add(FromElement(item))
                    Next
                    Return a
                Case JsonValueKind.String
                    Return e.GetString()
                Case JsonValueKind.Number
                    Return New JsonNumber(e.GetRawText())
                Case JsonValueKind.True
                    Return True
                Case JsonValueKind.False
                    Return False
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>A value (dictionaries, lists, strings, numbers, booleans) as JSON text.</summary>
        Public Shared Function ExportToString(ByVal value As Object) As String
            Using stream As New MemoryStream()
                Using writer As New Utf8JsonWriter(stream)
                    WriteValue(writer, value)
                End Using
                Return Encoding.UTF8.GetString(stream.ToArray())
            End Using
        End Function

        Private Shared Sub WriteValue(ByVal writer As Utf8JsonWriter, ByVal value As Object)
            If value Is Nothing Then
                writer.WriteNullValue()
            ElseIf TypeOf value Is String Then
                writer.WriteStringValue(value.ToString())
            ElseIf TypeOf value Is Boolean Then
                writer.WriteBooleanValue(CBool(value))
            ElseIf TypeOf value Is JsonNumber Then
                writer.WriteRawValue(value.ToString())
            ElseIf TypeOf value Is IDictionary Then
                writer.WriteStartObject()
                For Each entry As DictionaryEntry In CType(value, IDictionary)
                    writer.WritePropertyName(entry.Key.ToString())
                    WriteValue(writer, entry.Value)
                Next
                writer.WriteEndObject()
            ElseIf TypeOf value Is IEnumerable Then
                writer.WriteStartArray()
                For Each item As Object In CType(value, IEnumerable)
                    WriteValue(writer, item)
                Next
                writer.WriteEndArray()
            Else
                ' Any other value is written as a number via Convert.ToDecimal, so an object that
                ' cannot convert throws here, unlike Jayrock, whose exporter writes such an object
                ' as a JSON object of its public properties.
                writer.WriteNumberValue(Convert.ToDecimal(value))
            End If
        End Sub
    End Class
End Namespace
