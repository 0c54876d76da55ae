' Carries the reply to a trade-history request: the echoed account and date, plus five lists
' (exchanges, contracts, markets, users, trades) that give the trades their reference data.
' BuildMessageBytes writes each list as an Int32 count followed by its records, then appends every
' trade's Price in a separate trailing block. ParseMessageBytes reads the lists back in the same
' order and reads that trailing block only when the payload version is above 1. BuildMessageXML
' renders the same data as one root element with a child element per record, for display.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports Newtonsoft.Json
Imports T4.Serialization

Public Class MsgOrderTradeHistoryResponse
    Inherits Message

    ''' <summary>
    ''' Version 2 is the layout that ends with the trailing Price block. Version 1 payloads stop
    ''' after the trade records.
    ''' </summary>
    Const mciMessageVersion As Short = 2

    Public Sub New()
        MyBase.New(MessageType.OrderTradeHistoryResponse, MessageCategory.Order, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.OrderTradeHistoryResponse, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        AccountID = ""
        ' Empty lists rather than Nothing, so the For Each loops in the build methods work on a
        ' fresh message with no items added.
        Exchanges = New List(Of Exchange)
        Contracts = New List(Of Contract)
        Markets = New List(Of Market)
        Users = New List(Of User)
        Trades = New List(Of Trade)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As MemoryStream = New MemoryStream
        Dim oWriter As BinaryWriter = New BinaryWriter(oMemStream, Encoding.UTF8)
        Dim oExchange As Exchange, oContract As Contract, oMarket As Market, oUser As User, oTrade As Trade

        ' The field order here is the wire contract. Every write must have a matching read at the
        ' same position in ParseMessageBytes, or every later field is misread.
        WriteShortString(oWriter, AccountID)
        oWriter.Write(TradeDate.Ticks)

        ' List.Count is an Integer, so this goes through BinaryWriter.Write(Int32) as four
        ' little-endian bytes, which the parser reads back with ReadInt32.
        oWriter.Write(Exchanges.Count)
        For Each oExchange In Exchanges
            WriteShortString(oWriter, oExchange.ExchangeID)
            WriteShortString(oWriter, oExchange.Description)
        Next

        oWriter.Write(Contracts.Count)
        For Each oContract In Contracts
            WriteShortString(oWriter, oContract.ExchangeID)
            WriteShortString(oWriter, oContract.ContractID)
            WriteShortString(oWriter, oContract.Description)
            WriteShortString(oWriter, oContract.Currency)
            oWriter.Write(oContract.CurrencyRate)
        Next

        oWriter.Write(Markets.Count)
        For Each oMarket In Markets
            WriteShortString(oWriter, oMarket.MarketID)
            WriteShortString(oWriter, oMarket.ExchangeID)
            WriteShortString(oWriter, oMarket.ContractID)
            WriteShortString(oWriter, oMarket.Description)
            ' ExpiryDate is a plain Integer, not a Date, so it is written as four bytes, unlike
            ' DelistDate, which is written as its 64-bit ticks.
            oWriter.Write(oMarket.ExpiryDate)
            WriteShortString(oWriter, oMarket.Details)
            oWriter.Write(oMarket.DelistDate.Ticks)
            ' The enum is written in the single-byte size, so only values that fit in one byte
            ' survive the round trip.
            WriteInt(oWriter, oMarket.ContractType, IntSize.Byte)
            WriteInt(oWriter, oMarket.StrategyType, IntSize.Byte)
            oWriter.Write(oMarket.OrderTypes)
            oWriter.Write(oMarket.Denominator)
            oWriter.Write(oMarket.Numerator)
            WriteShortString(oWriter, oMarket.PriceCode)
            oWriter.Write(oMarket.TickValue)
            oWriter.Write(oMarket.RTSDenominator)
            oWriter.Write(oMarket.RTSNumerator)
            WriteShortString(oWriter, oMarket.RTSPriceCode)
            oWriter.Write(oMarket.RTSTickValue)
        Next

        oWriter.Write(Users.Count)
        For Each oUser In Users
            WriteShortString(oWriter, oUser.UserID)
            WriteShortString(oWriter, oUser.Username)
        Next

        oWriter.Write(Trades.Count)
        For Each oTrade In Trades
            WriteShortString(oWriter, oTrade.UniqueID)
            WriteShortString(oWriter, oTrade.AccountID)
            WriteShortString(oWriter, oTrade.MarketID)
            WriteShortString(oWriter, oTrade.UserID)
            WriteInt(oWriter, oTrade.BuySell, IntSize.Byte)
            ' The obsolete Ticks field is still written so that the record layout stays the same
            ' for parsers that expect it.
            oWriter.Write(oTrade.Ticks)
            oWriter.Write(oTrade.Volume)
            oWriter.Write(oTrade.SequenceOrder)
            oWriter.Write(oTrade.Time.Ticks)
            oWriter.Write(oTrade.SubmitTime.Ticks)
            WriteInt(oWriter, oTrade.PriceType, IntSize.Byte)
            WriteBoolean(oWriter, oTrade.RTS)
        Next

        ' Prices are written after all trade records, in list order, rather than inside each
        ' record. For example, with trades A and B the stream holds count 2, record A, record B,
        ' price A, price B.
        For Each oTrade In Trades
            WritePrice(oWriter, oTrade.Price)
        Next

        Return (oMemStream.ToArray)
    End Function

    ''' <summary>
    ''' Rebuilds every list from the payload, so any items held before parsing are discarded.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As MemoryStream = New MemoryStream(pbData)
        Dim oReader As BinaryReader = New BinaryReader(oMemStream, Encoding.UTF8)
        Dim iCount As Integer
        Dim oExchange As Exchange, oContract As Contract, oMarket As Market, oUser As User, oTrade As Trade

        AccountID = ReadShortString(oReader)
        TradeDate = New Date(oReader.ReadInt64)

        Exchanges = New List(Of Exchange)
        Contracts = New List(Of Contract)
        Markets = New List(Of Market)
        Users = New List(Of User)
        Trades = New List(Of Trade)

        ' A count of zero gives an empty list, because the loop from 0 To -1 never runs. A
        ' negative count from bad data behaves the same way.
        iCount = oReader.ReadInt32
        For iLoop As Integer = 0 To iCount - 1
            oExchange = New Exchange
            ' Each object is added to its list before its fields are read. If a read fails partway
            ' through, a partly filled record is left at the end of the list.
            Exchanges.Add(oExchange)
            oExchange.ExchangeID = ReadShortString(oReader)
            oExchange.Description = ReadShortString(oReader)
        Next

        iCount = oReader.ReadInt32
        For iLoop As Integer = 0 To iCount - 1
            oContract = New Contract
            Contracts.Add(oContract)
            oContract.ExchangeID = ReadShortString(oReader)
            oContract.ContractID = ReadShortString(oReader)
            oContract.Description = ReadShortString(oReader)
            oContract.Currency = ReadShortString(oReader)
            oContract.CurrencyRate = oReader.ReadDouble
        Next

        iCount = oReader.ReadInt32
        For iLoop As Integer = 0 To iCount - 1
            oMarket = New Market
            Markets.Add(oMarket)
            oMarket.MarketID = ReadShortString(oReader)
            oMarket.ExchangeID = ReadShortString(oReader)
            oMarket.ContractID = ReadShortString(oReader)
            oMarket.Description = ReadShortString(oReader)
            oMarket.ExpiryDate = oReader.ReadInt32
            oMarket.Details = ReadShortString(oReader)
            ' New Date(ticks) restores only the tick count, so DelistDate and the trade times come
            ' back with Kind Unspecified.
            oMarket.DelistDate = New Date(oReader.ReadInt64)
            oMarket.ContractType = CType(ReadInt(oReader, IntSize.Byte), ContractType)
            oMarket.StrategyType = CType(ReadInt(oReader, IntSize.Byte), StrategyType)
            oMarket.OrderTypes = oReader.ReadInt32
            oMarket.Denominator = oReader.ReadInt32
            oMarket.Numerator = oReader.ReadInt32
            oMarket.PriceCode = ReadShortString(oReader)
            oMarket.TickValue = oReader.ReadDouble
            oMarket.RTSDenominator = oReader.ReadInt32
            oMarket.RTSNumerator = oReader.ReadInt32
            oMarket.RTSPriceCode = ReadShortString(oReader)
            oMarket.RTSTickValue = oReader.ReadDouble
        Next

        iCount = oReader.ReadInt32
        For iLoop As Integer = 0 To iCount - 1
            oUser = New User
            Users.Add(oUser)
            oUser.UserID = ReadShortString(oReader)
            oUser.Username = ReadShortString(oReader)
        Next

        ' From here on, iCount holds the trade count, and the Price block below depends on that. A
        ' new section placed after the trades would have to preserve it.
        iCount = oReader.ReadInt32
        For iLoop As Integer = 0 To iCount - 1
            oTrade = New Trade
            Trades.Add(oTrade)
            oTrade.UniqueID = ReadShortString(oReader)
            oTrade.AccountID = ReadShortString(oReader)
            oTrade.MarketID = ReadShortString(oReader)
            oTrade.UserID = ReadShortString(oReader)
            oTrade.BuySell = CType(ReadInt(oReader, IntSize.Byte), BuySell)
            oTrade.Ticks = oReader.ReadInt32
            oTrade.Volume = oReader.ReadInt32
            oTrade.SequenceOrder = oReader.ReadInt32
            oTrade.Time = New Date(oReader.ReadInt64)
            oTrade.SubmitTime = New Date(oReader.ReadInt64)
            oTrade.PriceType = CType(ReadInt(oReader, IntSize.Byte), PriceType)
            oTrade.RTS = ReadBoolean(oReader)
        Next

        ' The price loop matches trades by index, so Trades(i) gets the i-th price written. When
        ' the payload version is 1, nothing is read and each Price stays Nothing.
        If Me.MessageVersion > 1 Then
            For iLoop As Integer = 0 To iCount - 1
                Trades(iLoop).Price = ReadPrice(oReader)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The XML form carries no counts. Records appear as child elements grouped by type, in the
    ''' same order the lists hold them.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As XmlDocument = New XmlDocument
        Dim oNode As XmlNode
        Dim oChild As XmlNode
        Dim oExchange As Exchange, oContract As Contract, oMarket As Market, oUser As User, oTrade As Trade

        oNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(oNode, "TradeDate", TradeDate)

        For Each oExchange In Exchanges
            oChild = oDoc.CreateNode(XmlNodeType.Element, "Exchange", "")
            oNode.AppendChild(oChild)
            XMLUtil.SaveAttribute(oChild, "ExchangeID", oExchange.ExchangeID)
            XMLUtil.SaveAttribute(oChild, "Description", oExchange.Description)
        Next

        For Each oContract In Contracts
            oChild = oDoc.CreateNode(XmlNodeType.Element, "Contract", "")
            oNode.AppendChild(oChild)
            XMLUtil.SaveAttribute(oChild, "ExchangeID", oContract.ExchangeID)
            XMLUtil.SaveAttribute(oChild, "ContractID", oContract.ContractID)
            XMLUtil.SaveAttribute(oChild, "Description", oContract.Description)
            XMLUtil.SaveAttribute(oChild, "Currency", oContract.Currency)
            XMLUtil.SaveAttribute(oChild, "CurrencyRate", oContract.CurrencyRate)
        Next

        For Each oMarket In Markets
            oChild = oDoc.CreateNode(XmlNodeType.Element, "Market", "")
            oNode.AppendChild(oChild)
            XMLUtil.SaveAttribute(oChild, "MarketID", oMarket.MarketID)
            XMLUtil.SaveAttribute(oChild, "ExchangeID", oMarket.ExchangeID)
            XMLUtil.SaveAttribute(oChild, "ContractID", oMarket.ContractID)
            XMLUtil.SaveAttribute(oChild, "Description", oMarket.Description)
            XMLUtil.SaveAttribute(oChild, "ExpiryDate", oMarket.ExpiryDate)
            XMLUtil.SaveAttribute(oChild, "Details", oMarket.Details)
            XMLUtil.SaveAttribute(oChild, "DelistDate", oMarket.DelistDate)
            XMLUtil.SaveAttribute(oChild, "ContractType", oMarket.ContractType)
            XMLUtil.SaveAttribute(oChild, "StrategyType", oMarket.StrategyType)
            XMLUtil.SaveAttribute(oChild, "OrderTypes", oMarket.OrderTypes)
            XMLUtil.SaveAttribute(oChild, "Denominator", oMarket.Denominator)
            XMLUtil.SaveAttribute(oChild, "Numerator", oMarket.Numerator)
            XMLUtil.SaveAttribute(oChild, "PriceCode", oMarket.PriceCode)
            XMLUtil.SaveAttribute(oChild, "TickValue", oMarket.TickValue)
            XMLUtil.SaveAttribute(oChild, "RTSDenominator", oMarket.RTSDenominator)
            XMLUtil.SaveAttribute(oChild, "RTSNumerator", oMarket.RTSNumerator)
            XMLUtil.SaveAttribute(oChild, "RTSPriceCode", oMarket.RTSPriceCode)
            XMLUtil.SaveAttribute(oChild, "RTSTickValue", oMarket.RTSTickValue)
        Next

        For Each oUser In Users
            oChild = oDoc.CreateNode(XmlNodeType.Element, "User", "")
            oNode.AppendChild(oChild)
            XMLUtil.SaveAttribute(oChild, "UserID", oUser.UserID)
            XMLUtil.SaveAttribute(oChild, "Username", oUser.Username)
        Next

        For Each oTrade In Trades
            oChild = oDoc.CreateNode(XmlNodeType.Element, "Trade", "")
            oNode.AppendChild(oChild)
            XMLUtil.SaveAttribute(oChild, "UniqueID", oTrade.UniqueID)
            XMLUtil.SaveAttribute(oChild, "AccountID", oTrade.AccountID)
            XMLUtil.SaveAttribute(oChild, "MarketID", oTrade.MarketID)
            XMLUtil.SaveAttribute(oChild, "UserID", oTrade.UserID)
            XMLUtil.SaveAttribute(oChild, "BuySell", oTrade.BuySell)
            XMLUtil.SaveAttribute(oChild, "Ticks", oTrade.Ticks)
            ' The XML shows both the obsolete Ticks attribute and the Price attribute for each
            ' trade.
            XMLUtil.SaveAttribute(oChild, "Price", oTrade.Price)
            XMLUtil.SaveAttribute(oChild, "Volume", oTrade.Volume)
            XMLUtil.SaveAttribute(oChild, "SequenceOrder", oTrade.SequenceOrder)
            XMLUtil.SaveAttribute(oChild, "Time", oTrade.Time)
            XMLUtil.SaveAttribute(oChild, "SubmitTime", oTrade.SubmitTime)
            ' PriceType is saved as its enum name string, whereas BuySell and the market enums are
            ' passed to SaveAttribute as enum values.
            XMLUtil.SaveAttribute(oChild, "PriceType", oTrade.PriceType.ToString())
            XMLUtil.SaveAttribute(oChild, "RTS", oTrade.RTS)
        Next

        Return (oNode.OuterXml)
    End Function

    ''' <summary>
    ''' Public fields are filled directly by callers before sending, and are replaced wholesale by
    ''' ParseMessageBytes on receipt.
    ''' </summary>
    Public AccountID As String
    Public TradeDate As Date
    Public Exchanges As List(Of Exchange)
    Public Contracts As List(Of Contract)
    Public Markets As List(Of Market)
    Public Users As List(Of User)
    Public Trades As List(Of Trade)

    Public Class Exchange
        Public ExchangeID As String
        Public Description As String
    End Class

    Public Class Contract
        Public ExchangeID As String
        Public ContractID As String
        Public Description As String
        Public Currency As String
        Public CurrencyRate As Double
    End Class

    ''' <summary>
    ''' Holds the market's reference data. The RTS-prefixed fields mirror Denominator, Numerator,
    ''' PriceCode and TickValue as a second, separately encoded set.
    ''' </summary>
    Public Class Market
        Public MarketID As String
        Public ExchangeID As String
        Public ContractID As String
        Public Description As String

        Public ExpiryDate As Integer
        Public Details As String
        Public DelistDate As Date

        Public ContractType As ContractType
        Public StrategyType As StrategyType
        Public OrderTypes As Integer

        Public Denominator As Integer
        Public Numerator As Integer
        Public PriceCode As String
        Public TickValue As Double

        Public RTSDenominator As Integer
        Public RTSNumerator As Integer
        Public RTSPriceCode As String
        Public RTSTickValue As Double
    End Class

    Public Class User
        Public UserID As String
        Public Username As String
    End Class

    ''' <summary>
    ''' Trades refer to markets and users by MarketID and UserID strings. Nothing here checks that a
    ''' matching Market or User is present in the lists.
    ''' </summary>
    Public Class Trade
        Public UniqueID As String
        Public AccountID As String
        Public MarketID As String
        Public UserID As String
        Public BuySell As BuySell
        ''' <summary>
        ''' Still filled from and written to every payload, so both the binary and XML forms keep
        ''' carrying it.
        ''' </summary>
        <Obsolete("Use Price Instead")>
        Public Ticks As Integer
        ''' <summary>
        ''' Nullable, so a trade parsed from a version 1 payload keeps Nothing here.
        ''' </summary>
        Public Price As Price?
        Public Volume As Integer
        Public SequenceOrder As Integer
        Public Time As Date
        Public SubmitTime As Date
        Public PriceType As PriceType
        Public RTS As Boolean
    End Class
End Class
