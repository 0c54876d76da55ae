' Records a fill against one order and moves it between binary and XML forms. A fill has an order
' number, fill price and volume, remaining volume, a trade identifier and a time. The payload
' starts with the Int64 order number, and the trade ID string sits near the end, just before the
' time ticks. ParseMessageBytes mirrors that order.
Option Explicit On
Option Strict On
Imports System.Collections.Generic
Imports T4

Public Class MsgDUMMYOrderFill
  Inherits Message
  Private Const mciMessageVersion As Short = 1

  Public OrderID As Int64
  Public Price As Price
  Public Volume As Integer
  Public ResidualVolume As Integer
  Public TradeID As String
  Public Time As Date

'==========================================================================================
'=== Constructor
'==========================================================================================
  Public Sub New()
    MyBase.New(MessageType.DUMMYOrderFill, MessageCategory.Order, MsgDUMMYOrderFill.mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.DUMMYOrderFill, MessageCategory.Order, piMessageVersion, MsgDUMMYOrderFill.mciMessageVersion, pbData, True, False)
  End Sub

'==========================================================================================
'=== Hidden Methods
'==========================================================================================

  Protected Overrides Sub InitMessageData()
    ' OrderID, Price, Volume and ResidualVolume are left at their type defaults here.
    TradeID = ""
    Time = HighResolutionDateTime.Now
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMS As New System.IO.MemoryStream
    Dim loWriter As New System.IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

    ' Written as eight bytes by BinaryWriter's Int64 overload and read back with ReadInt64.
    loWriter.Write(OrderID)
    Message.WritePrice(loWriter, Me.Price)
    loWriter.Write(Volume)
    loWriter.Write(ResidualVolume)
    ' ReadShortString must consume exactly what WriteShortString wrote here, or the time ticks
    ' that follow would be read from the wrong position.
    Message.WriteShortString(loWriter, TradeID)
    loWriter.Write(Time.Ticks)

    Return loMS.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loMS As New System.IO.MemoryStream(pbData)
    Dim loReader As New System.IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

    OrderID = loReader.ReadInt64
    ' A null price becomes the default Price.
    Me.Price = Message.ReadPrice(loReader).GetValueOrDefault()
    Volume = loReader.ReadInt32
    ResidualVolume = loReader.ReadInt32
    TradeID = Message.ReadShortString(loReader)
    Time = New Date(loReader.ReadInt64())
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New System.Xml.XmlDocument
    Dim loNode As System.Xml.XmlNode

    loNode = loXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
    loXMLDoc.AppendChild(loNode)

    XMLUtil.SaveAttribute(loNode, "OrderID", OrderID)
    XMLUtil.SaveAttribute(loNode, "Price", Me.Price)
    XMLUtil.SaveAttribute(loNode, "Volume", Volume)
    XMLUtil.SaveAttribute(loNode, "ResidualVolume", ResidualVolume)
    XMLUtil.SaveAttribute(loNode, "TradeID", TradeID)
    XMLUtil.SaveAttribute(loNode, "Time", Time)

    Return loNode.OuterXml
  End Function
End Class
