using System.Reflection;
using Platform.Renderers.LadderView.Model;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers.PositionIfoRenderer;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace Panels.Tests;

/// <summary>A vendor that sends a symbol and its book (the scalper's tests).</summary>
public class ScalperTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels scalper test vendor";

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public void SendSymbol(string id) => this.PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.5, HistoryType = HistoryType.BidAsk });

    public void SendQuote(string id, double bid, double ask) => this.PushMessage(new Quote(id, bid, 1, ask, 1, DateTime.UtcNow));

    public void SendBook(string id, (double Price, double Size)[] bids, (double Price, double Size)[] asks)
    {
        var dom = new DOMQuote(id, DateTime.UtcNow);
        dom.Bids.AddRange(bids.Select((b, i) => new Level2Quote(QuotePriceType.Bid, id, "b" + i, b.Price, b.Size, DateTime.UtcNow)));
        dom.Asks.AddRange(asks.Select((a, i) => new Level2Quote(QuotePriceType.Ask, id, "a" + i, a.Price, a.Size, DateTime.UtcNow)));
        this.PushMessage(dom);
    }
}

public class ScalperTests
{
    private static (ScalperTestVendor, Symbol) Market(string id)
    {
        _ = TestMarket.Connection;
        Headless.InstallApplication();
        var connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = "scalper " + id, VendorName = ScalperTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        var vendor = (ScalperTestVendor)connection.Vendor;
        vendor.SendSymbol(id);
        return (vendor, connection.BusinessObjects.GetSymbol(id));
    }

    private static double Internal(MDDataItem item, string name)
        => (double)typeof(MDDataItem).GetProperty(name, BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(item)!;

    // The market-depth model builds its rows from the symbol's book: asks from the lowest, bids from the highest price,
    // each with its size, the cumulative size from the top and the size-weighted average price; totals and best prices.
    [Fact]
    public void Market_depth_model_builds_rows_with_cumulative_sizes_from_the_book()
    {
        var (vendor, symbol) = Market("MD1");
        vendor.SendBook("MD1", [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4), (101, 9)]);
        var model = new MDDataModel { Symbol = symbol, Height = 200 };

        model.RecalculateItems();

        Assert.Equal([100, 100.5, 101], model.AskItems.Select(i => i.Price));
        Assert.Equal([2, 6, 15], model.AskItems.Select(i => Internal(i, "낒냤넏")));
        Assert.Equal((100 * 2 + 100.5 * 4) / 6, Internal(model.AskItems[1], "낒냤냧"), 9);
        Assert.Equal([99.5, 99], model.BidItems.Select(i => i.Price));
        Assert.Equal([3, 10], model.BidItems.Select(i => Internal(i, "낒냤넏")));
        Assert.Equal(15, model.AsksTotal);
        Assert.Equal(10, model.BidsTotal);
        Assert.Equal(100, model.CurrentAsk);
        Assert.Equal(99.5, model.CurrentBid);
    }

    // The ladder's position info sums the account's positions on the symbol: net quantity, average open price, side.
    [Fact]
    public void Position_info_sums_the_accounts_position_on_the_symbol()
    {
        var symbol = OpsMarket.Vendor.AddSymbol("PI" + Guid.NewGuid().ToString("N")[..6], 101, 101.5);
        OpsMarket.Vendor.OpenPosition(symbol.Id, 100);
        var account = OpsMarket.Connection.BusinessObjects.Accounts.First(a => a.Id == OperationsTestVendor.ACCOUNT_ID);
        var info = new PositionInfoDataObject();

        info.Recalculate(symbol, account);

        Assert.Equal(1, info.NetQty);
        Assert.Equal(100, info.AverageOpenPrice);
        Assert.True(info.AllInLong);
        Assert.Equal(1, info.PositionsCount);
    }

    private class NoTradeObjects : IShowInSpread
    {
        public ICollection<double> GetTradeObjectsPrices() => new List<double>();
    }

    // The DOM ladder's model lays the book out by price from the window top: each row's side, size and the side's
    // cumulative size from the best price.
    [Fact]
    public void Dom_model_builds_price_levels_with_sizes_and_cumulative_sizes()
    {
        var (vendor, symbol) = Market("DOM1");
        vendor.SendQuote("DOM1", 99.5, 100);
        vendor.SendBook("DOM1", [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4), (101, 9)]);
        var model = new DOMDataModelBase(new NoTradeObjects()) { Symbol = symbol, Height = 400 };
        model.ResetScale();

        model.RecalculateItems();

        var rows = model.Items.Where(i => i.Size > 0).ToDictionary(i => i.Price);
        Assert.Equal((ScalperDataItemType.Ask, 2d, 2d), (rows[100].Type, rows[100].Size, rows[100].CumulativeSize));
        Assert.Equal((ScalperDataItemType.Ask, 4d, 6d), (rows[100.5].Type, rows[100.5].Size, rows[100.5].CumulativeSize));
        Assert.Equal((ScalperDataItemType.Bid, 7d, 10d), (rows[99].Type, rows[99].Size, rows[99].CumulativeSize));
        Assert.Equal(100, model.CurrentAsk);
    }

    // The DOM ladder's VWAP (Plugins/Scalper's ScalperVwapIndicator on PluginHelpers' VWAP manager): switched on in the
    // model's settings, it loads the symbol's VWAP history on the model's timer (after its 500 ms pause) and the model's
    // VWAP is the last VWAP item rounded to the tick (the default period, one minute, takes the last bar).
    [Fact]
    public void Dom_model_takes_its_vwap_from_the_symbols_vwap_history()
    {
        var symbol = VwapTestVendor.Symbol("VWL1");
        Headless.InstallApplication();
        var model = new DOMDataModelBase(new NoTradeObjects()) { Symbol = symbol, Height = 400 };
        var group = model.Settings.OfType<SettingItemGroup>().Single(g => ((IList<SettingItem>)g.Value).Any(i => i.Name == "{Strings.ScalperShowVWAP}"));
        var show = ((IList<SettingItem>)group.Value).Single(i => i.Name == "{Strings.ScalperShowVWAP}");
        show.Value = true;
        model.Settings = [new SettingItemGroup(group.Name, [show])];

        for (int i = 0; i < 1200 && !(model.VwapValue > 0); i++)
        {
            // the indicator clears its value again right after it asks for the history, so a load that ends before
            // that (a loaded machine) leaves it empty: the VWAP is switched off and on again every 10 s until it shows
            if (i % 200 == 199)
                foreach (var on in new[] { false, true })
                {
                    show.Value = on;
                    model.Settings = [new SettingItemGroup(group.Name, [show])];
                }
            model.TimerTick();
            Thread.Sleep(50);
        }

        var bars = VwapTestVendor.Bars();
        var expected = new[] { bars.TakeLast(1), bars.TakeLast(2) }.Select(b => symbol.RoundPriceToTickSize(VwapTestVendor.Vwap(b)[^1].Value, symbol.TickSize));
        Assert.Contains(model.VwapValue, expected);
        model.Dispose();
    }
}
