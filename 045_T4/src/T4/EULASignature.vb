' Signature record whose collector, EULA version and signature list Json.NET always writes, even
' at default values; the list starts out empty.
Imports Newtonsoft.Json

Namespace T4
Public Class EULASignature
	<JsonProperty(DefaultValueHandling:=DefaultValueHandling.Include)>
	Public Property CollectedBy As String
	<JsonProperty(DefaultValueHandling:=DefaultValueHandling.Include)>
	Public Property EulaVersion As String
	<JsonProperty(DefaultValueHandling:=DefaultValueHandling.Include)>
	Public Property Signatures As List(Of Signature) = New List(Of Signature)()
End Class
End Namespace
