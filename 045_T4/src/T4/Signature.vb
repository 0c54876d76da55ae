' Holds a signed document's name and signing time for Json.NET serialisation.
' DefaultValueHandling.Include keeps both properties in the JSON even when they hold default
' values, and Signed is written through NullableDateTimeConverter.
Imports N = Newtonsoft
Namespace T4

  Public Class Signature
    Private _DocumentName As String

    <N.Json.JsonPropertyAttribute(DefaultValueHandling:=N.Json.DefaultValueHandling.Include)> _
    Public Property DocumentName() As String
      Get
        Return _DocumentName
      End Get
      Set(ByVal value As String)
        _DocumentName = value
      End Set
    End Property
    Private _Signed As DateTime

    <N.Json.JsonPropertyAttribute(DefaultValueHandling:=N.Json.DefaultValueHandling.Include),
    N.Json.JsonConverter(GetType(NullableDateTimeConverter))>
    Public Property Signed As Date
      Get
        Return _Signed
      End Get
      Set(ByVal value As Date)
        _Signed = value
      End Set
    End Property

  End Class

End Namespace
