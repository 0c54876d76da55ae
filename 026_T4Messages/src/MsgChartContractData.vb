''' <summary>
''' Lists the markets of one contract for a trade date, each with an integer TTV, as a chart data
''' response. Strings are BinaryWriter length-prefixed, and the market list is a count followed by
''' its entries. Status, Flags and CacheGenerationDate follow at the end, and ParseMessageBytes
''' reads each one only when MessageVersion shows the payload carries it. BuildMessageXML writes the
''' header attributes, one Market child per entry, then the cache date.
''' </summary>
Public Class MsgChartContractData

    Inherits MsgChartDataResponseBase

#Region " Constants "
    ''' <summary>
    ''' When parsing, Status needs version 2 or more, Flags 3 or more and CacheGenerationDate 4 or
    ''' more.
    ''' </summary>
    Const mciMessageVersion As Short = 4
#End Region

#Region " Public Message Data "
    Public ExchangeID As String
    Public ContractID As String
    Public TradeDate As Date
    Public Markets As List(Of MarketData)
    'Added TTV
    Public Class MarketData
        Public MarketID As String
        Public TTV As Integer
        ''' <summary>
        ''' Lets ParseMessageBytes create an entry and then fill its fields one by one.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(ByVal psMarketId As String, ByVal piTTv As Integer)
            MarketID = psMarketId
            TTV = piTTv
        End Sub
    End Class
#End Region

#Region " Constructor "
    Public Sub New()
        MyBase.New(MessageType.ChartContractData, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ChartContractData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region " Message Handling Methods "
    Protected Overrides Sub InitMessageData()

        ExchangeID = String.Empty
        ContractID = String.Empty
        RequestID = String.Empty
        Markets = New List(Of MarketData)
        Status = ChartRequestStatus.Unspecified
        Flags = ChartDataResponseFlags.None

    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim olMS As New IO.MemoryStream
        Dim olWriter As New IO.BinaryWriter(olMS, Text.Encoding.UTF8)

        ' BinaryWriter.Write(String) throws on Nothing, so each string first goes through
        ' Message.IfNull with an empty-string default.
        olWriter.Write(Message.IfNull(ExchangeID, ""))
        olWriter.Write(Message.IfNull(ContractID, ""))
        olWriter.Write(TradeDate.Ticks)
        olWriter.Write(Message.IfNull(RequestID, ""))
        ' The count comes before the entries: two markets write 2, then ID and TTV for the first,
        ' then for the second.
        olWriter.Write(Markets.Count)
        For liLoop As Integer = 0 To Markets.Count - 1
            Dim loMarket As MarketData
            loMarket = Markets(liLoop)
            olWriter.Write(Message.IfNull(loMarket.MarketID, ""))
            olWriter.Write(loMarket.TTV)
        Next
        ' These three trailing fields are written unconditionally, in the same order in which
        ' ParseMessageBytes tests versions 2, 3 and 4.
        olWriter.Write(Convert.ToInt32(Status))
        olWriter.Write(Convert.ToInt32(Flags))
        olWriter.Write(CacheGenerationDate.Ticks)

        Return olMS.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim olMS As New IO.MemoryStream(pbData)
        Dim olReader As New IO.BinaryReader(olMS, Text.Encoding.UTF8)

        ExchangeID = olReader.ReadString
        ContractID = olReader.ReadString
        TradeDate = New Date(olReader.ReadInt64)
        RequestID = olReader.ReadString
        Markets = New List(Of MarketData)
        ' VB evaluates the For end expression once, so ReadInt32 consumes the count a single time
        ' before the entries; a count of 0 or less reads no entries.
        For liLoop As Integer = 0 To olReader.ReadInt32 - 1
            Dim loMarket As New MarketData
            loMarket.MarketID = olReader.ReadString
            loMarket.TTV = olReader.ReadInt32
            Markets.Add(loMarket)
        Next
        ' Version 1 payloads stop after the markets, so Status is set to Unspecified; Flags and
        ' CacheGenerationDate keep their prior values when the version is too low.
        If MessageVersion > 1 Then
            Status = olReader.ReadInt32
        Else
            Status = ChartRequestStatus.Unspecified
        End If
        If MessageVersion > 2 Then
            Flags = olReader.ReadInt32
        End If
        If MessageVersion > 3 Then
            CacheGenerationDate = New Date(olReader.ReadInt64)
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim olDoc As New Xml.XmlDocument
        Dim olRoot As Xml.XmlNode

        'Create root node
        olRoot = olDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        olDoc.AppendChild(olRoot)

        'Write attributes
        XMLUtil.SaveAttribute(olRoot, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(olRoot, "ContractID", ContractID)
        XMLUtil.SaveAttribute(olRoot, "TradeDate", TradeDate.ToString)
        XMLUtil.SaveAttribute(olRoot, "RequestID", RequestID.ToString)
        XMLUtil.SaveAttribute(olRoot, "Status", Status.ToString)
        XMLUtil.SaveAttribute(olRoot, "Flags", Flags.ToString)

        'Write markets
        For liLoop As Integer = 0 To Markets.Count - 1
            Dim loMarket As MarketData
            Dim olMarket As Xml.XmlNode
            loMarket = Markets(liLoop)
            olMarket = olDoc.CreateNode(Xml.XmlNodeType.Element, "Market", "")
            olRoot.AppendChild(olMarket)
            XMLUtil.SaveAttribute(olMarket, "MarketID", loMarket.MarketID)
            XMLUtil.SaveAttribute(olMarket, "TTV", loMarket.TTV.ToString)
        Next

        'Cache gen
        XMLUtil.SaveAttribute(olRoot, "CacheGenerationDate", CacheGenerationDate)

        'Write
        Return olRoot.OuterXml

    End Function
#End Region

End Class
