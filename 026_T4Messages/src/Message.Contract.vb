' Serializes a depth-of-market snapshot for one contract, made of a header and a list of
' per-market quotes, to and from bytes and XML in two wire layouts. MsgContractQuote writes
' fixed-width integers whose byte widths are chosen per message from the data. Its later fields
' are appended as extra passes over the quotes, so ParseMessageBytes can stop early for lower
' message versions and fill prices from tick counts instead. MsgContractQuoteD writes everything
' in one pass per quote, using 7-bit variable-length integers, an optional market number in place
' of the market string, and each time relative to the previous quote's. Its conversion constructor
' copies a MsgContractQuote into that layout, keeping prices but not tick counts. In both classes
' the reader must consume fields in exactly the order the builder wrote them, and a price is
' present only when its matching volume is above zero.
Imports System.IO
Imports System.Xml

''' <summary>
'''    Depth of Market snapshot for a specific instrument
''' </summary>
<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgContractQuote
  Inherits Message

  ''' <summary>
  ''' BuildMessageBytes always writes the full layout for this version, while ParseMessageBytes
  ''' checks MessageVersion so that data written with versions 1 to 3 still parses.
  ''' </summary>
  Private Const mciMessageVersion As Short = 4

  Public ExchangeID As String
  Public ContractID As String
  Public Mode As MarketMode
  Public Group As String
  Public Delayed As Boolean
  ''' <summary>
  ''' Left at -1 when parsing version 1 data, which carries no sequence field.
  ''' </summary>
  Public Sequence As Integer
  Public Quotes As List(Of Quote)

  Public Sub New()
    MyBase.New(MessageType.ContractQuote, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    ' The incoming data's version is passed together with the version this class writes, so the
    ' base class keeps both.
    MyBase.New(MessageType.ContractQuote, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True,
               False)
  End Sub

  ''' <summary>
  ''' Gives every field an empty value so that building a fresh message never meets a Nothing string
  ''' or list.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    ContractID = ""
    Mode = MarketMode.Unknown
    Quotes = New List(Of Quote)
    Group = ""
    Delayed = False
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lsResult As New MemoryStream
    Dim lsrResult As New BinaryWriter(lsResult, System.Text.Encoding.UTF8)
    Dim lBaseTime As Long = 0
    Dim luSizeTime As IntSize = IntSize.Byte
    Dim luSizeVolume As IntSize = IntSize.Byte
    Dim luSizePrice As IntSize = IntSize.Byte
    Dim lMaxTime As Long = 0

    For Each lOQuote In Quotes
      If lOQuote.Time.Ticks > 0 AndAlso (lBaseTime = 0 OrElse lOQuote.Time.Ticks < lBaseTime) Then
        lBaseTime = lOQuote.Time.Ticks
      End If
      ' Each quote is written as its offset from lBaseTime. lBaseTime is the ticks of the
      ' smallest nonzero quote Time, and a zero Time is written as offset 0.
      ' Example: times of 1000 and 1250 ticks give base 1000 and offsets 0 and 250. The quotes
      ' in the list keep their absolute times.
      lMaxTime = Math.Max(lMaxTime, lOQuote.Time.Ticks)
      ' Each size is fed back into the next call, so the price and volume sizes cover every
      ' quote, and the time size covers the largest offset. The reader then uses one size for
      ' every quote's time, price or volume field.
      luSizePrice = GetMaxLongSize(lOQuote.BidTicks, luSizePrice)
      luSizePrice = GetMaxLongSize(lOQuote.OfferTicks, luSizePrice)
      luSizePrice = GetMaxLongSize(lOQuote.BidRealTicks, luSizePrice)
      luSizePrice = GetMaxLongSize(lOQuote.OfferRealTicks, luSizePrice)
      luSizeVolume = GetMaxLongSize(lOQuote.BidVolume, luSizeVolume)
      luSizeVolume = GetMaxLongSize(lOQuote.OfferVolume, luSizeVolume)
      luSizeVolume = GetMaxLongSize(lOQuote.BidRealVolume, luSizeVolume)
      luSizeVolume = GetMaxLongSize(lOQuote.OfferRealVolume, luSizeVolume)
    Next lOQuote
    ' If no quote has a nonzero time, both the base and the maximum stay 0, so a difference of 0
    ' is sized.
    luSizeTime = GetMaxLongSize(lMaxTime - lBaseTime, luSizeTime)
    'And that's how it's actually built
    WriteShortString(lsrResult, ExchangeID)
    WriteShortString(lsrResult, ContractID)
    ' The header is: exchange, contract, mode byte, 8-byte base time, then the time, price and
    ' volume widths as one byte each in that order, then a 4-byte count. ParseMessageBytes reads
    ' the widths in the same order, price before volume, so they must not be reordered.
    WriteInt(lsrResult, Mode, IntSize.Byte)
    lsrResult.Write(lBaseTime)
    WriteInt(lsrResult, luSizeTime, IntSize.Byte)
    WriteInt(lsrResult, luSizePrice, IntSize.Byte)
    WriteInt(lsrResult, luSizeVolume, IntSize.Byte)
    lsrResult.Write(Quotes.Count)

    For Each lQuote In Quotes
      WriteShortString(lsrResult, lQuote.MarketID)
      ' Math.Max clamps to 0 for a quote whose time is 0 while others are nonzero. The reader adds
      ' this offset back to the base time using the same width.
      WriteLong(lsrResult, Math.Max(0, lQuote.Time.Ticks - lBaseTime), CType(luSizeTime, IntSize))
      WriteInt(lsrResult, lQuote.BidVolume, luSizeVolume)
      ' A price is written only after a positive volume. Example: BidVolume 0 writes the volume
      ' alone and no BidTicks, and the reader skips the same field by testing the volume it has
      ' just read.
      If (lQuote.BidVolume > 0) Then _
        WriteInt(lsrResult, lQuote.BidTicks, luSizePrice)
      WriteInt(lsrResult, lQuote.OfferVolume, luSizeVolume)
      If (lQuote.OfferVolume > 0) Then _
        WriteInt(lsrResult, lQuote.OfferTicks, luSizePrice)
    Next lQuote

    ' these were added after initial release
    WriteShortString(lsrResult, Group)
    ' Written after the whole first quote pass, so a version 1 reader still finds Group and
    ' Delayed here and simply stops before Sequence.
    WriteBoolean(lsrResult, Delayed)
    lsrResult.Write(Sequence)

    ' these were added with 4.7.09 CO-476 "show volume on ask side in Depth of Market display" 
    For Each lQuote In Quotes
      ' Second pass for the real-side volumes and ticks. It is read back only when MessageVersion
      ' is above 2, using the same widths as the first pass.
      WriteInt(lsrResult, lQuote.BidRealVolume, luSizeVolume)
      If (lQuote.BidRealVolume > 0) Then _
        WriteInt(lsrResult, lQuote.BidRealTicks, luSizePrice)
      WriteInt(lsrResult, lQuote.OfferRealVolume, luSizeVolume)
      If (lQuote.OfferRealVolume > 0) Then _
        WriteInt(lsrResult, lQuote.OfferRealTicks, luSizePrice)
    Next lQuote

    ' these were enhanced with* than just "sends doubles instead of ticks" but at the same time as (x)Ticks were turning into (x)Price.
    For Each lQuote In Quotes
      ' Third pass, read only when MessageVersion is above 3. Within each quote the order is Bid,
      ' BidReal, Offer, OfferReal, unlike the volume passes, and the reader at the same place
      ' follows this order.
      If (lQuote.BidVolume > 0) Then _
        WritePrice(lsrResult, lQuote.BidPrice)
      If (lQuote.BidRealVolume > 0) Then _
        WritePrice(lsrResult, lQuote.BidRealPrice)
      If (lQuote.OfferVolume > 0) Then _
        WritePrice(lsrResult, lQuote.OfferPrice)
      If (lQuote.OfferRealVolume > 0) Then _
        WritePrice(lsrResult, lQuote.OfferRealPrice)
    Next lQuote
    ' The writer is never flushed or closed, so ToArray relies on the BinaryWriter having already
    ' pushed its writes into the MemoryStream.
    Return lsResult.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim lMemoryStream As New MemoryStream(pbData)
    Dim lBinaryReader As New BinaryReader(lMemoryStream, System.Text.Encoding.UTF8)
    Dim lBaseTime As Long
    Dim luSizeTime As IntSize
    Dim luSizeVolume As IntSize
    Dim luSizePrice As IntSize
    Dim liCount As Integer
    Dim n As Integer

    ' A new list is made so that parsing into a reused instance does not append to old quotes.
    Quotes = New List(Of Quote)
    ExchangeID = ReadShortString(lBinaryReader)
    ContractID = ReadShortString(lBinaryReader)
    Mode = CType(ReadInt(lBinaryReader, IntSize.Byte), MarketMode)
    lBaseTime = lBinaryReader.ReadInt64
    luSizeTime = CType(ReadInt(lBinaryReader, IntSize.Byte), IntSize)
    luSizePrice = CType(ReadInt(lBinaryReader, IntSize.Byte), IntSize)
    luSizeVolume = CType(ReadInt(lBinaryReader, IntSize.Byte), IntSize)
    liCount = lBinaryReader.ReadInt32
    ' With a count of 0 the loop body never runs and the message carries only its header and
    ' trailing fields.
    For n = 0 To liCount - 1
      Dim lQuote As New Quote
      lQuote.MarketID = ReadShortString(lBinaryReader)
      ' Rebuilds the absolute time as the base ticks plus the stored offset.
      lQuote.Time = New Date(lBaseTime + ReadInt(lBinaryReader, luSizeTime))
      lQuote.BidVolume = ReadInt(lBinaryReader, luSizeVolume)
      If (lQuote.BidVolume > 0) Then lQuote.BidTicks = ReadInt(lBinaryReader, luSizePrice)
      lQuote.OfferVolume = ReadInt(lBinaryReader, luSizeVolume)
      If (lQuote.OfferVolume > 0) Then lQuote.OfferTicks = ReadInt(lBinaryReader, luSizePrice)
      Quotes.Add(lQuote)
    Next n

    Group = ReadShortString(lBinaryReader)
    Delayed = ReadBoolean(lBinaryReader)
    ' Version 1 data ends after Delayed, so reading further would run past the stream.
    If (Me.MessageVersion > 1) Then
      Sequence = lBinaryReader.ReadInt32()
    Else
      Sequence = -1
    End If

    If Me.MessageVersion > 2 Then
      For n = 0 To liCount - 1
        ' Quotes(n) relies on the first loop having added the quotes in the same order as the
        ' builder wrote them.
        With Quotes(n)
          .BidRealVolume = ReadInt(lBinaryReader, luSizeVolume)
          If (.BidRealVolume > 0) Then .BidRealTicks = ReadInt(lBinaryReader, luSizePrice)
          .OfferRealVolume = ReadInt(lBinaryReader, luSizeVolume)
          If (.OfferRealVolume > 0) Then .OfferRealTicks = ReadInt(lBinaryReader, luSizePrice)
        End With
      Next n
    End If

    If Me.MessageVersion > 3 Then
      For n = 0 To liCount - 1
        With Quotes(n)
          If (.BidVolume > 0) Then .BidPrice = ReadPrice(lBinaryReader)
          If (.BidRealVolume > 0) Then .BidRealPrice = ReadPrice(lBinaryReader)
          If (.OfferVolume > 0) Then .OfferPrice = ReadPrice(lBinaryReader)
          If (.OfferRealVolume > 0) Then .OfferRealPrice = ReadPrice(lBinaryReader)
        End With
      Next n
    Else
      ' Older data has no price fields, so each Price is built from the tick count. Example:
      ' BidTicks 12345 gives a Price from Decimal 12345. A price whose volume is 0 stays Nothing.
      For n = 0 To liCount - 1
        With Quotes(n)
          ' tick-based to price-based should really be in the DropCopy client's translation layer...
          If (.BidVolume > 0) Then .BidPrice = New Price(CType(.BidTicks, Decimal))
          If (.BidRealVolume > 0) Then .BidRealPrice = New Price(CType(.BidRealTicks, Decimal))
          If (.OfferVolume > 0) Then .OfferPrice = New Price(CType(.OfferTicks, Decimal))
          If (.OfferRealVolume > 0) Then .OfferRealPrice = New Price(CType(.OfferRealTicks, Decimal))
        End With
      Next n
    End If
  End Sub

  ''' <summary>
  ''' Produces a root element named after the message type with the header as attributes, and one
  ''' Quote child per quote listing both tick and price fields; only the root's OuterXml is
  ''' returned.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim lXMLDoc As New XmlDocument
    Dim lXMLNode As XmlNode
    Dim lXMLQuoteNode As XmlNode

    lXMLNode = lXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    lXMLDoc.AppendChild(lXMLNode)
    XMLUtil.SaveAttribute(lXMLNode, "ExchangeID", ExchangeID)
    XMLUtil.SaveAttribute(lXMLNode, "ContractID", ContractID)
    XMLUtil.SaveAttribute(lXMLNode, "Group", Group)
    XMLUtil.SaveAttribute(lXMLNode, "Delayed", Delayed)
    XMLUtil.SaveAttribute(lXMLNode, "Mode", Mode.ToString)
    XMLUtil.SaveAttribute(lXMLNode, "Sequence", Sequence)
    For Each lQuote In Quotes
      lXMLQuoteNode = lXMLDoc.CreateNode(XmlNodeType.Element, "Quote", "")
      lXMLNode.AppendChild(lXMLQuoteNode)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "MarketID", lQuote.MarketID)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "Time", lQuote.Time)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "BidTicks", lQuote.BidTicks)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "BidPrice", lQuote.BidPrice)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "BidVolume", lQuote.BidVolume)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "OfferTicks", lQuote.OfferTicks)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "OfferPrice", lQuote.OfferPrice)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "OfferVolume", lQuote.OfferVolume)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "BidRealTicks", lQuote.BidRealTicks)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "BidRealPrice", lQuote.BidRealPrice)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "BidRealVolume", lQuote.BidRealVolume)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "OfferRealTicks", lQuote.OfferRealTicks)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "OfferRealPrice", lQuote.OfferRealPrice)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "OfferRealVolume", lQuote.OfferRealVolume)
    Next lQuote
    Return lXMLNode.OuterXml
  End Function

  ''' <summary>
  ''' Holds one market's level. Tick and price fields run in parallel, and after parsing, a price is
  ''' Nothing whenever its volume is 0.
  ''' </summary>
  Public Class Quote
    Public MarketID As String
    Public Time As Date
    Public BidTicks As Integer '(actually just copied over as Price...)
    Public BidPrice As Price?
    Public BidVolume As Integer
    Public OfferTicks As Integer '(actually just copied over as Price...)
    Public OfferPrice As Price?
    Public OfferVolume As Integer
    Public BidRealTicks As Integer '(actually just copied over as Price...)
    Public BidRealPrice As Price?
    Public BidRealVolume As Integer
    Public OfferRealTicks As Integer '(actually just copied over as Price...)
    Public OfferRealPrice As Price?
    Public OfferRealVolume As Integer
  End Class
End Class

''' <summary>
''' Same snapshot as MsgContractQuote, in a single-pass layout of variable-length integers, with no
''' tick fields and an optional numeric market identifier.
''' </summary>
Public Class MsgContractQuoteD
  Inherits Message

  ''' <summary>
  ''' The parser reads no version-dependent fields, so every field below is always present in the
  ''' data.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1
  Public ExchangeID As String
  Public ContractID As String
  Public Mode As MarketMode
  Public Group As String
  Public Delayed As Boolean
  Public Sequence As Integer
  Public Quotes As List(Of Quote)

  Public Sub New()
    MyBase.New(MessageType.ContractQuoteD, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.ContractQuoteD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True,
               False)
  End Sub

  <Obsolete("Not needed when all servers are running 4.7.15")>
  Public Sub New(poMessage As MsgContractQuote)
    MyBase.New(MessageType.ContractQuoteD, MessageCategory.Depth, mciMessageVersion)
    ' Base-class data is copied first, before this class's own fields are assigned.
    Me.TagDataCopyFrom(poMessage)
    Me.ExchangeID = poMessage.ExchangeID
    Me.ContractID = poMessage.ContractID
    Me.Mode = poMessage.Mode
    Me.Group = poMessage.Group
    Me.Delayed = poMessage.Delayed
    Me.Sequence = poMessage.Sequence
    ' A new list is filled with new Quote objects, so the two messages share no quote instances.
    Me.Quotes = New List(Of Quote)
    For Each GetQuote As MsgContractQuote.Quote In poMessage.Quotes
      Dim PutQuote As New MsgContractQuoteD.Quote
      PutQuote.MarketID = GetQuote.MarketID
      PutQuote.MarketIdent = 0
      PutQuote.Time = GetQuote.Time
      PutQuote.BidPrice = GetQuote.BidPrice
      PutQuote.BidVolume = GetQuote.BidVolume
      PutQuote.OfferPrice = GetQuote.OfferPrice
      PutQuote.OfferVolume = GetQuote.OfferVolume
      PutQuote.BidRealPrice = GetQuote.BidRealPrice
      PutQuote.BidRealVolume = GetQuote.BidRealVolume
      PutQuote.OfferRealPrice = GetQuote.OfferRealPrice
      PutQuote.OfferRealVolume = GetQuote.OfferRealVolume
      Me.Quotes.Add(PutQuote)
    Next GetQuote
  End Sub

  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    ContractID = ""
    Mode = MarketMode.Unknown
    Quotes = New List(Of Quote)
    Group = ""
    Delayed = False
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lsResult As New MemoryStream
    Dim lsrResult As New BinaryWriter(lsResult, System.Text.Encoding.UTF8)
    ' Each time is written against the previous quote's time, starting from Date(0).
    ' ParseMessageBytes starts from the same Date(0) and updates in the same order, so the quote
    ' order must stay identical on both sides.
    Dim prevTime = New Date(0)

    WriteShortString(lsrResult, ExchangeID)
    WriteShortString(lsrResult, ContractID)
    WriteInt(lsrResult, Mode, IntSize.Byte)
    WriteShortString(lsrResult, Group)
    WriteBoolean(lsrResult, Delayed)
    ' Sequence and count use the 7-bit variable-length form here, where the older layout used
    ' fixed 4-byte integers.
    Write7BitInt(lsrResult, Sequence)

    Write7BitInt(lsrResult, Quotes.Count)
    For Each lQuote As Quote In Quotes
      ' A nonzero MarketIdent replaces the MarketID string. Only an ident of 0 writes the string,
      ' and the reader tests the same value.
      Write7BitInt(lsrResult, lQuote.MarketIdent)
      If lQuote.MarketIdent = 0 Then WriteShortString(lsrResult, lQuote.MarketID)

      Write7BitDatetime(lsrResult, lQuote.Time, prevTime)
      prevTime = lQuote.Time

      Write7BitInt(lsrResult, lQuote.BidVolume)
      ' Each side writes its volume, then its nullable price only when the volume is positive, in
      ' the order Bid, Offer, BidReal, OfferReal, all within the same quote.
      If (lQuote.BidVolume > 0) Then Write7BitPriceN(lsrResult, lQuote.BidPrice)
      Write7BitInt(lsrResult, lQuote.OfferVolume)
      If (lQuote.OfferVolume > 0) Then Write7BitPriceN(lsrResult, lQuote.OfferPrice)

      Write7BitInt(lsrResult, lQuote.BidRealVolume)
      If (lQuote.BidRealVolume > 0) Then Write7BitPriceN(lsrResult, lQuote.BidRealPrice)
      Write7BitInt(lsrResult, lQuote.OfferRealVolume)
      If (lQuote.OfferRealVolume > 0) Then Write7BitPriceN(lsrResult, lQuote.OfferRealPrice)
    Next lQuote

    Return lsResult.ToArray

  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim lMemoryStream As New MemoryStream(pbData)
    Dim lBinaryReader As New BinaryReader(lMemoryStream, System.Text.Encoding.UTF8)
    ' Must start from the same Date(0) as BuildMessageBytes, or every decoded time would shift.
    Dim prevTime = New Date(0)

    Me.Quotes = New List(Of Quote)
    Me.ExchangeID = ReadShortString(lBinaryReader)
    Me.ContractID = ReadShortString(lBinaryReader)
    Me.Mode = CType(ReadInt(lBinaryReader, IntSize.Byte), MarketMode)
    Me.Group = ReadShortString(lBinaryReader)
    Me.Delayed = ReadBoolean(lBinaryReader)
    Me.Sequence = Read7BitInt(lBinaryReader)

    ' The count is read once, when the For loop evaluates its upper bound, before any quote fields
    ' are read.
    For n As Integer = 0 To Read7BitInt(lBinaryReader) - 1
      Dim PutQuote As New Quote
      ' Adding before filling is fine because Quote is a class; the list holds the same object
      ' that the following lines fill.
      Me.Quotes.Add(PutQuote)
      PutQuote.MarketIdent = Read7BitInt(lBinaryReader)
      ' When MarketIdent is nonzero, MarketID is not read and keeps its default.
      If PutQuote.MarketIdent = 0 Then PutQuote.MarketID = ReadShortString(lBinaryReader)
      PutQuote.Time = Read7BitDatetime(lBinaryReader, prevTime)
      prevTime = PutQuote.Time

      PutQuote.BidVolume = Read7BitInt(lBinaryReader)
      If (PutQuote.BidVolume > 0) Then PutQuote.BidPrice = Read7BitPriceN(lBinaryReader)
      PutQuote.OfferVolume = Read7BitInt(lBinaryReader)
      If (PutQuote.OfferVolume > 0) Then PutQuote.OfferPrice = Read7BitPriceN(lBinaryReader)

      PutQuote.BidRealVolume = Read7BitInt(lBinaryReader)
      If (PutQuote.BidRealVolume > 0) Then PutQuote.BidRealPrice = Read7BitPriceN(lBinaryReader)
      PutQuote.OfferRealVolume = Read7BitInt(lBinaryReader)
      If (PutQuote.OfferRealVolume > 0) Then PutQuote.OfferRealPrice = Read7BitPriceN(lBinaryReader)
    Next n

  End Sub

  ''' <summary>
  ''' Matches the older XML, minus the tick attributes; MarketIdent is not exported.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim lXMLDoc As New XmlDocument
    Dim lXMLNode As XmlNode
    Dim lXMLQuoteNode As XmlNode

    lXMLNode = lXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    lXMLDoc.AppendChild(lXMLNode)
    XMLUtil.SaveAttribute(lXMLNode, "ExchangeID", ExchangeID)
    XMLUtil.SaveAttribute(lXMLNode, "ContractID", ContractID)
    XMLUtil.SaveAttribute(lXMLNode, "Group", Group)
    XMLUtil.SaveAttribute(lXMLNode, "Delayed", Delayed)
    XMLUtil.SaveAttribute(lXMLNode, "Mode", Mode.ToString)
    XMLUtil.SaveAttribute(lXMLNode, "Sequence", Sequence)
    For Each lQuote In Quotes
      lXMLQuoteNode = lXMLDoc.CreateNode(XmlNodeType.Element, "Quote", "")
      lXMLNode.AppendChild(lXMLQuoteNode)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "MarketID", lQuote.MarketID)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "Time", lQuote.Time)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "BidPrice", lQuote.BidPrice)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "BidVolume", lQuote.BidVolume)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "OfferPrice", lQuote.OfferPrice)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "OfferVolume", lQuote.OfferVolume)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "BidRealPrice", lQuote.BidRealPrice)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "BidRealVolume", lQuote.BidRealVolume)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "OfferRealPrice", lQuote.OfferRealPrice)
      XMLUtil.SaveAttribute(lXMLQuoteNode, "OfferRealVolume", lQuote.OfferRealVolume)
    Next lQuote
    Return lXMLNode.OuterXml
  End Function

  ''' <summary>
  ''' A Quote whose MarketIdent is nonzero is identified by that number alone on the wire, and its
  ''' MarketID is not sent.
  ''' </summary>
  Public Class Quote
    Public MarketID As String
    Public MarketIdent As Integer
    Public Time As Date
    Public BidPrice As Price?
    Public BidVolume As Integer
    Public OfferPrice As Price?
    Public OfferVolume As Integer
    Public BidRealPrice As Price?
    Public BidRealVolume As Integer
    Public OfferRealPrice As Price?
    Public OfferRealVolume As Integer
  End Class
End Class
