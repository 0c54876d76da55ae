using ScreenerDataModelsLibrary;
using ScreenerDataModelsLibrary.Enums;
using ScreenerDataModelsLibrary.Models.ScreenerOperands;
using ScreenerPanel;
using ScreenerPanel.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using ScreenerWatchlist = WatchlistPanel.ScreenerWatchlist.ScreenerWatchlistPanel;

namespace Panels.Tests;

/// <summary>A vendor with a screener service, as a data vendor answers the screener's custom requests: its operand
/// (the last price) and scans of its symbols, each condition list a set of conditions all true (any list matches).</summary>
public class ScreenerTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels screener vendor";
    public const string LAST_PRICE = "SymbolLastPriceOperand";
    public const string IN_LIST = "SymbolIdCollectionOperand";
    private readonly Dictionary<string, double> lastPrices = new();

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    /// <summary>As a data vendor's screener: 'contains' conditions not allowed.</summary>
    public override IList<MessageRule> GetRules(CancellationToken token)
        => new List<MessageRule> { new() { Name = "Allow 'contains' screener conditions", Value = false } };

    public void AddSymbol(string id, double last)
    {
        this.PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.01, HistoryType = HistoryType.Last });
        lock (this.lastPrices)
            this.lastPrices[id] = last;
    }

    public override void SendCustomRequest(RequestParameters parameters)
    {
        if (parameters is GetScreenerOperandsRequest)
            this.PushMessage(new ScreenerOperandsMessage { Operands = new[] { new QScreenerOperand { Name = LAST_PRICE, Title = "Last price", Group = "Price",
                OperandType = QScreenerOperandType.Parameter, ValueType = QScreenerOperandValueType.Number, Side = QScreenerOperandSide.LeftOperand },
                new QScreenerOperand { Name = IN_LIST, Title = "In list", Group = "Descriptive",
                OperandType = QScreenerOperandType.Condition, ValueType = QScreenerOperandValueType.Boolean, Side = QScreenerOperandSide.LeftOperand } } });
        else if (parameters is GetScreenerFilterRequest filter)
        {
            KeyValuePair<string, double>[] matched;
            lock (this.lastPrices)
                matched = this.lastPrices.Where(p => filter.Expressions.Any(list => list.Expressions.All(e => Holds(e, p.Key, p.Value)))).Take(filter.ResultsLimit).ToArray();
            this.PushMessage(new ScreenerFiltrationMessageWithOperandValues
            {
                RequestID = filter.RequestId, ResponceType = ScreenerFiltrationMessageResponceType.Success, Progress = filter.Progress,
                SymbolIDs = matched.Select(p => p.Key).ToArray(), OperandNames = new[] { LAST_PRICE },
                OperandValuesBySymbolId = matched.ToDictionary(p => p.Key, p => (IDictionary<string, object>)new Dictionary<string, object> { [LAST_PRICE] = p.Value })
            });
        }
    }

    private static bool Holds(QScreenerExpression e, string id, double last)
    {
        if (e.LeftOperand.Name == IN_LIST)
            return e.LeftOperand.Parameters.TryGetValue("instrumentIds", out var ids) && ((IEnumerable<string>)ids).Contains(id);
        if (e.LeftOperand.Name != LAST_PRICE || e.RightOperand == null)
            return false;
        double value = double.Parse((string)e.RightOperand.Parameters["Value"], System.Globalization.CultureInfo.InvariantCulture);
        return e.Operator switch
        {
            QScreenerExpressionCondition.Higher or QScreenerExpressionCondition.Greater => last > value,
            QScreenerExpressionCondition.GreaterOrEqual => last >= value,
            QScreenerExpressionCondition.Less => last < value,
            QScreenerExpressionCondition.LessOrEqual => last <= value,
            _ => false
        };
    }

    public static Connection Connection()
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.Connected.FirstOrDefault(c => c.VendorName == VENDOR_NAME);
        if (connection == null)
        {
            connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
            { Name = "screener", VendorName = VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
            connection.Connect();
        }
        return connection;
    }
}

public class ScreenerPanelTests
{
    /// <summary>The panel as the host's workspace opens it (initialized, its settings, populated), its screener watchlist
    /// given by the host, on the screener vendor's connection (chosen in its settings, as a saved panel has it) once its
    /// operands are loaded.</summary>
    private static (ScreenerPanel.ScreenerPanel Panel, ScreenerWatchlist Watchlist) Open(Connection connection, IList<SettingItem> settings = null)
    {
        var watchlist = TablePanelHost.Open<ScreenerWatchlist>("ScreenerWatchlistPanel");
        var panel = Assert.IsType<ScreenerPanel.ScreenerPanel>(PanelTests.FindPanels()["ScreenerPanel"].CreatePlugin());
        panel.Window = System.Reflection.DispatchProxy.Create<INativeWindow, TablePanelHost>();
        var open = CustomSessionsManagerTests.Opened(() =>
        {
            panel.Initialize();
            panel.PluginState = PluginState.Initialized;
        });
        panel.Settings = settings ?? new List<SettingItem> { new SettingItemString("SelectedConnectionID", connection.Id) };
        panel.PluginState = PluginState.SettingsApplied;
        panel.Populate();
        // (not moved on to BeforeShow: a shown panel's tables draw on their own threads, and two tables drawing at
        // once hang Linux's GDI+, see Headless)
        panel.Localize();
        Assert.Equal("ScreenerWatchlistPanel", open.Name);
        open.CommandCallback(watchlist);
        Assert.Equal(connection.Id, panel.SelectedConnectionId);
        // the editor's operands, set once the panel's load (on the pool here, not the window's thread) has them
        var context = CustomSessionsManagerTests.Get<TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models.ExpressionContainerViewControllerContext>(panel, "expressionControllerContext");
        Assert.True(SpinWait.SpinUntil(() => context.AvailableOperands.Any(o => o.Name == ScreenerTestVendor.LAST_PRICE), 60000));
        return (panel, watchlist);
    }

