' Carries a trade update for one market's depth: time, cumulative volume and count, last trade
' price and volume, side, per-order volumes, Delayed and mode. BuildMessageBytes writes the full
' version 6 layout. ParseMessageBytes reads the fixed head, then reads each appended field only
' when MessageVersion is high enough and fills a default otherwise. MsgMarketDepthTradeD can be
' built from an instance of this class.
Imports System.Text

<Obsolete("Not needed when all clients are running 4.7.14")> _
Public Class MsgMarketDepthTrade2
    Inherits MsgMarketBase

    Const mciMessageVersion As Short = 6

    Public Time As Date
    Public TotalTradedVolume As Integer
    Public TotalTradeCount As Integer
    ''' <summary>
    ''' LastTradeTicks is still written alongside LastTradePrice. For payloads before version 5 it
    ''' is the only price, and LastTradePrice is built from it.
    ''' </summary>
    Public LastTradeTicks As Integer
    Public LastTradePrice As Price?
    Public LastTradeVolume As Integer
    Public DueToSpread As Boolean
    Public AtBidOrOffer As BuySell
    Public OrderVolumes() As Integer
    Public Delayed As Boolean
    Public Mode As MarketMode

    Public Sub New()
        MyBase.New(MessageType.MarketDepthTrade2, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.MarketDepthTrade2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)
        WriteShortString(oWriter, IfNull(MarketID, ""))
        oWriter.Write(Time.Ticks)
        oWriter.Write(TotalTradedVolume)
        oWriter.Write(LastTradeTicks)
        oWriter.Write(LastTradeVolume)
        ' A constant Int64 of -2 fills this slot, and the parser reads and discards it without
        ' checking the value.
        oWriter.Write(Convert.ToInt64(-2))
        WriteBoolean(oWriter, DueToSpread)
        WriteInt(oWriter, Convert.ToInt32(AtBidOrOffer), IntSize.Byte)
        WriteBoolean(oWriter, Delayed)
        ' Fields from Delayed onward appear in the order of the versions that added them (2
        ' through 6), which is why TotalTradeCount comes after OrderVolumes rather than beside
        ' TotalTradedVolume.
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
        LastTradeTicks = oReader.ReadInt32
        LastTradeVolume = oReader.ReadInt32
        oReader.ReadInt64()
        DueToSpread = ReadBoolean(oReader)
        ' AtBidOrOffer occupies a single byte through the IntSize.Byte helper, as does Mode at the
        ' end of the layout.
        AtBidOrOffer = ReadInt(oReader, IntSize.Byte)
        If MessageVersion > 1 Then
            Delayed = ReadBoolean(oReader)
        Else
            Delayed = False
        End If

        ' Before version 3, OrderVolumes is not assigned at all, so it keeps whatever value the
        ' object already held.
        If MessageVersion > 2 Then
            OrderVolumes = ReadIntArray(oReader)
        End If

        If MessageVersion > 3 Then
            TotalTradeCount = oReader.ReadInt32
        Else
            TotalTradeCount = 0
        End If

        If MessageVersion > 4 Then
            LastTradePrice = ReadPrice(oReader)
        Else
            ' For example, a version 4 payload with LastTradeTicks 125 yields LastTradePrice = New
            ' Price(125).
            LastTradePrice = New Price(LastTradeTicks)
        End If

        If MessageVersion > 5 Then
            Mode = ReadInt(oReader, IntSize.Byte)
        Else
            Mode = 0
        End If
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
        SaveAttribute(oParent, "LastTradeTicks", LastTradeTicks)
        SaveAttribute(oParent, "LastTradePrice", LastTradePrice)
        SaveAttribute(oParent, "LastTradeVolume", LastTradeVolume)
        SaveAttribute(oParent, "DueToSpread", DueToSpread)
        SaveAttribute(oParent, "AtBidOrOffer", AtBidOrOffer)
        ' OrderVolumes {5, 3, 2} becomes "5;3;2", while Nothing or an empty array gives an empty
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
