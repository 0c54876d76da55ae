''' <summary>Associates an External API Name with an Enum Value</summary>
<AttributeUsage(AttributeTargets.Field, Inherited:=False, AllowMultiple:=False)>
Public NotInheritable Class ApiNameAttribute
  Inherits System.Attribute

  Private _Value As String
  Public Sub New(value As String)
    _Value = value
  End Sub

  Public ReadOnly Property Value As String
    Get
      Return _Value
    End Get
  End Property
End Class

Public Module EnumExtensions

  ''' <summary>
  ''' Looks up the member named by ToString. A value with no such name, such as an undefined number
  ''' that formats as "99", finds none and falls back to ToString, and so does a named member
  ''' without ApiNameAttribute.
  ''' </summary>
  Public Function GetApiName(enumValue As [Enum]) As String
    Dim info = enumValue.GetType().GetMember(enumValue.ToString())
    If info Is Nothing OrElse info.Length = 0 Then Return enumValue.ToString()
    Dim attributes = info(0).GetCustomAttributes(GetType(ApiNameAttribute), False)
    If attributes IsNot Nothing AndAlso attributes.Length > 0 Then
      Return DirectCast(attributes(0), ApiNameAttribute).Value
    End If
    Return enumValue.ToString()
  End Function

End Module