    /// <summary>"Last price > limit" as the condition editor adds it (the factory's new condition), with its limit.</summary>
    private static ExpressionContainer Filter(ScreenerPanel.ScreenerPanel panel, double limit)
    {
        var manager = CustomSessionsManagerTests.Get<ExpressionManager>(panel, "expressionManager");
        var factory = new ExpressionModelFactory(manager);
        var condition = factory.CreateBinaryExpression();
        var right = manager.AvaliableExpressionOperands.First(o => o.Name == "Custom number").Clone() as IExpressionOperand;
        right.Settings = new List<SettingItem> { new SettingItemDouble("Value", limit) };
        condition.RightOperand = right;
        manager.ExpressionContainer.ExpressionLists[0].Expressions.Add(condition);
        return manager.ExpressionContainer;
    }

    [Fact]
    public void A_scan_on_the_vendors_symbols_lists_only_the_matching_ones()
    {
        var connection = ScreenerTestVendor.Connection();
        var vendor = (ScreenerTestVendor)connection.Vendor;
        vendor.AddSymbol("SCR_LOW", 50);
        vendor.AddSymbol("SCR_HIGH", 150);
        vendor.AddSymbol("SCR_TOP", 250);
        var (panel, watchlist) = Open(connection);
        var container = Filter(panel, 100);

        // the panel's Run is refused by the licence (no package of the licence allows the screener): no scan starts
        Headless.Raise(panel.Window.Browser, "runScantext");
        Assert.Equal(ScreenerPanel.Enums.ScreenerRunScanStatus.Ready, panel.RunScanStatus);

        // behind the licence: the scan the Run button makes, its answer given to the watchlist as the panel gives it
        var response = ScreenerManager.Instance.RunScanAsync(container, connection.Id, 10, CancellationToken.None, new Progress<string>()).Result;
        watchlist.Populate(new PluginParameters().Add("PARAMETER", response.Symbols.ToArray()).Add("ClearTable", false)
            .Add("OperandNames", response.OperandValues.OperandNames.ToArray()).Add("OperandValuesBySymbolId", response.OperandValues.OperandValuesBySymbol));

        Assert.Equal(new[] { "SCR_HIGH", "SCR_TOP" }, response.Symbols.Select(s => s.Id).OrderBy(s => s));
        Assert.True(SpinWait.SpinUntil(() => watchlist.Table.RowsArray.Count(r => r.item?.CurrentSymbol != null) == 2, 60000));
        Assert.Equal(new[] { "SCR_HIGH", "SCR_TOP" }, watchlist.Table.RowsArray.Select(r => r.item?.CurrentSymbol?.Id).Where(i => i != null).OrderBy(i => i));
        // and the service's values of the operand in a column of their own
        var column = watchlist.Table.columns.OfType<TradingPlatform.PresentationLayer.Renderers.Table.TableColumnCustom>().Single(c => c.HeaderText == ScreenerTestVendor.LAST_PRICE);
        Assert.Equal("250", column.GetCellValue(watchlist.Table.RowsArray.First(r => r.item?.CurrentSymbol?.Id == "SCR_TOP")).Item2);
    }

