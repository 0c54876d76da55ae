' Carries one trade report for an exchange order after the MsgExOrderUpdateBaseD fields: volume,
' price, residual volume, exchange trade IDs, counterparties, trade date and trade type. It has
' empty and byte-decoding constructors. It can also be filled from the Obsolete-marked
' MsgExOrderUpdateTrade or from an import message, and both of those constructors copy the base
' fields by hand instead of through CopyFrom. BuildMessageBytes and ParseMessageBytes share a
' layout in which OriginalExchangeTradeID comes last, after TradeType. BuildMessageXML writes the
' trade type as its integer value.
Imports System.Xml
Imports T4

Public Class MsgExOrderUpdateTradeD

  Inherits MsgExOrderUpdateBaseD

  'Version History
  'Version Released    3-Feb-2012      MsgVersion 1 
  Private Const mciMessageVersion As Int16 = 1

  ' message specifics
  Public Volume As Integer
  ''' <summary>
  ''' Not nullable here; a missing price in the source message becomes the default Price value on
  ''' conversion.
  ''' </summary>
  Public Price As Price
  Public ResidualVolume As Integer
  Public ExchangeTradeID As String
  Public OriginalExchangeTradeID As String
  Public ContraTrader As String
  Public ContraBroker As String
  Public TradeDate As DateTime
  Public TradeType As ExTradeType 'v1.1

  Public Sub New()
    MyBase.New(MessageType.ExOrderUpdateTradeD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
    MyBase.New(MessageType.ExOrderUpdateTradeD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  <Obsolete("Not needed when all servers are running 4.7.15")>
  Public Sub New(ByVal poMessage As MsgExOrderUpdateTrade)
    MyBase.New(MessageType.ExOrderUpdateTradeD, mciMessageVersion)
    ' Each base field is assigned one by one, so any base field not listed keeps its initial
    ' value.
    Me.MessageID = poMessage.MessageID
    Me.UniqueID = poMessage.UniqueID
    Me.AccountID = poMessage.AccountID
    Me.MarketID = poMessage.MarketID
    Me.Time = poMessage.Time
    Me.ExchangeTime = poMessage.ExchangeTime
    Me.ExchangeSvr = poMessage.ExchangeSvr
    Me.FirstExchangeTag = poMessage.FirstExchangeTag
    Me.LastExchangeTag = poMessage.LastExchangeTag
    ' Only this constructor carries ExchangeMessage over; the import constructor leaves it unset.
    Me.ExchangeMessage = poMessage.ExchangeMessage
    Me.Volume = poMessage.Volume
    ' GetValueOrDefault turns a Nothing price into the default Price, so the conversion never
    ' fails on a missing price, but the result can no longer show that the price was missing.
    Me.Price = poMessage.Price.GetValueOrDefault
    Me.ResidualVolume = poMessage.ResidualVolume
    Me.ExchangeTradeID = poMessage.ExchangeTradeID
    Me.OriginalExchangeTradeID = poMessage.OriginalExchangeTradeID
    Me.ContraTrader = poMessage.ContraTrader
    Me.ContraBroker = poMessage.ContraBroker
    Me.TradeDate = poMessage.TradeDate
    Me.TradeType = poMessage.TradeType
  End Sub

  ''' <summary>
  ''' Builds a trade from an import record. ResidualVolume is forced to 0, and the original trade ID
  ''' and both counterparties are set blank rather than taken from the import.
  ''' </summary>
  Public Sub New(poImport As MsgExOrderUpdateImportD)
    MyBase.New(MessageType.ExOrderUpdateTradeD, mciMessageVersion)
    Me.MessageID = poImport.MessageID
    Me.UniqueID = poImport.UniqueID
    Me.AccountID = poImport.AccountID
    Me.MarketID = poImport.MarketID
    Me.Time = poImport.Time
    Me.ExchangeTime = poImport.ExchangeTime
    Me.ExchangeSvr = poImport.ExchangeSvr
    Me.FirstExchangeTag = poImport.FirstExchangeTag
    Me.LastExchangeTag = poImport.LastExchangeTag
    Me.Volume = poImport.Volume
    Me.Price = poImport.Price
    Me.ResidualVolume = 0
    Me.ExchangeTradeID = poImport.ExchangeTradeID
    Me.OriginalExchangeTradeID = String.Empty
    Me.ContraTrader = String.Empty
    Me.ContraBroker = String.Empty
    Me.TradeDate = poImport.TradeDate
    Me.TradeType = poImport.TradeType
  End Sub


  Protected Overrides Sub InitMessageData()
    Call MyBase.BaseInitMessageData()

    ' Defaults (as required)
    Volume = 0
    ' ResidualVolume, TradeDate and TradeType are not reset and keep their type defaults: 0,
    ' DateTime.MinValue and the enum's zero value.
    ExchangeTradeID = String.Empty
    OriginalExchangeTradeID = String.Empty
    ContraTrader = String.Empty
    ContraBroker = String.Empty
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMS As IO.MemoryStream = New IO.MemoryStream
    Dim oBW As IO.BinaryWriter = New IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)
    Call MyBase.BaseBuildMessageBytes(oBW)

    Message.Write7BitInt(oBW, Volume)
    Message.Write7BitPrice(oBW, Price)
    Message.Write7BitInt(oBW, ResidualVolume)
    Message.WriteShortString(oBW, ExchangeTradeID)
    Message.WriteShortString(oBW, ContraTrader)
    Message.WriteShortString(oBW, ContraBroker)
    Message.Write7BitDatetime(oBW, TradeDate)
    ' TradeType takes one byte, and OriginalExchangeTradeID follows it at the very end instead of
    ' sitting next to ExchangeTradeID.
    Message.WriteInt(oBW, CInt(TradeType), Message.IntSize.Byte)
    Message.WriteShortString(oBW, OriginalExchangeTradeID)

    Return oMS.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim oMS As IO.MemoryStream = New IO.MemoryStream(pbData)
    Dim oBR As IO.BinaryReader = New IO.BinaryReader(oMS, System.Text.Encoding.UTF8)

    Call MyBase.BaseParseMessageBytes(oBR)
    Volume = Message.Read7BitInt(oBR)
    Price = Message.Read7BitPrice(oBR)
    ResidualVolume = Message.Read7BitInt(oBR)
    ExchangeTradeID = Message.ReadShortString(oBR)
    ContraTrader = Message.ReadShortString(oBR)
    ContraBroker = Message.ReadShortString(oBR)
    TradeDate = Message.Read7BitDatetime(oBR)
    ' These last two reads must match the tail written by BuildMessageBytes: one byte for
    ' TradeType, then the short string.
    TradeType = CType(ReadInt(oBR, IntSize.Byte), ExTradeType)
    OriginalExchangeTradeID = ReadShortString(oBR)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oXD As XmlDocument = New XmlDocument()
    Dim oXN As XmlNode = oXD.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
    oXD.AppendChild(oXN)
    Call MyBase.BaseToXML(oXN)
    Call XMLUtil.SaveAttribute(oXN, "Volume", Volume)
    Call XMLUtil.SaveAttribute(oXN, "Price", Price)
    Call XMLUtil.SaveAttribute(oXN, "ResidualVolume", ResidualVolume)
    Call XMLUtil.SaveAttribute(oXN, "ExchangeTradeID", ExchangeTradeID)
    Call XMLUtil.SaveAttribute(oXN, "OriginalExchangeTradeID", OriginalExchangeTradeID)
    Call XMLUtil.SaveAttribute(oXN, "ContraTrader", ContraTrader)
    Call XMLUtil.SaveAttribute(oXN, "ContraBroker", ContraBroker)
    Call XMLUtil.SaveAttribute(oXN, "TradeDate", TradeDate)
    ' The XML carries the numeric TradeType, for example 1 rather than the enum member's name.
    Call XMLUtil.SaveAttribute(oXN, "TradeType", CInt(TradeType))

    Return oXN.OuterXml
  End Function

End Class
