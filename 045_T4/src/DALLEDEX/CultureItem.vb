' Holds a read-only culture name and display name; ToString returns the display name.
Namespace T4
Public Class CultureItem

  Friend Sub New(ByVal psName As String, ByVal pstrDisplayName As String)
    Name = psName
    DisplayName = pstrDisplayName
  End Sub

  Public ReadOnly Name As String
  Public ReadOnly DisplayName As String

  Public Overrides Function ToString() As String
    Return DisplayName
  End Function

End Class
End Namespace
