Namespace T4
Friend Class DefaultCulture
  Inherits ResourceCulture

  Public Overrides ReadOnly Property DisplayName As String
    Get
      ' Wraps the base name in parentheses, e.g. "(English)".
      Return String.Format("({0})", MyBase.DisplayName)
    End Get
  End Property

  Public Sub New(ByVal poCultureInfo As System.Globalization.CultureInfo)
    MyBase.New(poCultureInfo)
  End Sub

  Public Overrides Sub LoadTranslations()
    'no translations for the default culture
  End Sub

  'The default culture returns the resource name untranslated
  Public Overrides Function GetResourceString(ByVal source As System.Type, ByVal resname As String) As String
    ' Resource names are themselves the default-culture text, so no lookup is done.
    Return resname
  End Function

End Class

End Namespace
