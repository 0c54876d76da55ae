using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using ForwardCurvePanel.BusinessObjects;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.ForwardCurve;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace Panels.Tests;

/// <summary>A futures market for the forward curve: root "CL" with three contracts by expiry and their last prices.</summary>
public class ForwardCurveTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels forward curve test vendor";
    public static readonly DateTime Now = DateTime.UtcNow.Date;
    public static readonly (string Id, DateTime Expiry, double Last)[] Contracts =
        [("CLZ", Now.AddMonths(1), 71.5), ("CLF", Now.AddMonths(2), 72.25), ("CLG", Now.AddMonths(3), 70.75)];

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters request)
        => Contracts.Where(_ => request.Root == "CL").Select(c => (MessageSymbolInfo)Message(c.Id, c.Expiry)).ToList();

    internal static MessageSymbol Message(string id, DateTime expiry) => new(id)
    {
        Name = id, TickSize = 0.01, SymbolType = SymbolType.Futures, Root = "CL", ExpirationDate = expiry,
        FutureContractType = FutureContractType.Active, HistoryType = HistoryType.Last,
    };

    public static Connection Connect()
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = "forward curve", VendorName = VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        var vendor = (ForwardCurveTestVendor)connection.Vendor;
        foreach (var c in Contracts)
        {
            vendor.PushMessage(Message(c.Id, c.Expiry));
            vendor.PushMessage(new Last(c.Id, c.Last, 1, DateTime.UtcNow));
        }
        return connection;
    }
}

public class ForwardCurvePanelTests
{
    // The panel on a root (as a workspace restores it) loads the root's contracts from the connection, on its timer, and
    // holds their last prices in expiry order (the points of its curve; ForwardCurvePanelViewTests reads its chart and table).
    [Fact]
    public void The_roots_contracts_are_loaded_by_expiry_at_their_last_prices()
    {
        var connection = ForwardCurveTestVendor.Connect();
        try
        {
            var panel = TablePanelHost.Open<ForwardCurvePanel.ForwardCurvePanel>("ForwardCurvePanel");
            panel.Settings = new List<SettingItem>
            {
                new SettingItemGroup("roots", new List<SettingItem>
                {
                    new SettingItemGroup("rootsProps", new List<SettingItem>
                    {
                        new SettingItemString("Root", "CL"), new SettingItemString("ExchangeID", null),
                        new SettingItemString("ConnectionID", connection.Id), new SettingItemBoolean("ShowFairPrice", false),
                        new SettingItemSymbol("CustomSpotSymbol", null),
                    }),
                }),
            };
            var data = (ForwardCurveData)typeof(ForwardCurvePanel.ForwardCurvePanel)
                .GetField("forwardCurveData", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel)!;
            var root = Assert.Single(data.Roots);

            for (int i = 0; i < 1200 && (root.ExpDates.Count < 3 || root.IsReloading); i++)
            {
                panel.OnAsyncTimer();
                Thread.Sleep(50);
            }

            Assert.Equal(ForwardCurveTestVendor.Contracts.OrderBy(c => c.Expiry).Select(c => (c.Id, c.Last)),
                root.ExpDates.Select(d => (d.Symbol.Id, d.Price)));
        }
        finally
        {
            connection.Disconnect();
        }
    }
}

