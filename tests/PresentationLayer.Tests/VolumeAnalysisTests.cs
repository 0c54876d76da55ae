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

    // The panels add their state handler once the calculation has started (the DOM's volume column among them): one
    // that ended first must still reach it, else the column stays empty.
    [Fact]
    public void A_state_handler_added_after_the_calculation_ended_is_told_its_end()
    {
        var task = Core.Instance.VolumeAnalysis.CalculateProfile(new VolumeAnalysisCalculationRequest
        {
            Symbol = AddSymbol(),
            From = VolumeAnalysisTestVendor.Start,
            To = VolumeAnalysisTestVendor.Start.AddMinutes(1),
        });
        task.Progress.Wait(CancellationToken.None);
        var told = new List<VolumeAnalysisCalculationState>();
        task.Progress.StateChanged += (_, e) => told.Add(e.CalculationState);

        Assert.Equal([VolumeAnalysisCalculationState.Finished], told);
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

    // The stacked imbalance settings take back a stored maximum of zones (a restored value, not one typed by hand) as
    // they take back their other values.
    [Fact]
    public void Stacked_imbalance_settings_restore_the_maximum_of_zones()
    {
        var type = typeof(TradingPlatform.PresentationLayer.Plugins.FormattedValueProvider).Assembly.GetType("StackedImbalance.StackedImbalanceSettings", true);
        var settings = (ICustomizable)Activator.CreateInstance(type, nonPublic: true);
        var items = settings.Settings;
        items.Single(i => i.Text == "Max Zones Count").Value = 50;

        settings.Settings = items;

        Assert.Equal(50, type.GetProperty("MaxZonesCount").GetValue(settings));
    }

    // A single-level imbalance zone (buys at 100.25 ten times the sells below) ends at the bar after the one it formed
    // on, however many bars follow.
    [Fact]
    public void A_single_level_imbalance_zone_ends_at_the_next_bar()
    {
        var plugins = typeof(TradingPlatform.PresentationLayer.Plugins.FormattedValueProvider).Assembly;
        var settings = Activator.CreateInstance(plugins.GetType("StackedImbalance.StackedImbalanceSettings", true), nonPublic: true);
        var calculator = Activator.CreateInstance(plugins.GetType("ImbalanceZones.ImbalanceZoneCalculator", true), [settings]);
        var start = new DateTime(2026, 1, 5, 10, 0, 0, DateTimeKind.Utc);
        IHistoryItem previous = null;
        for (int minute = 0; minute < 4; minute++)
        {
            var bar = new HistoryItemBar
            {
                TicksLeft = start.AddMinutes(minute).Ticks, Open = 100, High = 100.25, Low = 100, Close = 100.25,
                VolumeAnalysisData = new VolumeAnalysisData
                {
                    Total = new VolumeAnalysisItem(),
                    PriceLevels = new() { [100] = new VolumeAnalysisItem { BuyVolume = 1, SellVolume = 1 }, [100.25] = new VolumeAnalysisItem { BuyVolume = 10, SellVolume = 1 } }
                }
            };
            calculator.GetType().GetMethod("Update").Invoke(calculator, new object[] { bar, previous, minute, 0.25, 1, false });
            previous = bar;
        }
        calculator.GetType().GetMethod("PublishZones").Invoke(calculator, null);

        var zones = (System.Collections.IDictionary)calculator.GetType().GetProperty("HistoryZones").GetValue(calculator);
        var first = ((System.Collections.IEnumerable)zones[start.Ticks]).Cast<object>().Single();
        Assert.Equal(start.AddMinutes(1).Ticks, (long)first.GetType().GetProperty("RightTime").GetValue(first));
    }
}
