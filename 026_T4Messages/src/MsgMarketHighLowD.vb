' Compact form of the high, low and open data: integers, dates and nullable prices go through
' 7-bit helpers, and the market id string is sent only when the ident is zero. The copy
' constructors fill the private fields directly, so a copied message starts with every change flag
' False. The OpenPrice, HighPrice and LowPrice setters raise their own flag only when the value
' really differs, and Changed reads or resets all three together. This lets a caller see which
' prices moved since the flags were last cleared.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Xml
Public Class MsgMarketHighLowD
  Inherits MsgMarketBase
  ''' <summary>
  ''' Only one layout exists, so ParseMessageBytes has no version branches.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1S
  Private moOpenPrice As Nullable(Of Price)
  Private moHighPrice As Nullable(Of Price)
  Private moLowPrice As Nullable(Of Price)
  Private mdTradeDate As Date
  Private mdTime As Date

  Public OpenChanged As Boolean = False
  Public HighChanged As Boolean = False
  Public LowChanged As Boolean = False
  Public Delayed As Boolean

  Public Sub New()
    MyBase.New(MessageType.MarketHighLowD, MessageCategory.Depth, mciMessageVersion)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketHighLowD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub
  <Obsolete("Not needed when all servers are running 4.7.15")>
  Public Sub New(ByVal poMessage As MsgMarketHighLow)
    MyBase.New(MessageType.MarketHighLowD, MessageCategory.Depth, mciMessageVersion)
    TagDataCopyFrom(poMessage)
    MarketID = poMessage.MarketID
    MarketIdent = poMessage.MarketIdent
    ' Prices are taken from the source's nullable Price fields, not recomputed from its tick
    ' fields.
    moOpenPrice = poMessage.OpenPrice
    moHighPrice = poMessage.HighPrice
    moLowPrice = poMessage.LowPrice
    mdTradeDate = poMessage.TradeDate
    mdTime = poMessage.Time
    Delayed = poMessage.Delayed
  End Sub

  Public Sub New(ByVal poMessage As MsgMarketHighLowD)
    MyBase.New(MessageType.MarketHighLowD, MessageCategory.Depth, mciMessageVersion)
    TagDataCopyFrom(poMessage)
    MarketID = poMessage.MarketID
    MarketIdent = poMessage.MarketIdent
    moOpenPrice = poMessage.OpenPrice
    moHighPrice = poMessage.HighPrice
    moLowPrice = poMessage.LowPrice
    mdTradeDate = poMessage.TradeDate
    mdTime = poMessage.Time
    Delayed = poMessage.Delayed
  End Sub

  Protected Overrides Sub InitMessageData()
    mdTradeDate = New Date(0)
    mdTime = New Date(0)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim MS As New IO.MemoryStream
    Dim BW As New IO.BinaryWriter(MS, System.Text.Encoding.UTF8)
    Write7BitInt(BW, MarketIdent)
    ' A zero ident is followed by the string id; otherwise the string is left out, and the reader
    ' leaves MarketID as it was.
    If MarketIdent = 0 Then
      WriteShortString(BW, MarketID)
    End If

    Write7BitDatetime(BW, mdTradeDate)
    Write7BitDatetime(BW, mdTime)

    WriteBoolean(BW, Delayed)

    ' The nullable price helpers are used, so a price that is Nothing is still part of the layout.
    Write7BitPriceN(BW, moOpenPrice)
    Write7BitPriceN(BW, moHighPrice)
    Write7BitPriceN(BW, moLowPrice)

    Return MS.ToArray

  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

    Dim MS As New IO.MemoryStream(pbData)
    Dim BR As New IO.BinaryReader(MS, System.Text.Encoding.UTF8)

    MarketIdent = Read7BitInt(BR)
    If MarketIdent = CType(0, Integer) Then
      MarketID = ReadShortString(BR)
    End If

    mdTradeDate = Read7BitDatetime(BR)
    mdTime = Read7BitDatetime(BR)

    Delayed = ReadBoolean(BR)

    moOpenPrice = Read7BitPriceN(BR)
    moHighPrice = Read7BitPriceN(BR)
    moLowPrice = Read7BitPriceN(BR)

  End Sub
  Protected Overrides Function BuildMessageXML() As String
    Dim xmldoc As New XmlDocument()
    Dim xmlelem As XmlNode = xmldoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmldoc.AppendChild(xmlelem)

    XMLUtil.SaveAttribute(xmlelem, "MarketID", MarketID)
    XMLUtil.SaveAttribute(xmlelem, "MarketIdent", MarketIdent)
    ' The XML lists prices high, low, open, while the binary order is open, high, low.
    XMLUtil.SaveAttribute(xmlelem, "HighPrice", moHighPrice)
    XMLUtil.SaveAttribute(xmlelem, "LowPrice", moLowPrice)
    XMLUtil.SaveAttribute(xmlelem, "OpenPrice", moOpenPrice)
    XMLUtil.SaveAttribute(xmlelem, "TradeDate", mdTradeDate)
    XMLUtil.SaveAttribute(xmlelem, "Time", mdTime)
    XMLUtil.SaveAttribute(xmlelem, "Delayed", Delayed)

    Return (xmlelem.OuterXml)
  End Function

  ''' <summary>
  ''' Reading gives True when any price flag is set; assigning sets or clears all three at once, so
  ''' Changed = False resets tracking.
  ''' </summary>
  Public Property Changed() As Boolean
    Get
      Return OpenChanged OrElse HighChanged OrElse LowChanged
    End Get
    Set(ByVal Value As Boolean)
      OpenChanged = Value
      HighChanged = Value
      LowChanged = Value
    End Set
  End Property
  Public Property OpenPrice() As Nullable(Of Price)
    Get
      Return moOpenPrice
    End Get
    Set(ByVal Value As Nullable(Of Price))
      ' Nullable Equals treats two Nothing values as equal and treats Nothing against a value as
      ' different, so clearing a price also raises the flag. For example, setting 100 when the
      ' price is already 100 leaves OpenChanged untouched.
      If Not moOpenPrice.Equals(Value) Then
        moOpenPrice = Value
        OpenChanged = True
      End If
    End Set
  End Property
  Public Property HighPrice() As Nullable(Of Price)
    Get
      Return moHighPrice
    End Get
    Set(ByVal Value As Nullable(Of Price))
      If Not moHighPrice.Equals(Value) Then
        moHighPrice = Value
        HighChanged = True
      End If
    End Set
  End Property

  Public Property LowPrice() As Nullable(Of Price)
    Get
      Return moLowPrice
    End Get
    Set(ByVal Value As Nullable(Of Price))
      If Not moLowPrice.Equals(Value) Then
        moLowPrice = Value
        LowChanged = True
      End If
    End Set
  End Property

  ''' <summary>
  ''' Unlike the price setters, changes to the time and trade date raise no flag, so Changed ignores
  ''' them.
  ''' </summary>
  Public Property Time() As Date
    Get
      Return mdTime
    End Get
    Set(ByVal Value As Date)
      If mdTime <> Value Then
        mdTime = Value
      End If
    End Set
  End Property
  Public Property TradeDate() As Date
    Get
      Return mdTradeDate
    End Get
    Set(ByVal Value As Date)
      If mdTradeDate <> Value Then
        mdTradeDate = Value
      End If
    End Set
  End Property

End Class
