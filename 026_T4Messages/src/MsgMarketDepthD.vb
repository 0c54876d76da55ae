' Represents a market depth message that carries market identity, mode, a trade summary, an
' indicative open and four depth ladders (bids, offers, implied bids, implied offers), and
' converts it to a compact binary form and to XML. The constructors create the message empty, from
' received bytes, as a trimmed or deep copy of another message, from a subscribe reject, or from
' the older MsgMarketDepth2. BuildMessageBytesImp writes fields in a fixed order, and
' ParseMessageBytes reads them back in that same order, so both must change together.
' ParseMessageBytes reads the trade time and the indicative open only when MessageVersion allows
' it. The nested DepthData caches its best-price lines on first read.
Imports System.IO
Imports System.Xml

Public Class MsgMarketDepthD
	Inherits MsgMarketBase
	''' <summary>
	''' Version this class writes; ParseMessageBytes reads the version 2 and version 3 fields only
	''' when the received MessageVersion is high enough.
	''' </summary>
	Private Const mciMessageVersion As Int16 = 3
    ''' <summary>
    ''' Caps how many lines per ladder BuildMessageBytes writes, because the enum's numeric value is
    ''' used as a count through CInt. It is not sent on the wire, so parsing resets it to Auto.
    ''' </summary>
    Public DepthLevels As DepthLevels

	''' <summary>
	''' Sent as a single byte. BuildMessageBytesImp writes Auto as 10.
	''' </summary>
	Private menChangeLevel As DepthLevels
	''' <summary>
	''' Sent as a single byte, ahead of the change level.
	''' </summary>
	Private menChangeBuffer As DepthBuffer
    Public ReadOnly Property ChangeLevel As DepthLevels
        Get
            Return menChangeLevel
        End Get
    End Property

    Public ReadOnly Property ChangeBuffer As DepthBuffer
        Get
            Return menChangeBuffer
        End Get
    End Property

    Public Sub SetChangeLevel(penValue As DepthLevels)
        menChangeLevel = penValue
    End Sub

    Public Sub SetChangeBuffer(penValue As DepthBuffer)
        menChangeBuffer = penValue
    End Sub

    ''' <summary>
    ''' Message timestamp. It is also passed when writing and reading the indicative open time, so
    ''' both sides must hold the same Time for that value to round-trip.
    ''' </summary>
    Public Time As Date
    Public Delayed As Boolean

	''' <summary>
	''' Each data part is created in every constructor except the bytes one, where ParseMessageBytes
	''' creates them. The build methods use them without null checks.
	''' </summary>
	Private moDepth As DepthData
    Public Function GetDepth() As DepthData
        Return moDepth
    End Function

    Public Sub SetDepth(ByVal poDepth As DepthData)
        moDepth = poDepth
    End Sub

    Private moTrade As TradeData
    Public Function GetTrade() As TradeData
        Return moTrade
    End Function

    Public Sub SetTrade(ByVal poTrade As TradeData)
        moTrade = poTrade
    End Sub

	Private moIndicativeOpen As IndicativeOpenData
    Public Function GetIndicativeOpen() As IndicativeOpenData
        Return moIndicativeOpen
    End Function

    Public Sub SetIndicativeOpen(ByVal poIndicativeOpen As IndicativeOpenData)
        moIndicativeOpen = poIndicativeOpen
    End Sub

    Private moMode As ModeData
    Public Function GetMode() As ModeData
        Return moMode
    End Function
    Public Sub SetMode(ByVal poMode As ModeData)
        moMode = poMode
    End Sub

	''' <summary>
	''' Creates an empty message with uncapped-by-setting (Auto) depth and fresh, non-null data
	''' parts so it can be serialized immediately.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.MarketDepthD, MessageCategory.Depth, mciMessageVersion)
        DepthLevels = DepthLevels.Auto
        moDepth = New DepthData
        moTrade = New TradeData
        moMode = New ModeData
        moIndicativeOpen = New IndicativeOpenData
	End Sub

	''' <summary>
	''' Creates the message from received bytes. The base gets both the sender's version and this
	''' class's version, and ParseMessageBytes uses MessageVersion to decide which trailing fields
	''' exist.
	''' </summary>
	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
		MyBase.New(MessageType.MarketDepthD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True)
	End Sub

    ''' <summary>
    ''' Makes a copy trimmed to penDepthLevels lines per ladder, with both real and implied lines
    ''' kept. The change level and change buffer come across unchanged, and tag data is not copied.
    ''' Every data part is a fresh object, so changing the copy leaves the source alone.
    ''' </summary>
    Public Sub New(ByVal poMessage As MsgMarketDepthD, penDepthLevels As DepthLevels, Optional pbMergeIndicativeOpen As Boolean = False)
        MyBase.New(MessageType.MarketDepthD, MessageCategory.Depth, mciMessageVersion)

        MarketID = poMessage.MarketID
        MarketIdent = poMessage.MarketIdent
        Time = poMessage.Time
        Delayed = poMessage.Delayed

		DepthLevels = penDepthLevels
        menChangeLevel = poMessage.ChangeLevel
        menChangeBuffer = poMessage.ChangeBuffer

        moDepth = poMessage.GetDepth.Copy(IncludeInCopy.DepthAndImplied, penDepthLevels)

        ' The indicative open replaces the trade only when all three conditions hold: the merge
        ' flag, IndicativeOpen mode and a positive volume. For example, a price of 50 and a volume
        ' of 20 give a trade with price 50, volume 20, total volume 20 and zero totals. Any other
        ' case copies the real trade.
        If pbMergeIndicativeOpen AndAlso poMessage.GetMode.Mode = MarketMode.IndicativeOpen AndAlso poMessage.GetIndicativeOpen.Volume > 0 Then
            moTrade = poMessage.GetTrade.Copy(poMessage.GetIndicativeOpen)
        Else
            moTrade = poMessage.GetTrade.Copy()
        End If
        moMode = poMessage.GetMode.Copy()

        moIndicativeOpen = poMessage.GetIndicativeOpen.Copy()

    End Sub

	''' <summary>
	''' Builds a placeholder depth message that answers a rejected subscription. All data parts are
	''' empty, only the mode comes from the reject, and the change settings are fixed at level _2
	''' and buffer _5s.
	''' </summary>
	Public Sub New(ByVal poReject As MsgMarketDepthSubscribeReject)
		MyBase.New(MessageType.MarketDepthD, MessageCategory.Depth, mciMessageVersion)
		MarketIdent = poReject.MarketIdent
        MarketID = poReject.MarketID
        moDepth = New DepthData
        moTrade = New TradeData
        moMode = New ModeData
        moIndicativeOpen = New IndicativeOpenData

        DepthLevels = DepthLevels.Auto
		menChangeLevel = DepthLevels._2
		menChangeBuffer = DepthBuffer._5s
		Time = poReject.Time
        moMode.Mode = poReject.Mode
		Delayed = poReject.Delayed
	End Sub

    <Obsolete("Not needed when all servers are running 4.7.15")>
    Public Sub New(ByVal poMessage As MsgMarketDepth2)
        MyBase.New(MessageType.MarketDepthD, MessageCategory.Depth, mciMessageVersion)
        TagDataCopyFrom(poMessage)

        MarketID = poMessage.MarketID
        MarketIdent = poMessage.MarketIdent
		DepthLevels = poMessage.DepthLevels
		menChangeLevel = poMessage.ChangeLevel
		menChangeBuffer = poMessage.ChangeBuffer

		Time = poMessage.Time
		Delayed = poMessage.Delayed

		moMode = New ModeData
		With poMessage.GetMode()
			moMode.Mode = .Mode
			moMode.Flags = .Flags
		End With

		moTrade = New TradeData
		With poMessage.GetTrade()
			moTrade.AtBidOrOffer = .AtBidOrOffer
			moTrade.DueToSpread = .DueToSpread
			moTrade.LastTradePrice = .LastTradePrice
			moTrade.LastTradeSpdPrice = .LastTradeSpdPrice
			moTrade.LastTradeSpdTotalVolume = .LastTradeSpdTotalVolume
			moTrade.LastTradeSpdVolume = .LastTradeSpdVolume
			moTrade.LastTradeTotalVolume = .LastTradeTotalVolume
			moTrade.LastTradeVolume = .LastTradeVolume
			moTrade.TotalTradeCount = .TotalTradeCount
			moTrade.TotalTradedVolume = .TotalTradedVolume
        End With

        moIndicativeOpen = New IndicativeOpenData

        moDepth = New DepthData
        With poMessage.GetDepth()
            For Each loLine As MsgMarketDepth2.DepthLine In .Bids
                ' The old line's nullable price is flattened here, so a missing price and a zero
                ' price both end up as the default Price.
                moDepth.Bids.Add(New DepthLine(loLine.Price.GetValueOrDefault, loLine.Volume, loLine.NumOfOrders))
            Next
            For Each loLine As MsgMarketDepth2.DepthLine In .Offers
                moDepth.Offers.Add(New DepthLine(loLine.Price.GetValueOrDefault, loLine.Volume, loLine.NumOfOrders))
            Next
            For Each loLine As MsgMarketDepth2.DepthLine In .ImpliedBids
                moDepth.ImpliedBids.Add(New DepthLine(loLine.Price.GetValueOrDefault, loLine.Volume, loLine.NumOfOrders))
            Next
            For Each loLine As MsgMarketDepth2.DepthLine In .ImpliedOffers
                moDepth.ImpliedOffers.Add(New DepthLine(loLine.Price.GetValueOrDefault, loLine.Volume, loLine.NumOfOrders))
            Next
        End With
    End Sub

    ''' <summary>
    ''' Makes a full deep copy that includes tag data, every depth line (no level cap, unlike the
    ''' trimming constructor) and the trade and indicative open times. Each line is rebuilt, so the
    ''' copy shares no DepthLine objects with the source.
    ''' </summary>
    Public Sub New(ByVal poMessage As MsgMarketDepthD)
        MyBase.New(MessageType.MarketDepthD, MessageCategory.Depth, mciMessageVersion)
        TagDataCopyFrom(poMessage)

        MarketID = poMessage.MarketID
        MarketIdent = poMessage.MarketIdent
        DepthLevels = poMessage.DepthLevels
        menChangeLevel = poMessage.ChangeLevel
        menChangeBuffer = poMessage.ChangeBuffer

        Time = poMessage.Time
        Delayed = poMessage.Delayed

        moMode = New ModeData
        With poMessage.GetMode()
            moMode.Mode = .Mode
            moMode.Flags = .Flags
        End With

        moTrade = New TradeData
        With poMessage.GetTrade()
            moTrade.AtBidOrOffer = .AtBidOrOffer
            moTrade.Time = .Time
            moTrade.DueToSpread = .DueToSpread
            moTrade.LastTradePrice = .LastTradePrice
            moTrade.LastTradeSpdPrice = .LastTradeSpdPrice
            moTrade.LastTradeSpdTotalVolume = .LastTradeSpdTotalVolume
            moTrade.LastTradeSpdVolume = .LastTradeSpdVolume
            moTrade.LastTradeTotalVolume = .LastTradeTotalVolume
            moTrade.LastTradeVolume = .LastTradeVolume
            moTrade.TotalTradeCount = .TotalTradeCount
            moTrade.TotalTradedVolume = .TotalTradedVolume
        End With

        moIndicativeOpen = New IndicativeOpenData
        With poMessage.GetIndicativeOpen
            moIndicativeOpen.Volume = .Volume
            moIndicativeOpen.Price = .Price
            moIndicativeOpen.Time = .Time
        End With

        moDepth = New DepthData
        With poMessage.GetDepth()
            For Each line As DepthLine In .Bids
                moDepth.Bids.Add(New DepthLine(line.Price, line.Volume, line.NumOfOrders))
            Next
            For Each line As DepthLine In .Offers
                moDepth.Offers.Add(New DepthLine(line.Price, line.Volume, line.NumOfOrders))
            Next
            For Each line As DepthLine In .ImpliedBids
                moDepth.ImpliedBids.Add(New DepthLine(line.Price, line.Volume, line.NumOfOrders))
            Next
            For Each line As DepthLine In .ImpliedOffers
                moDepth.ImpliedOffers.Add(New DepthLine(line.Price, line.Volume, line.NumOfOrders))
            Next
        End With

    End Sub

#Region "MessageBytes"

    ''' <summary>
    ''' The data parts are set up by the constructors and by ParseMessageBytes instead.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        'Do nothing
    End Sub

	''' <summary>
	''' Serializes using the instance's own depth cap, change settings and delay flag. ToMessage
	''' calls the same routine with other values.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		BuildMessageBytes = BuildMessageBytesImp(DepthLevels, ChangeLevel, ChangeBuffer, Delayed)
    End Function

    ''' <summary>
    ''' Writes the wire layout in this order: market identity, delayed flag, time, change buffer and
    ''' level, mode, trade, the optional spread trade, four counted ladders, the trade time, then
    ''' the indicative open. The locals only hold references to the current parts while writing.
    ''' </summary>
    Private Function BuildMessageBytesImp(penDepthLevels As DepthLevels, penChangeLevel As DepthLevels, penChangeBuffer As DepthBuffer, pbDelayed As Boolean) As Byte()
        Try
            Dim loStream As New MemoryStream
            Dim loWriter As New BinaryWriter(loStream, System.Text.Encoding.UTF8)

            Dim loMode As ModeData = moMode
            Dim loTrade As TradeData = moTrade
            Dim loDepth As DepthData = moDepth
            Dim loIndicativeOpen As IndicativeOpenData = moIndicativeOpen

            Write7BitInt(loWriter, MarketIdent)
            ' An ident of 0 means the market is identified by its string ID, so the parser reads
            ' the string only in that case.
            If MarketIdent = 0 Then
                WriteShortString(loWriter, MarketID)
            End If

            WriteBoolean(loWriter, pbDelayed)
			Write7BitDatetime(loWriter, Time)

			WriteInt(loWriter, penChangeBuffer, IntSize.Byte)
			' Auto is sent as the number 10. The parser casts whatever byte it reads straight to
			' DepthLevels.
			If penChangeLevel = DepthLevels.Auto Then
				WriteInt(loWriter, 10, Message.IntSize.Byte)
			Else
				WriteInt(loWriter, penChangeLevel, IntSize.Byte)
			End If

            Write7BitInt(loWriter, loMode.Mode)
            Write7BitInt(loWriter, loMode.Flags)
            Write7BitInt(loWriter, loTrade.TotalTradedVolume)
            Write7BitInt(loWriter, loTrade.TotalTradeCount)
            WriteBoolean(loWriter, loTrade.DueToSpread)
            WriteInt(loWriter, loTrade.AtBidOrOffer, IntSize.Byte)
            Write7BitPriceN(loWriter, loTrade.LastTradePrice)
            Write7BitInt(loWriter, loTrade.LastTradeTotalVolume)
            Write7BitInt(loWriter, loTrade.LastTradeVolume)

            ' The three spread fields are sent only when they differ from the plain trade.
            ' Example: price 100, volume 5 and total 50 on both sides give True, and only the flag
            ' is written. A null price and a default price compare equal here, so after parsing
            ' the spread price takes the plain price's value.
            Dim lbTradeSpdEqualTrade As Boolean = loTrade.LastTradePrice.GetValueOrDefault = loTrade.LastTradeSpdPrice.GetValueOrDefault AndAlso loTrade.LastTradeTotalVolume = loTrade.LastTradeSpdTotalVolume AndAlso loTrade.LastTradeVolume = loTrade.LastTradeSpdVolume
            WriteBoolean(loWriter, lbTradeSpdEqualTrade)
            If Not lbTradeSpdEqualTrade Then
                Write7BitPriceN(loWriter, loTrade.LastTradeSpdPrice)
                Write7BitInt(loWriter, loTrade.LastTradeSpdTotalVolume)
                Write7BitInt(loWriter, loTrade.LastTradeSpdVolume)
            End If

            'Depth
            Dim loLine As DepthLine
            Dim liLevelsToWrite As Integer

            ' Each ladder is written as a one-byte count followed by that many lines, best first
            ' from index 0. Example: 8 bids with a cap whose value is 5 write a count of 5 and
            ' then bids 0 to 4.
            liLevelsToWrite = Math.Min(loDepth.Bids.Count, CInt(penDepthLevels))
            WriteInt(loWriter, liLevelsToWrite, IntSize.Byte)
            For i As Integer = 0 To liLevelsToWrite - 1
                loLine = loDepth.Bids(i)
                ' Depth prices use the non-nullable price writer, while trade prices use the
                ' nullable one.
                Write7BitPrice(loWriter, loLine.Price)
                Write7BitInt(loWriter, loLine.Volume)
                Write7BitInt(loWriter, loLine.NumOfOrders)
            Next

            liLevelsToWrite = Math.Min(loDepth.Offers.Count, CInt(penDepthLevels))
            WriteInt(loWriter, liLevelsToWrite, IntSize.Byte)
            For i As Integer = 0 To liLevelsToWrite - 1
                loLine = loDepth.Offers(i)
                Write7BitPrice(loWriter, loLine.Price)
                Write7BitInt(loWriter, loLine.Volume)
                Write7BitInt(loWriter, loLine.NumOfOrders)
            Next

            liLevelsToWrite = Math.Min(loDepth.ImpliedBids.Count, CInt(penDepthLevels))
            WriteInt(loWriter, liLevelsToWrite, IntSize.Byte)
            For i As Integer = 0 To liLevelsToWrite - 1
                loLine = loDepth.ImpliedBids(i)
                Write7BitPrice(loWriter, loLine.Price)
                Write7BitInt(loWriter, loLine.Volume)
                Write7BitInt(loWriter, loLine.NumOfOrders)
            Next

            liLevelsToWrite = Math.Min(loDepth.ImpliedOffers.Count, CInt(penDepthLevels))
            WriteInt(loWriter, liLevelsToWrite, IntSize.Byte)
            For i As Integer = 0 To liLevelsToWrite - 1
                loLine = loDepth.ImpliedOffers(i)
                Write7BitPrice(loWriter, loLine.Price)
                Write7BitInt(loWriter, loLine.Volume)
                Write7BitInt(loWriter, loLine.NumOfOrders)
            Next

            ' Version 2 field. It is always written, and the parser reads it only when
            ' MessageVersion is above 1.
            Write7BitDatetime(loWriter, loTrade.Time)

            '--- Version 3 ---

            Write7BitInt(loWriter, loIndicativeOpen.Volume)
            ' The price and time follow only for a positive volume, and the parser applies the
            ' same test. A zero volume therefore costs one value on the wire.
            If loIndicativeOpen.Volume > 0 Then
                Write7BitPriceN(loWriter, loIndicativeOpen.Price)
                Write7BitDatetime(loWriter, loIndicativeOpen.Time, Time)
            End If

            Return loStream.ToArray()
        Catch ex As Exception
            Dim lsXML As String
            ' An XML failure is caught and turned into text so that the logging step cannot
            ' replace the original exception.
            Try
                lsXML = ToXML()
            Catch exXML As Exception
                lsXML = "Error generating xml: " & exXML.ToString()
            End Try
            Trace.WriteLine("MsgMarketDepthD::BuildMessageBytesImp [" & MarketID & "] Error: " & vbCrLf & ex.ToString() & vbCrLf & "XML: " & lsXML, "Error")
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Reads fields in exactly the order BuildMessageBytesImp writes them. Any change to one order
    ''' must be made in the other.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loStream As New MemoryStream(pbData)
		Dim loReader As New BinaryReader(loStream, System.Text.Encoding.UTF8)

        ' All parts are recreated first, so fields that an older version does not carry keep their
        ' default values.
        DepthLevels = DepthLevels.Auto
        moDepth = New DepthData
        moTrade = New TradeData
        moMode = New ModeData
        moIndicativeOpen = New IndicativeOpenData

        MarketIdent = Read7BitInt(loReader)
        If MarketIdent = 0 Then
            MarketID = Message.ReadShortString(loReader)
        End If
        Delayed = Message.ReadBoolean(loReader)
		Time = Message.Read7BitDatetime(loReader)

        menChangeBuffer = CType(Message.ReadInt(loReader, IntSize.Byte), DepthBuffer)
		' Stores the raw byte. A sender's Auto therefore arrives as whatever DepthLevels value 10
		' maps to.
		menChangeLevel = CType(Message.ReadInt(loReader, IntSize.Byte), DepthLevels)

        moMode.Mode = CType(Message.Read7BitInt(loReader), MarketMode)
        moMode.Flags = CType(Message.Read7BitInt(loReader), MarketFlags2)
        moTrade.TotalTradedVolume = Message.Read7BitInt(loReader)
        moTrade.TotalTradeCount = Message.Read7BitInt(loReader)
        moTrade.DueToSpread = Message.ReadBoolean(loReader)
        moTrade.AtBidOrOffer = CType(Message.ReadInt(loReader, IntSize.Byte), BidOffer)
        moTrade.LastTradePrice = Message.Read7BitPriceN(loReader)
        moTrade.LastTradeTotalVolume = Message.Read7BitInt(loReader)
        moTrade.LastTradeVolume = Message.Read7BitInt(loReader)

        ' True on the wire means the spread trade equals the plain trade, so the three plain
        ' values are copied instead of read.
        If Not Message.ReadBoolean(loReader) Then
            moTrade.LastTradeSpdPrice = Message.Read7BitPriceN(loReader)
            moTrade.LastTradeSpdTotalVolume = Message.Read7BitInt(loReader)
            moTrade.LastTradeSpdVolume = Message.Read7BitInt(loReader)
        Else
            moTrade.LastTradeSpdPrice = moTrade.LastTradePrice
            moTrade.LastTradeSpdTotalVolume = moTrade.LastTradeTotalVolume
            moTrade.LastTradeSpdVolume = moTrade.LastTradeVolume
        End If

        Dim loPrice As Price
        Dim liVolume As Integer
        Dim liNumOfOrders As Integer
        Dim liNextLevel As Integer

        'Depth
        liNextLevel = Message.ReadInt(loReader, IntSize.Byte)
        ' The four ladders arrive in this order: bids, offers, implied bids, implied offers. Each
        ' has a one-byte count and then price, volume and order-count triples.
        For i As Integer = 0 To liNextLevel - 1
            loPrice = Message.Read7BitPrice(loReader)
            liVolume = Message.Read7BitInt(loReader)
            liNumOfOrders = Message.Read7BitInt(loReader)

            moDepth.Bids.Add(New DepthLine(loPrice, liVolume, liNumOfOrders))
        Next

        liNextLevel = Message.ReadInt(loReader, IntSize.Byte)
        For i As Integer = 0 To liNextLevel - 1
            loPrice = Message.Read7BitPrice(loReader)
            liVolume = Message.Read7BitInt(loReader)
            liNumOfOrders = Message.Read7BitInt(loReader)

            moDepth.Offers.Add(New DepthLine(loPrice, liVolume, liNumOfOrders))
        Next

        liNextLevel = Message.ReadInt(loReader, IntSize.Byte)
        For i As Integer = 0 To liNextLevel - 1
            loPrice = Message.Read7BitPrice(loReader)
            liVolume = Message.Read7BitInt(loReader)
            liNumOfOrders = Message.Read7BitInt(loReader)

            moDepth.ImpliedBids.Add(New DepthLine(loPrice, liVolume, liNumOfOrders))
        Next

        liNextLevel = Message.ReadInt(loReader, IntSize.Byte)
        For i As Integer = 0 To liNextLevel - 1
            loPrice = Message.Read7BitPrice(loReader)
            liVolume = Message.Read7BitInt(loReader)
            liNumOfOrders = Message.Read7BitInt(loReader)

            moDepth.ImpliedOffers.Add(New DepthLine(loPrice, liVolume, liNumOfOrders))
        Next

        '--- Version 2 ---
        If MessageVersion > 1 Then
            ' Older senders do not include the trade time, so it stays at its default.
            moTrade.Time = Message.Read7BitDatetime(loReader)
        End If

        '--- Version 3
        If MessageVersion > 2 Then
            ' A volume of 0 or less means no price or time follows. The time is decoded against
            ' the message Time that was read earlier.
            moIndicativeOpen.Volume = Message.Read7BitInt(loReader)
            If moIndicativeOpen.Volume > 0 Then
                moIndicativeOpen.Price = Message.Read7BitPriceN(loReader)
                moIndicativeOpen.Time = Message.Read7BitDatetime(loReader, Time)
            End If
        End If


    End Sub

#End Region

#Region "XML"
    ''' <summary>
    ''' Builds a readable dump with a root element named after the message type and Mode, Trade,
    ''' IndicativeOpen and Depth children. Unlike the byte form, it lists every depth line without
    ''' the DepthLevels cap, and it writes the indicative price and time even when the volume is 0.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim loXML As XmlDocument = New XmlDocument
        Dim loRoot As XmlNode

        loRoot = loXML.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        loXML.AppendChild(loRoot)

        Dim loDepth As DepthData = moDepth
        Dim loTrade As TradeData = moTrade
        Dim loIndicativeOpen As IndicativeOpenData = moIndicativeOpen
        Dim loMode As ModeData = moMode

        XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loRoot, "MarketIdent", MarketIdent)

        XMLUtil.SaveAttribute(loRoot, "DepthLevels", DepthLevels.ToString)

        XMLUtil.SaveAttribute(loRoot, "Time", Time)
        XMLUtil.SaveAttribute(loRoot, "Delayed", Delayed)

        XMLUtil.SaveAttribute(loRoot, "ChangeLevel", ChangeLevel.ToString)
        XMLUtil.SaveAttribute(loRoot, "ChangeBuffer", ChangeBuffer.ToString)

        Dim loNode As XmlNode
        loNode = loXML.CreateNode(XmlNodeType.Element, "Mode", "")
        loRoot.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "Mode", loMode.Mode.ToString)
        XMLUtil.SaveAttribute(loNode, "Flags", loMode.Flags.ToString)

        loNode = loXML.CreateNode(XmlNodeType.Element, "Trade", "")
        loRoot.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "TotalTradedVolume", loTrade.TotalTradedVolume.ToString)
        XMLUtil.SaveAttribute(loNode, "TotalTradeCount", loTrade.TotalTradeCount.ToString)
        XMLUtil.SaveAttribute(loNode, "LastTradePrice", loTrade.LastTradePrice)
        XMLUtil.SaveAttribute(loNode, "LastTradeVolume", loTrade.LastTradeVolume.ToString)
        XMLUtil.SaveAttribute(loNode, "LastTradeTotalVolume", loTrade.LastTradeTotalVolume.ToString)
        XMLUtil.SaveAttribute(loNode, "LastTradeSpdPrice", loTrade.LastTradeSpdPrice)
        XMLUtil.SaveAttribute(loNode, "LastTradeSpdVolume", loTrade.LastTradeSpdVolume.ToString)
        XMLUtil.SaveAttribute(loNode, "LastTradeSpdTotalVolume", loTrade.LastTradeSpdTotalVolume.ToString)

        XMLUtil.SaveAttribute(loNode, "DueToSpread", loTrade.DueToSpread.ToString)
        XMLUtil.SaveAttribute(loNode, "AtBidOrOffer", loTrade.AtBidOrOffer.ToString)
        XMLUtil.SaveAttribute(loNode, "Time", loTrade.Time)

        loNode = loXML.CreateNode(XmlNodeType.Element, "IndicativeOpen", "")
        loRoot.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "Volume", loIndicativeOpen.Volume)
        XMLUtil.SaveAttribute(loNode, "Price", loIndicativeOpen.Price)
        XMLUtil.SaveAttribute(loNode, "Time", loIndicativeOpen.Time)

        Dim lNode As XmlNode
        lNode = loXML.CreateNode(XmlNodeType.Element, "Depth", "")
        loRoot.AppendChild(lNode)

        BuildDepthLineXML(lNode, "Bids", loDepth.Bids)
        BuildDepthLineXML(lNode, "Offers", loDepth.Offers)
        BuildDepthLineXML(lNode, "ImpliedBids", loDepth.ImpliedBids)
        BuildDepthLineXML(lNode, "ImpliedOffers", loDepth.ImpliedOffers)

        Return loRoot.OuterXml
    End Function

    ''' <summary>
    ''' Adds one named child with a Count attribute and an Item element per line, keeping list
    ''' order.
    ''' </summary>
    Private Sub BuildDepthLineXML(ByVal poNode As XmlNode, ByVal psName As String, ByVal poLines As List(Of DepthLine))
        Dim loRoot As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, psName, "")
        poNode.AppendChild(loRoot)
        XMLUtil.SaveAttribute(loRoot, "Count", poLines.Count.ToString)

        For Each loDepthLine As DepthLine In poLines
            Dim loLine As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Item", "")
            loRoot.AppendChild(loLine)

            XMLUtil.SaveAttribute(loLine, "Price", loDepthLine.Price)
            XMLUtil.SaveAttribute(loLine, "Volume", loDepthLine.Volume)
            XMLUtil.SaveAttribute(loLine, "NumOfOrders", loDepthLine.NumOfOrders)
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Serializes with a different depth cap and change settings without changing this instance's
    ''' fields. The Delayed flag still comes from the instance.
    ''' </summary>
    Public Function ToMessage(penDepthLevels As DepthLevels, penChangeLevel As DepthLevels, penChangeBuffer As DepthBuffer) As Message
        Dim loMsg As New Message(MessageType, MessageCategory, MessageVersion, mciMessageVersion,
                                 BuildMessageBytesImp(penDepthLevels, penChangeLevel, penChangeBuffer, Delayed), False, False)
        Return loMsg
    End Function

	''' <summary>
	''' Applies only a different depth cap and keeps the instance's change level and buffer.
	''' </summary>
	Public Function ToMessage(penDepthLevels As DepthLevels) As Message
		Dim loDepth As DepthData = moDepth
        Dim loMsg As New Message(MessageType, MessageCategory, MessageVersion, mciMessageVersion,
                                 BuildMessageBytesImp(penDepthLevels, ChangeLevel, ChangeBuffer, Delayed), False, False)
		Return loMsg
	End Function

    ''' <summary>
    ''' Bit flags tested with HasFlag. DepthAndImplied is the bitwise union of Depth and Implied, so
    ''' it selects both groups.
    ''' </summary>
    <Flags>
	Public Enum IncludeInCopy
        None = 0
        Depth = 1
        Implied = 2
		DepthAndImplied = 3
    End Enum

#Region "Data Structures"

    ''' <summary>
    ''' One price level in a ladder: its price, the total volume there and the number of orders.
    ''' </summary>
    Public Class DepthLine
        Public Price As Price
		Public Volume As Integer
		Public NumOfOrders As Integer
        ''' <summary>
        ''' Hides the price for levels whose volume is 0 or negative, so an empty level reads as
        ''' having no price.
        ''' </summary>
        Public ReadOnly Property PriceN As Price?
            Get
                If Volume > 0 Then
                    Return Price
                Else
                    Return New Price?
                End If
            End Get
        End Property

        Public Sub New(ByVal poPrice As Price, ByVal piVolume As Integer, ByVal piNumOfOrders As Integer)
            Price = poPrice
            Volume = piVolume
            NumOfOrders = piNumOfOrders
        End Sub

        ''' <summary>
        ''' Returns True if any of price, volume or order count differ. Price is compared with
        ''' Equals.
        ''' </summary>
        Public Function IsDifferentFrom(ByVal poLine As DepthLine) As Boolean
            Return Not (poLine.Price.Equals(Price) AndAlso poLine.Volume = Volume AndAlso poLine.NumOfOrders = NumOfOrders)
        End Function

        ''' <summary>
        ''' Only an exact volume of 0 counts as empty. A negative volume is not empty here, although
        ''' PriceN still hides its price.
        ''' </summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Volume = 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds the four ladders, each expected to be ordered best first. The list references are
    ''' read-only, but their contents can change. The Best properties cache their result on first
    ''' read, so lists must be filled before any Best property is read, because later changes are
    ''' not reflected.
    ''' </summary>
    Public Class DepthData
		Public ReadOnly Bids As List(Of DepthLine) = New List(Of DepthLine)
		Public ReadOnly Offers As List(Of DepthLine) = New List(Of DepthLine)
		Public ReadOnly ImpliedBids As List(Of DepthLine) = New List(Of DepthLine)
		Public ReadOnly ImpliedOffers As List(Of DepthLine) = New List(Of DepthLine)

		''' <summary>
		''' Creates a new DepthData with freshly built lines. It copies up to piMaxDepthLines from
		''' the start of each chosen list, and leaves lists that were not chosen empty. Example:
		''' with 7 offers and a limit of 5, offers 0 to 4 are copied.
		''' </summary>
		Public Function Copy(ByVal pbitInclude As IncludeInCopy, ByVal piMaxDepthLines As Integer) As DepthData
			Dim loDepth As New DepthData

            If pbitInclude.HasFlag(IncludeInCopy.Depth) Then
                CopyDepthLines(Bids, loDepth.Bids, piMaxDepthLines)
                CopyDepthLines(Offers, loDepth.Offers, piMaxDepthLines)
            End If

            If pbitInclude.HasFlag(IncludeInCopy.Implied) Then
                CopyDepthLines(ImpliedBids, loDepth.ImpliedBids, piMaxDepthLines)
                CopyDepthLines(ImpliedOffers, loDepth.ImpliedOffers, piMaxDepthLines)
            End If

			Return loDepth
		End Function

		Private Sub CopyDepthLines(ByVal poSrc As List(Of DepthLine), ByVal poDest As List(Of DepthLine), ByVal piMaxDepthLines As Integer)
			Dim loLine As DepthLine = Nothing
			' A limit of 0 or less gives an upper bound below 0, so nothing is copied.
			For i As Integer = 0 To Math.Min(piMaxDepthLines, poSrc.Count) - 1
				loLine = poSrc(i)
                poDest.Add(New DepthLine(loLine.Price, loLine.Volume, loLine.NumOfOrders))
			Next
		End Sub

		''' <summary>
		''' Returns the line at index 0 itself, not a copy, or a zero-volume line at Price.Zero when
		''' the list is empty. The combining functions treat that zero-volume line as absent.
		''' </summary>
		Private moBestRealBid As DepthLine = Nothing
		Public ReadOnly Property BestRealBid As DepthLine
			Get
				If moBestRealBid Is Nothing Then
                    If Bids.Count > 0 Then
                        moBestRealBid = Bids(0)
                    Else
                        moBestRealBid = New DepthLine(Price.Zero, 0, 0)
                    End If
				End If

				Return moBestRealBid
			End Get
		End Property

		''' <summary>
		''' Works the same way as BestRealBid, for the offers list.
		''' </summary>
		Private moBestRealOffer As DepthLine = Nothing
		Public ReadOnly Property BestRealOffer As DepthLine
			Get
				If moBestRealOffer Is Nothing Then
                    If Offers.Count > 0 Then
                        moBestRealOffer = Offers(0)
                    Else
                        moBestRealOffer = New DepthLine(Price.Zero, 0, 0)
                    End If
				End If

				Return moBestRealOffer
			End Get
		End Property

		''' <summary>
		''' Same caching rule as the real best lines, for the implied bids list.
		''' </summary>
		Private moBestImpliedBid As DepthLine = Nothing

		Public ReadOnly Property BestImpliedBid As DepthLine
			Get
				If moBestImpliedBid Is Nothing Then
                    If ImpliedBids.Count > 0 Then
                        moBestImpliedBid = ImpliedBids(0)
                    Else
                        moBestImpliedBid = New DepthLine(Price.Zero, 0, 0)
                    End If
				End If

				Return moBestImpliedBid
			End Get
		End Property

		''' <summary>
		''' Same caching rule, for the implied offers list.
		''' </summary>
		Private moBestImpliedOffer As DepthLine = Nothing
		Public ReadOnly Property BestImpliedOffer As DepthLine
			Get
				If moBestImpliedOffer Is Nothing Then
                    If ImpliedOffers.Count > 0 Then
                        moBestImpliedOffer = ImpliedOffers(0)
                    Else
                        moBestImpliedOffer = New DepthLine(Price.Zero, 0, 0)
                    End If
				End If

				Return moBestImpliedOffer
			End Get
		End Property

        ''' <summary>
        ''' Cached the same way. The first read also fills the real and implied best-bid caches.
        ''' </summary>
        Private moBestRealAndImpliedBid As DepthLine = Nothing
		Public ReadOnly Property BestRealAndImpliedBid As DepthLine
			Get
				If moBestRealAndImpliedBid Is Nothing Then
                    moBestRealAndImpliedBid = GetBestRealAndImpliedBid()
				End If

				Return moBestRealAndImpliedBid
			End Get
		End Property

		''' <summary>
		''' Cached the same way. The first read also fills the real and implied best-offer caches.
		''' </summary>
		Private moBestRealAndImpliedOffer As DepthLine = Nothing
		Public ReadOnly Property BestRealAndImpliedOffer As DepthLine
			Get
				If moBestRealAndImpliedOffer Is Nothing Then
                    moBestRealAndImpliedOffer = GetBestRealAndImpliedOffer()
				End If

				Return moBestRealAndImpliedOffer
			End Get
		End Property

		''' <summary>
		''' Picks the higher bid and ignores any side with zero volume. On equal prices it merges
		''' both lines into a new one. Example: a real bid of 100 with volume 5 and 2 orders and an
		''' implied bid of 100 with volume 3 and 1 order give 100, volume 8, 3 orders. An implied
		''' bid of 101 would win alone.
		''' </summary>
		Private Function GetBestRealAndImpliedBid() As DepthLine
            Dim loBestBid As DepthLine = BestRealBid
            Dim loBestImpliedBid As DepthLine = BestImpliedBid

            If loBestBid.Volume = 0 AndAlso loBestImpliedBid.Volume = 0 Then
                Return New DepthLine(Price.Zero, 0, 0)
            ElseIf loBestImpliedBid.Volume = 0 Then
                Return loBestBid
            ElseIf loBestBid.Volume = 0 Then
                Return loBestImpliedBid
            ElseIf loBestImpliedBid.Price > loBestBid.Price Then
                Return loBestImpliedBid
            ElseIf loBestImpliedBid.Price = loBestBid.Price Then
                Return New DepthLine(loBestBid.Price, loBestImpliedBid.Volume + loBestBid.Volume, loBestImpliedBid.NumOfOrders + loBestBid.NumOfOrders)
            Else
                Return loBestBid
            End If
		End Function

		''' <summary>
		''' Mirror of the bid rule, where the lower offer wins. Example: a real offer of 102 and an
		''' implied offer of 101 return the implied line unchanged. Equal prices add the volumes and
		''' order counts.
		''' </summary>
		Private Function GetBestRealAndImpliedOffer() As DepthLine
            Dim loBestOffer As DepthLine = BestRealOffer
            Dim loBestImpliedOffer As DepthLine = BestImpliedOffer

            If loBestOffer.Volume = 0 AndAlso loBestImpliedOffer.Volume = 0 Then
                Return New DepthLine(Price.Zero, 0, 0)
            ElseIf loBestImpliedOffer.Volume = 0 Then
                Return loBestOffer
            ElseIf loBestOffer.Volume = 0 Then
                Return loBestImpliedOffer
            ElseIf loBestImpliedOffer.Price < loBestOffer.Price Then
                Return loBestImpliedOffer
            ElseIf loBestImpliedOffer.Price = loBestOffer.Price Then
                Return New DepthLine(loBestOffer.Price, loBestImpliedOffer.Volume + loBestOffer.Volume, loBestImpliedOffer.NumOfOrders + loBestOffer.NumOfOrders)
            Else
                Return loBestOffer
            End If
		End Function
    End Class

    ''' <summary>
    ''' Trade summary. The plain fields hold the last trade, and the Spd fields hold the
    ''' spread-adjusted trade, which BuildMessageBytesImp omits when it matches the plain one.
    ''' </summary>
    Public Class TradeData
        Public TotalTradedVolume As Integer
        Public TotalTradeCount As Integer
        Public LastTradePrice As Price?
        Public LastTradeVolume As Integer
        Public LastTradeTotalVolume As Integer
        Public LastTradeSpdPrice As Price? 'Trade adjusted according to price spread
        Public LastTradeSpdVolume As Integer
        Public LastTradeSpdTotalVolume As Integer
        Public DueToSpread As Boolean
        Public AtBidOrOffer As BidOffer
        Public Time As Date

        ''' <summary>
        ''' Price is a structure (it is used as Nullable), so every field here is a value and the
        ''' copy is fully independent.
        ''' </summary>
        Public Function Copy() As TradeData
            Return New TradeData() With {.TotalTradedVolume = TotalTradedVolume, .TotalTradeCount = TotalTradeCount,
                                         .LastTradePrice = LastTradePrice, .LastTradeVolume = LastTradeVolume, .LastTradeTotalVolume = LastTradeTotalVolume,
                                         .LastTradeSpdPrice = LastTradeSpdPrice, .LastTradeSpdVolume = LastTradeSpdVolume, .LastTradeSpdTotalVolume = LastTradeSpdTotalVolume,
                                         .DueToSpread = DueToSpread, .AtBidOrOffer = AtBidOrOffer, .Time = Time}
        End Function

        ''' <summary>
        ''' Ignores this instance's values and builds a trade from the indicative open. Price and
        ''' volume fill both the plain and the spread fields, totals are zero and AtBidOrOffer is 0.
        ''' </summary>
        Public Function Copy(poIndicativeOpen As IndicativeOpenData) As TradeData
            Dim loData As TradeData = New TradeData
            With poIndicativeOpen
                loData.TotalTradedVolume = 0
                loData.TotalTradeCount = 0
                loData.LastTradePrice = .Price
                loData.LastTradeVolume = .Volume
                loData.LastTradeTotalVolume = .Volume
                loData.LastTradeSpdPrice = .Price
                loData.LastTradeSpdVolume = .Volume
                loData.LastTradeSpdTotalVolume = .Volume
                loData.DueToSpread = False
                loData.AtBidOrOffer = 0
                loData.Time = .Time
            End With
            Return loData
        End Function

    End Class

    ''' <summary>
    ''' The price and time are meaningful on the wire only when Volume is positive.
    ''' </summary>
    Public Class IndicativeOpenData
        Public Volume As Integer
        Public Price As Price?
        Public Time As Date

        Public Function Copy() As IndicativeOpenData
            Return New IndicativeOpenData() With {.Volume = Volume, .Price = Price, .Time = Time}
        End Function

    End Class

    ''' <summary>
    ''' The mode and flags are sent as 7-bit integers and cast back to their enum types when read.
    ''' </summary>
    Public Class ModeData
        Public Mode As MarketMode
        Public Flags As MarketFlags2

        Public Function Copy() As ModeData
            Return New ModeData() With {.Mode = Mode, .Flags = Flags}
        End Function

    End Class

#End Region

End Class
