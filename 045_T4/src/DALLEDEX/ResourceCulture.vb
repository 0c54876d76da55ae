' Wraps a CultureInfo and looks up translated strings in an XML document that is loaded on demand.
' LoadTranslations must run before lookups can translate; until then each lookup returns its
' resource name unchanged.
Namespace T4
Friend Class ResourceCulture

  Public ReadOnly CultureInfo As System.Globalization.CultureInfo
  Private moDoc As System.Xml.XmlDocument

  Public Sub New(ByVal poCultureInfo As System.Globalization.CultureInfo)
    CultureInfo = poCultureInfo
  End Sub

  Public Overridable ReadOnly Property Name As String
    Get
      Return CultureInfo.Name
    End Get
  End Property

  Public Overridable ReadOnly Property DisplayName As String
    Get
      ' Keeps the native name up to the first "(", trimmed: "français (France)" becomes
      ' "français".
      Return Trim(Split(CultureInfo.NativeName, "(")(0))
    End Get
  End Property

  Public Overridable Sub LoadTranslations()
    ' The file is tried first and the web only if that yields nothing. A later call retries while
    ' no document is loaded.
    If moDoc Is Nothing Then
      moDoc = ResourceManager.LoadLanguageFromFile(Name)
    End If
    If moDoc Is Nothing Then
      moDoc = ResourceManager.LoadLanguageFromWeb(Name)
    End If
  End Sub

  'Get attribute "value" from the Resource element with name="<resname>" under the path of the source type
  Public Overridable Function GetResourceString(ByVal source As System.Type, ByVal resname As String) As String
    If moDoc IsNot Nothing Then
      ' Nested-type "+" and namespace dots become path steps: type T4.Main+Panel with name "OK"
      ' gives "/Culture/T4/Main/Panel/Resource[@name='OK']".
      Dim path = String.Format("/Culture/{0}/Resource[@name='{1}']", source.ToString().Replace(".", "/").Replace("+", "/"), XMLUtil.Escape(resname))
      Return XMLUtil.GetAttribute(moDoc.SelectSingleNode(path), "value", resname)
    Else
      Return resname
    End If
  End Function

End Class
End Namespace
