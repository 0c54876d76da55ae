using System.Reflection;
using OptionAnalyticsPanel.AdditionalScreens;
using OptionAnalyticsPanel.InnerRenderers;
using OptionAnalyticsPanel.OptionWatchlist;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Options;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

/// <summary>The option watchlist: opened by the host on the options test vendor's underlier.</summary>
public class OptionWatchlistPanelTests
{
    /// <summary>What a lookup or watchlist row hands over when its symbols are dropped on the panel.</summary>
    private sealed class Dragged(Symbol symbol) : ICurrentSymbol
    {
        public Symbol CurrentSymbol { get; set; } = symbol;
    }

    private static OptionWatchlistPanel Open()
    {
        lock (Headless.Settings)
            Headless.Settings["EnableRTD"] = false;
        var panel = TablePanelHost.Open<OptionWatchlistPanel>("OptionWatchlistPanel",
            new PluginParameters { { PluginSettingsPredefinedKeys.SymbolParameter, OptionsMarket.Underlier }, { PluginSettingsPredefinedKeys.AccountParameter, OptionsMarket.Account } });
        panel.Localize(); // as the host does once the panel is made (its action buttons list their actions then)
        return panel;
    }

    private static TestAndRealPositionTable Table(OptionWatchlistPanel panel)
        => (TestAndRealPositionTable)typeof(OptionAnalyticsPositionsPanel).GetField("positionsTable", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel)!;

    private static List<OptionWatchlistPaperTableItem> Rows(OptionWatchlistPanel panel, int count)
    {
        // the rows hold the group rows too, once the table groups: wait for the item rows themselves
        var table = Table(panel);
        List<OptionWatchlistPaperTableItem> Items() => table.RowsArray.ToList().Where(r => r is not TradingPlatform.PresentationLayer.Renderers.Table.TableGroupRow).Select(r => r.item).OfType<OptionWatchlistPaperTableItem>().ToList();
        for (int i = 0; i < 2400 && Items().Count < count; i++)
            Thread.Sleep(25);
        table.OnTickAsync();
        return Items();
    }

    private static IList<Symbol> Chain => Core.Instance.GetStrikes(Core.Instance.GetOptionSeries(OptionsMarket.Underlier).Single());

    [Fact]
    public void The_watchlist_lists_a_series_strikes_with_quotes_and_the_core_model_greeks()
    {
        using var panel = Open();
        var chain = Chain;
        Assert.Equal(10, chain.Count);
        panel.OnDragDrop(new NativeDragEventArgs(null, chain.Select(s => (object)new Dragged(s)).ToArray(), default));

        var rows = Rows(panel, 10);
        Assert.Equal(chain.OrderBy(s => s.Id), rows.Select(r => r.CurrentSymbol).OrderBy(s => s.Id));
        var put95 = rows.Single(r => r.CurrentSymbol.StrikePrice == 95 && r.CurrentSymbol.OptionType == OptionType.Put);
        Assert.Equal(95d, put95.GetCellValue(OptionWatchlistColumnDefinition.STRIKE_COLUMN_ID).value);
        Assert.Equal(put95.CurrentSymbol.Bid, put95.GetCellValue(OptionWatchlistColumnDefinition.BID_COLUMN_ID).value);
        Assert.Equal(put95.CurrentSymbol.Ask, put95.GetCellValue(OptionWatchlistColumnDefinition.ASK_COLUMN_ID).value);
        Assert.Equal(OptionsTestVendor.UNDERLIER, put95.GetCellValue(OptionWatchlistColumnDefinition.UNDERLIER_COLUMN_ID).value);
        Assert.Equal(100d, put95.GetCellValue(OptionWatchlistColumnDefinition.UNDERLIER_LAST_COLUMN_ID).value);

        // a bought market leg of one lot: its IV from the bid (the price it would close at), its Greeks from the model
        var processor = panel.Processor;
        var model = new BlackScholesPriceModel();
        var put = put95.CurrentSymbol;
        double iv = model.IV(put.ExpirationDate, 95, OptionType.Put, put.Bid, 100, processor.IVCalculationPrice, processor.InterestRatePercent, 0);
        Assert.InRange(iv, 0.05, 1);
        Assert.Equal(iv, (double)put95.GetCellValue(9).value, 6);
        Assert.Equal(model.Delta(put, iv, processor.InterestRatePercent, 0), (double)put95.GetCellValue(OptionWatchlistColumnDefinition.DELTA_COLUMN_ID).value, 6);
        Assert.InRange(put95.Delta, -0.5, -0.05);
        Assert.Equal(model.Gamma(put, iv, processor.InterestRatePercent, 0), (double)put95.GetCellValue(OptionWatchlistColumnDefinition.GAMMA_COLUMN_ID).value, 6);
        // dollar delta: the delta times the underlier's price and the lot
        Assert.Equal(put95.Delta * 100 * 100, (double)put95.GetCellValue(OptionWatchlistColumnDefinition.DOLLAR_DELTA_COLUMN_ID).value, 6);
    }

