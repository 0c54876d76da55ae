using System.Reflection;
using OptionAnalyticsPanel;
using OptionAnalyticsPanel.AdditionalScreens;
using OptionAnalyticsPanel.AdditionalScreens.Strategies;
using OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;
using OptionAnalyticsPanel.Business;
using OptionAnalyticsPanel.InnerRenderers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Options;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

/// <summary>An options broker: one underlier at 100 with one expiration 30 days out, calls and puts at 90..110.</summary>
public class OptionsTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels options vendor";
    public const string ACCOUNT_ID = "OPT-ACCOUNT";
    public const string UNDERLIER = "OPT-UND";
    public const string SERIE = "OPT-SERIE";
    public static readonly double[] Strikes = [90, 95, 100, 105, 110];
    public static readonly DateTime Expiration = DateTime.UtcNow.Date.AddDays(30);

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => new List<MessageAccount> { new() { AccountId = ACCOUNT_ID, AccountName = ACCOUNT_ID, Balance = 100000 } };

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        => new List<OrderType> { new MarketOrderType(TimeInForce.Day), new LimitOrderType(TimeInForce.GTC) };

    public readonly List<PlaceOrderRequestParameters> Placed = new();

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        lock (this.Placed)
            this.Placed.Add(parameters);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, "O" + this.Placed.Count);
    }

    public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        => new List<MessageOptionSerie> { new(SERIE) { Name = "Monthly", UnderlierId = UNDERLIER, ExpirationDate = Expiration } };

    public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
        => Strikes.SelectMany(k => new[] { Option(k, OptionType.Call), Option(k, OptionType.Put) }).ToList<MessageSymbolInfo>();

    private static MessageSymbol Option(double strike, OptionType type) => new($"{UNDERLIER}-{type}-{strike}")
    {
        Name = $"{UNDERLIER} {strike} {type}", SymbolType = SymbolType.Options, UnderlierId = UNDERLIER, StrikePrice = strike, OptionType = type,
        ExpirationDate = Expiration, TickSize = 0.01, LotSize = 100, LotStep = 1, MinLot = 1, MaxLot = 100, HistoryType = HistoryType.BidAsk
    };

    /// <summary>The underlier and its options, quoted at rough Black-Scholes values (30% volatility).</summary>
    public void List()
    {
        this.PushMessage(new MessageSymbol(UNDERLIER) { Name = UNDERLIER, SymbolType = SymbolType.Equities, TickSize = 0.01, LotSize = 1, LotStep = 1, MinLot = 1, MaxLot = 1000, HistoryType = HistoryType.BidAsk });
        this.PushMessage(new Quote(UNDERLIER, 99.95, 10, 100.05, 10, DateTime.UtcNow));
        this.PushMessage(new Last(UNDERLIER, 100, 1, DateTime.UtcNow));
        foreach (var k in Strikes)
        {
            double call = Math.Max(100 - k, 0) + 3.4 - Math.Abs(100 - k) * 0.25, put = call - (100 - k);
            foreach (var (type, price) in new[] { (OptionType.Call, call), (OptionType.Put, put) })
            {
                var option = Option(k, type);
                this.PushMessage(option);
                this.PushMessage(new Quote(option.Id, price - 0.05, 5, price + 0.05, 5, DateTime.UtcNow));
            }
        }
    }
}

public static class OptionsMarket
{
    private static readonly Lazy<Connection> connection = new(() =>
    {
        Core.Instance.Initialize();
        var info = new ConnectionInfo { Name = "Options tests", VendorName = OptionsTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var result = Core.Instance.Connections.CreateConnection(info);
        result.Connect();
        Assert.True(result.Connected);
        ((OptionsTestVendor)result.Vendor).List();
        return result;
    });

    public static Connection Connection => connection.Value;

    public static Symbol Underlier => Connection.BusinessObjects.GetSymbol(OptionsTestVendor.UNDERLIER);

    public static Account Account => Connection.BusinessObjects.Accounts.Single(a => a.Id == OptionsTestVendor.ACCOUNT_ID);

    public static OptionAnalyticsProcessor Processor() => new(new PaperRequestManager())
    {
        ActiveSymbol = Underlier, ActiveAccount = Account, PricingModel = PriceModel.CreateModel(PriceModels.BlackScholes),
        IVCalculationPrice = OptionPriceType.MiddlePrice, InterestRatePercent = 0.05,
    };
}

public class OptionAnalyticsPanelTests
{
    private static INativeWindow Window()
    {
        // the grid's fonts and the host, as a panel opened in a table window has them
        TablePanelHost.Open<OptionAnalyticsPositionsPanel>("OptionAnalyticsPositionsPanel").Dispose();
        lock (Headless.Settings)
            Headless.Settings["EnableRTD"] = false;
        return DispatchProxy.Create<INativeWindow, TablePanelHost>();
    }

