' Carries an RTD snapshot of one market: its mode and flags, trade statistics, and bid and offer
' depth. These are written in a compact binary form whose optional fields depend on
' MessageVersion. BuildMessageBytesImp is the single writer. BuildMessageBytes calls it with the
' message's own DepthLevels, ChangeLevel and ChangeBuffer, while the ToMessage overloads pass
' other limits to produce a plain Message with fewer depth lines. ParseMessageBytes reads the same
' field sequence back into new DepthData, TradeData and ModeData objects, so the writer and reader
' must change together. The getters and setters hand out and replace these objects by reference.
Imports System.IO
Imports System.Text
Imports T4.Common
Imports T4.Common.MsgCommon
Imports System.Xml


Public Class MsgRTDMarketDepth
  Inherits MsgMarketBase

#Region "Versions"

  ''' <summary>
  ''' Version 2 adds ImpliedPriceType to each depth line, and version 3 adds NetChange. Both writing
  ''' and parsing compare MessageVersion against these numbers.
  ''' </summary>
  Private Const mciMessageVersion As Short = 3

#End Region


#Region "Variables, Properties, Enumerators etc"

  ''' <summary>
  ''' Maximum number of lines written per side; bids and offers are each capped separately with
  ''' Math.Min.
  ''' </summary>
  Public DepthLevels As DepthLevels

  ''' <summary>
  ''' Sent as one byte; see BuildMessageBytesImp for how DepthLevels.All is encoded.
  ''' </summary>
  Private menChangeLevel As DepthLevels
  Public ReadOnly Property ChangeLevel() As DepthLevels
    Get
      Return menChangeLevel
    End Get
  End Property

  ''' <summary>
  ''' Sent as one byte ahead of the change level.
  ''' </summary>
  Private menChangeBuffer As DepthBuffer
  Public ReadOnly Property ChangeBuffer() As DepthBuffer
    Get
      Return menChangeBuffer
    End Get
  End Property

  Public Sub SetChangeLevel(ByVal penValue As DepthLevels)
    menChangeLevel = penValue
  End Sub

  Public Sub SetChangeBuffer(ByVal penValue As DepthBuffer)
    menChangeBuffer = penValue
  End Sub

  ''' <summary>
  ''' Message time, written right after the market identification.
  ''' </summary>
  Public Time As Date

  Private moDepth As MsgRTDMarketDepth.DepthData

  Private moTrade As TradeData
  Private moMode As ModeData

  Public Function GetDepth() As DepthData
    Return moDepth
  End Function

  Public Sub SetDepth(ByVal poDepth As DepthData)
    moDepth = poDepth
  End Sub

  Public Function GetTrade() As TradeData
    Return moTrade
  End Function

  Public Sub SetTrade(ByVal trade As TradeData)
    moTrade = trade
  End Sub

  Public Function GetMode() As ModeData
    Return moMode
  End Function

  Public Sub SetMode(ByVal poMode As ModeData)
    moMode = poMode
  End Sub


#End Region

  ''' <summary>
  ''' Starts with all depth levels and empty depth, trade and mode objects, so BuildMessageBytes can
  ''' run at once.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.RTDMarketDepth, MessageCategory.RTD, mciMessageVersion)
    DepthLevels = DepthLevels.All
    moDepth = New MsgRTDMarketDepth.DepthData
    moTrade = New TradeData
    moMode = New ModeData
  End Sub

  ''' <summary>
  ''' Unlike the parameterless constructor, this one allocates no depth, trade or mode objects
  ''' itself; ParseMessageBytes creates them.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.RTDMarketDepth, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub


  ''' <summary>
  ''' Only MarketID is reset here; the depth, trade and mode objects are set by the constructors or
  ''' by ParseMessageBytes.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MarketID = ""
  End Sub


  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim result() As Byte

    result = BuildMessageBytesImp(DepthLevels, ChangeLevel, ChangeBuffer)

    Return result
  End Function


  ''' <summary>
  ''' Writes the market ident (plus MarketID when the ident is 0), time, change buffer and level,
  ''' mode, and trade fields. Then it writes up to penDepthLevels bids and offers, and finally the
  ''' trade time. For example, with 12 bids, 3 offers and a limit of 5, the bid count byte is 5 and
  ''' the offer count byte is 3.
  ''' </summary>
  Private Function BuildMessageBytesImp(ByVal penDepthLevels As DepthLevels, ByVal penChangeLevel As DepthLevels, ByVal penChangeBuffer As DepthBuffer) As Byte()
    Dim result() As Byte

    Try
      Dim stream As New MemoryStream
      Dim writer As New BinaryWriter(stream, Encoding.UTF8)

      Dim oMode As ModeData = moMode
      Dim oTrade As TradeData = moTrade
      Dim oDepth As DepthData = moDepth

      ' An ident of 0 makes the MarketID string follow; ParseMessageBytes tests the same condition
      ' before reading it.
      Write7BitInt(writer, MarketIdent)

      If (MarketIdent = 0) Then
        WriteShortString(writer, MarketID)
      End If

      Write7BitDatetime(writer, Time)

      WriteInt(writer, penChangeBuffer, IntSize.Byte)
      ' DepthLevels.All is sent as the byte 10, and other levels are sent as their enum value.
      ' ParseMessageBytes casts the byte straight back to DepthLevels with no reverse mapping.
      If penChangeLevel = DepthLevels.All Then
        WriteInt(writer, 10, IntSize.Byte)
      Else
        WriteInt(writer, penChangeLevel, IntSize.Byte)
      End If

      Write7BitInt(writer, oMode.Mode)
      Write7BitInt(writer, oMode.Flags)

      Write7BitInt(writer, oTrade.TotalTradedVolume)
      ' The N variants take the nullable Price? fields of TradeData, while depth line prices use
      ' Write7BitPrice.
      Write7BitPriceN(writer, oTrade.LastTradePrice)
      Write7BitInt(writer, oTrade.LastTradeVolume)

      ' NetChange exists only from version 3, matching the check in ParseMessageBytes.
      If MessageVersion >= 3 Then
        Write7BitPriceN(writer, oTrade.NetChange)
      End If

      Dim iCount As Integer
      Dim oLine As DepthLine

      ' Caps this side at the requested depth; the count goes out as one byte so the reader knows
      ' how many lines follow.
      iCount = Math.Min(oDepth.Bids.Count, penDepthLevels)

      WriteInt(writer, iCount, IntSize.Byte)
      For i As Integer = 0 To iCount - 1
        oLine = oDepth.Bids(i)

        Write7BitPrice(writer, oLine.Price)
        Write7BitInt(writer, oLine.Volume)
        Write7BitInt(writer, oLine.NumOfOrders)

        ' ImpliedPriceType is written only for version 2 and above.
        If MessageVersion >= 2 Then
          Write7BitInt(writer, oLine.ImpliedPriceType)
        End If
      Next

      iCount = Math.Min(oDepth.Offers.Count, penDepthLevels)
      WriteInt(writer, iCount, IntSize.Byte)
      For i As Integer = 0 To iCount - 1
        oLine = oDepth.Offers(i)

        Write7BitPrice(writer, oLine.Price)
        Write7BitInt(writer, oLine.Volume)
        Write7BitInt(writer, oLine.NumOfOrders)

        If MessageVersion >= 2 Then
          Write7BitInt(writer, oLine.ImpliedPriceType)
        End If
      Next

      ' Trade time comes last, after both depth lists, and ParseMessageBytes reads it last too.
      Write7BitDatetime(writer, oTrade.Time)

      result = stream.ToArray()
    Catch ex As Exception
      Dim sXML As String
      Try
        sXML = ToXML()
      Catch ex2 As Exception
        sXML = "Error generating xml: " & ex2.ToString
      End Try
      Trace.WriteLine("MsgMarketDepthD::BuildMessageBytesImp [" & MarketID & "] Error: " & vbCrLf & ex.ToString() & vbCrLf & "XML: " & sXML, "Error")
      Throw ex
    End Try

    Return result
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim stream As New MemoryStream(pbData)
    Dim reader As New BinaryReader(stream, Encoding.UTF8)

    ' New objects replace any earlier state, so depth lines never accumulate across parses.
    moDepth = New DepthData
    moTrade = New TradeData
    moMode = New ModeData

    MarketIdent = Read7BitInt(reader)

    If (MarketIdent = 0) Then
      MarketID = ReadShortString(reader)
    End If

    Time = Read7BitDatetime(reader)

    Me.menChangeBuffer = CType(ReadInt(reader, IntSize.Byte), DepthBuffer)
    Me.menChangeLevel = CType(ReadInt(reader, IntSize.Byte), DepthLevels)

    moMode.Mode = CType(Read7BitInt(reader), MarketMode)
    moMode.Flags = CType(Read7BitInt(reader), MarketFlags2)
    moTrade.TotalTradedVolume = Read7BitInt(reader)
    moTrade.LastTradePrice = Read7BitPriceN(reader)
    moTrade.LastTradeVolume = Read7BitInt(reader)
    If (MessageVersion >= 3) Then
      moTrade.NetChange = Read7BitPriceN(reader)
    End If

    Dim oPrice As Price
    Dim iVolume, iNumOfOrders As Integer
    Dim eImpliedPriceType As ImpliedPriceType
    ' The loop bound is evaluated once, so the count byte is read before the first line; a count
    ' of zero reads no lines.
    For i As Integer = 0 To ReadInt(reader, IntSize.Byte) - 1
      oPrice = Read7BitPrice(reader)
      iVolume = Read7BitInt(reader)
      iNumOfOrders = Read7BitInt(reader)
      ' Below version 2 no type is read, and the value stays at the enum's default because it is
      ' only assigned here.
      If MessageVersion >= 2 Then
        eImpliedPriceType = CType(Read7BitInt(reader), ImpliedPriceType)
      End If

      moDepth.Bids.Add(New DepthLine(oPrice, iVolume, iNumOfOrders, eImpliedPriceType))
    Next
    For i As Integer = 0 To ReadInt(reader, IntSize.Byte) - 1
      oPrice = Read7BitPrice(reader)
      iVolume = Read7BitInt(reader)
      iNumOfOrders = Read7BitInt(reader)
      If MessageVersion >= 2 Then
        eImpliedPriceType = CType(Read7BitInt(reader), ImpliedPriceType)
      End If

      moDepth.Offers.Add(New DepthLine(oPrice, iVolume, iNumOfOrders, eImpliedPriceType))
    Next

    moTrade.Time = Read7BitDatetime(reader)
  End Sub

  ''' <summary>
  ''' Unlike the binary form, the XML includes every depth line, not just DepthLevels of them, and
  ''' writes NetChange regardless of MessageVersion.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim document As New System.Xml.XmlDocument
    Dim node As System.Xml.XmlNode = document.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
    document.AppendChild(node)

    Dim oDepth As DepthData = moDepth
    Dim oTrade As TradeData = moTrade
    Dim oMode As ModeData = moMode

    XMLUtil.SaveAttribute(node, "MarketID", MarketID)
    XMLUtil.SaveAttribute(node, "MarketIdent", MarketIdent)
    XMLUtil.SaveAttribute(node, "DepthLevels", DepthLevels.ToString)
    XMLUtil.SaveAttribute(node, "Time", Time)
    XMLUtil.SaveAttribute(node, "ChangeLevel", Me.ChangeLevel.ToString)
    XMLUtil.SaveAttribute(node, "ChangeBuffer", Me.ChangeBuffer.ToString)

    Dim nodeMode As System.Xml.XmlNode = document.CreateNode(System.Xml.XmlNodeType.Element, "Mode", "")
    node.AppendChild(nodeMode)

    XMLUtil.SaveAttribute(nodeMode, "Mode", oMode.Mode.ToString)
    XMLUtil.SaveAttribute(nodeMode, "Flags", oMode.Flags.ToString)

    Dim nodeTrade As System.Xml.XmlNode = document.CreateNode(System.Xml.XmlNodeType.Element, "Trade", "")
    node.AppendChild(nodeTrade)

    XMLUtil.SaveAttribute(nodeTrade, "TotalTradedVolume", oTrade.TotalTradedVolume.ToString)
    XMLUtil.SaveAttribute(nodeTrade, "LastTradePrice", oTrade.LastTradePrice)
    XMLUtil.SaveAttribute(nodeTrade, "LastTradeVolume", oTrade.LastTradeVolume.ToString)
    XMLUtil.SaveAttribute(nodeTrade, "NetChange", oTrade.NetChange)
    XMLUtil.SaveAttribute(nodeTrade, "Time", oTrade.Time)

    Dim nodeDepth As System.Xml.XmlNode = document.CreateNode(System.Xml.XmlNodeType.Element, "Depth", "")
    node.AppendChild(nodeDepth)

    BuildDepthLineXML(nodeDepth, "Bids", oDepth.Bids)
    BuildDepthLineXML(nodeDepth, "Offers", oDepth.Offers)

    Return node.OuterXml()
  End Function

  ''' <summary>
  ''' Adds one element per side with a Count attribute, plus one Item child per line carrying Price,
  ''' Volume and NumOfOrders.
  ''' </summary>
  Private Sub BuildDepthLineXML(ByVal poNode As System.Xml.XmlNode, ByVal psName As String, ByVal poLines As List(Of DepthLine))
    Dim node As System.Xml.XmlNode = poNode.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, psName, "")
    poNode.AppendChild(node)

    XMLUtil.SaveAttribute(node, "Count", poLines.Count.ToString)

    For Each oLine As DepthLine In poLines
      Dim nodeLine As System.Xml.XmlNode = poNode.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Item", "")
      node.AppendChild(nodeLine)
      XMLUtil.SaveAttribute(nodeLine, "Price", oLine.Price)
      XMLUtil.SaveAttribute(nodeLine, "Volume", oLine.Volume)
      XMLUtil.SaveAttribute(nodeLine, "NumOfOrders", oLine.NumOfOrders)
    Next
  End Sub


  ''' <summary>
  ''' One price level of the book: price, resting volume, order count and implied-price type.
  ''' </summary>
  Public Class DepthLine
    Public Price As Price
    Public Volume As Integer
    Public NumOfOrders As Integer
    Public ImpliedPriceType As ImpliedPriceType

    Public Sub New(ByVal poPrice As Price, ByVal piVolume As Integer, ByVal piNumOfOrders As Integer, ByVal piImpliedPriceType As ImpliedPriceType)
      Me.Price = poPrice
      Me.Volume = piVolume
      Me.NumOfOrders = piNumOfOrders
      Me.ImpliedPriceType = piImpliedPriceType
    End Sub

    ''' <summary>
    ''' Compares price, volume and order count only, so two lines that differ just in
    ''' ImpliedPriceType are not reported as different.
    ''' </summary>
    Public Function IsDifferentFrom(ByVal poLine As DepthLine) As Boolean
      Return Not poLine.Price.Equals(Me.Price) OrElse poLine.Volume <> Me.Volume OrElse poLine.NumOfOrders <> Me.NumOfOrders
    End Function

    ''' <summary>
    ''' A line with zero volume counts as empty, whatever its price.
    ''' </summary>
    Public ReadOnly Property IsEmpty() As Boolean
      Get
        Return Me.Volume = 0
      End Get
    End Property
  End Class


  Public Class DepthData
    ''' <summary>
    ''' ReadOnly fixes only the list references; lines are still added through them, as
    ''' ParseMessageBytes does.
    ''' </summary>
    Public ReadOnly Bids As List(Of DepthLine) = New List(Of MsgRTDMarketDepth.DepthLine)()
    Public ReadOnly Offers As List(Of DepthLine) = New List(Of MsgRTDMarketDepth.DepthLine)()

    ''' <summary>
    ''' Set on first read from Bids(0), or to a zero-price, zero-volume line when there are no bids.
    ''' The cached value is returned from then on, even if Bids changes later.
    ''' </summary>
    Private moBestBid As DepthLine = Nothing
    Public ReadOnly Property BestBid() As DepthLine
      Get
        If (moBestBid Is Nothing) Then
          If Bids.Count > 0 Then
            moBestBid = Bids(0)
          Else
            moBestBid = New DepthLine(Price.Zero, 0, 0, ImpliedPriceType.NotImplied)
          End If
        End If

        Return moBestBid
      End Get
    End Property

    ''' <summary>
    ''' Same lazy caching as BestBid, using Offers(0).
    ''' </summary>
    Private moBestOffer As DepthLine = Nothing
    Public ReadOnly Property BestOffer() As DepthLine
      Get
        If (moBestOffer Is Nothing) Then
          If Offers.Count > 0 Then
            moBestOffer = Offers(0)
          Else
            moBestOffer = New DepthLine(Price.Zero, 0, 0, ImpliedPriceType.NotImplied)
          End If
        End If

        Return moBestOffer
      End Get
    End Property
  End Class


  ''' <summary>
  ''' Copy duplicates every field. Because Price? is a Nullable value type, the prices are copied by
  ''' value.
  ''' </summary>
  Public Class TradeData
    Public LastTradePrice As Price?
    Public LastTradeVolume As Integer

    Public TotalTradedVolume As Integer

    Public NetChange As Price?

    Public Time As Date

    Public Function Copy() As TradeData
      Return New TradeData With {
          .TotalTradedVolume = TotalTradedVolume,
          .LastTradePrice = LastTradePrice,
          .LastTradeVolume = LastTradeVolume,
          .NetChange = NetChange,
          .Time = Time
        }
    End Function
  End Class


  Public Class ModeData
    Public Mode As MarketMode

    Public Flags As MarketFlags2

    ''' <summary>
    ''' Returns a separate ModeData, so changing the copy leaves the original untouched.
    ''' </summary>
    Public Function Copy() As ModeData
      Return New ModeData With {
          .Mode = Mode,
          .Flags = Flags
        }
    End Function
  End Class

  ''' <summary>
  ''' Builds a plain Message holding this market's payload encoded with the given limits, without
  ''' changing this message's own DepthLevels, ChangeLevel or ChangeBuffer.
  ''' </summary>
  Public Function ToMessage(ByVal penDepthLevels As DepthLevels, ByVal penChangeLevel As DepthLevels, ByVal penChangeBuffer As DepthBuffer) As Message
    Return New Message(MessageType, MessageCategory, MessageVersion, mciMessageVersion, BuildMessageBytesImp(penDepthLevels, penChangeLevel, penChangeBuffer), False, False)
  End Function

  ''' <summary>
  ''' Uses this message's ChangeLevel and ChangeBuffer with a caller-chosen depth. For example, a
  ''' limit of 1 sends only Bids(0) and Offers(0).
  ''' </summary>
  Public Function ToMessage(ByVal penDepthLevels As DepthLevels) As Message
    Dim oDepth As DepthData = moDepth

    Return New Message(MessageType, MessageCategory, MessageVersion, mciMessageVersion, BuildMessageBytesImp(penDepthLevels, Me.ChangeLevel, Me.ChangeBuffer), False, False)
  End Function
End Class
