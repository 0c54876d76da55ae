using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;
using AccountPerformancePanel.Business;
using Panel = AccountPerformancePanel.AccountPerformancePanel;

namespace Panels.Tests;

/// <summary>A broker whose account has a trades history in USD and EUR (gross P/L and fee of each trade).</summary>
public class AccountPerformanceTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels account performance vendor";
    public const string ACCOUNT_ID = "PERF-ACCOUNT";
    public static readonly DateTime Start = DateTime.UtcNow.AddHours(-5);
    public static readonly (double Gross, double Fee, string Asset)[] History = [(50, -2, "USD"), (-30, -1, "USD"), (20, -1, "USD"), (7, 0, "EUR")];

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => new List<MessageAccount> { new() { AccountId = ACCOUNT_ID, AccountName = ACCOUNT_ID, Balance = 1000 } };

    public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        => History.Select((t, i) => Trade("H" + i, Start.AddMinutes(i), t.Gross, t.Fee, t.Asset)).Where(t => t.DateTime >= parameters.From && t.DateTime <= parameters.To).ToList();

    internal static MessageTrade Trade(string id, DateTime time, double gross, double fee, string asset = "USD") => new("PERF-SYM")
    {
        TradeId = id, AccountId = ACCOUNT_ID, Side = Side.Sell, Price = 10, Quantity = 1, DateTime = time,
        GrossPnl = new PnLItem { AssetID = asset, Value = gross }, Fee = new PnLItem { AssetID = asset, Value = fee }
    };

    internal void Push(MessageTrade trade) => this.PushMessage(trade);

    internal static readonly Lazy<Connection> Connection = new(() =>
    {
        Core.Instance.Initialize();
        var connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = "Account performance tests", VendorName = VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        Assert.True(connection.Connected);
        return connection;
    });
}

