Imports T4

''' <summary>045/075 chart data: what the writers write, the readers read back.</summary>
Public Class ChartDataTests

    Private Shared ReadOnly TradeDate As New Date(2026, 6, 1)
    Private Const MarketID As String = "XCME_Eq ES (M26)"

    <Fact>
    Public Sub BinaryTickData_WrittenAndReadBack()
        Dim loStream As New IO.MemoryStream()
        Dim loWriter = ChartDataWriter.CreateChartDataWriter(loStream, TradeDate, MarketID, ChartDataFormat.T4Bin, ChartDataType.Tick, ChartFormat.Options.None)
        Dim t0 As Date = TradeDate.AddHours(9)
        ' Two trades up and one down, at whole ticks.
        loWriter.SaveTrade(MarketID, t0.Ticks, 2, New Price(4512.25D), 2, New Price(0.25D), 2, "", 12.5D, "", Nothing, False, BidOffer.Offer, Nothing)
        loWriter.SaveTrade(MarketID, t0.AddSeconds(1).Ticks, 5, New Price(4512.75D), 7, New Price(0.25D), 2, "", 12.5D, "", Nothing, False, BidOffer.Offer, Nothing)
        loWriter.SaveTrade(MarketID, t0.AddSeconds(3).Ticks, 1, New Price(4511.5D), 8, New Price(0.25D), 2, "", 12.5D, "", Nothing, False, BidOffer.Bid, Nothing)
        loWriter.SaveMarketMode(MarketID, t0.AddSeconds(4).Ticks, MarketMode.Halted)
        Dim lbData As Byte() = loStream.ToArray()
        loWriter.Dispose()

        Dim loReader = ChartDataReader.GetChartDataReader(lbData, TradeDate, MarketID, ChartDataFormat.T4Bin, ChartDataType.Tick)
        Dim loTrades As New List(Of Tuple(Of Date, Price, Integer, BidOffer))
        Dim lenMode As MarketMode = MarketMode.Undefined
        While loReader.Read()
            Select Case loReader.Change
                Case ChartDataChange.Trade
                    loTrades.Add(Tuple.Create(loReader.Time, loReader.TradePrice, loReader.TradeVolume, loReader.AtBidOrOffer))
                Case ChartDataChange.MarketMode
                    lenMode = loReader.Mode
            End Select
        End While
        Assert.Equal(3, loTrades.Count)
        Assert.Equal(Tuple.Create(t0, New Price(4512.25D), 2, BidOffer.Offer), loTrades(0))
        Assert.Equal(Tuple.Create(t0.AddSeconds(1), New Price(4512.75D), 5, BidOffer.Offer), loTrades(1))
        Assert.Equal(Tuple.Create(t0.AddSeconds(3), New Price(4511.5D), 1, BidOffer.Bid), loTrades(2))
        Assert.Equal(MarketMode.Halted, lenMode)
        Assert.Equal(8, loReader.TotalTradedVolume)
    End Sub

    Private Class Collector
        Implements ChartDataReaderAggr.IChartDataHandler
        Public ReadOnly Bars As New List(Of ChartFormatAggr.Bar)
        Public ReadOnly Events As New List(Of String)
        Public Sub OnMarketDefinition(psMarketID As String, pMinPriceIncrement As Price, pDecimals As Integer, psPriceCode As String, pdecTickValue As Decimal, psVPT As String, prcMinCabPrice As Price?) Implements ChartDataReaderAggr.IChartDataHandler.OnMarketDefinition
            Events.Add($"def {psMarketID} {pMinPriceIncrement} {pDecimals}")
        End Sub
        Public Sub OnBar(poBar As ChartFormatAggr.Bar) Implements ChartDataReaderAggr.IChartDataHandler.OnBar
            Bars.Add(poBar)
        End Sub
        Public Sub OnModeChange(psMarketID As String, pdtTradeDate As Date, pdtTime As Date, penMarketMode As MarketMode) Implements ChartDataReaderAggr.IChartDataHandler.OnModeChange
            Events.Add($"mode {psMarketID} {penMarketMode}")
        End Sub
        Public Sub OnSettlement(psMarketID As String, pdtTradeDate As Date, pdtTime As Date, prcSettlementPrice As Price, pbHeld As Boolean) Implements ChartDataReaderAggr.IChartDataHandler.OnSettlement
            Events.Add($"settle {psMarketID} {prcSettlementPrice} {pbHeld}")
        End Sub
        Public Sub OnOpenInterest(psMarketID As String, pdtTradeDate As Date, pdtTime As Date, piOpenInterest As Integer) Implements ChartDataReaderAggr.IChartDataHandler.OnOpenInterest
            Events.Add($"oi {psMarketID} {piOpenInterest}")
        End Sub
    End Class

    <Fact>
    Public Sub AggregatedBars_WrittenAndReadBack()
        Dim loMarket As New Price.Market(MarketID, "", New Price(0.25D), 2, 12.5R, "", Nothing)
        Dim loStream As New IO.MemoryStream()
        Dim loWriter As New ChartDataWriterAggr(loMarket, loStream)
        Dim t0 As Date = TradeDate.AddHours(9)
        loWriter.SaveBar(New ChartFormatAggr.Bar(TradeDate, t0, t0.AddSeconds(59), MarketID, New Price(4512D), New Price(4513.5D), New Price(4511.75D), New Price(4513D), 120, 50, 70, 30, 12, 18))
        ' An off-tick price takes the full-price record.
        loWriter.SaveBar(New ChartFormatAggr.Bar(TradeDate, t0.AddMinutes(1), t0.AddMinutes(1).AddSeconds(30), MarketID, New Price(4513.1D), New Price(4514D), New Price(4513D), New Price(4513.5D), 10, 4, 6, 3, 1, 2))
        loWriter.SaveSettlement(MarketID, TradeDate, t0.AddHours(7), New Price(4520.5D), False)
        loWriter.SaveOpenInterest(MarketID, TradeDate, t0.AddHours(8), 2500)
        Dim lbData As Byte() = loStream.ToArray()

        Dim loCollector As New Collector()
        Dim loReader As New ChartDataReaderAggr(New IO.MemoryStream(lbData))
        loReader.Read(loCollector)

        Assert.Equal(2, loCollector.Bars.Count)
        Dim b = loCollector.Bars(0)
        Assert.Equal(MarketID, b.MarketID)
        Assert.Equal(TradeDate, b.TradeDate)
        Assert.Equal(t0, b.Time)
        Assert.Equal(t0.AddSeconds(59), b.CloseTime)
        Assert.Equal(New Price(4512D), b.OpenPrice)
        Assert.Equal(New Price(4513.5D), b.HighPrice)
        Assert.Equal(New Price(4511.75D), b.LowPrice)
        Assert.Equal(New Price(4513D), b.ClosePrice)
        Assert.Equal(120, b.Volume)
        Assert.Equal(18, b.TradesAtOffer)
        Assert.Equal(New Price(4513.1D), loCollector.Bars(1).OpenPrice)
        Assert.Contains($"settle {MarketID} {New Price(4520.5D)} False", loCollector.Events)
        Assert.Contains($"oi {MarketID} 2500", loCollector.Events)
    End Sub

    <Fact>
    Public Sub AggregatedBars_BlockWithOneByteBodySkipped()
        Dim loMarket As New Price.Market(MarketID, "", New Price(0.25D), 2, 12.5R, "", Nothing)
        Dim loStream As New IO.MemoryStream()
        Dim loWriter As New ChartDataWriterAggr(loMarket, loStream)
        Dim t0 As Date = TradeDate.AddHours(9)
        loWriter.SaveBar(New ChartFormatAggr.Bar(TradeDate, t0, t0.AddSeconds(59), MarketID, New Price(4512D), New Price(4513.5D), New Price(4511.75D), New Price(4513D), 120, 50, 70, 30, 12, 18))
        ' A block of an unknown type 99 with a one-byte body: length 2, type, body.
        loStream.Write(New Byte() {2, 99, 7}, 0, 3)
        loWriter.SaveBar(New ChartFormatAggr.Bar(TradeDate, t0.AddMinutes(1), t0.AddMinutes(1).AddSeconds(59), MarketID, New Price(4513D), New Price(4514D), New Price(4512.5D), New Price(4513.75D), 80, 30, 50, 20, 8, 12))

        Dim loCollector As New Collector()
        Dim loReader As New ChartDataReaderAggr(New IO.MemoryStream(loStream.ToArray()))
        loReader.Read(loCollector)

        Assert.Equal(2, loCollector.Bars.Count)
        Assert.Equal(t0.AddMinutes(1), loCollector.Bars(1).Time)
        Assert.Equal(New Price(4513.75D), loCollector.Bars(1).ClosePrice)
        Assert.Equal(80, loCollector.Bars(1).Volume)
    End Sub

    <Fact>
    Public Sub MinuteBars_SameMarketAfterCloseTradeDay_AllWritten()
        Dim loStream As New IO.MemoryStream()
        Dim loWriter = ChartDataWriter.CreateChartDataWriter(loStream, TradeDate, MarketID, ChartDataFormat.T4Bin, ChartDataType.Minute, ChartFormat.Options.None)
        Dim t0 As Date = TradeDate.AddHours(9)
        loWriter.SaveTrade(MarketID, t0.Ticks, 2, New Price(4512.25D), 2, New Price(0.25D), 2, "", 12.5D, "", Nothing, False, BidOffer.Offer, Nothing)
        loWriter.CloseTradeDay()
        ' The same market goes on writing after the day is closed.
        loWriter.SaveTrade(MarketID, t0.AddMinutes(5).Ticks, 3, New Price(4513D), 5, New Price(0.25D), 2, "", 12.5D, "", Nothing, False, BidOffer.Bid, Nothing)
        loWriter.Dispose()

        Dim loReader = ChartDataReader.GetChartDataReader(loStream.ToArray(), TradeDate, MarketID, ChartDataFormat.T4Bin, ChartDataType.Minute)
        Dim loBars As New List(Of Tuple(Of Date, Price, Integer))
        While loReader.Read()
            If loReader.Change = ChartDataChange.TradeBar Then
                loBars.Add(Tuple.Create(loReader.BarStartTime, loReader.BarClosePrice, loReader.BarVolume))
            End If
        End While
        Assert.Equal(New List(Of Tuple(Of Date, Price, Integer)) From {
            Tuple.Create(t0, New Price(4512.25D), 2),
            Tuple.Create(t0.AddMinutes(5), New Price(4513D), 3)}, loBars)
    End Sub

    <Fact>
    Public Sub CsvTrade_WithoutOrderVolumeField_HasNoOrderVolumes()
        Dim loStream As New IO.MemoryStream()
        Dim loWriter = ChartDataWriter.CreateChartDataWriter(loStream, TradeDate, MarketID, ChartDataFormat.CSV, ChartDataType.Trade, ChartFormat.Options.OrderVolumes)
        Dim t0 As Date = TradeDate.AddHours(9)
        loWriter.SaveTrade(MarketID, t0.Ticks, 3, New Price(4512.25D), 3, New Price(0.25D), 2, "", 12.5D, "", Nothing, False, BidOffer.Offer, New Integer() {1, 2})
        loWriter.SaveTrade(MarketID, t0.AddSeconds(1).Ticks, 4, New Price(4512.5D), 7, New Price(0.25D), 2, "", 12.5D, "", Nothing, False, BidOffer.Bid, Nothing)
        loWriter.Dispose()
        ' The last trade line loses its empty order-volume field, as in files written before
        ' order volumes were added.
        Dim lsText As String = Text.Encoding.UTF8.GetString(loStream.ToArray()).TrimEnd()
        Assert.EndsWith(",", lsText)
        lsText = lsText.Substring(0, lsText.Length - 1)

        Dim loReader = ChartDataReader.GetChartDataReader(lsText, TradeDate, MarketID, ChartDataFormat.CSV, ChartDataType.Trade)
        Dim loVolumes As New List(Of Integer())
        While loReader.Read()
            If loReader.Change = ChartDataChange.Trade Then
                loVolumes.Add(If(loReader.OrderVolumes, New Integer() {}))
            End If
        End While
        Assert.Equal(2, loVolumes.Count)
        Assert.Equal(New Integer() {1, 2}, loVolumes(0))
        Assert.Empty(loVolumes(1))
    End Sub
End Class
