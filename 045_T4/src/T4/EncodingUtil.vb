' Packs integers, longs and decimals into compact byte sequences for BinaryWriter and BinaryReader
' streams. Integers are split into 7-bit groups, lowest group first, and a set high bit means
' another byte follows. The Decode methods undo this and must read fields in exactly the order
' they were written, because nothing in the stream marks where one field ends and the next begins.
' Nullable variants put a one-byte presence marker in front of the value. Decimals are split into
' their four Decimal.GetBits words, described by one header byte, and written as 7-bit integers;
' Price values travel as their decimal.
Imports System.IO

Namespace T4
Public NotInheritable Class EncodingUtil
    Private Sub New
    End Sub

#Region "7bit encoded ints"
    ''' <summary>
    ''' Builds the encoding in memory and returns it. Values 0 to 127 take one byte, and any
    ''' negative value takes five because its top bit stays set. Example: 300 (0x12C) gives 0xAC,
    ''' then 300 &gt;&gt; 7 = 2 gives 0x02.
    ''' </summary>
    Public Shared Function Encode7BitInt(ByVal value As Int32) As Byte()
    	'A good write up and code sample on 7bit encoding can be found at
	    'http://www.codeproject.com/KB/recipes/Serializer.aspx
	
        Dim uiValue As UInt32
        Dim bytes As New List(Of Byte)
        
        ' A negative is masked to 31 bits and then has bit 31 put back, which leaves the same bit
        ' pattern as the Int32, so -1 becomes 0xFFFFFFFF. Working in UInt32 makes the right shift
        ' bring in zeros rather than copies of the sign bit.
        If value >= 0 Then
            uiValue = Convert.ToUInt32(value)
        Else
            'negative numbers keep their sign in the top bit
            uiValue = CType((value And &H7FFFFFFFL), UInt32)
            uiValue = uiValue Or &H80000000UI
        End If
        
        ' Each pass writes the low seven bits with the continuation bit 0x80 set; the final byte
        ' is below 0x80, so that bit is clear and marks the end.
        While uiValue >= &H80UI
            bytes.Add(CType(((uiValue Or &H80UI) And &HFFUI), Byte))
            uiValue = uiValue >> 7
        End While
        
        bytes.Add(CType(uiValue And &HFFUI, Byte))
        
        Return bytes.ToArray()
    End Function
    
    Public Shared Sub Encode7BitInt(ByVal value As Int32, ByVal writer As BinaryWriter)
    	'A good write up and code sample on 7bit encoding can be found at
	    'http://www.codeproject.com/KB/recipes/Serializer.aspx
        Dim uiValue As UInt32

        If value >= 0 Then
            uiValue = Convert.ToUInt32(value)
        Else
            'negative numbers keep their sign in the top bit
            uiValue = CType((value And &H7FFFFFFFL), UInt32)
            uiValue = uiValue Or &H80000000UI
        End If

        While uiValue >= &H80UI
            writer.Write(CType(((uiValue Or &H80UI) And &HFFUI), Byte))
            uiValue = uiValue >> 7
        End While

        writer.Write(CType(uiValue, Byte))
    End Sub

    ''' <summary>
    ''' Reads one value from the start of the array and ignores any bytes after its terminating
    ''' byte.
    ''' </summary>
    Public Shared Function Decode7BitInt(ByVal bytes As Byte()) As Int32
        Using ms As New MemoryStream(bytes, False)
            Using reader As New BinaryReader(ms)
                Return Decode7BitInt(reader)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Ors each byte's low seven bits in at shifts of 0, 7, 14 and so on, until a byte without 0x80
    ''' arrives. The fifth byte fills bits 28 to 31, so a five-byte negative encoding restores the
    ''' sign. BinaryReader.ReadByte throws at end of stream, so a truncated value never returns.
    ''' </summary>
    Public Shared Function Decode7BitInt(ByVal rdr As BinaryReader) As Int32
        Dim iValue As Int32 = 0
        Dim iBitInc As Int32 = 0
        Dim bToWatch As Byte
        
        'A good write up and code sample on 7bit encoding can be found at
        'http://www.codeproject.com/KB/recipes/Serializer.aspx
        Do
            bToWatch = rdr.ReadByte()
            iValue = iValue Or ((bToWatch And &H7F) << iBitInc)
            iBitInc += 7
        Loop While ((bToWatch And &H80) <> 0)
        
        Return iValue
    End Function
    
    'supports nullable versions of the same function
    Public Shared Sub Encode7BitIntN(ByVal value As Int32?, ByVal poWriter As BinaryWriter)
        ' Writes marker byte 1 followed by the encoded value, or marker 0 alone for Nothing.
        If value IsNot Nothing Then
            Dim by As Byte = 1
            poWriter.Write(by)
            Encode7BitInt(value.Value, poWriter)
        Else
        	Dim by As Byte = 0
            poWriter.Write(by)
        End If
    End Sub

    Public Shared Function Decode7BitIntN(ByVal poReader As BinaryReader) As Int32?
        Dim bValueExists As Byte = poReader.ReadByte()
        
        ' Only the low bit of the marker is tested, so any odd marker counts as present; when it
        ' is absent, no value bytes are read.
        If (bValueExists And 1) = 1 Then
            Return Decode7BitInt(poReader)
        Else
            Return Nothing
        End If
    End Function
