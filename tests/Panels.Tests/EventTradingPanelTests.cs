using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Level1Bar;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace Panels.Tests;

/// <summary>An event market: an underlier with one binary series (calls and puts, "settles above" 95 and 105).</summary>
public class BinaryTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels binary options vendor";
    public const string UNDERLIER = "EVT-UND";
    public static readonly double[] Strikes = [95, 105];

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => new List<MessageAccount> { new() { AccountId = "EVT-ACCOUNT", AccountName = "EVT-ACCOUNT", Balance = 1000 } };

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        => new List<OrderType> { new MarketOrderType(TimeInForce.Day) };

    public readonly List<PlaceOrderRequestParameters> Placed = new();

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        lock (this.Placed)
            this.Placed.Add(parameters);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, "E" + this.Placed.Count);
    }

    public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        => new List<MessageOptionSerie> { new("EVT-SERIE") { Name = "Event", UnderlierId = UNDERLIER, ExpirationDate = DateTime.UtcNow.Date.AddDays(1), SerieType = OptionSerieType.Binary } };

    public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
        => Strikes.SelectMany(k => new[] { Option(k, OptionType.Call), Option(k, OptionType.Put) }).ToList<MessageSymbolInfo>();

    private static MessageSymbol Option(double strike, OptionType type) => new($"{UNDERLIER}-{type}-{strike}")
    {
        Name = $"{UNDERLIER} {strike} {type}", SymbolType = SymbolType.Option_Binary, UnderlierId = UNDERLIER, StrikePrice = strike, OptionType = type,
        QuotingCurrencyAssetID = "USD", TickSize = 0.01, LotSize = 1, LotStep = 1, MinLot = 1, MaxLot = 100, HistoryType = HistoryType.BidAsk
    };

    public void List()
    {
        this.PushMessage(new MessageSymbol(UNDERLIER) { Name = UNDERLIER, SymbolType = SymbolType.Indexes, QuotingCurrencyAssetID = "USD", TickSize = 0.01, LotSize = 1, LotStep = 1, MinLot = 1, MaxLot = 10, HistoryType = HistoryType.Last });
        foreach (var k in Strikes)
            foreach (var type in new[] { OptionType.Call, OptionType.Put })
                this.PushMessage(Option(k, type));
    }

    public void Quote(string id, double bid, double ask, double last)
    {
        this.PushMessage(new Quote(id, bid, 1, ask, 1, DateTime.UtcNow));
        this.PushMessage(new Last(id, last, 1, DateTime.UtcNow));
    }
}

