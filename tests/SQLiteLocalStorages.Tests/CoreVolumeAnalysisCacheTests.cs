using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.VolumeAnalysis.Storage;
using VolumeAnalysisStorage = SQLiteVolumeAnalysisLocalStorage.SQLiteVolumeAnalysisLocalStorage;

namespace SQLiteLocalStorages.Tests;

/// <summary>A vendor whose symbols have three minute bars and a tape of trades in them; it counts the tapes asked for.</summary>
public class VolumeAnalysisCacheTestVendor : Vendor
{
    public const string VENDOR_NAME = "Volume analysis cache test vendor";
    public static readonly DateTime Start = new(2026, 3, 2, 10, 0, 0, DateTimeKind.Utc);

    public int TapesLoaded;

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public void AddSymbol(string id) => this.PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.25, HistoryType = HistoryType.Last });

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
    {
        if (requestParameters.Aggregation is HistoryAggregationTime)
            return Enumerable.Range(0, 3).Select(i => (IHistoryItem)new HistoryItemBar { TicksLeft = Start.AddMinutes(i).Ticks, Open = 100, High = 101, Low = 99, Close = 100, Volume = 1 }).ToList();

        Interlocked.Increment(ref this.TapesLoaded);
        // Two trades a minute: a buy of 2 at 100 and a sell of 1 at 100.25.
        return Enumerable.Range(0, 6).Select(i => (IHistoryItem)new HistoryItemLast
        {
            TicksLeft = Start.AddSeconds(i * 30).Ticks, Price = i % 2 == 0 ? 100 : 100.25, Volume = i % 2 == 0 ? 2 : 1,
            AggressorFlag = i % 2 == 0 ? AggressorFlag.Buy : AggressorFlag.Sell
        }).ToList();
    }
}

public class CoreVolumeAnalysisCacheTests
{
    [Fact]
    public void AProfileTheCoreCalculatesIsStoredAndReadBackInsteadOfCalculatedAgain()
    {
        Core.Instance.Initialize();
        var info = new ConnectionInfo { Name = "Volume analysis cache " + Guid.NewGuid().ToString("N"), VendorName = VolumeAnalysisCacheTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var connection = Core.Instance.Connections.CreateConnection(info);
        var file = Path.Combine(Const.VOLUME_ANALYSIS_PATH, connection.Id + ".db");
        try
        {
            Assert.True(connection.Connect().Success);
            var vendor = (VolumeAnalysisCacheTestVendor)connection.Vendor;
            vendor.AddSymbol("ES");
            var symbol = connection.BusinessObjects.GetSymbol("ES");

            List<VolumeAnalysisData> Calculate()
            {
                var history = symbol.GetHistory(Period.MIN1, VolumeAnalysisCacheTestVendor.Start, VolumeAnalysisCacheTestVendor.Start.AddMinutes(3));
                var progress = Core.Instance.VolumeAnalysis.CalculateProfile(history, new VolumeAnalysisCalculationParameters { CalculatePriceLevels = true });
                using var deadline = new CancellationTokenSource(TimeSpan.FromSeconds(60));
                progress.Wait(deadline.Token);
                Assert.Equal(VolumeAnalysisCalculationState.Finished, progress.State);
                return history.OfType<HistoryItem>().Select(b => b.VolumeAnalysisData).ToList();
            }

            var calculated = Calculate();
            Assert.Equal(1, vendor.TapesLoaded);
            Assert.All(calculated, d => Assert.Equal((2, 3d, 2d, 1d), (d.Total.Trades, d.Total.Volume, d.Total.BuyVolume, d.Total.SellVolume)));

            // The profile is kept in the program's volume analysis cache, in the storage the core found (043's SQLite one).
            var storage = new VolumeAnalysisStorage();
            storage.Connect(file);
            var description = new VolumeAnalysisDescription { SymbolId = "ES", Period = Period.MIN1, IncludePriceLevels = true };
            var range = new Interval<DateTime>(VolumeAnalysisCacheTestVendor.Start, VolumeAnalysisCacheTestVendor.Start.AddMinutes(2));
            Assert.Equal(new[] { range }, storage.GetInfo(description).StoredIntervals);
            Assert.Equal(new[] { 3d, 3d, 3d }, storage.Load(description, range).VolumeAnalysis.Select(d => d.Total.Volume));

            // Asked again, the stored range is read back: no tape is loaded, and the bars get the same figures.
            var readBack = Calculate();
            Assert.Equal(1, vendor.TapesLoaded);
            Assert.Equal(calculated.Select(d => (d.TimeLeft, d.Total.Volume, d.Total.BuyVolume, d.PriceLevels[100].Volume, d.PriceLevels[100.25].Volume)),
                readBack.Select(d => (d.TimeLeft, d.Total.Volume, d.Total.BuyVolume, d.PriceLevels[100].Volume, d.PriceLevels[100.25].Volume)));
        }
        finally
        {
            Core.Instance.Connections.RemoveConnection(connection);
            GC.Collect();
            GC.WaitForPendingFinalizers();
            File.Delete(file);
        }
    }
}