public class AccountPerformancePanelTests
{
    private static T Field<T>(Panel panel, string name) => (T)typeof(Panel).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel)!;

    /// <summary>Opens the panel as the host does, on the test account and the last day, and waits for its trades.</summary>
    private static Panel Open(int points)
    {
        var account = AccountPerformanceTestVendor.Connection.Value.BusinessObjects.GetAccount(AccountPerformanceTestVendor.ACCOUNT_ID);
        var panel = TablePanelHost.Open<Panel>("AccountPerformancePanel");
        panel.PluginState = PluginState.LaunchCompleted; // as the host sets it once the panel is shown
        panel.Populate(new PluginParameters("range", new DateTimeRange(DateTime.UtcNow.AddDays(-1), DateTime.UtcNow.AddMinutes(1))).Add("ACCOUNT", account));
        var series = Field<ChartSeriesManager>(panel, "chartDataSeriesManager");
        Assert.True(SpinWait.SpinUntil(() => series.TradeResultSerie.Data.Count == points, 60000), "points: " + series.TradeResultSerie.Data.Count);
        // the loads started before (on opening, the panel takes the core's first account) end or are cancelled
        Thread.Sleep(300);
        Assert.True(SpinWait.SpinUntil(() => series.TradeResultSerie.Data.Count == points, 60000), "points: " + series.TradeResultSerie.Data.Count);
        return panel;
    }

    [Fact]
    public void The_accounts_trades_give_its_net_PnL_win_and_loss_counts_and_the_cumulative_PnL_points()
    {
        var panel = Open(4);
        var summary = Field<AccountPerformancePanel.TradesSummary>(panel, "tradesSummary");
        Assert.Equal("USD", summary.Asset.Id);
        Assert.Equal((3, 2, 1), (summary.Total.TradesCount, summary.Win.TradesCount, summary.Loss.TradesCount));
        Assert.Equal(36d, summary.Total.SumImpact.Value);
        Assert.Equal(-31d, summary.Drawdown.Max);
        Assert.Equal(-4d, summary.Commission);

        // the balance window's points: a zero at the first trade, then the P/L after each trade
        var series = Field<ChartSeriesManager>(panel, "chartDataSeriesManager");
        Assert.Equal([0d, 48d, 17d, 36d], series.TradeResultSerie.Data);
        Assert.Equal([0d, 0d, -31d, -12d], series.DrawdownSerie.Data);

        // a trade of the account that arrives live adds its point
        ((AccountPerformanceTestVendor)AccountPerformanceTestVendor.Connection.Value.Vendor).Push(AccountPerformanceTestVendor.Trade("LIVE", DateTime.UtcNow, -10, -1));
        Assert.True(SpinWait.SpinUntil(() => series.TradeResultSerie.Data.Count == 5, 60000));
        Assert.Equal(25d, series.TradeResultSerie.Data[^1]);
        Assert.Equal(2, summary.Loss.TradesCount);
        panel.Dispose();
    }

    // Fault mended: clearing the chart's series left the points' times in place, so after another asset (or a reload) the
    // exported chart rows carried the times of the previous points.
    [Fact]
    public void After_choosing_another_asset_the_exported_chart_rows_carry_that_assets_trade_times()
    {
        var panel = Open(4);
        var assets = Field<TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolbarRendererComboBoxItem>(panel, "assetCombobox");
        assets.SelectedItem = assets.Items.Single(i => (string)i.Value == "EUR");

        var series = Field<ChartSeriesManager>(panel, "chartDataSeriesManager");
        Assert.True(SpinWait.SpinUntil(() => series.TradeResultSerie.Data.Count == 2, 60000));
        var eurTime = AccountPerformanceTestVendor.Start.AddMinutes(3);
        Assert.Equal([eurTime, eurTime], series.GetExporterData().Rows.Select(r => (DateTime)r.Cells[0].Value));
        Assert.Equal([0d, 7d], series.TradeResultSerie.Data);
        panel.Dispose();
    }

    // Fault mended: the series chart made its time scale directly instead of through its factory, so the account
    // performance chart's time axis labelled its points by their sequence numbers instead of their trades' times.
    [Fact]
    public void The_charts_time_axis_labels_a_point_by_its_trades_time()
    {
        var panel = Open(4);
        var chart = Field<TradingPlatform.PresentationLayer.Renderers.AccountPerformanceChart.AccountPerformanceChart>(panel, "chartRenderer");
        var axis = ((TradingPlatform.PresentationLayer.Renderers.AccountPerformanceChart.AccountPerformanceWindowContainer)chart.WindowsContainer).TimeRenderer;
        var format = axis.GetType().GetMethod("FormatValue", BindingFlags.NonPublic | BindingFlags.Instance)!;
        var label = format.Invoke(axis, [2d, Enum.Parse(format.GetParameters()[1].ParameterType, "AxisX")]);
        var time = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(AccountPerformanceTestVendor.Start.AddMinutes(1));
        Assert.Equal(time.ToShortDateString() + " " + time.ToLongTimeString(), label);
        panel.Dispose();
    }

    // The chart stacks its balance, returns and drawdown windows above its time axis; a window the panel hides gives its
    // height to the others.
    [Fact]
    public void The_chart_stacks_balance_returns_and_drawdowns_above_its_time_axis()
    {
        var panel = Open(4);
        var chart = Field<TradingPlatform.PresentationLayer.Renderers.AccountPerformanceChart.AccountPerformanceChart>(panel, "chartRenderer");
        chart.OnResize(); // the window's 400x200 control
        using var bitmap = new System.Drawing.Bitmap(400, 200);
        using var graphics = System.Drawing.Graphics.FromImage(bitmap);
        var draw = typeof(TradingPlatform.PresentationLayer.Renderers.AccountPerformanceChart.AccountPerformanceChart).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!;
        draw.Invoke(chart, [graphics]);

        var windows = chart.WindowsContainer.Windows;
        var axis = ((TradingPlatform.PresentationLayer.Renderers.AccountPerformanceChart.AccountPerformanceWindowContainer)chart.WindowsContainer).TimeRenderer;
        Assert.Equal(3, windows.Count);
        Assert.True(windows[0].Rectangle.Height > 2 * windows[1].Rectangle.Height && windows[1].Rectangle.Height == windows[2].Rectangle.Height);
        Assert.Equal(windows[0].Rectangle.Bottom, windows[1].Rectangle.Top);
        Assert.InRange(axis.Rectangle.Top - windows[2].Rectangle.Bottom, 0, 2); // each window's share is rounded

        panel.ShowReturns = false;
        draw.Invoke(chart, [graphics]);
        Assert.Equal(0, windows[1].Rectangle.Height);
        Assert.Equal(windows[0].Rectangle.Bottom, windows[2].Rectangle.Top);
        panel.Dispose();
    }
}