#End Region

#Region "7bit encoded longs"
    ''' <summary>
    ''' Long counterpart of Encode7BitInt. A negative keeps its 64-bit pattern and takes ten bytes.
    ''' Example: 128 gives 0x80 then 0x01.
    ''' </summary>
    Public Shared Function Encode7BitLong(ByVal value As Int64) As Byte()
        '64bit version of the 32 bit exists above
        'A good write up and code sample on 7bit encoding can be found at
        'http://www.codeproject.com/KB/recipes/Serializer.aspx
        Dim uiValue As UInt64
        Dim bytes As New List(Of Byte)

        If value >= 0 Then
            uiValue = Convert.ToUInt64(value)
        Else
            'negative numbers keep their sign in the top bit
            uiValue = Convert.ToUInt64(value And &H7FFFFFFFFFFFFFFF)
            uiValue = uiValue Or &H8000000000000000UL
        End If

        While uiValue >= &H80UL
            bytes.Add(CByte(((uiValue Or &H80UL) And &HFFUL)))
            uiValue = uiValue >> 7
        End While

        bytes.Add(CByte(uiValue))

        Return bytes.ToArray()
    End Function

    Public Shared Sub Encode7BitLong(ByVal value As Int64, ByVal writer As BinaryWriter)
        Dim uiValue As UInt64

        'A good write up and code sample on 7bit encoding can be found at
        'http://www.codeproject.com/KB/recipes/Serializer.aspx

        If value >= 0 Then
            uiValue = Convert.ToUInt64(value)
        Else
            'negative numbers keep their sign in the top bit
            uiValue = Convert.ToUInt64(value And &H7FFFFFFFFFFFFFFF)
            uiValue = uiValue Or &H8000000000000000UL
        End If

        While uiValue >= &H80UL
            writer.Write(CByte(((uiValue Or &H80UL) And &HFFUL)))
            uiValue = uiValue >> 7
        End While

        writer.Write(CByte(uiValue))
    End Sub

    Public Shared Function Decode7BitLong(ByVal bytes As Byte()) As Int64
        Using ms As New MemoryStream(bytes, False)
            Using reader As New BinaryReader(ms)
                Return Decode7BitLong(reader)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Each group is widened to Long before shifting, so groups above bit 31 survive; the tenth
    ''' byte of a negative encoding supplies bit 63.
    ''' </summary>
    Public Shared Function Decode7BitLong(ByVal rdr As BinaryReader) As Int64
        Dim iValue As Int64 = 0
        Dim iBitInc As Int32 = 0
        Dim bToWatch As Byte

        'A good write up and code sample on 7bit encoding can be found at
        'http://www.codeproject.com/KB/recipes/Serializer.aspx

        Do
            bToWatch = CByte(rdr.ReadByte())
            iValue = iValue Or (CLng(bToWatch And &H7F) << iBitInc)
            iBitInc += 7
        Loop While ((bToWatch And &H80) <> 0)

        Return iValue
    End Function

