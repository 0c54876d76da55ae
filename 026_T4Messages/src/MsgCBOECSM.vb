''' <summary>
''' Abstract Message base that adds shared helpers for a big-endian binary layout. The Decode
''' functions read a fixed-width value from a byte array at a given index and leave advancing the
''' index to the caller. The Encode methods write to a supplied BinaryWriter. A decimal is stored as
''' one signed power-of-ten exponent byte followed by a four-byte signed mantissa, five bytes in
''' all.
''' </summary>
Public MustInherit Class MsgCBOECSM : Inherits Message

  Public Sub New(penType As MessageType, penCategory As MessageCategory, piMessageVersion As Short)
    MyBase.New(penType, penCategory, piMessageVersion)
  End Sub

  Public Sub New(penType As MessageType,
                 penCategory As MessageCategory,
                 piReadMessageVersion As Short,
                 piLatestMessageVersion As Short,
                 pbData As Byte(),
                 Optional pbParse As Boolean = True,
                 Optional pbKeepBinary As Boolean = False)
    MyBase.New(penType, penCategory, piReadMessageVersion, piLatestMessageVersion, pbData, pbParse, pbKeepBinary)
  End Sub

  <CLSCompliant(False)>
  Public Shared Function DecodeUint16(pbBuf As Byte(), piStartIndex As Integer) As UInt16

    ' The bytes are copied in reverse for BitConverter on a little-endian machine: 01 02 at the
    ' index become {02, 01}, which reads as 258.
    Dim SignificantBytes() As Byte = New Byte(1) {}
    For loopCount As Integer = 0 To 1
      SignificantBytes(loopCount) = pbBuf((piStartIndex + 2) - 1 - loopCount)
    Next

    Return BitConverter.ToUInt16(SignificantBytes, 0)
  End Function

  <CLSCompliant(False)>
  Public Shared Function DecodeUint32(pbBuf As Byte(), piStartIndex As Integer) As UInt32

    Dim SignificantBytes() As Byte = New Byte(3) {}
    For loopCount As Integer = 0 To 3
      SignificantBytes(loopCount) = pbBuf((piStartIndex + 4) - 1 - loopCount)
    Next

    Return BitConverter.ToUInt32(SignificantBytes, 0)
  End Function

  <CLSCompliant(False)>
  Public Shared Function DecodeUint64(pbBuf As Byte(), piStartIndex As Integer) As UInt64

    Dim SignificantBytes() As Byte = New Byte(7) {}
    For loopCount As Integer = 0 To 7
      SignificantBytes(loopCount) = pbBuf((piStartIndex + 8) - 1 - loopCount)
    Next

    Return BitConverter.ToUInt64(SignificantBytes, 0)
  End Function

  Public Shared Function DecodeDecimal(ByVal pbBuf As Byte(), piStartIndex As Integer) As Decimal

    Dim lSignificantDigits As SByte
    ' The exponent byte is read as signed, so 254 becomes -2.
    lSignificantDigits = Convert.ToSByte(IIf(pbBuf(piStartIndex) < 128, _
                                             pbBuf(piStartIndex), _
                                             pbBuf(piStartIndex) - 256))

    Dim SignificantBytes(3) As Byte
    For loopCount As Integer = 0 To 3
      ' The mantissa is the four bytes after the exponent, reversed: FE 00 00 30 39 gives 12345 ×
      ' 10^-2 = 123.45.
      SignificantBytes(loopCount) = pbBuf((piStartIndex + 4) - loopCount)
    Next

    DecodeDecimal = Convert.ToDecimal(BitConverter.ToInt32(SignificantBytes, 0)) * Convert.ToDecimal(10 ^ lSignificantDigits)
  End Function

  Public Shared Sub EncodeUint8(ByVal pVal As Integer, ByVal poWriter As IO.BinaryWriter)
    ' Convert.ToByte throws OverflowException for values outside 0 to 255.
    Dim ubtVal As Byte = Convert.ToByte(pVal)
    poWriter.Write(ubtVal)
  End Sub

  Public Shared Sub EncodeUint32(ByVal pVal As Integer, ByVal poWriter As IO.BinaryWriter)
    ' A negative value throws OverflowException; 258 is written as 00 00 01 02.
    Dim ui32Val As UInt32 = Convert.ToUInt32(pVal)

    Dim ba As Byte() = BitConverter.GetBytes(ui32Val)
    Array.Reverse(ba)
    poWriter.Write(ba, 0, 4)
  End Sub
  Public Shared Sub EncodeInt32(ByVal pVal As Integer, ByVal poWriter As IO.BinaryWriter)
    ' Signed form, so -1 is written as FF FF FF FF.
    Dim ui32Val As Integer = pVal

    Dim ba As Byte() = BitConverter.GetBytes(ui32Val)
    Array.Reverse(ba)
    poWriter.Write(ba, 0, 4)
  End Sub

  Public Shared Sub EncodeUint32(ByVal pVal As Int64, ByVal poWriter As IO.BinaryWriter)
    Dim ui32Val As UInt32 = Convert.ToUInt32(pVal)

    Dim ba As Byte() = BitConverter.GetBytes(ui32Val)
    Array.Reverse(ba)
    poWriter.Write(ba, 0, 4)
  End Sub

  Public Shared Sub EncodeUInt64(ByVal pVal As Int64, ByVal poWriter As IO.BinaryWriter)
    Dim ui64Val As UInt64 = Convert.ToUInt64(pVal)

    Dim ba As Byte() = BitConverter.GetBytes(ui64Val)
    Array.Reverse(ba)
    poWriter.Write(ba, 0, 8)
  End Sub

  Public Shared Sub EncodeDecimal(ByVal pVal As Decimal, ByVal poWriter As IO.BinaryWriter)
    Dim sbSignificantDigits As SByte
    ' The scale is stored in bits 16 to 23 of the flags element; 123.45 has scale 2.
    sbSignificantDigits = CType((Decimal.GetBits(pVal)(3) >> 16) And &H1F, SByte)

    ' The scale is lowered until the mantissa fits in 32 bits, rounding away the excess digits.
    Do While sbSignificantDigits > 0 AndAlso Math.Abs(Math.Round(pVal, sbSignificantDigits)) * Convert.ToDecimal(10 ^ sbSignificantDigits) > Int32.MaxValue
      sbSignificantDigits = CType(sbSignificantDigits - 1, SByte)
    Loop
    ' Example: 3000000.125 at scale 3 gives 3000000125, which is above Int32.MaxValue, so the
    ' scale drops to 2. Math.Round, which rounds halves to even by default, then gives 3000000.12
    ' and a mantissa of 300000012.
    pVal = Math.Round(pVal, sbSignificantDigits)

    ' Writes the negated scale as one signed byte, matching DecodeDecimal: scale 2 is written as
    ' FE.
    poWriter.Write(-sbSignificantDigits)
    pVal = Convert.ToDecimal(pVal * (10 ^ sbSignificantDigits))
    ' If the scale reaches 0 and the value is still outside the Int32 range, the conversion to
    ' Integer throws OverflowException.
    EncodeInt32(pVal, poWriter)
  End Sub

  Public Shared Sub EncodeString(ByVal pVal As String, ByVal poWriter As IO.BinaryWriter)
    ' The prefix counts characters, so a string longer than 255 throws OverflowException. Each
    ' Char is then written with the writer's encoding, where a non-ASCII character can take more
    ' than one byte.
    Dim ubtVal As Byte = Convert.ToByte(pVal.Length)

    poWriter.Write(ubtVal)

    For i As Integer = 0 To pVal.Length - 1
      poWriter.Write(pVal(i))
    Next i

  End Sub

  Public Shared Sub EncodeSBString(ByVal pVal As String, ByVal poWriter As IO.BinaryWriter)

    ' Only the first character is written; an empty string writes Char.MinValue instead.
    If pVal.Length > 0 Then
      poWriter.Write(pVal(0))
    Else
      poWriter.Write(Char.MinValue)
    End If

  End Sub
End Class