    [Fact]
    public void Option_desk_lists_a_series_strikes_with_the_core_black_scholes_greeks()
    {
        var underlier = OptionsMarket.Underlier;
        var serie = Core.Instance.GetOptionSeries(underlier).Single();
        var strikes = Core.Instance.GetStrikes(serie);
        Assert.Equal(10, strikes.Count);

        var processor = OptionsMarket.Processor();
        var desk = new VerticalDeskRenederer(Window(), processor);
        desk.Initialize();
        desk.PricingModel = processor.PricingModel;
        desk.IVCalculationPrice = OptionPriceType.MiddlePrice;
        desk.InterestRatePercent = 0.05;
        desk.AddStrikesForSeries(strikes, serie, underlier);
        desk.OnAsyncTimer();

        var table = (OptionDeskVerticalTable)typeof(VerticalDeskRenederer).GetField("verticalDesk", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(desk)!;
        var rows = table.RowsArray.Select(r => r.item).OfType<OptionDeskVerticalTableItem>().OrderBy(i => i.StrikePrice).ToList();
        Assert.Equal(OptionsTestVendor.Strikes, rows.Select(r => r.StrikePrice));
        var atm = rows.Single(r => r.StrikePrice == 100);
        var model = new BlackScholesPriceModel();
        double iv = model.IV(atm.CallSymbol, OptionPriceType.MiddlePrice, 0.05, 0);
        Assert.InRange(iv, 0.05, 1);
        Assert.Equal(iv, atm.CallIV, 6);
        Assert.Equal(model.Delta(atm.CallSymbol, iv, 0.05, 0), atm.CallDelta, 6);
        Assert.InRange(atm.CallDelta, 0.4, 0.7);
        Assert.InRange(atm.PutDelta, -0.6, -0.3);
        Assert.Equal(atm.CallDelta, (double)atm.GetCellValue(10).Item1, 6);
    }

    [Fact]
    public void Option_desk_greeks_follow_a_new_interest_rate_on_the_next_tick()
    {
        var serie = Core.Instance.GetOptionSeries(OptionsMarket.Underlier).Single();
        var processor = OptionsMarket.Processor();
        var desk = new VerticalDeskRenederer(Window(), processor);
        desk.Initialize();
        (desk.PricingModel, desk.IVCalculationPrice, desk.InterestRatePercent) = (processor.PricingModel, OptionPriceType.MiddlePrice, 0.05);
        desk.AddStrikesForSeries(Core.Instance.GetStrikes(serie), serie, OptionsMarket.Underlier);
        desk.OnAsyncTimer();

        desk.InterestRatePercent = 0.10;
        desk.OnAsyncTimer();

        var table = (OptionDeskVerticalTable)typeof(VerticalDeskRenederer).GetField("verticalDesk", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(desk)!;
        var atm = table.RowsArray.Select(r => r.item).OfType<OptionDeskVerticalTableItem>().Single(r => r.StrikePrice == 100);
        Assert.Equal(new BlackScholesPriceModel().IV(atm.CallSymbol, OptionPriceType.MiddlePrice, 0.10, 0), atm.CallIV, 6);
    }

    [Fact]
    public void Test_positions_panel_shows_a_paper_leg_with_its_position_weighted_greeks_and_places_it_through_the_core()
    {
        var processor = OptionsMarket.Processor();
        using var panel = TablePanelHost.Open<OptionAnalyticsPositionsPanel>("OptionAnalyticsPositionsPanel");
        panel.CurrentSymbol = OptionsMarket.Underlier;
        panel.CurrentAccount = OptionsMarket.Account;
        panel.Processor = processor;

        var call = Core.Instance.GetStrikes(Core.Instance.GetOptionSeries(OptionsMarket.Underlier).Single()).Single(s => s.StrikePrice == 105 && s.OptionType == OptionType.Call);
        var limit = OptionsMarket.Connection.OrderTypes.First(t => t.Behavior == OrderTypeBehavior.Limit);
        processor.ProcessPaper(new PaperModifyRequest { Symbol = call, Account = OptionsMarket.Account, Side = Side.Buy, Quantity = 3, Price = call.Ask, OrderTypeId = limit.Id });

        var table = (TestAndRealPositionTable)typeof(OptionAnalyticsPositionsPanel).GetField("positionsTable", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel)!;
        table.OnTickAsync();
        var row = Assert.Single(table.RowsArray.Select(r => r.item).OfType<PaperPositionTableItem>());
        Assert.Equal(call, row.Request.Symbol);
        var model = new BlackScholesPriceModel();
        double iv = model.IV(call.ExpirationDate, call.StrikePrice, OptionType.Call, call.Ask, 100, OptionPriceType.MiddlePrice, 0.05);
        Assert.Equal(iv, row.IV, 6);
        Assert.Equal(3 * model.Delta(call, iv, 0.05, 0), row.Delta, 6);

        // "Place paper": the leg goes to the broker as an order and leaves the table
        processor.PlaceAllPapers();
        var order = Assert.Single(((OptionsTestVendor)OptionsMarket.Connection.Vendor).Placed);
        Assert.Equal((call.Id, Side.Buy, 3d, limit.Id, call.Ask), (order.SymbolId, order.Side, order.Quantity, order.OrderTypeId, order.Price));
        Assert.Empty(processor.PaperManager.Requests);
        Assert.Empty(table.RowsArray.Select(r => r.item).OfType<PaperPositionTableItem>());
    }

    [Fact]
    public void A_real_position_row_dropped_when_its_position_closes_is_let_go()
    {
        using var panel = TablePanelHost.Open<OptionAnalyticsPositionsPanel>("OptionAnalyticsPositionsPanel");
        panel.Processor = OptionsMarket.Processor();
        var table = (TestAndRealPositionTable)typeof(OptionAnalyticsPositionsPanel).GetField("positionsTable", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel)!;
        void Push(Message message) => typeof(Vendor).GetMethod("PushMessage", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(OptionsMarket.Connection.Vendor, [message]);
        string id = "P" + Guid.NewGuid().ToString("N")[..6];

        var row = OpenRow();
        Push(new MessageClosePosition { PositionId = id });
        Assert.DoesNotContain(table.RowsArray, r => r.item is RealPositionTableItem item && item.PositionId == id);

        GC.Collect();
        GC.WaitForPendingFinalizers();
        GC.Collect();
        Assert.False(row.IsAlive); // the option symbol and the core no longer hold the dropped row

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        WeakReference OpenRow()
        {
            Push(new MessageOpenPosition($"{OptionsTestVendor.UNDERLIER}-{OptionType.Call}-100") { PositionId = id, AccountId = OptionsTestVendor.ACCOUNT_ID, Side = Side.Buy, Quantity = 1, OpenPrice = 3.4, OpenTime = DateTime.UtcNow });
            return new WeakReference(Assert.Single(table.RowsArray, r => r.item is RealPositionTableItem item && item.PositionId == id).item);
        }
    }

    [Fact]
    public void Paper_legs_survive_the_panel_settings_round_trip()
    {
        var processor = OptionsMarket.Processor();
        var put = Core.Instance.GetStrikes(Core.Instance.GetOptionSeries(OptionsMarket.Underlier).Single()).Single(s => s.StrikePrice == 95 && s.OptionType == OptionType.Put);
        processor.ProcessPaper(new PaperModifyRequest { Symbol = put, Side = Side.Sell, Quantity = -2, Price = 1.5, OrderTypeId = "Limit", TradingQuantity = 2 });

        var restored = new PaperRequestManager { Settings = processor.PaperManager.Settings };
        var leg = Assert.Single(restored.Requests);
        Assert.Equal(put, leg.Symbol);
        Assert.Equal((-2d, Side.Sell, 1.5, "Limit", 2d), (leg.Quantity, leg.Side, leg.Price, leg.OrderTypeId, leg.TradingQuantity));
    }

    [Fact]
    public void A_strategy_takes_its_legs_from_the_strikes_around_the_money()
    {
        var processor = OptionsMarket.Processor();
        var serie = Core.Instance.GetOptionSeries(OptionsMarket.Underlier).Single();
        processor.SelectedOptions = new Dictionary<OptionSerie, IList<Symbol>> { [serie] = Core.Instance.GetStrikes(serie) };

        processor.AddOptionStrategy("Short call spread", new ShortCallSpreadStrategy(), [serie.ExpirationDate]);

        var legs = processor.PaperManager.Requests.OrderBy(r => r.Symbol.StrikePrice).ToList();
        Assert.Equal(2, legs.Count);
        Assert.All(legs, l => Assert.Equal(OptionType.Call, l.Symbol.OptionType));
        Assert.Equal((100d, Side.Sell, -1d), (legs[0].Symbol.StrikePrice, legs[0].Side, legs[0].Quantity));
        Assert.Equal((105d, Side.Buy, 1d), (legs[1].Symbol.StrikePrice, legs[1].Side, legs[1].Quantity));
    }

    [Fact]
    public void A_box_spread_puts_its_put_pair_on_the_strikes_of_its_call_pair()
    {
        var processor = OptionsMarket.Processor();
        var serie = Core.Instance.GetOptionSeries(OptionsMarket.Underlier).Single();
        processor.SelectedOptions = new Dictionary<OptionSerie, IList<Symbol>> { [serie] = Core.Instance.GetStrikes(serie) };

        processor.AddOptionStrategy("Short box spread", new ShortBoxSpreadStrategy(), [serie.ExpirationDate]);

        var legs = processor.PaperManager.Requests.Select(r => (r.Symbol.OptionType, r.Symbol.StrikePrice, r.Side)).ToHashSet();
        Assert.Equal(4, legs.Count);
        Assert.Contains((OptionType.Call, 100d, Side.Sell), legs);
        Assert.Contains((OptionType.Call, 105d, Side.Buy), legs);
        Assert.Contains((OptionType.Put, 105d, Side.Sell), legs);
        Assert.Contains((OptionType.Put, 100d, Side.Buy), legs);
    }

    [Fact]
    public void Strategies_screen_lists_the_defined_strategies_and_hands_the_selected_one_to_the_panel()
    {
        var picked = new TaskCompletionSource<(string Name, OptionAnalyticsStrategyBase Strategy)>();
        Action<string, OptionAnalyticsStrategyBase, IEnumerable<DateTime>> callback = (name, strategy, _) => picked.TrySetResult((name, strategy));
        var screen = PanelTests.Open<OptionAnalyticsStrategyScreen>(nameof(OptionAnalyticsStrategyScreen), new PluginParameters()
            .Add("CALLBACK", callback).Add("PARAMETER", new[] { OptionsTestVendor.Expiration }).Add("SYMBOL", OptionsMarket.Underlier));

        var listed = (Dictionary<ISettingsGroup, OptionAnalyticsStrategyBase>)typeof(OptionAnalyticsStrategyScreen)
            .GetField("strategiesByGroupCache", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(screen)!;
        var defined = new OptionAnalyticsStrategyManager().DefinedStrategies.SelectMany(g => g.Value).Select(d => d.Name);
        Assert.Equal(defined.OrderBy(n => n), listed.Values.Select(v => v.Name).OrderBy(n => n));
        Assert.Contains("Short call spread", listed.Keys.Select(k => k.Text));

        Headless.Raise(screen.Window.Browser, "add_strategytext");
        Assert.True(picked.Task.Wait(60000));
        Assert.Equal(listed.First().Value.Name, picked.Task.Result.Strategy.Name);
        Assert.Equal(picked.Task.Result.Strategy.Name, picked.Task.Result.Name); // the name field starts as the strategy's name
    }
}
