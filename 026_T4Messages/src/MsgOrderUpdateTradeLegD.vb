' Carries one trade-leg order update in compact form, after the fields handled by
' MsgOrderUpdateBaseD. Integers, the trade date and the price use the Write7Bit/Read7Bit helpers
' instead of fixed-width writes. The obsolete constructor converts a MsgOrderUpdateTradeLeg by
' copying base fields through CopyFrom and then each leg field in turn. BuildMessageBytes and
' ParseMessageBytes must keep the same field order, with Price last. Only one message version
' exists, so parsing has no version branches.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgOrderUpdateTradeLegD
	Inherits MsgOrderUpdateBaseD

	Private Const mciMessageVersion As Short = 1

	Public LegIndex As Int32

	Public Volume As Int32
	Public Price As Price
	Public ExchangeTradeID As String
	Public ContraTrader As String
	Public ContraBroker As String
	Public ResidualVolume As Int32
	Public TradeDate As DateTime
	Public SequenceOrder As Int32

	Sub New()
		MyBase.New(MessageType.OrderUpdateTradeLegD, mciMessageVersion)
	End Sub

	Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.OrderUpdateTradeLegD, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	<Obsolete("Not needed when all clients are running 4.7.14", False)>
	Sub New(poMessage As MsgOrderUpdateTradeLeg)
		MyBase.New(MessageType.OrderUpdateTradeLegD, mciMessageVersion)

		CopyFrom(poMessage)

		LegIndex = poMessage.LegIndex

		Volume = poMessage.Volume
		' The source price is nullable; a missing price becomes the default Price value instead of
		' failing.
		Price = poMessage.Price.GetValueOrDefault()
		ExchangeTradeID = poMessage.ExchangeTradeID
		ContraTrader = poMessage.ContraTrader
		ContraBroker = poMessage.ContraBroker
		ResidualVolume = poMessage.ResidualVolume
		TradeDate = poMessage.TradeDate
		SequenceOrder = poMessage.SequenceOrder
	End Sub

	Protected Overrides Sub InitMessageData()
		' Base defaults are applied first, then the three strings start empty rather than Nothing.
		MyBase.BaseInitMessageData()

		ExchangeTradeID = ""
		ContraTrader = ""
		ContraBroker = ""
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lo As New MemoryStream
		Dim lw As New BinaryWriter(lo, Encoding.UTF8)

		' Base fields come first in both directions, so any change to the base layout moves every
		' field below.
		MyBase.BaseBuildMessageBytes(lw)

		Write7BitInt(lw, LegIndex)

		Write7BitInt(lw, Volume)
		WriteShortString(lw, ExchangeTradeID)
		WriteShortString(lw, ContraTrader)
		WriteShortString(lw, ContraBroker)
		Write7BitInt(lw, ResidualVolume)
		Write7BitDatetime(lw, TradeDate)
		Write7BitInt(lw, SequenceOrder)
		' Price is the last field written, matching its position as the last field read in
		' ParseMessageBytes.
		Write7BitPrice(lw, Price)

		Return (lo.ToArray)
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim lo As New MemoryStream(pbData)
		Dim lr As New BinaryReader(lo, Encoding.UTF8)

		MyBase.BaseParseMessageBytes(lr)

		LegIndex = Read7BitInt(lr)

		Volume = Read7BitInt(lr)
		ExchangeTradeID = ReadShortString(lr)
		ContraTrader = ReadShortString(lr)
		ContraBroker = ReadShortString(lr)
		ResidualVolume = Read7BitInt(lr)
		TradeDate = Read7BitDatetime(lr)
		SequenceOrder = Read7BitInt(lr)
		Price = Read7BitPrice(lr)
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New XmlDocument
		Dim loNode As XmlNode

		loNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
		loDoc.AppendChild(loNode)

		MyBase.BaseToXML(loNode)

		XMLUtil.SaveAttribute(loNode, "LegIndex", LegIndex)

		XMLUtil.SaveAttribute(loNode, "Volume", Volume)
		' The XML attribute order differs from the byte order (Price follows Volume here); only
		' the binary form depends on order.
		XMLUtil.SaveAttribute(loNode, "Price", Price)
		XMLUtil.SaveAttribute(loNode, "ResidualVolume", ResidualVolume)
		XMLUtil.SaveAttribute(loNode, "ExchangeTradeID", ExchangeTradeID)
		XMLUtil.SaveAttribute(loNode, "ContraTrader", ContraTrader)
		XMLUtil.SaveAttribute(loNode, "ContraBroker", ContraBroker)
		XMLUtil.SaveAttribute(loNode, "TradeDate", TradeDate)
		XMLUtil.SaveAttribute(loNode, "SequenceOrder", SequenceOrder)
		Return (loNode.OuterXml)
	End Function
End Class
