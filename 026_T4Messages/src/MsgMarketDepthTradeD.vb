''' <summary>
''' Carries the same trade update as MsgMarketDepthTrade2 in a single-version layout. That layout
''' drops LastTradeTicks and the constant Int64 slot and holds LastTradePrice as a non-nullable
''' Price. The conversion constructor copies a MsgMarketDepthTrade2 field by field. Otherwise
''' BuildMessageBytes and ParseMessageBytes mirror each other with no MessageVersion checks, so any
''' change to one must be made to the other.
''' </summary>
Public Class MsgMarketDepthTradeD
    Inherits MsgMarketBase

    Const mciMessageVersion As Short = 1

    Public Time As Date
    Public TotalTradedVolume As Integer
    Public TotalTradeCount As Integer
    Public LastTradePrice As Price
    Public LastTradeVolume As Integer
    Public DueToSpread As Boolean
    Public AtBidOrOffer As BidOffer
    Public OrderVolumes() As Integer
    Public Delayed As Boolean
    Public Mode As MarketMode

    Public Sub New()
        MyBase.New(MessageType.MarketDepthTradeD, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.MarketDepthTradeD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    ''' <summary>
    ''' Converts a MsgMarketDepthTrade2 by building a fresh version 1 message and copying its
    ''' fields. LastTradeTicks has no counterpart here and is dropped.
    ''' </summary>
    <Obsolete("Not needed when all servers are running 4.7.15")>
    Public Sub New(poMessage As MsgMarketDepthTrade2)
        MyBase.New(MessageType.MarketDepthTradeD, MessageCategory.Depth, mciMessageVersion)
        TagDataCopyFrom(poMessage)
        Me.MarketID = poMessage.MarketID
        ' MarketIdent is copied but is not part of the binary layout; only the XML form includes
        ' it.
        Me.MarketIdent = poMessage.MarketIdent
        Me.Time = poMessage.Time
        Me.TotalTradedVolume = poMessage.TotalTradedVolume
        Me.TotalTradeCount = poMessage.TotalTradeCount
        ' A null LastTradePrice on the source becomes the default Price value here.
        Me.LastTradePrice = poMessage.LastTradePrice.GetValueOrDefault
        Me.LastTradeVolume = poMessage.LastTradeVolume
        Me.DueToSpread = poMessage.DueToSpread
        ' AtBidOrOffer converts between two enum types, BuySell to BidOffer, by underlying value.
        Me.AtBidOrOffer = poMessage.AtBidOrOffer
        ' The array reference is shared, so later changes to the source's OrderVolumes elements
        ' are visible through this message.
        Me.OrderVolumes = poMessage.OrderVolumes
        Me.Delayed = poMessage.Delayed
        Me.Mode = poMessage.Mode
    End Sub

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)
        ' The layout has no version checks, so every field is always written and read, and the
        ' order here must match ParseMessageBytes exactly.
        WriteShortString(oWriter, MarketID)
        oWriter.Write(Time.Ticks)
        oWriter.Write(TotalTradedVolume)
        oWriter.Write(LastTradeVolume)
        WriteBoolean(oWriter, DueToSpread)
        WriteInt(oWriter, Convert.ToInt32(AtBidOrOffer), IntSize.Byte)
        WriteBoolean(oWriter, Delayed)
        WriteIntArray(oWriter, OrderVolumes)
        oWriter.Write(TotalTradeCount)
        WritePrice(oWriter, LastTradePrice)
        WriteInt(oWriter, Convert.ToInt32(Mode), IntSize.Byte)
        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oStream As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oStream, System.Text.Encoding.UTF8)
        MarketID = ReadShortString(oReader)
        Time = New DateTime(oReader.ReadInt64)
        TotalTradedVolume = oReader.ReadInt32
        LastTradeVolume = oReader.ReadInt32
        DueToSpread = ReadBoolean(oReader)
        AtBidOrOffer = ReadInt(oReader, IntSize.Byte)
        Delayed = ReadBoolean(oReader)
        ' The result is assigned unconditionally. In MsgMarketDepthTrade2, by contrast, older
        ' payloads can leave OrderVolumes untouched.
        OrderVolumes = ReadIntArray(oReader)
        TotalTradeCount = oReader.ReadInt32
        ' ReadPrice yields a nullable Price, and a null result becomes the default Price.
        LastTradePrice = ReadPrice(oReader).GetValueOrDefault
        Mode = ReadInt(oReader, IntSize.Byte)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDocument As New Xml.XmlDocument
        Dim oParent As Xml.XmlNode = oDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDocument.AppendChild(oParent)
        SaveAttribute(oParent, "MarketID", MarketID)
        SaveAttribute(oParent, "MarketIdent", MarketIdent)
        SaveAttribute(oParent, "Time", Time)
        SaveAttribute(oParent, "TotalTradedVolume", TotalTradedVolume)
        SaveAttribute(oParent, "TotalTradeCount", TotalTradeCount)
        SaveAttribute(oParent, "LastTradePrice", LastTradePrice)
        SaveAttribute(oParent, "LastTradeVolume", LastTradeVolume)
        SaveAttribute(oParent, "DueToSpread", DueToSpread)
        SaveAttribute(oParent, "AtBidOrOffer", AtBidOrOffer)
        ' OrderVolumes {4, 1} becomes "4;1", while Nothing or an empty array gives an empty
        ' attribute.
        Dim orderVolumesString As String = ""
        If OrderVolumes IsNot Nothing AndAlso OrderVolumes.Length > 0 Then
            orderVolumesString = String.Join(";", OrderVolumes)
        End If
        SaveAttribute(oParent, "OrderVolumes", orderVolumesString)
        SaveAttribute(oParent, "Delayed", Delayed)
        SaveAttribute(oParent, "Mode", Mode.ToString)
        Return oParent.OuterXml
    End Function

End Class
