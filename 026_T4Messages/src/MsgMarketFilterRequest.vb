' Describes a market filter request: a filter, market, exchange, contract, expiry, strike,
' contract type and strategy type, plus whether expired markets are included. BuildMessageBytes
' writes these in a fixed order as length-prefixed strings, Int32 values and a Double.
' ParseMessageBytes reads them back in the same order. IncludeExpired is the only field gated by
' MessageVersion.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.xml
Imports System.IO

Public Class MsgMarketFilterRequest
  Inherits Message
  ''' <summary>
  ''' Version 2 added the trailing IncludeExpired byte; version 1 payloads end at StrategyType.
  ''' </summary>
  Private Const mciMessageVersion As Short = 2S
  Public FilterID As String
  Public MarketID As String
  Public ExchangeID As String
  Public ContractID As String
  Public ExpiryDate As Integer
  Public ContractType As ContractType
  Public StrategyType As StrategyType
  Public IncludeExpired As Boolean
  ''' <summary>
  ''' This field is private, and only ParseMessageBytes assigns it in this class, so a request built
  ''' locally writes 0.0 here.
  ''' </summary>
  Private StrikePrice As Double

  Public Sub New()
    MyBase.New(MessageType.MarketFilterRequest, MessageCategory.Depth, mciMessageVersion)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.MarketFilterRequest, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
    FilterID = ""
    MarketID = ""
    ExchangeID = ""
    ContractID = ""
    IncludeExpired = False
  End Sub
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim memStream As New IO.MemoryStream
    Dim binWriter As New BinaryWriter(memStream, System.Text.Encoding.UTF8)

    ' Nothing strings become empty strings, so every string slot is present in the layout.
    binWriter.Write(IfNull(FilterID, ""))
    binWriter.Write(IfNull(MarketID, ""))
    binWriter.Write(IfNull(ExchangeID, ""))
    binWriter.Write(IfNull(ContractID, ""))
    binWriter.Write(ExpiryDate)

    binWriter.Write(StrikePrice)
    ' Enums travel as their Int32 values and are cast back on read; an undefined number still
    ' casts without error.
    binWriter.Write(Convert.ToInt32(ContractType))
    binWriter.Write(Convert.ToInt32(StrategyType))
    binWriter.Write(IncludeExpired)

    Return memStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim moMessageStream As New IO.MemoryStream(pbData)
    Dim moParamFile As New IO.BinaryReader(moMessageStream, System.Text.Encoding.UTF8)

    ' Upper-casing happens only on read, so after parsing, FilterID is always upper case.
    FilterID = UCase(moParamFile.ReadString)
    MarketID = moParamFile.ReadString
    ExchangeID = moParamFile.ReadString
    ContractID = moParamFile.ReadString
    ExpiryDate = moParamFile.ReadInt32

    StrikePrice = moParamFile.ReadDouble

    ContractType = CType(moParamFile.ReadInt32, ContractType)
    StrategyType = CType(moParamFile.ReadInt32, StrategyType)
    ' Older payloads carry no flag, so expired markets are excluded by default.
    If Me.MessageVersion > 1 Then
      IncludeExpired = moParamFile.ReadBoolean
    Else
      IncludeExpired = False
    End If
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim xmldoc As New XmlDocument()
    Dim xmlelem As XmlNode = xmldoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmldoc.AppendChild(xmlelem)

    XMLUtil.SaveAttribute(xmlelem, "FilterID", FilterID)
    XMLUtil.SaveAttribute(xmlelem, "MarketID", MarketID)
    XMLUtil.SaveAttribute(xmlelem, "ExchangeID", ExchangeID)
    XMLUtil.SaveAttribute(xmlelem, "ContractID", ContractID)
    XMLUtil.SaveAttribute(xmlelem, "ExpiryDate", ExpiryDate.ToString())

    ' Double.ToString formats the strike using the current culture.
    XMLUtil.SaveAttribute(xmlelem, "StrikePrice", StrikePrice.ToString)
    XMLUtil.SaveAttribute(xmlelem, "ContractType", ContractType.ToString)
    XMLUtil.SaveAttribute(xmlelem, "StrategyType", StrategyType.ToString)
    XMLUtil.SaveAttribute(xmlelem, "IncludeExpired", IncludeExpired.ToString())

    Return (xmlelem.OuterXml)
  End Function

End Class
