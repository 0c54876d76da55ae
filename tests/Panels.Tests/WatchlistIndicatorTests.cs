using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using WatchlistPanel;

namespace Panels.Tests;

/// <summary>Minute bars for any range; a tick (trades) request waits until it is cancelled.</summary>
public class WatchlistTradesVendor : Vendor
{
    public const string VENDOR_NAME = "Panels watchlist trades vendor";
    public static readonly ManualResetEventSlim TradesStarted = new(), TradesCancelled = new();

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public static Symbol Symbol(string id)
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = "watchlist trades", VendorName = VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        ((WatchlistTradesVendor)connection.Vendor).PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.01, HistoryType = HistoryType.Last });
        return connection.BusinessObjects.GetSymbol(id);
    }

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters request)
    {
        if (request.Aggregation is HistoryAggregationTick)
        {
            TradesStarted.Set();
            if (request.CancellationToken.WaitHandle.WaitOne(TimeSpan.FromSeconds(60)))
                TradesCancelled.Set();
            return new List<IHistoryItem>();
        }
        var to = DateTime.UtcNow;
        return Enumerable.Range(1, 30).Select(i => (IHistoryItem)new HistoryItemBar
        { TicksLeft = to.AddMinutes(-31 + i).Ticks, Open = 100, High = 101, Low = 99, Close = 100, Volume = 1 }).ToList();
    }
}

// 046's watchlist indicator columns (AREA_VOLUME_ANALYSIS): a column's volume-analysis indicator has its history's
// profile calculated (behind the watchlist's licence rule, which the licence stand-in refuses); when the column's item
// is disposed while the profile is still loading, the loading is aborted.
public class WatchlistIndicatorTests
{
    private sealed class VolumeColumnIndicator : Indicator, IWatchlistIndicator, IVolumeAnalysisIndicator
    {
        public int MinHistoryDepths => 1;
        public bool IsRequirePriceLevelsCalculation => true;
        public void VolumeAnalysisData_Loaded() { }
    }

    [Fact]
    public void Disposing_a_volume_analysis_column_item_aborts_its_profile_loading()
    {
        var symbol = WatchlistTradesVendor.Symbol("WLVA");

        var item = new IndicatorCalculationCacheItem
        { Indicator = new VolumeColumnIndicator(), Symbol = symbol, TimeAggregation = Period.MIN1, IndicatorDescription = new IndicatorDescription() };
        item.SetHistoricalData(symbol.GetHistory(Period.MIN1, HistoryType.Last, 30));
        item.Indicator.HistoricalData.CalculateVolumeProfile(new VolumeAnalysisCalculationParameters { CalculatePriceLevels = true });
        Assert.True(WatchlistTradesVendor.TradesStarted.Wait(TimeSpan.FromSeconds(60)));

        item.Dispose();

        Assert.True(WatchlistTradesVendor.TradesCancelled.Wait(TimeSpan.FromSeconds(60)));
        Assert.Equal(IndicatorCalculationCacheItemStatus.Canceled, item.ProcessStatus);
    }
}