public class EventTradingPanelTests
{
    private static (EventTradingPanel.EventTradingPanel panel, BinaryTestVendor vendor, Connection connection) Open()
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = "event trading", VendorName = BinaryTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        var vendor = (BinaryTestVendor)connection.Vendor;
        vendor.List();
        // opened on the underlier, as the host opens a panel on a symbol: without it the panel takes the core's first
        // symbol (another test's, MinLot 0.01) and keeps that lot as its order quantity, below the strikes' MinLot 1
        var panel = TablePanelHost.Open<EventTradingPanel.EventTradingPanel>("EventTradingPanel",
            new PluginParameters(PluginSettingsPredefinedKeys.SymbolParameter, connection.BusinessObjects.GetSymbol(BinaryTestVendor.UNDERLIER)));
        return (panel, vendor, connection);
    }

    private static T Field<T>(object o, string name) => (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(o)!;

    // The level-1 bar under the toolbar shows the chosen symbol's last, bid/ask and spread as its quotes come.
    [Fact]
    public void The_level1_bar_shows_the_symbols_quotes()
    {
        var (panel, vendor, connection) = Open();
        try
        {
            var items = Field<List<ToolbarRendererLevel1Item>>(Field<Level1BarManager>(panel, "level1BarManager"), "items");
            foreach (var item in items.Where(i => i.Id is "Bid" or "Ask")) // shown when switched on in the bar's settings
                item.Visible = true;
            vendor.Quote(BinaryTestVendor.UNDERLIER, 100.25, 100.5, 100.4);
            panel.OnAsyncTimer();

            string Value(string id) => items.Single(i => i.Id == id).ValueText;
            Assert.Equal("100.40", Value("Last"));
            Assert.Equal("100.25", Value("Bid"));
            Assert.Equal("100.50", Value("Ask"));
            Assert.StartsWith("25 ", Value("Spread"));
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // The level-1 bar's "Current time" item (src/_'s date-time item) shows its time as the core's long time once that
    // format is chosen in its settings (its selector threw on opening: the chosen item was cast to a list).
    [Fact]
    public void The_level1_bars_time_item_shows_the_long_time_chosen_in_its_settings()
    {
        var (panel, vendor, connection) = Open();
        try
        {
            var item = Field<List<ToolbarRendererLevel1Item>>(Field<Level1BarManager>(panel, "level1BarManager"), "items").Single(i => i.Id == "CurrentTime");
            var settings = item.Settings;
            settings.OfType<SettingItemSelectorLocalized>().Single().Value = 1; // the second format: the long time
            item.Settings = settings;
            item.Visible = true;
            vendor.Quote(BinaryTestVendor.UNDERLIER, 100.25, 100.5, 100.4); // a quote has the bar refreshed on its next tick
            panel.OnAsyncTimer();

            var time = (DateTime)typeof(ToolbarRendererLevel1Item).GetField("value", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(item)!;
            Assert.Equal(Core.Instance.TimeUtils.GetFormatedLongTime(time), item.ValueText);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // Each strike of the binary series is a row ("settles above K?"): "Yes" is its call, "No" its put, and the Yes button
    // buys the call through the core (the panel had passed the pair to the row the other way round).
    [Fact]
    public void A_strikes_yes_button_buys_its_call_through_the_core()
    {
        var (panel, vendor, connection) = Open();
        try
        {
            var call = connection.BusinessObjects.GetSymbol($"{BinaryTestVendor.UNDERLIER}-Call-105");
            vendor.Quote(call.Id, 0.4, 0.45, 0.42);
            var table = Field<Table>(panel, "table");
            Assert.Equal(2, table.RowsArray.Count());
            var row = table.RowsArray.Single(r => ((string)r.item.GetCellValue(0).Item1).Contains("105")).item;
            Assert.Equal(0.45, (double)row.GetCellValue(1).Item1);

            typeof(EventTradingPanel.EventTradingPanel).GetMethod("Table_AfterButtonItem", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(panel, [row, 1]);

            Assert.True(SpinWait.SpinUntil(() => { lock (vendor.Placed) return vendor.Placed.Count == 1; }, 60000));
            Assert.Equal(call.Id, vendor.Placed[0].Symbol.Id);
            Assert.Equal(Side.Buy, vendor.Placed[0].Side);
            Assert.Equal(1, vendor.Placed[0].Quantity);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // The Yes button buys for the account chosen in the toolbar, as the close buttons close for it (before: the symbol's
    // default account, the connection's first).
    [Fact]
    public void A_strikes_yes_button_buys_for_the_account_chosen_in_the_toolbar()
    {
        var (panel, vendor, connection) = Open();
        try
        {
            typeof(Vendor).GetMethod("PushMessage", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(vendor, [new MessageAccount { AccountId = "EVT-ACCOUNT-2", AccountName = "EVT-ACCOUNT-2", Balance = 1000 }]);
            var call = connection.BusinessObjects.GetSymbol($"{BinaryTestVendor.UNDERLIER}-Call-105");
            var chosen = connection.BusinessObjects.Accounts.Single(a => a != call.GetDefaultAccount());
            panel.CurrentAccount = chosen;
            var row = Field<Table>(panel, "table").RowsArray.Single(r => ((string)r.item.GetCellValue(0).Item1).Contains("105")).item;

            typeof(EventTradingPanel.EventTradingPanel).GetMethod("Table_AfterButtonItem", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(panel, [row, 1]);

            Assert.True(SpinWait.SpinUntil(() => { lock (vendor.Placed) return vendor.Placed.Count == 1; }, 60000));
            Assert.Equal((call.Id, chosen.Id), (vendor.Placed[0].Symbol.Id, vendor.Placed[0].Account.Id));
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // The chart's event-trading levels buy a strike for the chart's order quantity: 0.3 of a symbol traded in steps of
    // 0.1 is a whole number of steps and is sent for the chart's account (before: 0.3 % 0.1 in doubles left a remainder
    // and the order was refused).
    [Fact]
    public void A_chart_strike_buys_a_quantity_in_whole_lot_steps()
    {
        var application = Headless.InstallApplication();
        var chart = (TradingPlatform.PresentationLayer.Renderers.Chart.Chart)typeof(VolumeAnalysisAndObjectManagerTests).GetMethod("NewChart", BindingFlags.NonPublic | BindingFlags.Static)!.Invoke(null, null)!;
        typeof(Application).GetProperty(nameof(Application.Instance))!.SetValue(null, application);
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = "event trading chart", VendorName = BinaryTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        var vendor = (BinaryTestVendor)connection.Vendor;
        try
        {
            typeof(Vendor).GetMethod("PushMessage", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(vendor, [new MessageSymbol("EVT-STEP")
            { Name = "EVT-STEP", SymbolType = SymbolType.Option_Binary, QuotingCurrencyAssetID = "USD", TickSize = 0.01, LotSize = 1, LotStep = 0.1, MinLot = 0.1, MaxLot = 100, HistoryType = HistoryType.BidAsk }]);
            var symbol = connection.BusinessObjects.GetSymbol("EVT-STEP");
            chart.Model.Account = connection.BusinessObjects.Accounts.Single();
            chart.EventTradingRenderer.OrderQuantity = 0.3;

            chart.EventTradingRenderer.GetType().GetMethod("HandleZoneQuote", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(chart.EventTradingRenderer, [symbol]);

            Assert.True(SpinWait.SpinUntil(() => { lock (vendor.Placed) return vendor.Placed.Count == 1; }, 10000));
            Assert.Equal((0.3, chart.Model.Account.Id), (vendor.Placed[0].Quantity, vendor.Placed[0].Account.Id));
        }
        finally
        {
            connection.Disconnect();
        }
    }
}
