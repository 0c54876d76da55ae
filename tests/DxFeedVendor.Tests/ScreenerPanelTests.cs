using Panels.Tests;
using ScreenerPanel;
using ScreenerPanel.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Renderers.Table;
using ScreenerWatchlist = WatchlistPanel.ScreenerWatchlist.ScreenerWatchlistPanel;

namespace DxFeedVendor.Tests;

[Collection(DxFeedCollection.Name)]
public sealed class ScreenerPanelTests
{
    private readonly DxFeedFixture fixture;

    public ScreenerPanelTests(DxFeedFixture fixture)
    {
        this.fixture = fixture;
    }

    /// <summary>Job: 046's screener panel on the dxFeed connection shows dxFeed's screener operands, and a scan "Latest
    /// Price > 100" lists in its watchlist the equities dxFeed's screener service returns, with their prices. Mended on
    /// the way: dxFeed's String operands failed the panel's whole operand list; '>' went as Higher, which dxFeed does not
    /// read (no predicate, the scan failed); the editor's new condition looked for a Double operand, which the panel's
    /// converter never makes (a condition with no operand).</summary>
    [Fact]
    public void The_screener_panel_scans_dxFeeds_equities()
    {
        var server = fixture.Server;
        server.AddScreenerDatapoint("price: number", "price", "number");
        server.AddScreenerDatapoint("currency: string", "currency", "string");
        foreach (var (symbol, price) in new[] { ("SCRA", "50"), ("SCRB", "150.5"), ("SCRC", "250") })
        {
            server.AddScreenerInstrument(symbol, "STOCK", ("price", price), ("currency", "USD"));
            server.AddProfile(("TYPE", "STOCK"), ("SYMBOL", symbol), ("DESCRIPTION", symbol + " Inc."), ("EXCHANGES", "XNAS"), ("CURRENCY", "USD"));
        }

        // the panel as the host opens it on the dxFeed connection (as tests/Panels.Tests' ScreenerPanelTests), its
        // watchlist opened by the host on its command
        CommandsHost.Install();
        var watchlist = TablePanelHost.Open<ScreenerWatchlist>("ScreenerWatchlistPanel");
        var panel = Assert.IsType<ScreenerPanel.ScreenerPanel>(PanelTests.FindPanels()["ScreenerPanel"].CreatePlugin());
        panel.Window = System.Reflection.DispatchProxy.Create<INativeWindow, TablePanelHost>();
        panel.Initialize();
        panel.PluginState = PluginState.Initialized;
        panel.Settings = new List<SettingItem> { new SettingItemString("SelectedConnectionID", fixture.Connection.Id) };
        panel.PluginState = PluginState.SettingsApplied;
        panel.Populate();
        Assert.IsType<ApplicationCommandOpenPlugin>(CommandsHost.Sent.Last()).CommandCallback(watchlist);

        var manager = Get<ExpressionManager>(panel, "expressionManager");
        var context = Get<TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models.ExpressionContainerViewControllerContext>(panel, "expressionControllerContext");
        fixture.WaitFor(() => context.AvailableOperands.Any(o => o.Name == "price: number"), "dxFeed's operands in the editor");
        Assert.Contains(context.AvailableOperands, o => o.Name == "currency: string" && o.DataType == ExpressionOperandDataType.String);

        // the condition as the editor adds it, its right side a number
        var condition = new ExpressionModelFactory(manager).CreateBinaryExpression();
        Assert.Equal("price: number", condition.LeftOperand?.Name);
        var right = (IExpressionOperand)manager.AvaliableExpressionOperands.First(o => o.Name == "Custom number").Clone();
        right.Settings = new List<SettingItem> { new SettingItemDouble("Value", 100d) };
        condition.RightOperand = right;
        manager.ExpressionContainer.ExpressionLists[0].Expressions.Add(condition);

        // behind the licence check of the panel's Run: the scan it makes, its answer given to the watchlist as the panel gives it
        var response = ScreenerManager.Instance.RunScanAsync(manager.ExpressionContainer, fixture.Connection.Id, 10, CancellationToken.None, new Progress<string>()).Result;
        watchlist.Populate(new PluginParameters().Add("PARAMETER", response.Symbols.ToArray()).Add("ClearTable", false)
            .Add("OperandNames", response.OperandValues.OperandNames.ToArray()).Add("OperandValuesBySymbolId", response.OperandValues.OperandValuesBySymbol));

        fixture.WaitFor(() => watchlist.Table.RowsArray.Count(r => r.item?.CurrentSymbol != null) == 2, "the matches in the watchlist");
        Assert.Equal(new[] { "SCRB", "SCRC" }, watchlist.Table.RowsArray.Select(r => r.item?.CurrentSymbol?.Id).Where(i => i != null).OrderBy(i => i));
        var column = watchlist.Table.columns.OfType<TableColumnCustom>().Single(c => c.HeaderText == "Latest Price");
        Assert.Equal("150.5", column.GetCellValue(watchlist.Table.RowsArray.First(r => r.item?.CurrentSymbol?.Id == "SCRB")).Item2);
    }

    private static T Get<T>(object owner, string name)
        => (T)owner.GetType().GetField(name, System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)!.GetValue(owner);
}
