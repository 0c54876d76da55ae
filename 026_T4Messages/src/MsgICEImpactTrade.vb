' Represents one trade from a market feed as a T4 depth message and converts it between the feed's
' binary form and XML. Every encoding opens with the same run of fields: market, order, leg flag,
' price, quantity, one-character off-market type and transaction time. What follows depends on
' MessageVersion, which selects a TCP layout or a multicast layout. ParseMessageBytes resets the
' fields with InitMessageData and then reads in exactly the order BuildMessageBytes writes.
' Trailing fields missing from older data are tolerated by catching read failures.
Imports System.IO

Public Class MsgICEImpactTrade
	Inherits T4.Messages.MsgICEImpactMarketMessage

	Public OrderID As Long

	Public IsSystemPricedLeg As Boolean

	Public Price As Long

	Public Quantity As Integer

	Public OldOffMarketTradeType As String

	Public TransactionDateTime As Long

	Public SentTime As Long

	Public SystemPricedLegType As String

	Public IsImpliedSpreadAtMarketOpen As String

	Public IsAdjustedTrade As String

	Public AggressorSide As String

	''' <summary>
	''' Holds ExtraFlagsType bits: a value of 3 means both IsRFCCrossing and IsLegDealOutsideIPL are
	''' set.
	''' </summary>
	Public ExtraFlags As Byte ' a bit flag

	Public OffMarketTradeType As String

	Public SequenceWithinMillis As Integer

	Public RequestTradingEngineReceivedTimestamp As Long

	Public Sub New()
		MyBase.New(MessageType.ICEImpactTrade, MessageCategory.Depth)
	End Sub


	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.ICEImpactTrade, MessageCategory.Depth, piMessageVersion, pbData)
	End Sub


	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()
		' Every string field starts empty, so a parse that stops early leaves unreached strings as
		' "" rather than Nothing.
		OldOffMarketTradeType = ""
		SystemPricedLegType = ""
		IsImpliedSpreadAtMarketOpen = ""
		IsAdjustedTrade = ""
		AggressorSide = ""
		OffMarketTradeType = ""
	End Sub


	'''  <summary>
	'''  Build the binary message using the data in the t4 message
	'''  </summary>
	'''  <returns></returns>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMem As MemoryStream
		Dim loWriter As BinaryWriter

		loMem = New MemoryStream()
		loWriter = New BinaryWriter(loMem)

		EncodeIntegerValue(MarketID, loWriter)
		EncodeLongValue(OrderID, loWriter)
		EncodeBooleanValue(IsSystemPricedLeg, loWriter)
		EncodeLongValue(Price, loWriter)
		EncodeIntegerValue(Quantity, loWriter)
		EncodeStringValue(OldOffMarketTradeType, 1, loWriter)
		EncodeLongValue(TransactionDateTime, loWriter)

		' A version that is neither TCP nor MULTICAST matches no case, so only the common fields
		' above are written.
		Select Case CType(MessageVersion, ICEImpact.MessageVersion)
			Case ICEImpact.MessageVersion.TCP
				' Only the TCP layout carries SentTime, and it comes before the three
				' one-character fields.
				EncodeLongValue(SentTime, loWriter)
				EncodeStringValue(SystemPricedLegType, 1, loWriter)
				EncodeStringValue(Message.IfNull(IsImpliedSpreadAtMarketOpen, ""), 1, loWriter)
				EncodeStringValue(Message.IfNull(IsAdjustedTrade, ""), 1, loWriter)
			' The multicast layout has no SentTime. It appends the aggressor side, the flag byte,
			' a three-character off-market type, the in-millisecond sequence and the engine
			' timestamp, and it still writes the one-character OldOffMarketTradeType above.
			Case ICEImpact.MessageVersion.MULTICAST
				EncodeStringValue(SystemPricedLegType, 1, loWriter)
				EncodeStringValue(Message.IfNull(IsImpliedSpreadAtMarketOpen, ""), 1, loWriter)
				EncodeStringValue(Message.IfNull(IsAdjustedTrade, ""), 1, loWriter)
				EncodeStringValue(Message.IfNull(AggressorSide, ""), 1, loWriter)
				EncodeByteValue(ExtraFlags, loWriter)
				EncodeStringValue(Message.IfNull(OffMarketTradeType, ""), 3, loWriter)
				EncodeIntegerValue(SequenceWithinMillis, loWriter)
				EncodeLongValue(RequestTradingEngineReceivedTimestamp, loWriter)
		End Select

		Return loMem.ToArray
	End Function


	''' <summary>
	''' Given the actual message data binary, parse it into the message properties
	''' </summary>
	''' <param name="pbData"></param>
	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		InitMessageData()

		Using loReader = New BinaryReader(New MemoryStream(pbData))
			MarketID = ReadICEIntegerValue(loReader)
			OrderID = ReadICELongValue(loReader)
			IsSystemPricedLeg = ReadICEBooleanValue(loReader)
			Price = ReadICELongValue(loReader)
			Quantity = ReadICEIntegerValue(loReader)
			OldOffMarketTradeType = ReadICEStringValue(loReader, 1)
			' The copy means OffMarketTradeType is filled even for layouts that carry only the
			' one-character field. The multicast branch overwrites it when its three-character
			' field is present.
			OffMarketTradeType = OldOffMarketTradeType
			TransactionDateTime = ReadICELongValue(loReader)

			Select Case CType(MessageVersion, ICEImpact.MessageVersion)
				Case ICEImpact.MessageVersion.TCP
					SentTime = ReadICELongValue(loReader)
					SystemPricedLegType = ReadICEStringValue(loReader, 1)
					' If the data ends before these fields, the read throws and the catch keeps
					' what was already read. The remaining strings stay empty from
					' InitMessageData.
					Try
						IsImpliedSpreadAtMarketOpen = ReadICEStringValue(loReader, 1)
						IsAdjustedTrade = ReadICEStringValue(loReader, 1)
					Catch ex As Exception
						'for backward compatibility with old messages
					End Try
				Case ICEImpact.MessageVersion.MULTICAST
					SystemPricedLegType = ReadICEStringValue(loReader, 1)
					Try
						IsImpliedSpreadAtMarketOpen = ReadICEStringValue(loReader, 1)
						IsAdjustedTrade = ReadICEStringValue(loReader, 1)
						AggressorSide = ReadICEStringValue(loReader, 1)
						ExtraFlags = ReadICEByteValue(loReader)
						OffMarketTradeType = ReadICEStringValue(loReader, 3)
						SequenceWithinMillis = ReadICEIntegerValue(loReader)
						RequestTradingEngineReceivedTimestamp = TryReadICELongValue(loReader, 0)
					Catch ex As Exception
						'for backward compatibility with old messages
					End Try
			End Select
		End Using
	End Sub


	''' <summary>
	''' Build the XML document which represents this message content
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As Xml.XmlDocument
		Dim loRoot As Xml.XmlNode

		loDoc = New Xml.XmlDocument
		loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		loDoc.AppendChild(loRoot)
		XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID.ToString())
		XMLUtil.SaveAttribute(loRoot, "OrderID", OrderID.ToString())
		XMLUtil.SaveAttribute(loRoot, "IsSystemPricedLeg", IsSystemPricedLeg.ToString())
		XMLUtil.SaveAttribute(loRoot, "Price", Price.ToString())
		XMLUtil.SaveAttribute(loRoot, "Quantity", Quantity.ToString())
		XMLUtil.SaveAttribute(loRoot, "OldOffMarketTradeType", OldOffMarketTradeType)
		XMLUtil.SaveAttribute(loRoot, "TransactionDateTime", TransactionDateTime.ToString())
		' All fields are written whatever the version, so a field the layout lacks appears with
		' its reset or default value.
		XMLUtil.SaveAttribute(loRoot, "SentTime", SentTime.ToString())
		XMLUtil.SaveAttribute(loRoot, "SystemPricedLegType", SystemPricedLegType)
		XMLUtil.SaveAttribute(loRoot, "IsImpliedSpreadAtMarketOpen", IsImpliedSpreadAtMarketOpen)
		XMLUtil.SaveAttribute(loRoot, "IsAdjustedTrade", IsAdjustedTrade)
		XMLUtil.SaveAttribute(loRoot, "AggressorSide", AggressorSide)
		XMLUtil.SaveAttribute(loRoot, "ExtraFlags", ExtraFlags.ToString())
		XMLUtil.SaveAttribute(loRoot, "OffMarketTradeType", OffMarketTradeType)
		XMLUtil.SaveAttribute(loRoot, "SequenceWithinMillis", SequenceWithinMillis)
		XMLUtil.SaveAttribute(loRoot, "RequestTradingEngineReceivedTimestamp", RequestTradingEngineReceivedTimestamp.ToString())

		' OuterXml of the root gives the element alone, without an XML declaration.
		Return loRoot.OuterXml
	End Function

	''' <summary>
	''' Bit values for ExtraFlags; combine them with Or and test with And. For example, ExtraFlags
	''' And 2 is nonzero when IsLegDealOutsideIPL is set.
	''' </summary>
	Public Enum ExtraFlagsType As Integer
		None = 0
		IsRFCCrossing = 1 << 0
		IsLegDealOutsideIPL = 1 << 1
	End Enum

End Class
