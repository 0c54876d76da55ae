' Lists orders in one market, each with its order number, a volume and a price, along with a tag
' and a time, and converts the list to binary or XML. The orders sit in a private List created by
' InitMessageData and again by ParseMessageBytes. It is filled through Add and read through the
' default Item property, Count and GetEnumerator. The payload is the tag, the market ID and an
' Int32 count, then for each order an Int64 number, an Int32 volume and a price, and finally the
' time ticks.
Option Explicit On
Option Strict On
Imports System.Collections.Generic
Imports T4

Public Class MsgDUMMYOrderRevise
  Inherits Message
  Private Const mciMessageVersion As Short = 1

  Public Tag As String
  Public MarketID As String
  Private moCol As List(Of Order)
  Public Time As Date

'==========================================================================================
'=== Constructor
'==========================================================================================
  Public Sub New()
    MyBase.New(MessageType.DUMMYOrderRevise, MessageCategory.Order, MsgDUMMYOrderRevise.mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.DUMMYOrderRevise, MessageCategory.Order, piMessageVersion, MsgDUMMYOrderRevise.mciMessageVersion, pbData, True, False)
  End Sub

'==========================================================================================
'=== Hidden Methods
'==========================================================================================

  Protected Overrides Sub InitMessageData()
    Tag = ""
    MarketID = ""
    ' Add, Item, Count and the build methods all rely on this list existing.
    moCol = New List(Of Order)
    Time = HighResolutionDateTime.Now
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMS As New System.IO.MemoryStream
    Dim loWriter As New System.IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

    Message.WriteShortString(loWriter, Tag)
    Message.WriteShortString(loWriter, MarketID)
    ' With two orders, the payload holds 2 followed by two records of order number, volume and
    ' price.
    loWriter.Write(moCol.Count)
    For iCounter As Integer = 0 To moCol.Count - 1
      Dim loObject As Order = Me(iCounter)

      ' Each record is OrderID, Volume, Price, and ParseMessageBytes reads every record in exactly
      ' this order.
      loWriter.Write(loObject.OrderID)
      loWriter.Write(loObject.Volume)
      Message.WritePrice(loWriter, loObject.Price)
    Next

    loWriter.Write(Time.Ticks)

    Return loMS.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loMS As New System.IO.MemoryStream(pbData)
    Dim loReader As New System.IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

    Tag = Message.ReadShortString(loReader)
    MarketID = Message.ReadShortString(loReader)
    moCol = New List(Of Order)
    ' The loop bound is read once. A zero count skips straight to the time ticks.
    For iiCount As Integer = 0 To loReader.ReadInt32() - 1
      Dim lOrderID As Int64
      Dim liVolume As Integer
      Dim lPrice As Price

      lOrderID = loReader.ReadInt64
      liVolume = loReader.ReadInt32
      ' A null price becomes the default Price.
      lPrice = Message.ReadPrice(loReader).GetValueOrDefault()
      ' Rebuilt records are appended in payload order, so each index matches the sender's.
      moCol.Add(New Order(lOrderID, liVolume, lPrice))
    Next

    ' The time follows the last record, so it can only be read after every record has been
    ' consumed.
    Time = New Date(loReader.ReadInt64())
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New System.Xml.XmlDocument
    Dim loNode As System.Xml.XmlNode

    loNode = loXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
    loXMLDoc.AppendChild(loNode)

    XMLUtil.SaveAttribute(loNode, "Tag", Tag)
    XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
    XMLUtil.SaveAttribute(loNode, "Time", Time)
    ' The Count attribute precedes the Order elements and equals their number.
    XMLUtil.SaveAttribute(loNode, "Count", moCol.Count)
    For iCounter As Integer = 0 To moCol.Count - 1
      Dim loOrderItemNode As System.Xml.XmlNode
      Dim loObject As Order = Me(iCounter)

      loOrderItemNode = loXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, "Order", "")
      loNode.AppendChild(loOrderItemNode)

      ' Each Order element carries the same three values as its binary record.
      XMLUtil.SaveAttribute(loOrderItemNode, "OrderID", loObject.OrderID)
      XMLUtil.SaveAttribute(loOrderItemNode, "Volume", loObject.Volume)
      XMLUtil.SaveAttribute(loOrderItemNode, "Price", loObject.Price)
    Next

    Return loNode.OuterXml
  End Function

'==========================================================================================
'=== Collection
'==========================================================================================

  Public Sub Add(ByVal plOrderID As Int64, ByVal piVolume As Integer, ByVal pPrice As Price)
    ' Appends without checking for a repeated order number.
    moCol.Add(New Order(plOrderID, piVolume, pPrice))
  End Sub

  Default Public ReadOnly Property Item(ByVal index As Integer) As Order
    Get
      ' Throws ArgumentOutOfRangeException for an index outside 0 to Count - 1.
      Return moCol(index)
    End Get
  End Property

  Public ReadOnly Property Count As Integer
    Get
      Return moCol.Count
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.IEnumerator
    Dim loEnumerator As System.Collections.IEnumerator

    loEnumerator = moCol.GetEnumerator
    Return loEnumerator
  End Function

  Public Class Order
    ''' <summary>
    ''' The fields are read-only, so changing an entry's volume or price means building a new Order.
    ''' </summary>
    Public ReadOnly OrderID As Int64
    Public ReadOnly Volume As Integer
    Public ReadOnly Price As Price

    Public Sub New(ByVal plOrderID As Int64, ByVal piVolume As Integer, ByVal pPrice As Price)
      OrderID = plOrderID
      Volume = piVolume
      Me.Price = pPrice
    End Sub
  End Class
End Class
