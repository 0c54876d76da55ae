' Reports a market's latest trade (price, volume and time), the total volume traded and the
' message time, as a binary payload or as XML. BuildMessageBytes writes market ID, last trade
' price, last trade volume, last trade ticks, total volume and message ticks. ParseMessageBytes
' reads them back in that sequence.
Option Explicit On
Option Strict On
Imports System.Collections.Generic
Imports T4

Public Class MsgDUMMYMarketUpdate
  Inherits Message
  Private Const mciMessageVersion As Short = 1

  Public MarketID As String
  Public LastTradePrice As Price
  Public LastTradeVolume As Integer
  Public LastTradeTime As Date
  Public TotalTradedVolume As Integer
  Public Time As Date

'==========================================================================================
'=== Constructor
'==========================================================================================
  Public Sub New()
    MyBase.New(MessageType.DUMMYMarketUpdate, MessageCategory.Depth, MsgDUMMYMarketUpdate.mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.DUMMYMarketUpdate, MessageCategory.Depth, piMessageVersion, MsgDUMMYMarketUpdate.mciMessageVersion, pbData, True, False)
  End Sub

'==========================================================================================
'=== Hidden Methods
'==========================================================================================

  Protected Overrides Sub InitMessageData()
    MarketID = ""
    ' LastTradeTime is not set here, so until it is assigned it stays at Date's default, which is
    ' written as zero ticks.
    Time = HighResolutionDateTime.Now
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMS As New System.IO.MemoryStream
    Dim loWriter As New System.IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

    Message.WriteShortString(loWriter, MarketID)
    Message.WritePrice(loWriter, LastTradePrice)
    loWriter.Write(LastTradeVolume)
    ' The payload holds two Int64 tick values, trade time first and message time last. Swapping a
    ' write without its read would exchange the two times without any error, since both decode as
    ' valid dates.
    loWriter.Write(LastTradeTime.Ticks)
    loWriter.Write(TotalTradedVolume)
    loWriter.Write(Time.Ticks)

    Return loMS.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loMS As New System.IO.MemoryStream(pbData)
    Dim loReader As New System.IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

    MarketID = Message.ReadShortString(loReader)
    LastTradePrice = Message.ReadPrice(loReader).GetValueOrDefault()
    LastTradeVolume = loReader.ReadInt32
    LastTradeTime = New Date(loReader.ReadInt64())
    ' TotalTradedVolume is an Int32 like LastTradeVolume, so it cannot hold a total above
    ' Integer.MaxValue.
    TotalTradedVolume = loReader.ReadInt32
    Time = New Date(loReader.ReadInt64())
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New System.Xml.XmlDocument
    Dim loNode As System.Xml.XmlNode

    loNode = loXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
    loXMLDoc.AppendChild(loNode)

    XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
    XMLUtil.SaveAttribute(loNode, "LastTradePrice", LastTradePrice)
    XMLUtil.SaveAttribute(loNode, "LastTradeVolume", LastTradeVolume)
    XMLUtil.SaveAttribute(loNode, "LastTradeTime", LastTradeTime)
    XMLUtil.SaveAttribute(loNode, "TotalTradedVolume", TotalTradedVolume)
    XMLUtil.SaveAttribute(loNode, "Time", Time)

    Return loNode.OuterXml
  End Function
End Class
