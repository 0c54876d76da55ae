' Turns an enum value into readable text from the DescriptionAttribute on its fields, trimming
' leading periods. For an ordinary enum, the description of the matching field is used. It falls
' back to ToString when no field matches or when the field does not carry exactly one description.
' For a Flags enum, each defined member contained in the value is described and the results are
' joined with a comma and a space. Objects that are not enums return ToString.
Namespace T4
    Public Class EnumUtil

        Public Shared Function GetEnumValueDescription(ByVal enumvalue As Object) As String
            Dim enumtype As Type
            ' A Nothing argument throws here, because GetType is called on it.
            enumtype = enumvalue.GetType()

            If (enumtype.IsEnum = True) Then
                Dim fieldinfo As System.Reflection.FieldInfo
                Dim fieldinfoarray() As Object

                If enumtype.GetCustomAttributes(GetType(FlagsAttribute), False).Length = 0 Then
                    ' An undefined numeric value turns into digits through ToString, so no field
                    ' matches and the fallback below returns those digits.
                    fieldinfo = enumtype.GetField(enumvalue.ToString())
                    If fieldinfo Is Nothing Then
                        Return enumvalue.ToString()
                    End If

                    fieldinfoarray = fieldinfo.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False)
                    If (fieldinfoarray.Length = 1) Then
                        Dim oDescriptionAttribute As System.ComponentModel.DescriptionAttribute = TryCast(fieldinfoarray(0), System.ComponentModel.DescriptionAttribute)
                        Dim sDescription As String
                        ' Leading periods are removed; for example ".Put" becomes "Put".
                        sDescription = oDescriptionAttribute.Description.TrimStart("."c)
                        Return sDescription
                    End If
                Else
                    Dim arValues As Array
                    arValues = System.Enum.GetValues(enumtype)

                    Const csDelim As String = ", "
                    Dim oList As New List(Of String)
                    For Each oValue As Object In arValues

                        ' A zero member matches only a zero input, and a nonzero member matches
                        ' when all of its bits are set; with A=1, B=2, AB=3 and input 3, all three
                        ' are listed.
                        If ((CInt(oValue) = 0 AndAlso CInt(enumvalue) = 0) OrElse
                            ((CInt(oValue) <> 0) AndAlso ((CInt(oValue) And CInt(enumvalue)) = CInt(oValue)))) Then
                            fieldinfoarray = enumtype.GetField(oValue.ToString()).GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False)
                            If (fieldinfoarray.Length = 1) Then
                                Dim oDescriptionAttribute As System.ComponentModel.DescriptionAttribute = TryCast(fieldinfoarray(0), System.ComponentModel.DescriptionAttribute)
                                ' A member whose description is empty is left out entirely rather
                                ' than falling back to its name.
                                If (String.IsNullOrEmpty(oDescriptionAttribute.Description) = False) Then
                                    oList.Add(oDescriptionAttribute.Description.TrimStart("."c))
                                End If
                            Else
                                ' A member without a description is listed by its name.
                                oList.Add(oValue.ToString())
                            End If
                        End If
                    Next
                    ' An input that matches no member yields an empty string, for example 0 in an
                    ' enum with no zero member.
                    Return String.Join(csDelim, oList.ToArray)
                End If

            End If
            Return enumvalue.ToString()
        End Function

    End Class
End Namespace