/// <summary>The forward curve panel opened as the program opens it (set-up, its root restored from settings, localized):
/// its chart's curve, tab bar and table as the timer leaves them.</summary>
public class ForwardCurvePanelViewTests
{
    private static object Field(object panel, string name)
        => typeof(ForwardCurvePanel.ForwardCurvePanel).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel)!;

    private static ForwardCurvePanel.ForwardCurvePanel Open(Connection connection)
    {
        var panel = TablePanelHost.Open<ForwardCurvePanel.ForwardCurvePanel>("ForwardCurvePanel");
        panel.Settings = new List<SettingItem>
        {
            new SettingItemGroup("roots", new List<SettingItem>
            {
                new SettingItemGroup("rootsProps", new List<SettingItem>
                {
                    new SettingItemString("Root", "CL"), new SettingItemString("ExchangeID", null),
                    new SettingItemString("ConnectionID", connection.Id), new SettingItemBoolean("ShowFairPrice", false),
                    new SettingItemSymbol("CustomSpotSymbol", null),
                }),
            }),
        };
        panel.Localize();
        return panel;
    }

    /// <summary>The root's price curve on the chart (the visible price line, tagged with its root), once it holds count placed points.</summary>
    private static List<EvnorixXYSeriesData> Curve(ForwardCurvePanel.ForwardCurvePanel panel, int count)
    {
        var chart = (ForwardCurveChart)Field(panel, "forwardCurveChart");
        for (int i = 0; i < 600; i++)
        {
            panel.OnAsyncTimer();
            var curve = chart.MainWindow.Renderers.OfType<ForwardCurveEvnorixStyledLineRenderer>().Where(r => r.Visible)
                .Select(r => r.Series).OfType<ForwardCurveEvnorixChartXYSeries>().FirstOrDefault(s => s.Tag != null);
            if (curve != null && curve.data.Count == count && curve.data.All(d => !double.IsNaN(d.y) && d.x >= 0))
            {
                panel.OnAsyncTimer(); // the tick that charted a reload may have filled the table before the reload ended
                return curve.data;
            }
            Thread.Sleep(50);
        }
        throw new TimeoutException("the chart shows no curve of " + count + " points");
    }

    // Job: the opened panel draws the root's curve (a point per contract by expiry at its last price), shows the root's
    // tab and lists the contracts as table columns with their last price and expiry.
    [Fact]
    public void The_opened_panel_charts_the_roots_curve_and_lists_its_contracts()
    {
        var connection = ForwardCurveTestVendor.Connect();
        try
        {
            var panel = Open(connection);
            var contracts = ForwardCurveTestVendor.Contracts.OrderBy(c => c.Expiry).ToList();

            var curve = Curve(panel, 3);
            Assert.Equal(contracts.Select((c, i) => ((double)i, c.Last, c.Id)), curve.Select(d => (d.x, d.y, ((EvnorixXYSeriesModifyableData)d).xStr)));
            // drawn, the chart's scales are fitted to the curve: expiries left to right, the dearest contract at the top
            var chart = (ForwardCurveChart)Field(panel, "forwardCurveChart");
            chart.OnResize();
            using (var bitmap = new System.Drawing.Bitmap(400, 200))
                typeof(ForwardCurveChart).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(chart, [System.Drawing.Graphics.FromImage(bitmap)]);
            var plot = chart.MainWindow.ClientRectangle;
            var screen = curve.Select(d => (x: chart.MainWindow.PointsConverter.GetScreenX(d.x), y: chart.MainWindow.PointsConverter.GetScreenY(d.y))).ToList();
            Assert.All(screen, p => { Assert.InRange(p.x, plot.Left, plot.Right); Assert.InRange(p.y, plot.Top, plot.Bottom); });
            Assert.Equal(screen.OrderBy(p => p.x), screen);
            Assert.Equal(curve.OrderByDescending(d => d.y).Select(d => d.x), screen.Select((p, i) => (p.y, curve[i].x)).OrderBy(p => p.y).Select(p => p.x));

            var tab = Assert.Single(((GroupPanelTabsRenderer)Field(panel, "tabsToolBarRenderer")).Items.OfType<ToolBarRendererGroupPanelItem>());
            Assert.True(tab.Selected);
            Assert.StartsWith("CL", tab.Text);

            var table = panel.Table;
            var columns = table.columns.Where(c => c.Index >= 3 && !c.Hidden).Select(c => c.Index).ToList();
            Assert.Equal(contracts.Select(c => c.Id), columns.Select(c => table.columns[c].HeaderText));
            var price = table.RowsArray.Single(r => r.item is not null && (string)r.cells[1].Value == "Price");
            Assert.Equal(contracts.Select(c => c.Last), columns.Select(c => double.Parse((string)price.cells[c].Value, System.Globalization.CultureInfo.InvariantCulture)));
            var expiry = table.RowsArray.Single(r => r.item is not null && (string)r.cells[1].Value == "Expiration date");
            Assert.Equal(contracts.Select(c => Core.Instance.TimeUtils.GetFormatedDate(c.Expiry)), columns.Select(c => (string)expiry.cells[c].Value));
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // Rule: picking "First contract spread" in the toolbar charts each contract's spread to the next one (the last contract
    // has no partner and no point), and the curve can no longer be dragged.
    [Fact]
    public void First_contract_spread_charts_the_next_contracts_difference()
    {
        var connection = ForwardCurveTestVendor.Connect();
        try
        {
            var panel = Open(connection);
            Curve(panel, 3);

            var inputData = (ToolbarRendererComboBoxItem)Field(panel, "inputDataComboBox");
            inputData.Items.Single(i => i.Value.Equals((int)ForwardCurvePanel.ForwardCurvePanelInputData.FirstContractSpread)).Action();

            var last = ForwardCurveTestVendor.Contracts.OrderBy(c => c.Expiry).Select(c => c.Last).ToList();
            Assert.Equal([last[1] - last[0], last[2] - last[1]], Curve(panel, 2).Select(d => d.y));
            Assert.True(((ForwardCurveChart)Field(panel, "forwardCurveChart")).ReadOnly);
        }
        finally
        {
            connection.Disconnect();
        }
    }
}
