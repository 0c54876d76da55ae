Option Explicit On

Imports System.IO
Imports System.Xml

''' <summary>
''' Market data for a contract
''' </summary>
Public Class MsgContractQuoteD2
	Inherits Message
	''' <summary>
	''' Version of the layout this class writes. The reading constructor passes both the
	''' received version and this one to the base class.
	''' </summary>
	Private Const mciMessageVersion As Short = 1
#Region " Message Fields "
	''' <summary>
	''' The exchange that the quote applies to
	''' </summary>
	Public ExchangeID As String
	''' <summary>
	''' The contract that the quote applies to
	''' </summary>
	Public ContractID As String
	''' <summary>
	''' The trading mode of the market at the time this message is sent
	''' </summary>
	Public Mode As MarketMode
	''' <summary>
	''' The group name for the quote, messages with the same group name will be sent together
	''' </summary>
	Public Group As String
	''' <summary>
	''' Whether the quote is delayed
	''' </summary>
	Public Delayed As Boolean
	''' <summary>
	''' Global sequence number which can be used to subscribe from a certain point
	''' </summary>
	Public Sequence As Integer
	''' <summary>
	''' The quotes
	''' </summary>
	Public Quotes As List(Of Quote)
#End Region
	Public Sub New()
		MyBase.New(MessageType.ContractQuoteD2, MessageCategory.Depth, mciMessageVersion)
	End Sub
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.ContractQuoteD2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub
	''' <summary>
	''' Copies from the older quote message. MarketIdent is always set to 0, and only the listed
	''' quote fields are carried across.
	''' </summary>
	<Obsolete("Not needed when all servers are running 4.7.15")> Public Sub New(poMessage As MsgContractQuote)
		MyBase.New(MessageType.ContractQuoteD2, MessageCategory.Depth, mciMessageVersion)
		TagDataCopyFrom(poMessage)
		ExchangeID = poMessage.ExchangeID
		ContractID = poMessage.ContractID
		Mode = poMessage.Mode
		Group = poMessage.Group
		Delayed = poMessage.Delayed
		Sequence = poMessage.Sequence
		Quotes = New List(Of Quote)
		For Each oQuote In poMessage.Quotes
			Dim oNew As New Quote
			oNew.MarketID = oQuote.MarketID
			oNew.MarketIdent = 0
			oNew.Time = oQuote.Time
			oNew.BidPrice = oQuote.BidPrice
			oNew.BidVolume = oQuote.BidVolume
			oNew.OfferPrice = oQuote.OfferPrice
			oNew.OfferVolume = oQuote.OfferVolume
			oNew.BidRealPrice = oQuote.BidRealPrice
			oNew.BidRealVolume = oQuote.BidRealVolume
			oNew.OfferRealPrice = oQuote.OfferRealPrice
			oNew.OfferRealVolume = oQuote.OfferRealVolume
			Quotes.Add(oNew)
		Next oQuote
	End Sub
	''' <summary>
	''' Same conversion as the previous constructor, from the other older message type.
	''' MarketIdent is again always 0.
	''' </summary>
	<Obsolete("Not needed when all servers are running 4.7.71.171")> Public Sub New(poMessage As MsgContractQuoteD)
		MyBase.New(MessageType.ContractQuoteD2, MessageCategory.Depth, mciMessageVersion)
		TagDataCopyFrom(poMessage)
		ExchangeID = poMessage.ExchangeID
		ContractID = poMessage.ContractID
		Mode = poMessage.Mode
		Group = poMessage.Group
		Delayed = poMessage.Delayed
		Sequence = poMessage.Sequence
		Quotes = New List(Of Quote)
		For Each oQuote In poMessage.Quotes
			Dim oNew As New Quote
			oNew.MarketID = oQuote.MarketID
			oNew.MarketIdent = 0
			oNew.Time = oQuote.Time
			oNew.BidPrice = oQuote.BidPrice
			oNew.BidVolume = oQuote.BidVolume
			oNew.OfferPrice = oQuote.OfferPrice
			oNew.OfferVolume = oQuote.OfferVolume
			oNew.BidRealPrice = oQuote.BidRealPrice
			oNew.BidRealVolume = oQuote.BidRealVolume
			oNew.OfferRealPrice = oQuote.OfferRealPrice
			oNew.OfferRealVolume = oQuote.OfferRealVolume
			Quotes.Add(oNew)
		Next oQuote
	End Sub
	Protected Overrides Sub InitMessageData()
		ExchangeID = ""
		ContractID = ""
		Mode = 0
		Quotes = New List(Of Quote)
		Group = ""
		Delayed = False
	End Sub
	''' <summary>
	''' The write order here must match ParseMessageBytes field for field. There is no version
	''' check on read, so inserting or reordering a field breaks every reader.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oMemoryStream As MemoryStream = New MemoryStream
		Dim oBinaryWriter As BinaryWriter = New BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)
		WriteShortString(oBinaryWriter, ExchangeID)
		WriteShortString(oBinaryWriter, ContractID)
		' Mode is written at byte size, and the read side uses the same size.
		WriteInt(oBinaryWriter, System.Convert.ToInt32(Mode), IntSize.Byte)
		WriteShortString(oBinaryWriter, Group)
		WriteBoolean(oBinaryWriter, Delayed)
		Write7BitInt(oBinaryWriter, Sequence)
		' Each quote's time is written with the previous quote's time. Both sides start from
		' the default Date and move forward one quote at a time. Reordering, skipping or
		' filtering quotes here without doing the same in ParseMessageBytes puts every later
		' time out of step.
		Dim oLastTime As Date = New Date
		Write7BitInt(oBinaryWriter, Quotes.Count)
		For Each oQuote In Quotes
			Write7BitInt(oBinaryWriter, oQuote.MarketIdent)
			' This is a length-prefixed string from BinaryWriter.Write, not WriteShortString,
			' and it is read back with ReadString. BinaryWriter.Write throws on Nothing, so
			' MarketID must be set.
			oBinaryWriter.Write(oQuote.MarketID)
			Write7BitDatetime(oBinaryWriter, oQuote.Time, oLastTime)
			oLastTime = oQuote.Time
			Write7BitInt(oBinaryWriter, oQuote.BidVolume)
			' A price goes on the wire only when its volume is above zero. For example,
			' BidVolume 0 with BidPrice 100 reads back as BidVolume 0 and BidPrice Nothing.
			' The same rule applies to the other three price and volume pairs.
			If oQuote.BidVolume > 0 Then
				Write7BitPriceN(oBinaryWriter, oQuote.BidPrice)
			End If
			Write7BitInt(oBinaryWriter, oQuote.OfferVolume)
			If oQuote.OfferVolume > 0 Then
				Write7BitPriceN(oBinaryWriter, oQuote.OfferPrice)
			End If
			Write7BitInt(oBinaryWriter, oQuote.BidRealVolume)
			If oQuote.BidRealVolume > 0 Then
				Write7BitPriceN(oBinaryWriter, oQuote.BidRealPrice)
			End If
			Write7BitInt(oBinaryWriter, oQuote.OfferRealVolume)
			If oQuote.OfferRealVolume > 0 Then
				Write7BitPriceN(oBinaryWriter, oQuote.OfferRealPrice)
			End If
		Next oQuote
		Return oMemoryStream.ToArray
	End Function
	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim oMemoryStream As MemoryStream = New MemoryStream(pbData)
		Dim oBinaryReader As BinaryReader = New BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)
		Dim iIndex As Integer
		Dim iCount As Integer
		Dim oQuote As Quote
		' Quotes is replaced before reading, so nothing from an earlier parse remains.
		Quotes = New List(Of Quote)
		ExchangeID = ReadShortString(oBinaryReader)
		ContractID = ReadShortString(oBinaryReader)
		Mode = ReadInt(oBinaryReader, IntSize.Byte)
		Group = ReadShortString(oBinaryReader)
		Delayed = ReadBoolean(oBinaryReader)
		Sequence = Read7BitInt(oBinaryReader)
		' Must start from the same default Date the writer used.
		Dim oLastTime As Date = New Date
		iCount = Read7BitInt(oBinaryReader)
		' A count of 0 leaves Quotes empty.
		For iIndex = 0 To iCount - 1
			oQuote = New Quote
			Quotes.Add(oQuote)
			oQuote.MarketIdent = Read7BitInt(oBinaryReader)
			oQuote.MarketID = oBinaryReader.ReadString
			oQuote.Time = Read7BitDatetime(oBinaryReader, oLastTime)
			oLastTime = oQuote.Time
			oQuote.BidVolume = Read7BitInt(oBinaryReader)
			' Mirrors the writer's volume test. If the two conditions differ, every byte after
			' this point is misread.
			If oQuote.BidVolume > 0 Then
				oQuote.BidPrice = Read7BitPriceN(oBinaryReader)
			End If
			oQuote.OfferVolume = Read7BitInt(oBinaryReader)
			If oQuote.OfferVolume > 0 Then
				oQuote.OfferPrice = Read7BitPriceN(oBinaryReader)
			End If
			oQuote.BidRealVolume = Read7BitInt(oBinaryReader)
			If oQuote.BidRealVolume > 0 Then
				oQuote.BidRealPrice = Read7BitPriceN(oBinaryReader)
			End If
			oQuote.OfferRealVolume = Read7BitInt(oBinaryReader)
			If oQuote.OfferRealVolume > 0 Then
				oQuote.OfferRealPrice = Read7BitPriceN(oBinaryReader)
			End If
		Next iIndex
	End Sub
	''' <summary>
	''' Unlike the bytes, the XML includes every price whatever its volume.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim oXMLDoc As XmlDocument = New XmlDocument
		Dim oNode As XmlNode
		oNode = oXMLDoc.AppendChild(oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, ""))

		SaveAttribute(oNode, "ExchangeID", ExchangeID)
		SaveAttribute(oNode, "ContractID", ContractID)
		SaveAttribute(oNode, "Group", Group)
		SaveAttribute(oNode, "Delayed", Delayed)
		SaveAttribute(oNode, "Mode", Mode.ToString)
		SaveAttribute(oNode, "Sequence", Sequence)
		For Each oQuote In Quotes
			Dim oQuoteNode = oXMLDoc.CreateNode(XmlNodeType.Element, "Quote", "")
			oNode.AppendChild(oQuoteNode)

			SaveAttribute(oQuoteNode, "MarketIdent", oQuote.MarketIdent)
			SaveAttribute(oQuoteNode, "MarketID", oQuote.MarketID)
			SaveAttribute(oQuoteNode, "Time", oQuote.Time)
			SaveAttribute(oQuoteNode, "BidPrice", oQuote.BidPrice)
			SaveAttribute(oQuoteNode, "BidVolume", oQuote.BidVolume)
			SaveAttribute(oQuoteNode, "OfferPrice", oQuote.OfferPrice)
			SaveAttribute(oQuoteNode, "OfferVolume", oQuote.OfferVolume)
			SaveAttribute(oQuoteNode, "BidRealPrice", oQuote.BidRealPrice)
			SaveAttribute(oQuoteNode, "BidRealVolume", oQuote.BidRealVolume)
			SaveAttribute(oQuoteNode, "OfferRealPrice", oQuote.OfferRealPrice)
			SaveAttribute(oQuoteNode, "OfferRealVolume", oQuote.OfferRealVolume)
		Next oQuote

		Return oNode.OuterXml
	End Function
	''' <summary>
	''' One entry of the depth message, keyed by MarketID and MarketIdent. Each price is Nothing
	''' unless it was set or read with a volume above zero.
	''' </summary>
	Public Class Quote
#Region " Quote Fields "

		''' <summary>
		''' The market that this quote is for
		''' </summary>
		Public MarketID As String
		''' <summary>
		''' The numeric ident for the market
		''' </summary>
		Public MarketIdent As Integer
		''' <summary>
		''' The time of the quote
		''' </summary>
		Public Time As Date
		''' <summary>
		''' The current bid price
		''' </summary>
		Public BidPrice As Price?
		''' <summary>
		''' The volume at the current bid price
		''' </summary>
		Public BidVolume As Integer
		''' <summary>
		''' The current offer price
		''' </summary>
		Public OfferPrice As Price?
		''' <summary>
		''' The volume at the current offer price
		''' </summary>
		Public OfferVolume As Integer
		''' <summary>
		''' The current bid price sent by the real exchange
		''' </summary>
		Public BidRealPrice As Price?
		''' <summary>
		''' The volume at the current bid price set by the real exchange
		''' </summary>
		Public BidRealVolume As Integer
		''' <summary>
		''' The current offer price set by the real exchange
		''' </summary>
		Public OfferRealPrice As Price?
		''' <summary>
		''' The volume at the current offer price set by the real exchange
		''' </summary>
		Public OfferRealVolume As Integer

#End Region
	End Class
#Region "Message-Specific Functions"
#End Region
End Class
