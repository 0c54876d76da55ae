Imports T4
Imports T4.API
Imports T4.Messages

''' <summary>072's local jobs, with no server: order and position collections, the chart-data cache on disk.</summary>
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
End Class
