' Turns an enum value into display text taken from DescriptionAttribute. A non-Flags enum returns
' its single description with leading dots trimmed, or otherwise its name. A Flags enum returns
' the descriptions or names of the members whose bits are all set in the value, joined by commas.
' A value that is not an enum returns ToString.
Imports System.ComponentModel

Namespace T4
Public Class EnumUtil
	Public Shared Function GetEnumValueDescription(ByVal enumvalue As Object) As String
		'Returns a string that contains the contatenated values of Descriptions of
		' fieldnames that have been bitwise or-ed together
		'Used to create long descriptions for FlagsAttribute enums.
		
		Dim etAllTypes As Type = enumvalue.GetType()
		
		If etAllTypes.IsEnum Then
            If etAllTypes.GetCustomAttributes(GetType(System.FlagsAttribute), False).Length = 0 Then
    			Dim fiInfo As Reflection.FieldInfo = etAllTypes.GetField(enumvalue.ToString)
    			If fiInfo IsNot Nothing Then
    				Dim aAttributes As Object() = fiInfo.GetCustomAttributes(GetType(DescriptionAttribute), False)
    	
    				If aAttributes.Length = 1 Then
    	  				Dim da As DescriptionAttribute = TryCast(aAttributes(0), DescriptionAttribute)
    	  				Return da.Description.TrimStart("."c)
    				End If
            	End If
    		Else
                'For compatibility with VB6, and .Net1.0, you cant do tyResult.GetEnumNames(etAllTypes)
    			Dim aKeys As Array = [Enum].GetValues(etAllTypes)
    			Dim lDescriptions As New List(Of String)
    			
    			For Each oKey As Object In aKeys
    			 	' A zero member matches only a zero value, and any other member matches when
    			 	' all its bits are set. Example: A=1 described Alpha, B=2 undescribed, value 3
    			 	' gives "Alpha, B"; a member with an empty description adds nothing.
    			 	If (CType(oKey, Integer) = 0 AndAlso CType(enumvalue, Integer) = 0) OrElse (CType(oKey, Integer) <> 0 AndAlso (CType(oKey, Integer) And CType(enumvalue, Integer)) = CType(oKey, Integer)) Then
      					Dim aAttributes As Object() = (etAllTypes.GetField(oKey.ToString())).GetCustomAttributes(GetType(DescriptionAttribute), False)
      					If aAttributes.Length = 1 Then
         					Dim da As DescriptionAttribute = TryCast(aAttributes(0), DescriptionAttribute)
         	 				If Not String.IsNullOrEmpty(da.Description) Then 
         	 					lDescriptions.Add(da.Description.TrimStart("."c))
         	 				End If
      					Else
      						lDescriptions.Add(oKey.ToString())
      					End If
    				End If
    			Next
    			
    			Return String.Join(", ", lDescriptions.ToArray())
    		End If
	   	End If
    	
    	Return enumvalue.ToString()
	End Function
End Class
End Namespace
