using System.Drawing;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace Panels.Tests;

/// <summary>The chart trading tests' broker: minute bars around 100, one account, limit orders; a modify is taken as a
/// broker takes it (the order comes back at its new prices).</summary>
public class ChartTradingTestVendor : Vendor
{
    public const string VENDOR_NAME = "Chart trading vendor";
    public const string ACCOUNT_ID = "CHT-ACCOUNT";
    public readonly List<ModifyOrderRequestParameters> Modified = new();
    private readonly Dictionary<string, MessageOpenOrder> orders = new();

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => new List<MessageAccount> { new() { AccountId = ACCOUNT_ID, AccountName = ACCOUNT_ID, Balance = 10000 } };

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => new List<OrderType> { new LimitOrderType(TimeInForce.GTC) };

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters request)
    {
        var to = request.ToTime == default || request.ToTime > DateTime.UtcNow ? DateTime.UtcNow : request.ToTime;
        long step = Period.MIN1.Duration.Ticks;
        var bars = new List<IHistoryItem>();
        for (long n = Math.Max(request.FromTime.Ticks, to.AddHours(-2).Ticks) / step + 1; n * step < to.Ticks; n++)
            bars.Add(new HistoryItemBar { TicksLeft = n * step, Open = 100, High = 102, Low = 98, Close = 100 + n % 5 * 0.2, Volume = 1 });
        return bars;
    }

    public void AddSymbol(string id)
        => this.PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.01, LotSize = 1, LotStep = 1, MinLot = 1, MaxLot = 100, HistoryType = HistoryType.Last });

    public string WorkingOrder(string symbolId, Side side, double price, SlTpHolder stopLoss = null, SlTpHolder takeProfit = null)
    {
        var message = new MessageOpenOrder(symbolId)
        {
            OrderId = "CT" + Guid.NewGuid().ToString("N")[..6], AccountId = ACCOUNT_ID, OrderTypeId = OrderType.Limit, Side = side, TotalQuantity = 1,
            Price = price, TimeInForce = TimeInForce.GTC, Status = OrderStatus.Opened, LastUpdateTime = DateTime.UtcNow, StopLoss = stopLoss, TakeProfit = takeProfit
        };
        lock (this.orders)
            this.orders[message.OrderId] = message;
        this.PushMessage(message);
        return message.OrderId;
    }

    public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
    {
        lock (this.Modified)
            this.Modified.Add(parameters);
        MessageOpenOrder message;
        lock (this.orders)
            message = this.orders[parameters.OrderId];
        message.Price = parameters.Price;
        message.StopLoss = parameters.StopLoss;
        message.TakeProfit = parameters.TakeProfit;
        message.LastUpdateTime = DateTime.UtcNow;
        this.PushMessage(message);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
    }

    public static Connection Connection()
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.Connected.FirstOrDefault(c => c.VendorName == VENDOR_NAME);
        if (connection != null)
            return connection;
        connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = "chart trading", VendorName = VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        return connection;
    }
}

// The chart's trading overlay (007's order tool 넎낹, its controller, the SL/TP tool SlTpTradingTool) on the chart panel's
// chart (headless, opened as the host opens it) with a test vendor's symbol and account.
public class ChartTradingToolsTests
{
    private static (Chart Chart, ChartTradingTestVendor Vendor, Symbol Symbol) TradingChart(string symbolId)
    {
        var connection = ChartTradingTestVendor.Connection();
        var vendor = (ChartTradingTestVendor)connection.Vendor;
        vendor.AddSymbol(symbolId);
        var symbol = connection.BusinessObjects.GetSymbol(symbolId);
        var panel = ChartPanelClassTests.OpenChart<ChartPanel.ChartPanel>("ChartPanel", symbol);
        var chart = CustomSessionsManagerTests.Get<Chart>(panel, "chart");
        chart.Model.Account = connection.BusinessObjects.Accounts.First(a => a.Id == ChartTradingTestVendor.ACCOUNT_ID);
        ChartPanelClassTests.Loaded(chart, s => s.HistoricalDataCount > 0);
        return (chart, vendor, symbol);
    }

    private static TradingToolViewBase Tool(Chart chart, string id)
        => chart.EvnorixChartTradingToolsRenderer.AllTools.OfType<TradingToolViewBase>().FirstOrDefault(t => t.ID == id);

    private static Bitmap Draw(Chart chart)
    {
        chart.OnResize();
        var bitmap = new Bitmap(600, 400);
        using var graphics = Graphics.FromImage(bitmap);
        typeof(Chart).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(chart, [graphics]);
        return bitmap;
    }

    // A working order of the chart's symbol and account shows as the order tool at its price, drawn on the chart.
    [Fact]
    public void A_working_order_shows_as_an_order_tool() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, vendor, _) = TradingChart("CTO1");
        string id = vendor.WorkingOrder("CTO1", Side.Buy, 99.5);

        var tool = Tool(chart, id);
        Assert.Equal("넎낹", tool?.GetType().Name);
        Assert.Equal(99.5, tool.Price);
        using var bitmap = Draw(chart);
        Assert.True(tool.VisibleInCurrentView);
    });
}