    [Fact]
    public void A_paper_leg_placed_from_the_watchlist_shows_its_fill_and_PnL()
    {
        using var panel = Open();
        var call = Chain.Single(s => s.StrikePrice == 105 && s.OptionType == OptionType.Call);
        // the test vendor names no quoting currency; the P/L column shows a P/L only in one
        typeof(Symbol).GetProperty(nameof(Symbol.QuotingCurrency))!.SetValue(call, new Asset("USD"));
        panel.OnDragDrop(new NativeDragEventArgs(null, [new Dragged(call)], default));
        var row = Assert.Single(Rows(panel, 1));
        Assert.Equal(OptionsMarket.Account, row.Request.Account);

        // Buy: the leg goes to the broker as a market order whose comment is the leg's id
        var vendor = (OptionsTestVendor)OptionsMarket.Connection.Vendor;
        int placed = vendor.Placed.Count;
        ((OptionWatchlistProcessor)panel.Processor).PlacePaper(row.Request, false);
        var order = vendor.Placed[placed];
        lock (vendor.Placed)
            vendor.Placed.RemoveAt(placed); // the vendor is shared: the positions panel's test counts its own order only
        Assert.Equal((call.Id, Side.Buy, 1d, row.Request.UniqueIdHash), (order.SymbolId, order.Side, order.Quantity, order.Comment));

        // the broker's fill comes back with that comment: open quantity, open price and P/L marked at the bid
        double fill = call.Ask;
        typeof(Vendor).GetMethod("PushMessage", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(vendor, [new MessageTrade
        {
            TradeId = "T-" + Guid.NewGuid().ToString("N"), SymbolId = call.Id, AccountId = OptionsTestVendor.ACCOUNT_ID, OrderId = "O-" + placed,
            Side = Side.Buy, Price = fill, Quantity = 1, DateTime = DateTime.UtcNow, Comment = order.Comment,
        }]);
        Assert.Equal(1d, row.GetCellValue(OptionWatchlistColumnDefinition.OPEN_QUANTITY_COLUMN_ID).value);
        Assert.Equal(fill, (double)row.GetCellValue(OptionWatchlistColumnDefinition.OPEN_PRICE_COLUMN_ID).value!, 6);
        double pnl = (call.Bid - fill) * 100;
        Assert.Equal(pnl, (double)row.GetCellValue(OptionWatchlistColumnDefinition.PNL_COLUMN_ID).value!, 6);
        Assert.Equal(pnl, (double)row.GetCellValue(OptionWatchlistColumnDefinition.PNL_UNREALIZED_COLUMN_ID).value!, 6);
        Assert.Equal(fill * 100, (double)row.GetCellValue(OptionWatchlistColumnDefinition.COST_COLUMN_ID).value!, 6);
        // the day's P/L in percent: the long leg at the bid against the previous close its day bar brings
        double prevClose = call.Bid * 0.8;
        typeof(Vendor).GetMethod("PushMessage", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(vendor, [new DayBar(call.Id, DateTime.UtcNow) { PreviousClose = prevClose }]);
        Assert.Equal((call.Bid - prevClose) / prevClose * 100, (double)row.GetCellValue(OptionWatchlistColumnDefinition.PNL_INTERVAL_PCT_COLUMN_ID).value!, 6);
    }

    [Fact]
    public void The_watchlist_comes_back_with_its_legs_and_notes_from_its_saved_settings()
    {
        IList<SettingItem> saved;
        var put = Chain.Single(s => s.StrikePrice == 90 && s.OptionType == OptionType.Put);
        using (var panel = Open())
        {
            panel.OnDragDrop(new NativeDragEventArgs(null, [new Dragged(put)], default));
            var row = Assert.Single(Rows(panel, 1));
            ((OptionWatchlistProcessor)panel.Processor).GetAdditionalItem(row.Request.UniqueIdHash).Comment = "hedge";
            saved = panel.Settings;
        }

        using var restored = Open();
        restored.Settings = saved;
        restored.Populate();
        var leg = Assert.Single(Rows(restored, 1));
        Assert.Equal(put, leg.CurrentSymbol);
        Assert.Equal("hedge", leg.GetCellValue(OptionWatchlistColumnDefinition.COMMENT_COLUMN_ID).value);
    }

    [Fact]
    public void The_column_menu_lists_delta_between_IV_and_gamma()
    {
        // mended: Delta's menu index was 110 (listed between Account and Symbol) where its neighbours go by 100s
        using var panel = Open();
        var menu = (NativeContextMenu)typeof(TradingPlatform.PresentationLayer.Renderers.Table.Table)
            .GetField("HeaderContextMenu", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(Table(panel))!;
        var columns = menu.Items.OfType<NativeMenuItem>().Select(i => ((TradingPlatform.PresentationLayer.Renderers.Table.TableColumn)i.Tag).Index).ToList();
        int iv = columns.IndexOf(9);
        Assert.Equal([9, OptionWatchlistColumnDefinition.DELTA_COLUMN_ID, OptionWatchlistColumnDefinition.DOLLAR_DELTA_COLUMN_ID, OptionWatchlistColumnDefinition.GAMMA_COLUMN_ID],
            columns.Skip(iv).Take(4));
    }

    [Fact]
    public void Clear_all_stops_symbols_still_waiting_to_load()
    {
        // mended: the load took the panel's cancellation token and never read it, so symbols queued before "Clear all"
        // were added after it
        using var panel = Open();
        var loader = (TradingPlatform.BusinessLayer.Utils.ActionBufferedProcessor)typeof(OptionWatchlistPanel)
            .GetField("taskLoadProcessor", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel)!;
        using var gate = new ManualResetEventSlim();
        loader.Push(() => gate.Wait(5000)); // an earlier batch still loading
        panel.OnDragDrop(new NativeDragEventArgs(null, Chain.Take(2).Select(s => (object)new Dragged(s)).ToArray(), default));

        typeof(OptionWatchlistPanel).GetMethod("ClearAllMenuItemClick", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(panel, [null]);
        gate.Set();
        loader.Push(gate.Reset);
        for (int i = 0; i < 2400 && gate.IsSet; i++)
            Thread.Sleep(25);
        Assert.Empty(panel.Processor.PaperManager.Requests);
        Assert.Empty(Rows(panel, 0));
    }

    [Fact]
    public void A_strategy_group_of_legs_is_kept_as_a_synthetic_until_it_is_removed()
    {
        using var panel = Open();
        var legs = Chain.Where(s => s.StrikePrice == 100).ToArray(); // a straddle: the 100 call and put
        panel.OnDragDrop(new NativeDragEventArgs(null, legs.Select(s => (object)new Dragged(s)).ToArray(), default));
        var rows = Rows(panel, 2);
        var processor = (OptionWatchlistProcessor)panel.Processor;

        processor.CreateCustomStrategyGroup("Straddle", rows.Select(r => r.Request).ToList());
        var group = Assert.Single(processor.StrategyGroupsByIDs.Values);
        var synthetic = Assert.Single(Core.Instance.Synthetics, s => s.Name == processor.GenerateSyntheticName(group));
        Assert.Equal(legs.OrderBy(s => s.Id), synthetic.Items.Select(i => i.Symbol).OrderBy(s => s.Id));
        Assert.Equal(group.Requests.Select(r => r.UniqueIdHash).OrderBy(h => h), synthetic.Items.Select(i => i.TradeComment).OrderBy(h => h));

        processor.RemoveStrategy(group.GroupId);
        Assert.DoesNotContain(Core.Instance.Synthetics, s => s.Name == synthetic.Name);
    }

    [Fact]
    public void Resetting_a_strategy_id_replaces_the_groups_synthetic_instead_of_leaving_the_old_one()
    {
        using var panel = Open();
        panel.OnDragDrop(new NativeDragEventArgs(null, Chain.Where(s => s.StrikePrice == 95).Select(s => (object)new Dragged(s)).ToArray(), default));
        var processor = (OptionWatchlistProcessor)panel.Processor;
        processor.CreateCustomStrategyGroup("Straddle", Rows(panel, 2).Select(r => r.Request).ToList());
        var group = Assert.Single(processor.StrategyGroupsByIDs.Values);
        string old = processor.GenerateSyntheticName(group);

        processor.ResetStrategyId(group.GroupId);

        Assert.DoesNotContain(Core.Instance.Synthetics, s => s.Name == old);
        Assert.Single(Core.Instance.Synthetics, s => s.Name == processor.GenerateSyntheticName(group));
        processor.RemoveStrategy(group.GroupId);
    }

    [Fact]
    public void The_interest_rate_setting_is_a_percent_and_the_greeks_take_it_as_a_rate()
    {
        // mended: the "Interest rate, %" setting went to the processor as it was (5% as a rate of 5), where the price
        // model and the option analytics panel take a fraction
        using var panel = Open();
        var settings = panel.Settings;
        ((SettingItemDouble)settings.GetItemByPath("General", "InterestRate")).Value = 5d;
        panel.Settings = settings;
        Assert.Equal(0.05, panel.Processor.InterestRatePercent, 9);
        Assert.Equal(5d, (double)panel.Settings.GetItemByPath("General", "InterestRate").Value, 9);

        var call = Chain.Single(s => s.StrikePrice == 100 && s.OptionType == OptionType.Call);
        panel.OnDragDrop(new NativeDragEventArgs(null, [new Dragged(call)], default));
        var row = Assert.Single(Rows(panel, 1));
        var model = new BlackScholesPriceModel();
        double iv = model.IV(call.ExpirationDate, 100, OptionType.Call, call.Bid, 100, panel.Processor.IVCalculationPrice, 0.05, 0);
        Assert.Equal(model.Rho(call, iv, 0.05, 0), row.Rho, 6);
    }

    [Fact]
    public void The_paper_groups_sell_button_sells_every_leg_of_the_group()
    {
        using var panel = Open();
        var legs = Chain.Where(s => s.StrikePrice == 110).ToArray();
        panel.OnDragDrop(new NativeDragEventArgs(null, legs.Select(s => (object)new Dragged(s)).ToArray(), default));
        var rows = Rows(panel, 2);
        var table = Table(panel);
        table.Regroup();
        var groups = (Dictionary<string, TradingPlatform.PresentationLayer.Renderers.Table.TableGroupRow>)typeof(TradingPlatform.PresentationLayer.Renderers.Table.Table)
            .GetField("groupRows", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(table)!;
        var paperGroup = groups.Values.Single(g => g.GroupValue == PaperPositionTableItem.PAPER_POSITION_SORTED_NAME);

        var vendor = (OptionsTestVendor)OptionsMarket.Connection.Vendor;
        int placed = vendor.Placed.Count;
        typeof(OptionWatchlistPanel).GetMethod("ProcessGroupRowButtonItemHandler", BindingFlags.NonPublic | BindingFlags.Instance)!
            .Invoke(panel, [paperGroup, OptionWatchlistColumnDefinition.PLACE2_COLUMN_ID]);
        for (int i = 0; i < 2400 && vendor.Placed.Count < placed + 2; i++)
            Thread.Sleep(25);
        List<PlaceOrderRequestParameters> orders;
        lock (vendor.Placed)
        {
            orders = vendor.Placed.Skip(placed).ToList();
            vendor.Placed.RemoveRange(placed, orders.Count); // the vendor is shared with the positions panel's test
        }
        Assert.Equal(legs.Select(s => s.Id).OrderBy(id => id), orders.Select(o => o.SymbolId).OrderBy(id => id));
        Assert.All(orders, o => Assert.Equal((Side.Sell, 1d), (o.Side, o.Quantity)));
        Assert.Equal(rows.Select(r => r.Request.UniqueIdHash).OrderBy(h => h), orders.Select(o => o.Comment).OrderBy(h => h));
    }
}
