' Plain property holders: a version string plus a list of documents, each with a name, title, URL
' and flag.
Namespace T4
Public Class EULADocument
	Public Property DocumentName As String
	Public Property Title As String
	Public Property Url As String
	Public Property NonProfessionalOnly As Boolean
End Class

Public Class EULASettings
	Public Property EULAVersion As String
	Public Property EULADocuments As List(Of EULADocument)
End Class
End Namespace