#End Region

	''' <summary>
	''' Same byte layout with no sign step; the largest value takes ten bytes.
	''' </summary>
	Public Shared Sub Encode7BitULong(ByVal value As ULong, ByVal writer As BinaryWriter)
		'We dont need to do anything fancy around negative numbers unlike with Int
		'Thus we dont need a EncodeUIntN
		Dim tmp As ULong = value
        
		While tmp >= &H80UL 
			writer.Write(CByte((tmp Or &H80UL) And &HFFUL))
			tmp = tmp >> 7
		End While
		
		writer.Write(CByte(tmp))
	End Sub
	
    Public Shared Function Decode7BitULong(ByVal rdr As BinaryReader) As ULong
        Dim iValue As ULong = 0
        Dim iBitInc As Int32 = 0
        Dim bToWatch As Byte
        
        'A good write up and code sample on 7bit encoding can be found at
        'http://www.codeproject.com/KB/recipes/Serializer.aspx
        Do
            bToWatch = rdr.ReadByte()
            iValue = iValue Or (CULng(bToWatch And &H7F) << iBitInc)
            iBitInc += 7
        Loop While ((bToWatch And &H80) <> 0)
        
        Return iValue
    End Function

    ''' <summary>
    ''' A Price is stored only as its DecimalValue, so Price and Decimal fields share one byte
    ''' format.
    ''' </summary>
    Public Shared Sub EncodePrice(ByVal prcValue As Price, ByVal poWriter As BinaryWriter)
    	EncodeDecimal(prcValue.DecimalValue, poWriter)
    End Sub
    
    Public Shared Function DecodePrice(ByVal poReader As BinaryReader) As Price
    	Return New Price(DecodeDecimal(poReader))
    End Function

    Public Shared Sub EncodePriceN(ByVal prcValue As Price?, ByVal poWriter As BinaryWriter)
        If prcValue IsNot Nothing Then
            Dim by As Byte = 1
            poWriter.Write(by)
			EncodeDecimal(prcValue.Value.DecimalValue, poWriter)
        Else
        	Dim by As Byte = 0
            poWriter.Write(by)
        End If
    End Sub

    Public Shared Function DecodePriceN(ByVal poReader As BinaryReader) As Price?
        Dim bValueExists As Byte = poReader.ReadByte()
    	'supports nullable versions of the same function
        If (bValueExists And 1) = 1 Then
            Return New Price(DecodeDecimal(poReader))
        Else
            Return Nothing
        End If
    End Function

    Public Shared Sub EncodeDecimalN(ByVal prcValue As Decimal?, ByVal poWriter As BinaryWriter)
        If prcValue IsNot Nothing Then
            Dim by As Byte = 1
            poWriter.Write(by)
			EncodeDecimal(prcValue.Value, poWriter)
        Else
        	Dim by As Byte = 0
            poWriter.Write(by)
        End If
    End Sub

    Public Shared Function DecodeDecimalN(ByVal poReader As BinaryReader) As Decimal?
        Dim bValueExists As Byte = poReader.ReadByte()
    	'supports nullable versions of the same function
        If (bValueExists And 1) = 1 Then
            Return DecodeDecimal(poReader)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Decimal.GetBits gives four words: the low, middle and high parts of the 96-bit integer, then
    ''' a flags word holding the scale and sign. The header byte gives each word two bits, with word
    ''' 0 in the top pair: 00 zero, 01 positive, 10 negative, 11 Int32.MinValue. Only words coded 01
    ''' or 10 are then written, as 7-bit absolute values in word order.
    ''' </summary>
    Public Shared Sub EncodeDecimal(ByVal pdecValue As Decimal, ByVal poWriter As BinaryWriter)
    	Dim aiValue() As Int32 = Decimal.GetBits(pdecValue)
    	
        Dim iBits As Byte = 0
        ' Int32.MinValue gets its own code because Math.Abs cannot produce its magnitude, so it is
        ' tested before the plain negative case.
        iBits = iBits Or CType(If(aiValue(0) = Int32.MinValue, 192, If(aiValue(0) < 0, 128, If(aiValue(0) > 0, 64, 0))), Byte)
        iBits = iBits Or CType(If(aiValue(1) = Int32.MinValue, 48, If(aiValue(1) < 0, 32, If(aiValue(1) > 0, 16, 0))), Byte)
        iBits = iBits Or CType(If(aiValue(2) = Int32.MinValue, 12, If(aiValue(2) < 0, 8, If(aiValue(2) > 0, 4, 0))), Byte)
        iBits = iBits Or CType(If(aiValue(3) = Int32.MinValue, 3, If(aiValue(3) < 0, 2, If(aiValue(3) > 0, 1, 0))), Byte)

        poWriter.Write(iBits)

        ' Example: 1.5 gives the words 15, 0, 0 and 65536 (scale 1), so the header is 64 Or 1 =
        ' 65, followed by 0x0F and then 0x80 0x80 0x04. A negative flags word is written as its
        ' absolute value and negated back on decode.
        If aiValue(0) <> 0 AndAlso aiValue(0) <> Int32.MinValue Then Encode7BitInt(Math.Abs(aiValue(0)), poWriter)
        If aiValue(1) <> 0 AndAlso aiValue(1) <> Int32.MinValue Then Encode7BitInt(Math.Abs(aiValue(1)), poWriter)
        If aiValue(2) <> 0 AndAlso aiValue(2) <> Int32.MinValue Then Encode7BitInt(Math.Abs(aiValue(2)), poWriter)
        If aiValue(3) <> 0 AndAlso aiValue(3) <> Int32.MinValue Then Encode7BitInt(Math.Abs(aiValue(3)), poWriter)
    End Sub
    
    ''' <summary>
    ''' Reads the header and then the payloads in the encoder's word order; a word coded 00 or 11
    ''' consumes no bytes.
    ''' </summary>
    Public Shared Function DecodeDecimal(ByVal poReader As BinaryReader) As Decimal
        Dim aiValue(3) As Int32

        Dim iBits As Int32 = poReader.ReadByte()

        ' The combined pattern is checked first because the MinValue code also contains the 128
        ' bit. Testing 128 first would misread 192 as a negative and consume a payload that was
        ' never written.
        If (iBits And 192) = 192 Then
            aiValue(0) = Int32.MinValue
        ElseIf (iBits And 128) = 128 Then
            aiValue(0) = -1 * Decode7BitInt(poReader)
        ElseIf (iBits And 64) = 64 Then
            aiValue(0) = Decode7BitInt(poReader)
        End If

        If (iBits And 48) = 48 Then
            aiValue(1) = Int32.MinValue
        ElseIf (iBits And 32) = 32 Then
            aiValue(1) = -1 * Decode7BitInt(poReader)
        ElseIf (iBits And 16) = 16 Then
            aiValue(1) = Decode7BitInt(poReader)
        End If

        If (iBits And 12) = 12 Then
            aiValue(2) = Int32.MinValue
        ElseIf (iBits And 8) = 8 Then
            aiValue(2) = -1 * Decode7BitInt(poReader)
        ElseIf (iBits And 4) = 4 Then
            aiValue(2) = Decode7BitInt(poReader)
        End If

        If (iBits And 3) = 3 Then
            aiValue(3) = Int32.MinValue
        ElseIf (iBits And 2) = 2 Then
            aiValue(3) = -1 * Decode7BitInt(poReader)
        ElseIf (iBits And 1) = 1 Then
            aiValue(3) = Decode7BitInt(poReader)
        End If

        ' Rebuilding from all four words restores the scale exactly, so trailing zeros such as
        ' those in 1.50 survive the round trip.
        Return New Decimal(aiValue)
    End Function

End Class
End Namespace
