Imports T4
Imports T4.API
Imports T4.Messages

''' <summary>072's local jobs, with no server: order and position collections, trade history, high/low, trading schedule, the chart-data cache on disk.</summary>
Public Class ApiLocalTests

    Private Shared Function NewOrder(psID As String, pdtSubmit As Date) As Order
        Dim loMsg As New MsgOrderUpdateD() With {.UniqueID = psID, .MarketID = "M1", .SubmitTime = pdtSubmit, .Status = OrderStatus.Working}
        Return New Order(Nothing, Nothing, loMsg)
    End Function

    <Fact>
    Public Sub OrderAndPositionCollections()
        Dim loOrders As New OrderList()
        Dim t0 As New Date(2026, 6, 1, 9, 0, 0)
        loOrders.Add(NewOrder("A", t0))
        loOrders.Add(NewOrder("B", t0.AddMinutes(5)))
        loOrders.Add(NewOrder("C", t0.AddMinutes(2)))
        loOrders.Add(NewOrder("A", t0.AddHours(1)))   ' same ID: the first stays
        Assert.Equal(3, loOrders.Count)
        Assert.Equal(t0, loOrders("A").SubmitTime)
        ' Newest submission first.
        Assert.Equal({"B", "C", "A"}, loOrders.GetSortedList().Select(Function(o) o.UniqueID).ToArray())
        loOrders.Remove(loOrders("C"))
        Assert.False(loOrders.Contains("C"))
        Assert.Equal({"B", "A"}, loOrders.GetSortedList().Select(Function(o) o.UniqueID).ToArray())

        Dim loAccount As New Account(Nothing, "ACC1", "Account 1")
        Dim loPositions As New PositionList(loAccount)
        Dim loMarket As New Market(Nothing, "M1")
        Dim loPosition As Position = loPositions(loMarket)
        Assert.Same(loPosition, loPositions(loMarket))
        Assert.True(loPositions.Contains("M1"))
        loPosition.ProcessPosition(New MsgAccountPosition2() With {.AccountID = "ACC1", .MarketID = "M1", .Buys = 7, .Sells = 3}, False)
        Assert.Equal(4, loPosition.Net)
        Assert.Equal(1, loPositions.Count)
    End Sub

    <Fact>
    Public Sub DayChange_RemovesNonWorkingOrdersOfItsTradeDate()
        Dim tradeDate As New Date(2026, 6, 1)
        Dim loAccount As New Account(Nothing, "ACC1", "Account 1")
        Dim loMarket As New Market(Nothing, "M1")
        For Each lsID In {"DONE", "WORKING"}
            Dim loMsg As New MsgOrderUpdateD() With {.UniqueID = lsID, .MarketID = "M1", .TradeDate = tradeDate,
                .Status = If(lsID = "DONE", OrderStatus.Finished, OrderStatus.Working)}
            loAccount.Orders.Add(New Order(loAccount, loMarket, loMsg))
        Next
        loAccount.ProcessAccountDayChange(New MsgAccountDayChange() With {.MarketID = "M1", .TradeDate = tradeDate})
        Assert.Equal({"WORKING"}, loAccount.Orders.Select(Function(o) o.UniqueID).ToArray())
    End Sub

    <Fact>
    Public Sub Revision_OfTheStopPriceOnly_IsTypedAsAStopChange()
        Dim loMsg As New MsgOrderUpdateD() With {.UniqueID = "A", .MarketID = "M1", .Status = OrderStatus.Working,
            .CurrentVolume = 1, .NewVolume = 1, .CurrentLimitPrice = New Price(4500D), .NewLimitPrice = New Price(4500D),
            .CurrentStopPrice = New Price(4499D), .NewStopPrice = New Price(4499D)}
        Dim loOrder As New Order(Nothing, Nothing, loMsg)
        Assert.True(loOrder.CreateRevise(1, 4500D, 4498D, Nothing, Nothing, 0, Nothing))
        ' Bits: 1 volume, 2 limit price, 4 stop price.
        Assert.Equal(4, loOrder.AddRevisionOrder(New MsgOrderRevision2()).RevisionType)
    End Sub

    <Fact>
    Public Sub TradeHistory_KeepsTradeWhoseMessageHasNoTotalVolume()
        ' A depth trade sent without the day's total (-1) still goes into the trade history.
        Dim loTrade = New MarketTrade().ProcessDepthTrade(New MsgMarketDepthTradeD() With {
            .LastTradePrice = New Price(4500.25D), .LastTradeVolume = 2, .TotalTradedVolume = -1, .Time = New Date(2026, 6, 1, 9, 30, 0)})
        Dim loHistory As New MarketTradeHistory()
        loHistory.ProcessDepthTrade(loTrade)
        Assert.Equal(1, loHistory.Count)
        Assert.Equal(4500.25D, loHistory(0).Price)
        Assert.Equal(2, loHistory(0).Volume)
    End Sub

    <Fact>
    Public Sub HighLow_NewTradeDateReplacesPreviousDay()
        Dim loMarket As New Market(Nothing, "M1")
        loMarket.ProcessHighLow(New MsgMarketHighLowD() With {.TradeDate = New Date(2026, 6, 1), .HighPrice = New Price(4510D), .LowPrice = New Price(4490D)})
        ' The next day's first high/low: one trade so far, so high and low are equal.
        loMarket.ProcessHighLow(New MsgMarketHighLowD() With {.TradeDate = New Date(2026, 6, 2), .HighPrice = New Price(4500D), .LowPrice = New Price(4500D)})
        Assert.Equal(4500D, loMarket.GetHighLow().HighPrice.Value)
        Assert.Equal(4500D, loMarket.GetHighLow().LowPrice.Value)
    End Sub

    <Fact>
    Public Sub TradingSchedule_ParsedScheduleRepacksUnchanged()
        Const lsSchedule As String = "20260601(2=3.6,3=4.5)(2=3.6)(p)3(f)"
        Assert.Equal(lsSchedule, New API.TradingSchedule(lsSchedule).ToPackedString())
    End Sub

    <Fact>
    Public Sub ChartDataCache_StoresAndReturnsBatchData()
        Dim lsDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "t4cache-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(lsDir)
        Try
            Dim lsFile As String = IO.Path.Combine(lsDir, "chart_data.api.dat")
            Dim tradeDate As New Date(2026, 6, 1)
            ' Binary tick data, large enough to be stored compressed.
            Dim loStream As New IO.MemoryStream()
            Dim loWriter = ChartDataWriter.CreateChartDataWriter(loStream, tradeDate, "M1", ChartDataFormat.T4Bin, ChartDataType.Tick, ChartFormat.Options.None)
            For i As Integer = 0 To 299
                loWriter.SaveTrade("M1", tradeDate.AddHours(9).AddSeconds(i).Ticks, 1 + i Mod 3, New Price(4500D + (i Mod 7) * 0.25D), i + 1, New Price(0.25D), 2, "", 12.5D, "", Nothing, False, BidOffer.Bid, Nothing)
            Next
            Dim lbBin As Byte() = loStream.ToArray()
            Assert.True(lbBin.Length > 512)

            ChartDataCacheManager.CheckCacheFile(lsFile)
            Dim loCache As New ChartDataCacheManager(lsFile)
            Dim loItem As New MsgChartDataBatch.MarketData() With {.MarketID = "M1", .TradeDate = tradeDate, .TTV = 300,
                .DataFormat = ChartDataFormat.CDT4BinaryIndicatorData, .BinData = lbBin}
            loCache.CacheChartBatchData("EX", "CT", "M1", ChartDataType.Tick, Date.MinValue, Date.MinValue, New DateRange(tradeDate, tradeDate), {loItem}, Date.UtcNow)
            Assert.True(IO.File.Exists(lsFile))

            Dim loBack = loCache.RetrieveBatchData("EX", "CT", "M1", ChartDataType.Tick, Date.MinValue, Date.MinValue, New DateRange(tradeDate, tradeDate))
            Dim loData = Assert.Single(loBack)
            Assert.Equal("M1", loData.MarketID)
            Assert.Equal(tradeDate, loData.TradeDate)
            Assert.Equal(300, loData.TTV)
            Assert.Equal(lbBin, loData.BinData)
            Assert.Empty(loCache.RetrieveBatchData("EX", "CT", "M2", ChartDataType.Tick, Date.MinValue, Date.MinValue, New DateRange(tradeDate, tradeDate)))
        Finally
            Data.SQLite.SQLiteConnection.ClearAllPools()
            Try : IO.Directory.Delete(lsDir, True) : Catch : End Try
        End Try
    End Sub

    <Fact>
    Public Sub ChartDataCache_ReadsGenerationBackUnderCultureWithDotDateSeparator()
        Dim lsDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "t4cache-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(lsDir)
        Dim loCulture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Dim lsFile As String = IO.Path.Combine(lsDir, "chart_data.api.dat")
            ChartDataCacheManager.CheckCacheFile(lsFile)
            Dim loCache As New ChartDataCacheManager(lsFile)
            Dim ldtGeneration As New Date(2026, 6, 1, 17, 30, 5)
            loCache.CacheChartBatchData("EX", "CT", "M1", ChartDataType.Tick, Date.MinValue, Date.MinValue, New DateRange(ldtGeneration.Date, ldtGeneration.Date), New MsgChartDataBatch.MarketData() {}, ldtGeneration)
            Assert.Equal(ldtGeneration, loCache.RetrieveMaxCacheGeneration())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = loCulture
            Data.SQLite.SQLiteConnection.ClearAllPools()
            Try : IO.Directory.Delete(lsDir, True) : Catch : End Try
        End Try
    End Sub

    <Fact>
    Public Sub ChartDataCache_StartupPurgeKeepsRecentPartOfSpan()
        Dim lsDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "t4cache-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(lsDir)
        Try
            Dim lsFile As String = IO.Path.Combine(lsDir, "chart_data.api.dat")
            ChartDataCacheManager.CheckCacheFile(lsFile)
            Dim loCache As New ChartDataCacheManager(lsFile)
            ' Ticks are kept 90 days: a span from 100 to 10 days back keeps its last 81 days.
            Dim loSpan As New DateRange(Date.Today.AddDays(-100), Date.Today.AddDays(-10))
            loCache.CacheChartBatchData("EX", "CT", "M1", ChartDataType.Ticks, Date.MinValue, Date.MinValue, loSpan, New MsgChartDataBatch.MarketData() {}, Date.UtcNow)
            ChartDataCacheManager.CheckCacheFile(lsFile)
            Dim loRange = Assert.Single(loCache.RetrieveBatchDateRanges("EX", "CT", "M1", ChartDataType.Ticks, Date.MinValue, Date.MinValue, loSpan))
            Assert.Equal(New DateRange(Date.Today.AddDays(-90), loSpan.EndDate), loRange)
        Finally
            Data.SQLite.SQLiteConnection.ClearAllPools()
            Try : IO.Directory.Delete(lsDir, True) : Catch : End Try
        End Try
    End Sub
End Class
