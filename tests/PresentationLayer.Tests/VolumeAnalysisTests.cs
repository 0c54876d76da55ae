using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace PresentationLayer.Tests;

/// <summary>A vendor whose symbol has a fixed tape of trades (its tick history of Last).</summary>
public class VolumeAnalysisTestVendor : Vendor
{
    public const string VENDOR_NAME = "Volume analysis test vendor";
    public static readonly DateTime Start = new(2026, 1, 5, 10, 0, 0, DateTimeKind.Utc);

    // Price, size, aggressor: the tape the profile is calculated from.
    private static readonly (double Price, double Size, AggressorFlag Side)[] Tape =
    {
        (100.00, 5, AggressorFlag.Buy), (100.01, 1, AggressorFlag.Sell), (100.02, 4, AggressorFlag.Buy),
        (100.01, 3, AggressorFlag.Sell), (100.03, 6, AggressorFlag.Buy),
    };

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public void AddSymbol(string id) => this.PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.01, HistoryType = HistoryType.Last });

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        => Tape.Select((t, i) => (IHistoryItem)new HistoryItemLast { TicksLeft = Start.AddSeconds(i).Ticks, Price = t.Price, Volume = t.Size, AggressorFlag = t.Side })
            .Where(t => t.TimeLeft >= requestParameters.FromTime && t.TimeLeft <= requestParameters.ToTime).ToList();
}

/// <summary>The core's volume analysis of a range of trades (the chart's profiles and tools ask it through Core.Instance.VolumeAnalysis).</summary>
public class VolumeAnalysisTests
{
    private static readonly Lazy<Connection> connection = new(() =>
    {
        Core.Instance.Initialize();
        var info = new ConnectionInfo { Name = "Volume analysis tests", VendorName = VolumeAnalysisTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var result = Core.Instance.Connections.CreateConnection(info);
        result.Connect();
        return result;
    });

    private static Symbol AddSymbol()
    {
        string id = "VA" + Guid.NewGuid().ToString("N")[..8];
        ((VolumeAnalysisTestVendor)connection.Value.Vendor).AddSymbol(id);
        return connection.Value.BusinessObjects.GetSymbol(id);
    }

    private static VolumeAnalysisData Calculate(VolumeAnalysisCalculationRequest request)
    {
        var task = Core.Instance.VolumeAnalysis.CalculateProfile(request);
        task.Progress.Wait(CancellationToken.None);
        Assert.Equal(VolumeAnalysisCalculationState.Finished, task.Progress.State);
        return task.Result;
    }

    [Fact]
    public void Range_profile_filters_small_trades_and_merges_levels_by_the_custom_step()
    {
        var symbol = AddSymbol();
        var data = Calculate(new VolumeAnalysisCalculationRequest
        {
            Symbol = symbol,
            From = VolumeAnalysisTestVendor.Start,
            To = VolumeAnalysisTestVendor.Start.AddMinutes(1),
            FilteredVolume = 2,
            CustomStep = 2,
            CalculatePriceLevels = true,
        });

        // The 1-lot trade is left out; levels of two ticks: 100.00 (100.00, 100.01) and 100.02 (100.02, 100.03).
        Assert.Equal(18, data.Total.Volume);
        Assert.Equal(15, data.Total.BuyVolume);
        Assert.Equal([100.00, 100.02], data.PriceLevels.Keys.OrderBy(k => k));
        Assert.Equal(8, data.PriceLevels[100.00].Volume);
        Assert.Equal(10, data.PriceLevels[100.02].Volume);
    }

    [Fact]
    public void Tick_direction_delta_takes_the_side_from_the_price_move()
    {
        var symbol = AddSymbol();
        var data = Calculate(new VolumeAnalysisCalculationRequest
        {
            Symbol = symbol,
            From = VolumeAnalysisTestVendor.Start,
            To = VolumeAnalysisTestVendor.Start.AddMinutes(1),
            DeltaCalculationType = DeltaCalculationType.TickDirection,
            CalculatePriceLevels = true,
        });

        // 100.00 (no previous move: no side), up 100.01 buy, up 100.02 buy, down 100.01 sell, up 100.03 buy.
        Assert.Equal(1 + 4 + 6, data.Total.BuyVolume);
        Assert.Equal(3, data.Total.SellVolume);
        Assert.Equal(1, data.PriceLevels[100.01].BuyVolume);
        Assert.Equal(3, data.PriceLevels[100.01].SellVolume);
    }
}
