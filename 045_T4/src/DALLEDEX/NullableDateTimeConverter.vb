' Lets a plain DateTime travel through Json.NET as an optional value: JSON null or an empty string
' reads as DateTime.MinValue, and MinValue is written back as null.
Imports Newtonsoft.Json

Namespace T4
Public Class NullableDateTimeConverter
    Inherits JsonConverter(Of DateTime)
    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As DateTime, hasExistingValue As Boolean, serializer As JsonSerializer) As DateTime
        If reader.TokenType = JsonToken.Null OrElse (reader.TokenType = JsonToken.String AndAlso String.IsNullOrEmpty(CStr(reader.Value))) Then
            Return DateTime.MinValue
        Else
            ' Any other token is parsed from its text with DateTime.Parse, so the current
            ' culture's formats apply.
            Return DateTime.Parse(reader.Value.ToString())
        End If
    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As DateTime, serializer As JsonSerializer)
        If value = DateTime.MinValue Then
            writer.WriteNull()
        Else
            writer.WriteValue(value)
        End If
    End Sub
End Class
End Namespace
