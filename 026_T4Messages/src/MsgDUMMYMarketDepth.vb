' Carries a snapshot of one market's order book between a binary payload and an XML rendering: a
' market ID, a timestamp and two lists of depth levels keyed by price. The outer class owns one
' DepthList for bids and one for offers. Each list keeps its levels in a SortedList, so bids are
' always enumerated, written and rendered highest price first and offers lowest price first.
' BuildMessageBytes and ParseMessageBytes must walk the fields in the same order: market ID, bids,
' offers, then time ticks. Each list handles its own count-prefixed section.
Option Explicit On
Option Strict On
Imports System.Collections.Generic
Imports T4

Public Class MsgDUMMYMarketDepth
  Inherits Message
  ''' <summary>
  ''' Version this class writes. The byte constructor passes it to the base class alongside the
  ''' version the payload was written with.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public MarketID As String
  Public Time As Date
  ''' <summary>
  ''' Created by InitMessageData and created again by ParseMessageBytes, so a parsed message never
  ''' keeps levels from earlier state.
  ''' </summary>
  Private moBids As DepthList
  Private moOffers As DepthList

'==========================================================================================
'=== Constructor
'==========================================================================================
  Public Sub New()
    MyBase.New(MessageType.DUMMYMarketDepth, MessageCategory.Depth, MsgDUMMYMarketDepth.mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.DUMMYMarketDepth, MessageCategory.Depth, piMessageVersion, MsgDUMMYMarketDepth.mciMessageVersion, pbData, True, False)
  End Sub

'==========================================================================================
'=== Properties
'==========================================================================================
  Public ReadOnly Property Bids As DepthList
    Get
      Return moBids
    End Get
  End Property

  Public ReadOnly Property Offers As DepthList
    Get
      Return moOffers
    End Get
  End Property

'==========================================================================================
'=== Hidden Methods
'==========================================================================================

  Protected Overrides Sub InitMessageData()
    MarketID = ""
    ' Bids use the reversing comparer and offers use the default ascending order, so index 0 on
    ' each side is the best price.
    moBids = New DepthList(Me, BuySell.Buy)
    moOffers = New DepthList(Me, BuySell.Sell)
    Time = HighResolutionDateTime.Now
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMS As New System.IO.MemoryStream
    Dim loWriter As New System.IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

    Message.WriteShortString(loWriter, MarketID)
    moBids.BuildMessageBytes(loWriter)
    moOffers.BuildMessageBytes(loWriter)
    ' Date.Ticks is an Int64 count of 100-nanosecond units and does not include Kind, so a parsed
    ' Time comes back with Kind Unspecified.
    loWriter.Write(Time.Ticks)

    Return loMS.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loMS As New System.IO.MemoryStream(pbData)
    Dim loReader As New System.IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

    ' Fresh lists are needed because SortedList.Add throws on a repeated price, and parsing into
    ' lists that already held levels could fail or mix old and new levels.
    moBids = New DepthList(Me, BuySell.Buy)
    moOffers = New DepthList(Me, BuySell.Sell)

    MarketID = Message.ReadShortString(loReader)
    moBids.ParseMessageBytes(loReader)
    moOffers.ParseMessageBytes(loReader)
    Time = New Date(loReader.ReadInt64())
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New System.Xml.XmlDocument
    Dim loNode As System.Xml.XmlNode

    loNode = loXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
    loXMLDoc.AppendChild(loNode)

    XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
    ' Formatted by Date.ToString with the current culture's default pattern, whereas the binary
    ' form keeps the raw ticks.
    XMLUtil.SaveAttribute(loNode, "Time", Time.ToString)

    ' Each list appends its own DepthList element, so the bids element always comes before the
    ' offers element, but neither element says which side it is.
    moBids.BuildMessageXML(loNode)
    moOffers.BuildMessageXML(loNode)

    Return loNode.OuterXml
  End Function

  ''' <summary>
  ''' One immutable depth level: a price, the volume at that price and how many orders make it up.
  ''' Only code in this assembly can create one.
  ''' </summary>
  Public Class DepthItem
      Public ReadOnly Price As Price
      Public ReadOnly Volume As Integer
      Public ReadOnly NumberOfOrders As Integer

      Friend Sub New(pPrice As Price, piVolume As Integer, piNumberOfOrders As Integer)
          Me.Price = pPrice
          Me.Volume = piVolume
          Me.NumberOfOrders = piNumberOfOrders
      End Sub
  End Class

  Public Class DepthList
      Private moSL As SortedList(Of Price, DepthItem)
      Private moMessage As Message

      Friend Sub New(poMessage As Message, penBuySell As BuySell)
          moMessage = poMessage
          If penBuySell = BuySell.Buy Then
              ' CompareBids reverses the order. For example, bid levels at 101, 100 and 102 are
              ' held as 102, 101, 100, while offers at the same prices are held as 100, 101, 102.
              moSL = New SortedList(Of Price, DepthItem)(New CompareBids)
          Else
              moSL = New SortedList(Of Price, DepthItem)
          End If
      End Sub

      Public Sub Add(pPrice As Price, piVolume As Integer, piNumberOfOrders As Integer)
          ' SortedList.Add throws ArgumentException if the price is already present. An existing
          ' level is never replaced or merged.
          moSL.Add(pPrice, New DepthItem(pPrice, piVolume, piNumberOfOrders))
      End Sub

      Public Function GetByIndex(index As Integer) As DepthItem
          ' A negative index, or one at or past Count, gives Nothing instead of an exception.
          Try
              Return moSL.Values(index)
          Catch ex As Exception
              Return Nothing
          End Try
      End Function

      Public Function GetByTicks(pPrice As Price) As DepthItem
          ' Unlike GetByIndex, this lets the KeyNotFoundException escape when there is no level at
          ' the price.
          Return moSL(pPrice)
      End Function

      Public ReadOnly Property Count As Integer
          Get
              Return moSL.Count
          End Get
      End Property

      Public Function GetEnumerator() As System.Collections.IEnumerator
          Dim loEnumerator As System.Collections.IEnumerator

          loEnumerator = moSL.Values.GetEnumerator
          Return loEnumerator
      End Function

      Friend Sub BuildMessageBytes(poWriter As System.IO.BinaryWriter)
          ' Section layout is an Int32 count, then for each level a price written by
          ' Message.WritePrice, an Int32 volume and an Int32 order count. An empty list writes
          ' only a zero count.
          poWriter.Write(moSL.Count)
          For Each loDI As DepthItem In moSL.Values
              Message.WritePrice(poWriter, loDI.Price)
              poWriter.Write(loDI.Volume)
              poWriter.Write(loDI.NumberOfOrders)
          Next
      End Sub

      Friend Sub ParseMessageBytes(poReader As System.IO.BinaryReader)
          Dim lPrice As Price
          Dim liVolume As Integer
          Dim liNumberOfOrders As Integer

          ' The loop bound is read once before the first level, so the count prefix is consumed
          ' first. A count of zero reads nothing more.
          For i As Integer = 0 To poReader.ReadInt32 - 1
              ' A null price from ReadPrice becomes the default Price, and that value is used as
              ' the key.
              lPrice = Message.ReadPrice(poReader).GetValueOrDefault()
              liVolume = poReader.ReadInt32
              liNumberOfOrders = poReader.ReadInt32
              moSL.Add(lPrice, New DepthItem(lPrice, liVolume, liNumberOfOrders))
          Next
      End Sub

      Friend Sub BuildMessageXML(poNode As System.Xml.XmlNode)
          Dim loChild As System.Xml.XmlNode

          loChild = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "DepthList", "")
          poNode.AppendChild(loChild)

          XMLUtil.SaveAttribute(loChild, "Count", moSL.Count.ToString)
          For Each loDI As DepthItem In moSL.Values
              Dim loItemChild As System.Xml.XmlNode

              loItemChild = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Item", "")
              loChild.AppendChild(loItemChild)

              XMLUtil.SaveAttribute(loItemChild, "Price", loDI.Price)
              XMLUtil.SaveAttribute(loItemChild, "Volume", loDI.Volume)
              XMLUtil.SaveAttribute(loItemChild, "NumberOfOrders", loDI.NumberOfOrders)
          Next
      End Sub

      Private Class CompareBids
          Implements IComparer(Of Price)

          Public Function Compare(x As Price, y As Price) As Integer Implements IComparer(Of Price).Compare
              ' Swapping the arguments to Price.CompareTo gives descending order.
              Return y.CompareTo(x)
          End Function
      End Class
  End Class

End Class
