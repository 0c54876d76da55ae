' Wraps a MsgMarketHighLow and sends it keyed by the integer MarketIdent instead of the market id
' string. After that first field, the byte layout matches MsgMarketHighLow, but each optional
' group starts one version earlier. The trade date is always present, and time, the delayed flag
' and the prices come from versions 2, 3 and 4. ParseMessageBytes builds a fresh inner message,
' and the XML comes from that inner message.
Option Strict On
Option Explicit On
Option Infer Off

<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgMarketHighLow2
  Inherits MsgMarketBase
  Private Const mciMessageVersion As Short = 4S
  Public HighLow As MsgMarketHighLow

  Public Sub New()
    MyBase.New(MessageType.MarketHighLow2, MessageCategory.Depth, mciMessageVersion)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketHighLow2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub
  Public Sub New(ByVal piMarketIdent As Integer, ByVal poHighLow As MsgMarketHighLow)
    MyBase.New(MessageType.MarketHighLow2, MessageCategory.Depth, mciMessageVersion)
    ' HighLow is held by reference, so later changes to the passed message show up when this one
    ' is built.
    MarketIdent = CType(piMarketIdent, Integer)
    HighLow = poHighLow
  End Sub
  Protected Overrides Sub InitMessageData()

  End Sub
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim MS As New IO.MemoryStream
    Dim BW As New IO.BinaryWriter(MS, System.Text.Encoding.UTF8)

    ' The ident is a fixed Int32, and every following field is read from HighLow, which must
    ' therefore be set.
    BW.Write(MarketIdent)
    BW.Write(HighLow.HighTicks)
    BW.Write(HighLow.LowTicks)
    BW.Write(HighLow.OpenTicks)

    BW.Write(Convert.ToInt64(-2)) ' Pad Size!!
    BW.Write(HighLow.TradeDate.Ticks)
    BW.Write(HighLow.Time.Ticks)
    WriteBoolean(BW, HighLow.Delayed)

    WritePrice(BW, HighLow.OpenPrice)
    WritePrice(BW, HighLow.HighPrice)
    WritePrice(BW, HighLow.LowPrice)
    Return MS.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim MS As New IO.MemoryStream(pbData)
    Dim BR As New IO.BinaryReader(MS, System.Text.Encoding.UTF8)

    HighLow = New MsgMarketHighLow
    Me.MarketIdent = BR.ReadInt32
    ' Only the ident is copied into the inner message; its MarketID is not part of this payload.
    HighLow.MarketIdent = MarketIdent
    HighLow.HighTicks = BR.ReadInt32
    HighLow.LowTicks = BR.ReadInt32
    HighLow.OpenTicks = BR.ReadInt32

    BR.ReadInt64()

    HighLow.TradeDate = New Date(BR.ReadInt64())
    If Me.MessageVersion > 1 Then
      HighLow.Time = New Date(BR.ReadInt64())
    Else
      ' Version 1 has no time field, so the moment of parsing is used.
      HighLow.Time = HighResolutionDateTime.Now
    End If
    If Me.MessageVersion > 2 Then
      HighLow.Delayed = ReadBoolean(BR)
    Else
      HighLow.Delayed = False
    End If
    If Me.MessageVersion > 3 Then
      HighLow.OpenPrice = ReadPrice(BR)
      HighLow.HighPrice = ReadPrice(BR)
      HighLow.LowPrice = ReadPrice(BR)
    Else
      HighLow.OpenPrice = New Price(HighLow.OpenTicks)
      HighLow.HighPrice = New Price(HighLow.HighTicks)
      HighLow.LowPrice = New Price(HighLow.LowTicks)
    End If
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    ' The XML comes from the inner message, so it carries that message's element name and fields
    ' rather than this wrapper's.
    Return (HighLow.ToXML)
  End Function

End Class
