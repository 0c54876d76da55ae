' Holds a market's open, high and low both as ticks and as nullable Price values, along with a
' trade date, a timestamp and a delayed flag. BuildMessageBytes always writes the version 5
' layout. ParseMessageBytes reads the fields in the same order and fills in defaults for any
' fields that an older MessageVersion lacks, deriving the prices from the ticks when they are
' absent.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Xml
<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgMarketHighLow
  Inherits MsgMarketBase
  ''' <summary>
  ''' Each version from 2 to 5 appended one group: trade date, then time, then the delayed flag,
  ''' then the three prices.
  ''' </summary>
  Private Const mciMessageVersion As Short = 5S
  Public OpenTicks As Integer
  Public HighTicks As Integer
  Public LowTicks As Integer
  Public OpenPrice As Nullable(Of Price) ' This is a price facade over the ticks
  Public HighPrice As Nullable(Of Price)
  Public LowPrice As Nullable(Of Price)
  Public TradeDate As Date
  Public Time As Date
  Public Delayed As Boolean
  Public Sub New()
    MyBase.New(MessageType.MarketHighLow, MessageCategory.Depth, mciMessageVersion)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketHighLow, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub
  Protected Overrides Sub InitMessageData()
    TradeDate = New Date(0)
    Time = New Date(0)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim MS As New IO.MemoryStream
    Dim BW As New IO.BinaryWriter(MS, System.Text.Encoding.UTF8)

    BW.Write(IfNull(MarketID, ""))
    ' Ticks are written high, low, open rather than in declaration order, and ParseMessageBytes
    ' reads them in that same order.
    BW.Write(HighTicks)
    BW.Write(LowTicks)
    BW.Write(OpenTicks)

    ' These eight bytes are read and discarded by ParseMessageBytes, so the value never reaches a
    ' field.
    BW.Write(Convert.ToInt64(-2)) ' Pad Size!!
    ' Dates are written as raw DateTime tick counts and rebuilt with New Date on read.
    BW.Write(TradeDate.Ticks)
    BW.Write(Time.Ticks)
    WriteBoolean(BW, Delayed)

    WritePrice(BW, OpenPrice)
    WritePrice(BW, HighPrice)
    WritePrice(BW, LowPrice)

    Return MS.ToArray

  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

    Dim MS As New IO.MemoryStream(pbData)
    Dim BR As New IO.BinaryReader(MS, System.Text.Encoding.UTF8)

    MarketID = BR.ReadString
    HighTicks = BR.ReadInt32
    LowTicks = BR.ReadInt32
    OpenTicks = BR.ReadInt32

    '' Read the additional values
    BR.ReadInt64()
    If Me.MessageVersion > 1 Then
      TradeDate = New Date(BR.ReadInt64())
    Else
      TradeDate = New Date(0)
    End If
    If Me.MessageVersion > 2 Then
      Time = New Date(BR.ReadInt64())
    Else
      ' Versions 1 and 2 carry no time, so the moment of parsing is used instead.
      Time = HighResolutionDateTime.Now
    End If
    If Me.MessageVersion > 3 Then
      Delayed = ReadBoolean(BR)
    Else
      Delayed = False
    End If
    If Me.MessageVersion > 4 Then
      OpenPrice = ReadPrice(BR)
      HighPrice = ReadPrice(BR)
      LowPrice = ReadPrice(BR)
    Else
      ' Before version 5 no prices were sent, so each price is built from its tick count; for
      ' example, OpenTicks 150 gives New Price(150).
      OpenPrice = New Price(OpenTicks)
      HighPrice = New Price(HighTicks)
      LowPrice = New Price(LowTicks)
    End If
  End Sub
  Protected Overrides Function BuildMessageXML() As String
    Dim xmldoc As New XmlDocument()
    Dim xmlelem As XmlNode = xmldoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmldoc.AppendChild(xmlelem)

    XMLUtil.SaveAttribute(xmlelem, "MarketID", MarketID)
    XMLUtil.SaveAttribute(xmlelem, "MarketIdent", MarketIdent)
    XMLUtil.SaveAttribute(xmlelem, "HighTicks", HighTicks)
    XMLUtil.SaveAttribute(xmlelem, "HighPrice", HighPrice)
    XMLUtil.SaveAttribute(xmlelem, "LowTicks", LowTicks)
    XMLUtil.SaveAttribute(xmlelem, "LowPrice", LowPrice)
    XMLUtil.SaveAttribute(xmlelem, "OpenTicks", OpenTicks)
    XMLUtil.SaveAttribute(xmlelem, "OpenPrice", OpenPrice)
    XMLUtil.SaveAttribute(xmlelem, "TradeDate", TradeDate)
    XMLUtil.SaveAttribute(xmlelem, "Time", Time)
    XMLUtil.SaveAttribute(xmlelem, "Delayed", Delayed)
    Return (xmlelem.OuterXml)
  End Function

End Class
