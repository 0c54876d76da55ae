' Holds a market's settlement price, its high and low price limits, and a timestamp, and moves
' them between a binary payload and XML. The binary layout is market ID, price, time ticks, high
' limit, low limit. ParseMessageBytes reads in that order, so the time sits between the settlement
' price and the two limits.
Option Explicit On
Option Strict On
Imports System.Collections.Generic
Imports T4

Public Class MsgDUMMYMarketSettlement
  Inherits Message
  Private Const mciMessageVersion As Short = 1

  Public MarketID As String
  Public Price As Price
  Public Time As Date
  Public HighLimit As Price
  Public LowLimit As Price

'==========================================================================================
'=== Constructor
'==========================================================================================
  Public Sub New()
    MyBase.New(MessageType.DUMMYMarketSettlement, MessageCategory.Depth, MsgDUMMYMarketSettlement.mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.DUMMYMarketSettlement, MessageCategory.Depth, piMessageVersion, MsgDUMMYMarketSettlement.mciMessageVersion, pbData, True, False)
  End Sub

'==========================================================================================
'=== Hidden Methods
'==========================================================================================

  Protected Overrides Sub InitMessageData()
    MarketID = ""
    ' Price, HighLimit and LowLimit are not set here and start at the default Price value.
    Time = HighResolutionDateTime.Now
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMS As New System.IO.MemoryStream
    Dim loWriter As New System.IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

    Message.WriteShortString(loWriter, MarketID)
    Message.WritePrice(loWriter, Me.Price)
    ' Written between the settlement price and the limits. Moving this write without moving the
    ' matching read would shift every later field.
    loWriter.Write(Time.Ticks)
    Message.WritePrice(loWriter, HighLimit)
    Message.WritePrice(loWriter, LowLimit)

    Return loMS.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loMS As New System.IO.MemoryStream(pbData)
    Dim loReader As New System.IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

    MarketID = Message.ReadShortString(loReader)
    Me.Price = Message.ReadPrice(loReader).GetValueOrDefault()
    Time = New Date(loReader.ReadInt64())
    ' A missing limit read from the payload becomes the default Price through GetValueOrDefault.
    HighLimit = Message.ReadPrice(loReader).GetValueOrDefault()
    LowLimit = Message.ReadPrice(loReader).GetValueOrDefault()
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New System.Xml.XmlDocument
    Dim loNode As System.Xml.XmlNode

    loNode = loXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
    loXMLDoc.AppendChild(loNode)

    XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
    ' The XML attribute order differs from the binary order. Only the binary form depends on
    ' position.
    XMLUtil.SaveAttribute(loNode, "Price", Me.Price)
    XMLUtil.SaveAttribute(loNode, "Time", Time)
    XMLUtil.SaveAttribute(loNode, "HighLimit", HighLimit)
    XMLUtil.SaveAttribute(loNode, "LowLimit", LowLimit)

    Return loNode.OuterXml
  End Function
End Class
