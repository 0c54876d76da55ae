' Describes a single order in a market (side, price, volume and time) and converts it to a
' fixed-order binary payload or a one-element XML rendering. ParseMessageBytes must read the
' fields in exactly the order BuildMessageBytes writes them: market ID, side, price, volume, then
' time ticks.
Option Explicit On
Option Strict On
Imports System.Collections.Generic
Imports T4

Public Class MsgDUMMYMarketOrder
  Inherits Message
  Private Const mciMessageVersion As Short = 1

  Public MarketID As String
  Public BuySell As BuySell
  Public Price As Price
  Public Volume As Integer
  Public Time As Date

'==========================================================================================
'=== Constructor
'==========================================================================================
  Public Sub New()
    MyBase.New(MessageType.DUMMYMarketOrder, MessageCategory.Depth, MsgDUMMYMarketOrder.mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.DUMMYMarketOrder, MessageCategory.Depth, piMessageVersion, MsgDUMMYMarketOrder.mciMessageVersion, pbData, True, False)
  End Sub

'==========================================================================================
'=== Hidden Methods
'==========================================================================================

  Protected Overrides Sub InitMessageData()
    ' Only MarketID and Time get starting values. BuySell, Price and Volume keep their type
    ' defaults until they are set.
    MarketID = ""
    Time = HighResolutionDateTime.Now
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMS As New System.IO.MemoryStream
    Dim loWriter As New System.IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

    Message.WriteShortString(loWriter, MarketID)
    ' The side is stored as its Int32 enum value and cast back when read, while the XML uses the
    ' enum member name.
    loWriter.Write(CInt(Me.BuySell))
    Message.WritePrice(loWriter, Me.Price)
    loWriter.Write(Volume)
    loWriter.Write(Time.Ticks)

    Return loMS.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loMS As New System.IO.MemoryStream(pbData)
    Dim loReader As New System.IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

    MarketID = Message.ReadShortString(loReader)
    Me.BuySell = CType(loReader.ReadInt32, BuySell)
    ' A null price read from the payload becomes the default Price.
    Me.Price = Message.ReadPrice(loReader).GetValueOrDefault()
    Volume = loReader.ReadInt32
    ' Kind is not part of the ticks, so the parsed Time has Kind Unspecified.
    Time = New Date(loReader.ReadInt64())
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New System.Xml.XmlDocument
    Dim loNode As System.Xml.XmlNode

    loNode = loXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
    loXMLDoc.AppendChild(loNode)

    XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
    XMLUtil.SaveAttribute(loNode, "BuySell", Me.BuySell.ToString())
    XMLUtil.SaveAttribute(loNode, "Price", Me.Price)
    XMLUtil.SaveAttribute(loNode, "Volume", Volume)
    XMLUtil.SaveAttribute(loNode, "Time", Time)

    Return loNode.OuterXml
  End Function
End Class
