' Provides message classes with a shared base for reading and writing a fixed-width binary layout
' through BinaryReader and BinaryWriter, which always use little-endian byte order. Typed
' ETIRead/ETIWrite pairs map a reserved sentinel to Nothing and back: the minimum value for signed
' types, the maximum for unsigned types, a zero first byte for strings, and all-zero bytes for
' data. Fixed-point decimals are stored as Int64 scaled by a power of ten, and timestamps as
' nanoseconds since 1970 UTC. The header helpers build on these pairs to move the shared public
' fields to and from the stream, choosing a layout by MessageVersion. Each Write must match its
' Read in field order and width, because nothing in the stream marks where one field ends. The
' Trace helpers copy the same fields into XML attributes.
Imports System.IO
Imports System.Xml

<CLSCompliant(False)> _
Public MustInherit Class MsgEurexETIBase
 Inherits Message

  ''' <summary>
  ''' Header fields used by the header helpers below. Nothing means the field is absent; on write it
  ''' becomes the type's sentinel, and on read the sentinel becomes Nothing again.
  ''' </summary>
  Public MsgSeqNum As UInt32?
  Public SenderSubID As UInt32?
  Public TrdRegTSTimeIn As Date?
  Public TrdRegTSTimeOut As Date?
  Public NotificationIn As Date?
  Public RequestTime As Date?
  Public SendingTime As Date?
  Public RequestOut As Date?
  Public ResponseIn As Date?
  Public ApplSubID As UInt32?
  Public ApplSeqNum As UInt64?
  ''' <summary>
  ''' Fixed 16-byte field. It reads back as Nothing when all 16 bytes are zero.
  ''' </summary>
  Public ApplMsgID() As Byte
  Public ApplID As Byte?
  Public ApplResendFlag As Byte?
  Public LastFragment As Byte?
  Public PartitionID As UInt16?

  ''' <summary>
  ''' Version passed to the base by the first constructor. Every Select Case on MessageVersion lists
  ''' 140, so new messages get the newest listed layouts.
  ''' </summary>
  Private Const mciMessageVersion As Short = 140
  ''' <summary>
  ''' Zero point for UTCTimestamp fields. The Kind is Utc, so decoded dates are UTC.
  ''' </summary>
  Private Shared ReadOnly mdEpoch As Date = New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

  ''' <summary>
  ''' Defaults to False. Subclasses may override it; no code in this class reads it.
  ''' </summary>
  Public Overridable ReadOnly Property UsesMsgSeqNum() As Boolean
    Get
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Builds a message at mciMessageVersion without raw data. Which layout branch runs is fixed by
  ''' that version.
  ''' </summary>
  Public Sub New(penMsgType As MessageType, penCatagory As MessageCategory)
    MyBase.New(penMsgType, penCatagory, mciMessageVersion)
    Return
  End Sub

  ''' <summary>
  ''' Takes the version explicitly along with the raw bytes. The version then drives every
  ''' version-dependent read, so it must match the layout the bytes were written in.
  ''' </summary>
  Public Sub New(penMsgType As MessageType, penCatagory As MessageCategory, piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(penMsgType, penCatagory, piMessageVersion, piMessageVersion, pbData, True, True)
    Return
  End Sub

  ''' <summary>
  ''' Resets all header fields to Nothing. A read path assigns only the fields in its version's
  ''' layout, so this keeps the other fields from holding stale values.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    Me.MsgSeqNum = Nothing
    Me.SenderSubID = Nothing
    Me.TrdRegTSTimeIn = Nothing
    Me.TrdRegTSTimeOut = Nothing
    Me.NotificationIn = Nothing
    Me.RequestTime = Nothing
    Me.SendingTime = Nothing
    Me.RequestOut = Nothing
    Me.ResponseIn = Nothing
    Me.ApplSubID = Nothing
    Me.ApplMsgID = Nothing
    Me.ApplID = Nothing
    Me.ApplResendFlag = Nothing
    Me.ApplSeqNum = Nothing
    Me.PartitionID = Nothing
    Me.LastFragment = Nothing
    Return
  End Sub

  ''' <summary>
  ''' Int8 uses SByte.MinValue (-128) as the absent marker, so -128 cannot be carried as a real
  ''' value.
  ''' </summary>
  Protected Function ETIReadInt8(ByVal poReader As BinaryReader) As SByte?
    Dim sbRet As SByte = poReader.ReadSByte()
    If sbRet = SByte.MinValue Then
      Return Nothing
    Else
      Return sbRet
    End If
  End Function

  ''' <summary>
  ''' Inverse of ETIReadInt8: Nothing is written as -128, so the byte count is the same either way.
  ''' </summary>
  Protected Sub ETIWriteInt8(ByVal poWriter As BinaryWriter, ByVal piValue As SByte?)
    If piValue.HasValue Then
      poWriter.Write(piValue.Value)
    Else
      poWriter.Write(SByte.MinValue)
    End If
    Return
  End Sub

  ''' <summary>
  ''' Unsigned types use MaxValue as the marker instead. Here 255 reads as Nothing.
  ''' </summary>
  Protected Function ETIReadUInt8(ByVal poReader As BinaryReader) As Byte?
    Dim bRet As Byte = poReader.ReadByte()
    If bRet = Byte.MaxValue Then
      Return Nothing
    Else
      Return bRet
    End If
  End Function

  Protected Sub ETIWriteUInt8(ByVal poWriter As BinaryWriter, ByVal piValue As Byte?)
    If piValue.HasValue Then
      poWriter.Write(piValue.Value)
    Else
      poWriter.Write(Byte.MaxValue)
    End If
    Return
  End Sub

  ''' <summary>
  ''' Same sentinel scheme on two bytes, with -32768 meaning absent.
  ''' </summary>
  Protected Function ETIReadInt16(ByVal poReader As BinaryReader) As Int16?
    Dim siRet As Int16 = poReader.ReadInt16()
    If siRet = Int16.MinValue Then
      Return Nothing
    Else
      Return siRet
    End If
  End Function

  Protected Sub ETIWriteInt16(ByVal poWriter As BinaryWriter, ByVal piValue As Int16?)
    If piValue.HasValue Then
      poWriter.Write(piValue.Value)
    Else
      poWriter.Write(Int16.MinValue)
    End If
    Return
  End Sub

  ''' <summary>
  ''' A 2-byte unsigned field where 65535 means absent.
  ''' </summary>
  Protected Function ETIReadUInt16(ByVal poReader As BinaryReader) As UInt16?
    Dim usRet As UInt16 = poReader.ReadUInt16()
    If usRet = UInt16.MaxValue Then
      Return Nothing
    Else
      Return usRet
    End If
  End Function

  Protected Sub ETIWriteUInt16(ByVal poWriter As BinaryWriter, ByVal piValue As UInt16?)
    If piValue.HasValue Then
      poWriter.Write(piValue.Value)
    Else
      poWriter.Write(UInt16.MaxValue)
    End If
    Return
  End Sub

  ''' <summary>
  ''' A 4-byte signed field where Int32.MinValue means absent.
  ''' </summary>
  Protected Function ETIReadInt32(ByVal poReader As BinaryReader) As Int32?
    Dim iRet As Int32 = poReader.ReadInt32()
    If iRet = Int32.MinValue Then
      Return Nothing
    Else
      Return iRet
    End If
  End Function

  Protected Sub ETIWriteInt32(ByVal poWriter As BinaryWriter, ByVal piValue As Int32?)
    If piValue.HasValue Then
      poWriter.Write(piValue.Value)
    Else
      poWriter.Write(Int32.MinValue)
    End If
    Return
  End Sub

  ''' <summary>
  ''' A 4-byte unsigned field where UInt32.MaxValue means absent. The request and response headers
  ''' read MsgSeqNum and SenderSubID this way.
  ''' </summary>
  Protected Function ETIReadUInt32(ByVal poReader As BinaryReader) As UInt32?
    Dim uRet As UInt32 = poReader.ReadUInt32()
    If uRet = UInt32.MaxValue Then
      Return Nothing
    Else
      Return uRet
    End If
  End Function

  Protected Sub ETIWriteUInt32(ByVal poWriter As BinaryWriter, ByVal piValue As UInt32?)
    If piValue.HasValue Then
      poWriter.Write(piValue.Value)
    Else
      poWriter.Write(UInt32.MaxValue)
    End If
    Return
  End Sub

  ''' <summary>
  ''' An 8-byte signed field where Int64.MinValue means absent.
  ''' </summary>
  Protected Function ETIReadInt64(ByVal poReader As BinaryReader) As Int64?
    Dim lRet As Int64 = poReader.ReadInt64()
    If lRet = Int64.MinValue Then
      Return Nothing
    Else
      Return lRet
    End If
  End Function

  Protected Sub ETIWriteInt64(ByVal poWriter As BinaryWriter, ByVal piValue As Int64?)
    If piValue.HasValue Then
      poWriter.Write(piValue.Value)
    Else
      poWriter.Write(Int64.MinValue)
    End If
    Return
  End Sub

  ''' <summary>
  ''' An 8-byte unsigned field where UInt64.MaxValue means absent. ETIReadUTCTimestamp and
  ''' ETIReadSeqNum rely on it.
  ''' </summary>
  Protected Function ETIReadUInt64(ByVal poReader As BinaryReader) As UInt64?
    Dim ulRet As UInt64 = poReader.ReadUInt64()
    If ulRet = UInt64.MaxValue Then
      Return Nothing
    Else
      Return ulRet
    End If
  End Function

  Protected Sub ETIWriteUInt64(ByVal poWriter As BinaryWriter, ByVal piValue As UInt64?)
    If piValue.HasValue Then
      poWriter.Write(piValue.Value)
    Else
      poWriter.Write(UInt64.MaxValue)
    End If
    Return
  End Sub

  ''' <summary>
  ''' Fixed point with eight decimals, stored as Int64 with Int64.MinValue as absent. For example,
  ''' raw 150000000 divides by 1e8 to give 1.5.
  ''' </summary>
  Protected Function ETIReadFloat(ByVal poReader As BinaryReader) As Double?
    Dim lRet As Int64 = poReader.ReadInt64()
    If lRet = Int64.MinValue Then
      Return Nothing
    Else
      Return Convert.ToDouble(lRet) / 100000000.0
    End If
  End Function

  ''' <summary>
  ''' Scales by 1e8. Convert.ToInt64 rounds to the nearest integer, with ties going to even. A
  ''' magnitude above about 9.22e10 overflows Int64 and throws OverflowException.
  ''' </summary>
  Protected Sub ETIWriteFloat(ByVal poWriter As BinaryWriter, ByVal piValue As Double?)
    If piValue.HasValue Then
      poWriter.Write(Convert.ToInt64(piValue.Value * 100000000.0))
    Else
      poWriter.Write(Int64.MinValue)
    End If
    Return
  End Sub

  ''' <summary>
  ''' Same scheme with six decimals. For example, raw 2500000 gives 2.5.
  ''' </summary>
  Protected Function ETIReadFloat6(ByVal poReader As BinaryReader) As Double?
    Dim lRet As Int64 = poReader.ReadInt64()
    If lRet = Int64.MinValue Then
      Return Nothing
    Else
      Return Convert.ToDouble(lRet) / 1000000.0
    End If
  End Function

  ''' <summary>
  ''' Scales by 1e6 before rounding. Values above about 9.22e12 overflow.
  ''' </summary>
  Protected Sub ETIWriteFloat6(ByVal poWriter As BinaryWriter, ByVal piValue As Double?)
    If piValue.HasValue Then
      poWriter.Write(Convert.ToInt64(piValue.Value * 1000000.0))
    Else
      poWriter.Write(Int64.MinValue)
    End If
    Return
  End Sub

  ''' <summary>
  ''' Seven-decimal variant. For example, raw 12345678 gives 1.2345678.
  ''' </summary>
  Protected Function ETIReadFloat7(ByVal poReader As BinaryReader) As Double?
    Dim lRet As Int64 = poReader.ReadInt64()
    If lRet = Int64.MinValue Then
      Return Nothing
    Else
      Return Convert.ToDouble(lRet) / 10000000.0
    End If
  End Function

  ''' <summary>
  ''' Scales by 1e7. The inverse of ETIReadFloat7.
  ''' </summary>
  Protected Sub ETIWriteFloat7(ByVal poWriter As BinaryWriter, ByVal piValue As Double?)
    If piValue.HasValue Then
      poWriter.Write(Convert.ToInt64(piValue.Value * 10000000.0))
    Else
      poWriter.Write(Int64.MinValue)
    End If
    Return
  End Sub

  ''' <summary>
  ''' Four-decimal variant, used by ETIReadQty for the later versions. For example, raw 12345 gives
  ''' 1.2345.
  ''' </summary>
  Protected Function ETIReadFloat4(ByVal poReader As BinaryReader) As Double?
    Dim lRet As Int64 = poReader.ReadInt64()
    If lRet = Int64.MinValue Then
      Return Nothing
    Else
      Return Convert.ToDouble(lRet) / 10000.0
    End If
  End Function

  ''' <summary>
  ''' Scales by 1e4. For example, 1.23456 becomes 12345.6, which rounds to 12346.
  ''' </summary>
  Protected Sub ETIWriteFloat4(ByVal poWriter As BinaryWriter, ByVal piValue As Double?)
    If piValue.HasValue Then
      poWriter.Write(Convert.ToInt64(piValue.Value * 10000.0))
    Else
      poWriter.Write(Int64.MinValue)
    End If
    Return
  End Sub

  ''' <summary>
  ''' Always consumes piLength bytes when piLength is positive. A zero first byte means absent.
  ''' Otherwise the bytes are decoded as ASCII, then trailing and leading nulls and whitespace are
  ''' trimmed. For example, bytes "AB" followed by two zeros give "AB". A length of zero or less
  ''' consumes nothing and returns Nothing.
  ''' </summary>
  Protected Function ETIReadString(ByVal poReader As BinaryReader, ByVal piLength As Int32) As String
    If piLength > 0 Then
      Dim baData As Byte() = poReader.ReadBytes(piLength)
      If baData(0) = 0 Then
        Return Nothing
      Else
        Return System.Text.Encoding.ASCII.GetString(baData).Trim(ControlChars.NullChar).Trim()
      End If
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Always emits exactly piLength bytes. Nothing becomes all zeros. A longer value is cut to
  ''' piLength, and a shorter one is space-padded: "AB" with length 4 becomes "AB  ", which
  ''' ETIReadString trims back to "AB". ASCII encoding turns non-ASCII characters into '?'.
  ''' </summary>
  Protected Sub ETIWriteString(ByVal poWriter As BinaryWriter, ByVal psValue As String, ByVal piLength As Int32)
    If piLength > 0 Then
      If psValue Is Nothing Then
        Dim baData As Byte() = New Byte(piLength - 1) {}
        baData(0) = 0
        poWriter.Write(baData)
      Else
        Dim sValue As String
        If psValue.Length > piLength Then
          sValue = psValue.Substring(0, piLength)
        Else
          sValue = psValue.PadRight(piLength)
        End If
        poWriter.Write(System.Text.ASCIIEncoding.ASCII.GetBytes(sValue))
      End If
    End If
    Return
  End Sub

  ''' <summary>
  ''' Unlike ETIReadString, this stops at the first zero byte and ignores everything after it. For
  ''' example, "AB", zero, "C" gives "AB". Without any zero byte it behaves like ETIReadString, and
  ''' it still consumes all piLength bytes.
  ''' </summary>
  Protected Function ETIReadTerminableString(ByVal poReader As BinaryReader, ByVal piLength As Int32) As String
    Dim i32Pos As Int32
    If piLength > 0 Then
      Dim baData As Byte() = poReader.ReadBytes(piLength)
      If baData(0) = 0 Then
        Return Nothing
      Else
        For i32Pos = 0 To piLength - 1
          If baData(i32Pos) = 0 Then
            Return System.Text.Encoding.ASCII.GetString(baData).Substring(0, i32Pos).Trim()
          End If
        Next
        Return System.Text.Encoding.ASCII.GetString(baData).Trim(ControlChars.NullChar).Trim()
      End If
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Writes the value bytes unpadded, then fills the rest of the width with zero bytes. For
  ''' example, "AB" with length 4 becomes 'A','B',0,0. The output is always exactly piLength bytes,
  ''' matching what ETIReadTerminableString consumes.
  ''' </summary>
  Protected Sub ETIWriteTerminableString(ByVal poWriter As BinaryWriter, ByVal psValue As String, ByVal piLength As Int32)
    If piLength > 0 Then
      If psValue Is Nothing Then
        Dim baData As Byte() = New Byte(piLength - 1) {}
        baData(0) = 0
        poWriter.Write(baData)
      Else
        Dim sValue As String
        If psValue.Length > piLength Then
          sValue = psValue.Substring(0, piLength)
        Else
          sValue = psValue
        End If
        poWriter.Write(System.Text.ASCIIEncoding.ASCII.GetBytes(sValue))
        If sValue.Length < piLength Then
          Dim baData As Byte() = New Byte(piLength - sValue.Length - 1) {}
          baData(0) = 0
          poWriter.Write(baData)
        End If
      End If
    End If
    Return
  End Sub

  ''' <summary>
  ''' Counter types share the unsigned sentinel rules of the matching integer width.
  ''' </summary>
  Protected Function ETIReadCounter8(ByVal poReader As BinaryReader) As Byte?
    Return ETIReadUInt8(poReader)
  End Function

  Protected Sub ETIWriteCounter8(ByVal poWriter As BinaryWriter, ByVal piValue As Byte?)
    ETIWriteUInt8(poWriter, piValue)
    Return
  End Sub

  Protected Function ETIReadCounter16(ByVal poReader As BinaryReader) As UInt16?
    Return ETIReadUInt16(poReader)
  End Function

  Protected Sub ETIWriteCounter16(ByVal poWriter As BinaryWriter, ByVal piValue As UInt16?)
    ETIWriteUInt16(poWriter, piValue)
    Return
  End Sub

  ''' <summary>
  ''' The date travels as a plain UInt32 with the UInt32 sentinel. No date conversion happens here.
  ''' </summary>
  Protected Function ETIReadLocalMktDate(ByVal poReader As BinaryReader) As UInt32?
    Return ETIReadUInt32(poReader)
  End Function

  Protected Sub ETIWriteLocalMktDate(ByVal poWriter As BinaryWriter, ByVal piValue As UInt32?)
    ETIWriteUInt32(poWriter, piValue)
    Return
  End Sub

  ''' <summary>
  ''' Prices use the eight-decimal fixed point of ETIReadFloat.
  ''' </summary>
  Protected Function ETIReadPriceType(ByVal poReader As BinaryReader) As Double?
    Return ETIReadFloat(poReader)
  End Function

  Protected Sub ETIWritePriceType(ByVal poWriter As BinaryWriter, ByVal piValue As Double?)
    ETIWriteFloat(poWriter, piValue)
    Return
  End Sub

  ''' <summary>
  ''' Qty width and scale depend on MessageVersion. The earlier listed versions store a whole-number
  ''' Int32, and the later ones an Int64 with four decimals. A version in neither list consumes no
  ''' bytes and returns Nothing.
  ''' </summary>
  Protected Function ETIReadQty(ByVal poReader As BinaryReader) As Double?
    Select Case Me.MessageVersion
      Case 1, 2, 25, 30, 40, 50, 60, 61
        Return ETIReadInt32(poReader)
      Case 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
        Return ETIReadFloat4(poReader)
    End Select
    Return Nothing
  End Function

  ''' <summary>
  ''' For the Int32 versions, Convert.ToInt32 rounds ties to even, so 2.5 writes 2 and 3.5 writes 4.
  ''' A version in neither list writes nothing, matching ETIReadQty.
  ''' </summary>
  Protected Sub ETIWriteQty(ByVal poWriter As BinaryWriter, ByVal piValue As Double?)
    Select Case Me.MessageVersion
      Case 1, 2, 25, 30, 40, 50, 60, 61
        ETIWriteInt32(poWriter, If(piValue.HasValue, CType(Convert.ToInt32(piValue.Value), Int32?), Nothing))
      Case 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
        ETIWriteFloat4(poWriter, piValue)
    End Select
  End Sub

  ''' <summary>
  ''' Sequence numbers are full UInt64 values, and UInt64.MaxValue reads as absent.
  ''' </summary>
  Protected Function ETIReadSeqNum(ByVal poReader As BinaryReader) As UInt64?
    Return ETIReadUInt64(poReader)
  End Function

  Protected Sub ETIWriteSeqNum(ByVal poWriter As BinaryWriter, ByVal piValue As UInt64?)
    ETIWriteUInt64(poWriter, piValue)
    Return
  End Sub

  ''' <summary>
  ''' The wire value is nanoseconds since the epoch. Integer division by 100 gives .NET ticks and
  ''' drops the remainder. For example, 1000000150 ns becomes 10000001 ticks, which is epoch plus
  ''' 1.0000001 s with the last 50 ns lost.
  ''' </summary>
  Protected Function ETIReadUTCTimestamp(ByVal poReader As BinaryReader) As Date?
    Dim ulNanos As UInt64? = ETIReadUInt64(poReader)
    If ulNanos.HasValue Then
      Return mdEpoch.AddTicks(Convert.ToInt64(ulNanos.Value \ 100UL))
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Converts ticks back to nanoseconds by multiplying by 100. Subtract ignores DateTimeKind, so a
  ''' Local date is treated as if it were UTC. A date before 1970 gives negative ticks, and
  ''' Convert.ToUInt64 then throws OverflowException.
  ''' </summary>
  Protected Sub ETIWriteUTCTimestamp(ByVal poWriter As BinaryWriter, ByVal pdValue As Date?)
    If pdValue.HasValue Then
      Dim ulValue As UInt64? = Convert.ToUInt64((pdValue.Value.Subtract(mdEpoch)).Ticks * 100L)
      ETIWriteUInt64(poWriter, ulValue)
    Else
      ETIWriteUInt64(poWriter, Nothing)
    End If
    Return
  End Sub

  ''' <summary>
  ''' BinaryReader.ReadChar decodes one character using the reader's encoding. A null character
  ''' means absent.
  ''' </summary>
  Protected Function ETIReadChar(ByVal poReader As BinaryReader) As Char?
    Dim cRet As Char = poReader.ReadChar()
    If cRet = ControlChars.NullChar Then
      Return Nothing
    Else
      Return cRet
    End If
  End Function

  ''' <summary>
  ''' Absent is written as a single zero byte, which ETIReadChar reads back as the null character. A
  ''' present value goes through the writer's encoding.
  ''' </summary>
  Protected Sub ETIWriteChar(ByVal poWriter As BinaryWriter, ByVal piValue As Char?)
    If piValue.HasValue Then
      poWriter.Write(piValue.Value)
    Else
      poWriter.Write(CByte(0))
    End If
    Return
  End Sub

  ''' <summary>
  ''' Returns the raw bytes only if at least one byte is non-zero. An all-zero field, like ApplMsgID
  ''' when unset, comes back as Nothing.
  ''' </summary>
  Protected Function ETIReadData(ByVal poReader As BinaryReader, ByVal piLength As Int32) As Byte()
    If piLength > 0 Then
      Dim baData As Byte() = poReader.ReadBytes(piLength)
      For Each bByte As Byte In baData
        If bByte <> 0 Then
          Return baData
        End If
      Next bByte
      Return Nothing
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Emits exactly piLength bytes. Nothing becomes all zeros. A longer array is cut to piLength. A
  ''' shorter one is written whole and then zero-filled; for example, 10 bytes in a 16-byte field
  ''' get six trailing zeros.
  ''' </summary>
  Protected Sub ETIWriteData(ByVal poWriter As BinaryWriter, ByVal pbValue() As Byte, ByVal piLength As Int32)
    If piLength > 0 Then
      If pbValue Is Nothing Then
        For iPos As Int32 = 0 To piLength - 1
          poWriter.Write(CByte(0))
        Next iPos
      Else
        If pbValue.Length > piLength Then
          poWriter.Write(pbValue, 0, piLength)
        Else
          poWriter.Write(pbValue)
        End If
        For iPos As Int32 = pbValue.Length To piLength - 1
          poWriter.Write(CByte(0))
        Next iPos
      End If
    End If
    Return
  End Sub

  ''' <summary>
  ''' Consumes piLength filler bytes and discards the decoded string, so the reader stays aligned
  ''' with the next field.
  ''' </summary>
  Protected Sub ETIReadPad(ByVal poReader As BinaryReader, ByVal piLength As Int32)
    If piLength > 0 Then
      ETIReadString(poReader, piLength)
    End If
    Return
  End Sub

  ''' <summary>
  ''' A string of null characters encodes to zero bytes in ASCII, so this writes piLength zero
  ''' bytes. That mirrors ETIReadPad.
  ''' </summary>
  Protected Sub ETIWritePad(ByVal poWriter As BinaryWriter, ByVal piLength As Int32)
    If piLength > 0 Then
      ETIWriteString(poWriter, "".PadLeft(piLength, ControlChars.NullChar), piLength)
    End If
    Return
  End Sub

  ''' <summary>
  ''' Request header layout is MsgSeqNum then SenderSubID, 8 bytes in total. ReadRequestHeader must
  ''' use the same order.
  ''' </summary>
  Protected Sub WriteRequestHeader(ByVal poWriter As BinaryWriter)
    ETIWriteUInt32(poWriter, Me.MsgSeqNum)
    ETIWriteUInt32(poWriter, Me.SenderSubID)
    Return
  End Sub

  Protected Sub ReadRequestHeader(ByVal poReader As BinaryReader)
    Me.MsgSeqNum = ETIReadUInt32(poReader)
    Me.SenderSubID = ETIReadUInt32(poReader)
    Return
  End Sub

  ''' <summary>
  ''' The Trace helpers pass the nullable values straight to XMLUtil.SaveAttribute. What an absent
  ''' value produces depends on that helper.
  ''' </summary>
  Protected Sub TraceRequestHeader(ByVal poRoot As XmlNode)
    XMLUtil.SaveAttribute(poRoot, "MsgSeqNum", Me.MsgSeqNum)
    XMLUtil.SaveAttribute(poRoot, "SenderSubID", Me.SenderSubID)
    Return
  End Sub

  ''' <summary>
  ''' Response header is RequestTime, SendingTime, MsgSeqNum and 4 filler bytes: 8+8+4+4 = 24 bytes.
  ''' </summary>
  Protected Sub WriteResponseHeader(ByVal poWriter As BinaryWriter)
    ETIWriteUTCTimestamp(poWriter, Me.RequestTime)
    ETIWriteUTCTimestamp(poWriter, Me.SendingTime)
    ETIWriteUInt32(poWriter, Me.MsgSeqNum)
    ETIWritePad(poWriter, 4)
    Return
  End Sub

  ''' <summary>
  ''' Reads the fields in the same order as WriteResponseHeader, including the 4 filler bytes, so
  ''' the next field starts at byte 24.
  ''' </summary>
  Protected Sub ReadResponseHeader(ByVal poReader As BinaryReader)
    Me.RequestTime = ETIReadUTCTimestamp(poReader)
    Me.SendingTime = ETIReadUTCTimestamp(poReader)
    Me.MsgSeqNum = ETIReadUInt32(poReader)
    ETIReadPad(poReader, 4)
    Return
  End Sub

  Protected Sub TraceResponseHeader(ByVal poRoot As XmlNode)
    XMLUtil.SaveAttribute(poRoot, "RequestTime", Me.RequestTime)
    XMLUtil.SaveAttribute(poRoot, "SendingTime", Me.SendingTime)
    XMLUtil.SaveAttribute(poRoot, "MsgSeqNum", Me.MsgSeqNum)
    Return
  End Sub

  ''' <summary>
  ''' The notification header is only the 8-byte SendingTime.
  ''' </summary>
  Protected Sub WriteNotifHeader(ByVal poWriter As BinaryWriter)
    ETIWriteUTCTimestamp(poWriter, Me.SendingTime)
    Return
  End Sub

  Protected Sub ReadNotifHeader(ByVal poReader As BinaryReader)
    Me.SendingTime = ETIReadUTCTimestamp(poReader)
    Return
  End Sub

  Protected Sub TraceNotifHeader(ByVal poRoot As XmlNode)
    XMLUtil.SaveAttribute(poRoot, "SendingTime", Me.SendingTime)
    Return
  End Sub

  ''' <summary>
  ''' This header is 8+8+4+2+1+1+1+7 = 32 bytes. ApplResendFlag comes before ApplID here, but the ME
  ''' variant below uses the opposite order.
  ''' </summary>
  Protected Sub WriteRBCHeader(ByVal poWriter As BinaryWriter)
    ETIWriteUTCTimestamp(poWriter, Me.SendingTime)
    ETIWriteUInt64(poWriter, Me.ApplSeqNum)
    ETIWriteUInt32(poWriter, Me.ApplSubID)
    ETIWriteUInt16(poWriter, Me.PartitionID)
    ETIWriteUInt8(poWriter, Me.ApplResendFlag)
    ETIWriteUInt8(poWriter, Me.ApplID)
    ETIWriteUInt8(poWriter, Me.LastFragment)
    ETIWritePad(poWriter, 7)
    Return
  End Sub

  ''' <summary>
  ''' Mirrors WriteRBCHeader field by field. Swapping any two reads would silently misassign values
  ''' of the same width.
  ''' </summary>
  Protected Sub ReadRBCHeader(ByVal poReader As BinaryReader)
    Me.SendingTime = ETIReadUTCTimestamp(poReader)
    Me.ApplSeqNum = ETIReadUInt64(poReader)
    Me.ApplSubID = ETIReadUInt32(poReader)
    Me.PartitionID = ETIReadUInt16(poReader)
    Me.ApplResendFlag = ETIReadUInt8(poReader)
    Me.ApplID = ETIReadUInt8(poReader)
    Me.LastFragment = ETIReadUInt8(poReader)
    ETIReadPad(poReader, 7)
    Return
  End Sub

  ''' <summary>
  ''' Records only the fields this layout carries.
  ''' </summary>
  Protected Sub TraceRBCHeader(ByVal poRoot As XmlNode)
    XMLUtil.SaveAttribute(poRoot, "SendingTime", Me.SendingTime)
    XMLUtil.SaveAttribute(poRoot, "ApplSeqNum", Me.ApplSeqNum)
    XMLUtil.SaveAttribute(poRoot, "ApplSubID", Me.ApplSubID)
    XMLUtil.SaveAttribute(poRoot, "PartitionID", Me.PartitionID)
    XMLUtil.SaveAttribute(poRoot, "ApplResendFlag", Me.ApplResendFlag)
    XMLUtil.SaveAttribute(poRoot, "ApplID", Me.ApplID)
    XMLUtil.SaveAttribute(poRoot, "LastFragment", Me.LastFragment)
    Return
  End Sub

  ''' <summary>
  ''' Versions 1 and 2 carry two timestamps: 8+8+4+2+16+1+1+1+7 = 48 bytes. The other listed
  ''' versions add NotificationIn before SendingTime, giving 56 bytes. An unlisted version writes
  ''' nothing.
  ''' </summary>
  Protected Sub WriteRBCHeaderME(ByVal poWriter As BinaryWriter)
    Select Case Me.MessageVersion
      Case 1, 2
        ETIWriteUTCTimestamp(poWriter, Me.TrdRegTSTimeOut)
        ETIWriteUTCTimestamp(poWriter, Me.SendingTime)
        ETIWriteUInt32(poWriter, Me.ApplSubID)
        ETIWriteUInt16(poWriter, Me.PartitionID)
        ETIWriteData(poWriter, Me.ApplMsgID, 16)
        ETIWriteUInt8(poWriter, Me.ApplID)
        ETIWriteUInt8(poWriter, Me.ApplResendFlag)
        ETIWriteUInt8(poWriter, Me.LastFragment)
        ETIWritePad(poWriter, 7)
      Case 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
        ETIWriteUTCTimestamp(poWriter, Me.TrdRegTSTimeOut)
        ETIWriteUTCTimestamp(poWriter, Me.NotificationIn)
        ETIWriteUTCTimestamp(poWriter, Me.SendingTime)
        ETIWriteUInt32(poWriter, Me.ApplSubID)
        ETIWriteUInt16(poWriter, Me.PartitionID)
        ETIWriteData(poWriter, Me.ApplMsgID, 16)
        ETIWriteUInt8(poWriter, Me.ApplID)
        ETIWriteUInt8(poWriter, Me.ApplResendFlag)
        ETIWriteUInt8(poWriter, Me.LastFragment)
        ETIWritePad(poWriter, 7)
    End Select
    Return
  End Sub

  ''' <summary>
  ''' For versions 1 and 2 NotificationIn is not in the stream, so it keeps whatever value it
  ''' already had. An unlisted version consumes no bytes.
  ''' </summary>
  Protected Sub ReadRBCHeaderME(ByVal poReader As BinaryReader)
    Select Case Me.MessageVersion
      Case 1, 2
        Me.TrdRegTSTimeOut = ETIReadUTCTimestamp(poReader)
        Me.SendingTime = ETIReadUTCTimestamp(poReader)
        Me.ApplSubID = ETIReadUInt32(poReader)
        Me.PartitionID = ETIReadUInt16(poReader)
        Me.ApplMsgID = ETIReadData(poReader, 16)
        Me.ApplID = ETIReadUInt8(poReader)
        Me.ApplResendFlag = ETIReadUInt8(poReader)
        Me.LastFragment = ETIReadUInt8(poReader)
        ETIReadPad(poReader, 7)
      Case 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
        Me.TrdRegTSTimeOut = ETIReadUTCTimestamp(poReader)
        Me.NotificationIn = ETIReadUTCTimestamp(poReader)
        Me.SendingTime = ETIReadUTCTimestamp(poReader)
        Me.ApplSubID = ETIReadUInt32(poReader)
        Me.PartitionID = ETIReadUInt16(poReader)
        Me.ApplMsgID = ETIReadData(poReader, 16)
        Me.ApplID = ETIReadUInt8(poReader)
        Me.ApplResendFlag = ETIReadUInt8(poReader)
        Me.LastFragment = ETIReadUInt8(poReader)
        ETIReadPad(poReader, 7)
    End Select
    Return
  End Sub

  ''' <summary>
  ''' Emits NotificationIn for every version, even those whose layout lacks it.
  ''' </summary>
  Protected Sub TraceRBCHeaderME(ByVal poRoot As XmlNode)
    XMLUtil.SaveAttribute(poRoot, "TrdRegTSTimeOut", Me.TrdRegTSTimeOut)
    XMLUtil.SaveAttribute(poRoot, "NotificationIn", Me.NotificationIn)
    XMLUtil.SaveAttribute(poRoot, "SendingTime", Me.SendingTime)
    XMLUtil.SaveAttribute(poRoot, "ApplSubID", Me.ApplSubID)
    XMLUtil.SaveAttribute(poRoot, "PartitionID", Me.PartitionID)
    XMLUtil.SaveAttribute(poRoot, "ApplMsgID", Me.ApplMsgID)
    XMLUtil.SaveAttribute(poRoot, "ApplID", Me.ApplID)
    XMLUtil.SaveAttribute(poRoot, "ApplResendFlag", Me.ApplResendFlag)
    XMLUtil.SaveAttribute(poRoot, "LastFragment", Me.LastFragment)
    Return
  End Sub

  ''' <summary>
  ''' This header is SendingTime, ApplSubID, ApplID, LastFragment and 2 filler bytes: 8+4+1+1+2 = 16
  ''' bytes.
  ''' </summary>
  Protected Sub WriteNRBCHeader(ByVal poWriter As BinaryWriter)
    ETIWriteUTCTimestamp(poWriter, Me.SendingTime)
    ETIWriteUInt32(poWriter, Me.ApplSubID)
    ETIWriteUInt8(poWriter, Me.ApplID)
    ETIWriteUInt8(poWriter, Me.LastFragment)
    ETIWritePad(poWriter, 2)
    Return
  End Sub

  ''' <summary>
  ''' Same order and widths as WriteNRBCHeader.
  ''' </summary>
  Protected Sub ReadNRBCHeader(ByVal poReader As BinaryReader)
    Me.SendingTime = ETIReadUTCTimestamp(poReader)
    Me.ApplSubID = ETIReadUInt32(poReader)
    Me.ApplID = ETIReadUInt8(poReader)
    Me.LastFragment = ETIReadUInt8(poReader)
    ETIReadPad(poReader, 2)
    Return
  End Sub

  Protected Sub TraceNRBCHeader(ByVal poRoot As XmlNode)
    XMLUtil.SaveAttribute(poRoot, "SendingTime", Me.SendingTime)
    XMLUtil.SaveAttribute(poRoot, "ApplSubID", Me.ApplSubID)
    XMLUtil.SaveAttribute(poRoot, "ApplID", Me.ApplID)
    XMLUtil.SaveAttribute(poRoot, "LastFragment", Me.LastFragment)
    Return
  End Sub

  ''' <summary>
  ''' The timestamp set depends on version. Version 1 has four timestamps (40 bytes in total).
  ''' Versions 2 to 61 add RequestOut and ResponseIn (56 bytes). Versions 70 and later drop
  ''' RequestOut again (48 bytes). Each layout ends with MsgSeqNum, LastFragment and 3 filler bytes.
  ''' </summary>
  Protected Sub WriteNRResponseHeaderME(ByVal poWriter As BinaryWriter)
    Select Case Me.MessageVersion
      Case 1
        ETIWriteUTCTimestamp(poWriter, Me.RequestTime)
        ETIWriteUTCTimestamp(poWriter, Me.TrdRegTSTimeIn)
        ETIWriteUTCTimestamp(poWriter, Me.TrdRegTSTimeOut)
        ETIWriteUTCTimestamp(poWriter, Me.SendingTime)
        ETIWriteUInt32(poWriter, Me.MsgSeqNum)
        ETIWriteUInt8(poWriter, Me.LastFragment)
        ETIWritePad(poWriter, 3)
      Case 2, 25, 30, 40, 50, 60, 61
        ETIWriteUTCTimestamp(poWriter, Me.RequestTime)
        ETIWriteUTCTimestamp(poWriter, Me.RequestOut)
        ETIWriteUTCTimestamp(poWriter, Me.TrdRegTSTimeIn)
        ETIWriteUTCTimestamp(poWriter, Me.TrdRegTSTimeOut)
        ETIWriteUTCTimestamp(poWriter, Me.ResponseIn)
        ETIWriteUTCTimestamp(poWriter, Me.SendingTime)
        ETIWriteUInt32(poWriter, Me.MsgSeqNum)
        ETIWriteUInt8(poWriter, Me.LastFragment)
        ETIWritePad(poWriter, 3)
      Case 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
        ETIWriteUTCTimestamp(poWriter, Me.RequestTime)
        ETIWriteUTCTimestamp(poWriter, Me.TrdRegTSTimeIn)
        ETIWriteUTCTimestamp(poWriter, Me.TrdRegTSTimeOut)
        ETIWriteUTCTimestamp(poWriter, Me.ResponseIn)
        ETIWriteUTCTimestamp(poWriter, Me.SendingTime)
        ETIWriteUInt32(poWriter, Me.MsgSeqNum)
        ETIWriteUInt8(poWriter, Me.LastFragment)
        ETIWritePad(poWriter, 3)
    End Select
    Return
  End Sub

  ''' <summary>
  ''' Fields not in the chosen layout are left untouched. For example, RequestOut is not assigned
  ''' for version 70 or later, and neither RequestOut nor ResponseIn is assigned for version 1.
  ''' </summary>
  Protected Sub ReadNRResponseHeaderME(ByVal poReader As BinaryReader)
    Select Case Me.MessageVersion
      Case 1
        Me.RequestTime = ETIReadUTCTimestamp(poReader)
        Me.TrdRegTSTimeIn = ETIReadUTCTimestamp(poReader)
        Me.TrdRegTSTimeOut = ETIReadUTCTimestamp(poReader)
        Me.SendingTime = ETIReadUTCTimestamp(poReader)
        Me.MsgSeqNum = ETIReadUInt32(poReader)
        Me.LastFragment = ETIReadUInt8(poReader)
        ETIReadPad(poReader, 3)
      Case 2, 25, 30, 40, 50, 60, 61
        Me.RequestTime = ETIReadUTCTimestamp(poReader)
        Me.RequestOut = ETIReadUTCTimestamp(poReader)
        Me.TrdRegTSTimeIn = ETIReadUTCTimestamp(poReader)
        Me.TrdRegTSTimeOut = ETIReadUTCTimestamp(poReader)
        Me.ResponseIn = ETIReadUTCTimestamp(poReader)
        Me.SendingTime = ETIReadUTCTimestamp(poReader)
        Me.MsgSeqNum = ETIReadUInt32(poReader)
        Me.LastFragment = ETIReadUInt8(poReader)
        ETIReadPad(poReader, 3)
      Case 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
        Me.RequestTime = ETIReadUTCTimestamp(poReader)
        Me.TrdRegTSTimeIn = ETIReadUTCTimestamp(poReader)
        Me.TrdRegTSTimeOut = ETIReadUTCTimestamp(poReader)
        Me.ResponseIn = ETIReadUTCTimestamp(poReader)
        Me.SendingTime = ETIReadUTCTimestamp(poReader)
        Me.MsgSeqNum = ETIReadUInt32(poReader)
        Me.LastFragment = ETIReadUInt8(poReader)
        ETIReadPad(poReader, 3)
    End Select
    Return
  End Sub

  ''' <summary>
  ''' Writes all eight attributes regardless of version, including fields the version does not
  ''' carry.
  ''' </summary>
  Protected Sub TraceNRResponseHeaderME(ByVal poRoot As XmlNode)
    XMLUtil.SaveAttribute(poRoot, "RequestTime", Me.RequestTime)
    XMLUtil.SaveAttribute(poRoot, "RequestOut", Me.RequestOut)
    XMLUtil.SaveAttribute(poRoot, "TrdRegTSTimeIn", Me.TrdRegTSTimeIn)
    XMLUtil.SaveAttribute(poRoot, "TrdRegTSTimeOut", Me.TrdRegTSTimeOut)
    XMLUtil.SaveAttribute(poRoot, "ResponseIn", Me.ResponseIn)
    XMLUtil.SaveAttribute(poRoot, "SendingTime", Me.SendingTime)
    XMLUtil.SaveAttribute(poRoot, "MsgSeqNum", Me.MsgSeqNum)
    XMLUtil.SaveAttribute(poRoot, "LastFragment", Me.LastFragment)
    Return
  End Sub

  ''' <summary>
  ''' Uses the same per-version timestamp sets as WriteNRResponseHeaderME, followed by MsgSeqNum,
  ''' PartitionID, ApplID, the 16-byte ApplMsgID and LastFragment, with no filler. That gives 56
  ''' bytes for version 1, 72 for versions 2 to 61 and 64 from version 70.
  ''' </summary>
  Protected Sub WriteResponseHeaderME(ByVal poWriter As BinaryWriter)
    Select Case Me.MessageVersion
      Case 1
        ETIWriteUTCTimestamp(poWriter, Me.RequestTime)
        ETIWriteUTCTimestamp(poWriter, Me.TrdRegTSTimeIn)
        ETIWriteUTCTimestamp(poWriter, Me.TrdRegTSTimeOut)
        ETIWriteUTCTimestamp(poWriter, Me.SendingTime)
        ETIWriteUInt32(poWriter, Me.MsgSeqNum)
        ETIWriteUInt16(poWriter, Me.PartitionID)
        ETIWriteUInt8(poWriter, Me.ApplID)
        ETIWriteData(poWriter, Me.ApplMsgID, 16)
        ETIWriteUInt8(poWriter, Me.LastFragment)
      Case 2, 25, 30, 40, 50, 60, 61
        ETIWriteUTCTimestamp(poWriter, Me.RequestTime)
        ETIWriteUTCTimestamp(poWriter, Me.RequestOut)
        ETIWriteUTCTimestamp(poWriter, Me.TrdRegTSTimeIn)
        ETIWriteUTCTimestamp(poWriter, Me.TrdRegTSTimeOut)
        ETIWriteUTCTimestamp(poWriter, Me.ResponseIn)
        ETIWriteUTCTimestamp(poWriter, Me.SendingTime)
        ETIWriteUInt32(poWriter, Me.MsgSeqNum)
        ETIWriteUInt16(poWriter, Me.PartitionID)
        ETIWriteUInt8(poWriter, Me.ApplID)
        ETIWriteData(poWriter, Me.ApplMsgID, 16)
        ETIWriteUInt8(poWriter, Me.LastFragment)
      Case 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
        ETIWriteUTCTimestamp(poWriter, Me.RequestTime)
        ETIWriteUTCTimestamp(poWriter, Me.TrdRegTSTimeIn)
        ETIWriteUTCTimestamp(poWriter, Me.TrdRegTSTimeOut)
        ETIWriteUTCTimestamp(poWriter, Me.ResponseIn)
        ETIWriteUTCTimestamp(poWriter, Me.SendingTime)
        ETIWriteUInt32(poWriter, Me.MsgSeqNum)
        ETIWriteUInt16(poWriter, Me.PartitionID)
        ETIWriteUInt8(poWriter, Me.ApplID)
        ETIWriteData(poWriter, Me.ApplMsgID, 16)
        ETIWriteUInt8(poWriter, Me.LastFragment)
    End Select
    Return
  End Sub

  ''' <summary>
  ''' Mirrors WriteResponseHeaderME branch by branch. A branch missing a field leaves that field's
  ''' previous value in place.
  ''' </summary>
  Protected Sub ReadResponseHeaderME(ByVal poReader As BinaryReader)
    Select Case Me.MessageVersion
      Case 1
        Me.RequestTime = ETIReadUTCTimestamp(poReader)
        Me.TrdRegTSTimeIn = ETIReadUTCTimestamp(poReader)
        Me.TrdRegTSTimeOut = ETIReadUTCTimestamp(poReader)
        Me.SendingTime = ETIReadUTCTimestamp(poReader)
        Me.MsgSeqNum = ETIReadUInt32(poReader)
        Me.PartitionID = ETIReadUInt16(poReader)
        Me.ApplID = ETIReadUInt8(poReader)
        Me.ApplMsgID = ETIReadData(poReader, 16)
        Me.LastFragment = ETIReadUInt8(poReader)
      Case 2, 25, 30, 40, 50, 60, 61
        Me.RequestTime = ETIReadUTCTimestamp(poReader)
        Me.RequestOut = ETIReadUTCTimestamp(poReader)
        Me.TrdRegTSTimeIn = ETIReadUTCTimestamp(poReader)
        Me.TrdRegTSTimeOut = ETIReadUTCTimestamp(poReader)
        Me.ResponseIn = ETIReadUTCTimestamp(poReader)
        Me.SendingTime = ETIReadUTCTimestamp(poReader)
        Me.MsgSeqNum = ETIReadUInt32(poReader)
        Me.PartitionID = ETIReadUInt16(poReader)
        Me.ApplID = ETIReadUInt8(poReader)
        Me.ApplMsgID = ETIReadData(poReader, 16)
        Me.LastFragment = ETIReadUInt8(poReader)
      Case 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
        Me.RequestTime = ETIReadUTCTimestamp(poReader)
        Me.TrdRegTSTimeIn = ETIReadUTCTimestamp(poReader)
        Me.TrdRegTSTimeOut = ETIReadUTCTimestamp(poReader)
        Me.ResponseIn = ETIReadUTCTimestamp(poReader)
        Me.SendingTime = ETIReadUTCTimestamp(poReader)
        Me.MsgSeqNum = ETIReadUInt32(poReader)
        Me.PartitionID = ETIReadUInt16(poReader)
        Me.ApplID = ETIReadUInt8(poReader)
        Me.ApplMsgID = ETIReadData(poReader, 16)
        Me.LastFragment = ETIReadUInt8(poReader)
    End Select
    Return
  End Sub

  ''' <summary>
  ''' Records every response-header field, including ApplMsgID as a byte array, whatever the
  ''' version.
  ''' </summary>
  Protected Sub TraceResponseHeaderME(ByVal poRoot As XmlNode)
    XMLUtil.SaveAttribute(poRoot, "RequestTime", Me.RequestTime)
    XMLUtil.SaveAttribute(poRoot, "RequestOut", Me.RequestOut)
    XMLUtil.SaveAttribute(poRoot, "TrdRegTSTimeIn", Me.TrdRegTSTimeIn)
    XMLUtil.SaveAttribute(poRoot, "TrdRegTSTimeOut", Me.TrdRegTSTimeOut)
    XMLUtil.SaveAttribute(poRoot, "ResponseIn", Me.ResponseIn)
    XMLUtil.SaveAttribute(poRoot, "SendingTime", Me.SendingTime)
    XMLUtil.SaveAttribute(poRoot, "MsgSeqNum", Me.MsgSeqNum)
    XMLUtil.SaveAttribute(poRoot, "PartitionID", Me.PartitionID)
    XMLUtil.SaveAttribute(poRoot, "ApplID", Me.ApplID)
    XMLUtil.SaveAttribute(poRoot, "ApplMsgID", Me.ApplMsgID)
    XMLUtil.SaveAttribute(poRoot, "LastFragment", Me.LastFragment)
    Return
  End Sub

End Class