    /// <summary>The panel's saved conditions come back on a new panel once its connection's operands load. Mended on
    /// the way: reselecting the connection while an operands load was queued ended the panel's handler with
    /// TaskCanceledException.</summary>
    [Fact]
    public void Its_conditions_round_trip_through_its_settings()
    {
        var connection = ScreenerTestVendor.Connection();
        var (panel, _) = Open(connection);
        Filter(panel, 120.5);
        var saved = panel.Settings;

        var (restored, _) = Open(connection, saved);

        var manager = CustomSessionsManagerTests.Get<ExpressionManager>(restored, "expressionManager");
        Assert.True(SpinWait.SpinUntil(() => manager.ExpressionContainer.ExpressionLists.Any(l => l.Expressions.Any()), 60000));
        var condition = Assert.IsAssignableFrom<IBinaryExpression>(Assert.Single(Assert.Single(manager.ExpressionContainer.ExpressionLists).Expressions));
        Assert.Equal(ScreenerTestVendor.LAST_PRICE, condition.LeftOperand.Name);
        Assert.Equal(ExpressionOperandCondition.Higher, condition.Condition);
        Assert.Equal(120.5, condition.RightOperand.Settings.GetItemByName("Value").Value);

        // its saved condition sets too, kept in the panel's general settings
        var cache = ScreenerManager.Instance.ContainersCache;
        string name = "Above " + Guid.NewGuid().ToString("N")[..6];
        Assert.True(cache.AddContainer(name, new ExpressionModelFactory(manager).GetCopy(manager.ExpressionContainer)));
        var general = ScreenerPanel.ScreenerPanel.GeneralSettings;
        cache.RemoveContainer(name);
        ScreenerPanel.ScreenerPanel.GeneralSettings = general;
        var set = cache.Cache.Single(c => c.Name == name);
        Assert.Equal(120.5, ((IBinaryExpression)set.ExpressionLists[0].Expressions[0]).RightOperand.Settings.GetItemByName("Value").Value);
    }

    /// <summary>Mended: the editor's conditions were never set (none to offer; on a connection that forbids 'contains'
    /// asking for them threw), and a new condition's '>' was GreaterThan, which the converter does not send (the scan
    /// failed).</summary>
    [Fact]
    public void The_editor_offers_the_conditions_the_service_takes()
    {
        var (panel, _) = Open(ScreenerTestVendor.Connection());
        var factory = new ExpressionModelFactory(CustomSessionsManagerTests.Get<ExpressionManager>(panel, "expressionManager"));

        var conditions = factory.GetAvailableOperandConditions().ToList();

        Assert.Contains(factory.CreateBinaryExpression().Condition, conditions);
        Assert.DoesNotContain(ExpressionOperandCondition.Contains, conditions);
    }

    /// <summary>Mended: a copy of the symbols-list operand (the one a condition holds) had no name and no parameter
    /// name, so a scan with it failed.</summary>
    [Fact]
    public void A_symbols_list_condition_lists_the_lists_symbols()
    {
        var connection = ScreenerTestVendor.Connection();
        ((ScreenerTestVendor)connection.Vendor).AddSymbol("SCR_L1", 10);
        ((ScreenerTestVendor)connection.Vendor).AddSymbol("SCR_L2", 20);
        var list = new SymbolList("Screener " + Guid.NewGuid().ToString("N")[..6], new[] { connection.BusinessObjects.GetSymbol("SCR_L2") });
        Core.Instance.AddSymbolList(list);
        var (panel, _) = Open(connection);
        var manager = CustomSessionsManagerTests.Get<ExpressionManager>(panel, "expressionManager");

        // the operand as the editor adds it (a copy) and sets it to the list
        var operand = (IExpressionOperand)manager.AvaliableExpressionOperands.First(o => o.Name == ScreenerTestVendor.IN_LIST).Clone();
        var settings = operand.Settings;
        settings.GetItemByName("Value").Value = list.Name;
        operand.Settings = settings;
        manager.ExpressionContainer.ExpressionLists[0].Expressions.Add(new BinaryExpression { LeftOperand = operand });
        var response = ScreenerManager.Instance.RunScanAsync(manager.ExpressionContainer, connection.Id, 10, CancellationToken.None, new Progress<string>()).Result;

        Core.Instance.RemoveSymbolList(list.Name);

        Assert.Equal(new[] { "SCR_L2" }, response.Symbols.Select(s => s.Id));
    }

    /// <summary>Mended: renaming a saved condition set to another set's name removed it before the add failed.</summary>
    [Fact]
    public void Renaming_a_condition_set_to_a_taken_name_keeps_both_sets()
    {
        var cache = new ScreenerContainersCache();
        cache.AddContainer("A", new ExpressionContainer());
        cache.AddContainer("B", new ExpressionContainer());

        Assert.False(cache.RenameContainer("A", "B"));
        Assert.Equal(new[] { "A", "B" }, cache.Cache.Select(c => c.Name).Order());
    }

    [Fact]
    public void An_operand_value_beyond_the_decimal_range_gets_its_column()
    {
        var watchlist = TablePanelHost.Open<ScreenerWatchlist>("ScreenerWatchlistPanel");
        var values = new Dictionary<string, IDictionary<string, object>>
        {
            ["SCR_A"] = new Dictionary<string, object> { [ScreenerTestVendor.LAST_PRICE] = 1e30 },
            ["SCR_B"] = new Dictionary<string, object> { [ScreenerTestVendor.LAST_PRICE] = double.NaN },
        };

        watchlist.Populate(new PluginParameters().Add("OperandNames", new[] { ScreenerTestVendor.LAST_PRICE }).Add("OperandValuesBySymbolId", values));

        Assert.Single(watchlist.Table.columns.OfType<TradingPlatform.PresentationLayer.Renderers.Table.TableColumnCustom>(), c => c.HeaderText == ScreenerTestVendor.LAST_PRICE);
    }
}
