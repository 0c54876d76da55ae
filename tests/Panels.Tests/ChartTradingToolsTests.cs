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

    public readonly List<string> Closed = new();
    public readonly List<PlaceOrderRequestParameters> Placed = new();

    public string OpenPosition(string symbolId, Side side, double price)
    {
        string id = "CP" + Guid.NewGuid().ToString("N")[..6];
        this.PushMessage(new MessageOpenPosition(symbolId) { PositionId = id, AccountId = ACCOUNT_ID, Side = side, Quantity = 1, OpenPrice = price, OpenTime = DateTime.UtcNow });
        return id;
    }

    public void Quote(string symbolId, double bid, double ask) => this.PushMessage(new Quote(symbolId, bid, 1, ask, 1, DateTime.UtcNow));

    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
    {
        lock (this.Closed)
            this.Closed.Add(parameters.PositionId);
        this.PushMessage(new MessageClosePosition { PositionId = parameters.PositionId });
        return TradingOperationResult.CreateSuccess(parameters.RequestId);
    }

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        lock (this.Placed)
            this.Placed.Add(parameters);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, "CS" + this.Placed.Count);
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

// The chart's trading overlay (007's order tool OrderTradingToolView, its controller, the SL/TP tool SlTpTradingTool) on the chart panel's
// chart (headless, opened as the host opens it) with a test vendor's symbol and account.
public class ChartTradingToolsTests
{
    private static (Chart Chart, ChartTradingTestVendor Vendor, Symbol Symbol) TradingChart(string symbolId)
    {
        var connection = ChartTradingTestVendor.Connection();
        var vendor = (ChartTradingTestVendor)connection.Vendor;
        vendor.AddSymbol(symbolId);
        var symbol = connection.BusinessObjects.GetSymbol(symbolId);
        // opened as ChartPanelClassTests.OpenChart opens it, on a window of 600x400
        var application = TradingPlatform.PresentationLayer.Plugins.Application.Instance;
        typeof(VolumeAnalysisAndObjectManagerTests).GetMethod("NewChart", BindingFlags.NonPublic | BindingFlags.Static)!.Invoke(null, null);
        typeof(TradingPlatform.PresentationLayer.Plugins.Application).GetProperty("Instance")!.SetValue(null, application);
        var panel = Assert.IsType<ChartPanel.ChartPanel>(PanelTests.FindPanels()["ChartPanel"].CreatePlugin());
        panel.Window = DispatchProxy.Create<TradingPlatform.PresentationLayer.Plugins.INativeWindow, DomSurfaceChartTests.SizedHeadless>();
        panel.Initialize();
        panel.Populate(new TradingPlatform.PresentationLayer.Plugins.PluginParameters { { TradingPlatform.PresentationLayer.Plugins.PluginSettingsPredefinedKeys.SymbolParameter, symbol } });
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

    /// <summary>The mouse on the chart's trading overlay: the chart's own event arguments (its window under the point)
    /// handed to the trading renderer's handlers.</summary>
    private static void Mouse(Chart chart, string handler, int x, int y)
    {
        var args = chart.ImproveArgs(new TradingPlatform.BusinessLayer.Native.NativeMouseEventArgs(TradingPlatform.BusinessLayer.Native.NativeMouseButtons.Left, 1, x, y, 0));
        typeof(ChartTradingToolsRenderer).GetMethod("ProcessMouse" + handler)!.Invoke(chart.EvnorixChartTradingToolsRenderer, [args]);
    }

    /// <summary>Where the order tool drew a part of its plate (a field of its controller: its description…).</summary>
    private static Rectangle Plate(TradingToolViewBase tool, string part)
    {
        var controller = typeof(TradingToolViewBase).GetField("tradingObjectController", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(tool)!;
        var field = controller.GetType().GetField(part, BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(controller)!;
        return (Rectangle)field.GetType().GetProperty("Rectangle")!.GetValue(field)!;
    }

    // A working order of the chart's symbol and account shows as the order tool at its price, drawn on the chart.
    [Fact]
    public void A_working_order_shows_as_an_order_tool() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, vendor, _) = TradingChart("CTO1");
        string id = vendor.WorkingOrder("CTO1", Side.Buy, 99.5);

        var tool = Tool(chart, id);
        Assert.Equal("OrderTradingToolView", tool?.GetType().Name);
        Assert.Equal(99.5, tool.Price);
        Draw(chart).Dispose();
        // its plate (glyph, description, quantity, close button) is laid out on the order's row
        var description = Plate(tool, "descriptionRectangle");
        Assert.True(description.Width > 0);
        Assert.InRange(description.Top + description.Height / 2, chart.MainWindow.PointsConverter.GetScreenY(99.5) - 4, chart.MainWindow.PointsConverter.GetScreenY(99.5) + 4);
    });

    // An order with a stop-loss and a take-profit shows its SL and TP tools (the SL/TP tool) at the brackets' prices,
    // beside the order's tool, and they draw.
    [Fact]
    public void An_orders_brackets_show_as_sl_and_tp_tools() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, vendor, _) = TradingChart("CTO3");
        string id = vendor.WorkingOrder("CTO3", Side.Buy, 99.5, SlTpHolder.CreateSL(99.0, PriceMeasurement.Absolute), SlTpHolder.CreateTP(100.5));

        var stopLoss = Tool(chart, id + "_SL");
        var takeProfit = Tool(chart, id + "_TP");
        Assert.Equal("SlTpTradingTool", stopLoss?.GetType().Name);
        Assert.Equal("SlTpTradingTool", takeProfit?.GetType().Name);
        Assert.Equal(99.0, stopLoss.Price);
        Assert.Equal(100.5, takeProfit.Price);
        var errors = new List<Exception>();
        Action<ApplicationLoggerEvent> log = e => { if (e.Exception != null) lock (errors) errors.Add(e.Exception); };
        Core.Instance.Loggers.NewLog += log;
        Draw(chart).Dispose();
        Core.Instance.Loggers.NewLog -= log;
        Assert.DoesNotContain(errors, e => e.StackTrace?.Contains("SlTp") == true);
        // the SL plate (its control button) is laid out on the stop's row
        var button = stopLoss.GetType().GetField("controlButton", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(stopLoss)!;
        var plate = (Rectangle)button.GetType().GetProperty("Rectangle")!.GetValue(button)!;
        Assert.True(plate.Width > 0, plate.ToString());
        Assert.InRange(plate.Top + plate.Height / 2, chart.MainWindow.PointsConverter.GetScreenY(99.0) - 4, chart.MainWindow.PointsConverter.GetScreenY(99.0) + 4);
    });

    // Dragging the order's plate down and letting go modifies the order's price through the core (the confirmation is
    // answered yes): the broker gets the price under the mouse, and the tool follows the order's update.
    [Fact]
    public void Dragging_the_order_tool_modifies_the_orders_price() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, vendor, symbol) = TradingChart("CTO2");
        string id = vendor.WorkingOrder("CTO2", Side.Buy, 99.5);
        var tool = Tool(chart, id);
        Draw(chart).Dispose();
        var plate = Plate(tool, "descriptionRectangle");
        int x = plate.Left + plate.Width / 2, y = plate.Top + plate.Height / 2;
        // the mouse enters the chart, presses on the plate, drags it 40 px down and lets go
        typeof(ChartBase).GetMethod("OnNativeMouseEnter", BindingFlags.NonPublic | BindingFlags.Instance)!
            .Invoke(chart, [new TradingPlatform.BusinessLayer.Native.NativeMouseEventArgs(TradingPlatform.BusinessLayer.Native.NativeMouseButtons.None, 0, x, y, 0)]);
        Mouse(chart, "Move", x, y);
        Mouse(chart, "Down", x, y);
        foreach (int dy in new[] { 2, 10, 20, 30, 40 })
            Mouse(chart, "Move", x, y + dy);
        Mouse(chart, "Up", x, y + 40);
        for (int i = 0; i < 3000 && vendor.Modified.All(m => m.OrderId != id); i++)
            Thread.Sleep(20);

        var modify = Assert.Single(vendor.Modified, m => m.OrderId == id);
        double expected = symbol.RoundPriceToTickSize(chart.MainWindow.PointsConverter.GetDataY(y + 40));
        Assert.True(modify.Price < 99.5);
        Assert.Equal(expected, modify.Price, 2);
        Assert.Equal(modify.Price, Tool(chart, id).Price);
    });

    /// <summary>A part of the position plate (a field of its controller) and its text.</summary>
    private static (Rectangle Rectangle, string Text) PositionPlate(TradingToolViewBase tool, string part)
    {
        var controller = typeof(TradingToolViewBase).GetField("tradingObjectController", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(tool)!;
        var field = controller.GetType().GetField(part, BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(controller)!;
        return ((Rectangle)field.GetType().GetProperty("Rectangle")!.GetValue(field)!, (string)field.GetType().GetProperty("Text")!.GetValue(field)!);
    }

    private static void Wait(Func<bool> condition)
    {
        for (int i = 0; i < 3000 && !condition(); i++)
            Thread.Sleep(20);
    }

    /// <summary>The mouse enters the chart at a point, moves there and presses.</summary>
    private static void Press(Chart chart, int x, int y)
    {
        typeof(ChartBase).GetMethod("OnNativeMouseEnter", BindingFlags.NonPublic | BindingFlags.Instance)!
            .Invoke(chart, [new TradingPlatform.BusinessLayer.Native.NativeMouseEventArgs(TradingPlatform.BusinessLayer.Native.NativeMouseButtons.None, 0, x, y, 0)]);
        Mouse(chart, "Move", x, y);
        Mouse(chart, "Down", x, y);
    }

    // An open position of the chart's symbol and account shows as the position view over the repository's position
    // controller, its plate on the open price's row with the quantity, the P/L at the current price and the open price.
    [Fact]
    public void A_position_shows_its_plate_with_the_pnl() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, vendor, symbol) = TradingChart("CTP1");
        vendor.Quote("CTP1", 100.5, 100.6);
        string id = vendor.OpenPosition("CTP1", Side.Buy, 99.5);
        Wait(() => Tool(chart, id) != null);

        var tool = Tool(chart, id);
        Assert.Equal("PositionTradingToolView", tool?.GetType().Name);
        Assert.Equal("PositionTradingControl", typeof(TradingToolViewBase).GetField("tradingObjectController", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(tool)!.GetType().Name);
        Assert.Equal(99.5, tool.Price);
        Draw(chart).Dispose();
        var position = Core.Instance.Positions.First(p => p.Id == id);
        var pnl = position.NetPnL ?? position.GrossPnL;
        Assert.True(pnl.Value > 0, pnl.Value.ToString());
        var (rectangle, text) = PositionPlate(tool, "additionalTextRectangle");
        // the P/L after its net/gross label (a hidden text: a marker)
        Assert.EndsWith(" " + pnl.Format(), text);
        Assert.Equal(symbol.FormatQuantity(1, true), PositionPlate(tool, "textRectangle").Text);
        Assert.True(rectangle.Width > 0);
        Assert.InRange(rectangle.Top + rectangle.Height / 2, chart.MainWindow.PointsConverter.GetScreenY(99.5) - 4, chart.MainWindow.PointsConverter.GetScreenY(99.5) + 4);
    });

    // A click on the plate's close glyph opens the close-position screen on the position; submitting it closes the
    // position through the core: the broker gets the close and the position's view leaves the chart.
    [Fact]
    public void The_plates_close_glyph_closes_the_position() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, vendor, _) = TradingChart("CTP2");
        vendor.Quote("CTP2", 100.5, 100.6);
        string id = vendor.OpenPosition("CTP2", Side.Sell, 101);
        Wait(() => Tool(chart, id) != null);
        Draw(chart).Dispose();
        var close = PositionPlate(Tool(chart, id), "closeGlyphController").Rectangle;
        Press(chart, close.Left + close.Width / 2, close.Top + close.Height / 2);
        Mouse(chart, "Up", close.Left + close.Width / 2, close.Top + close.Height / 2);
        TradingPlatform.PresentationLayer.Plugins.ApplicationCommandOpenPlugin open;
        lock (Headless.Commands)
            open = Headless.Commands.OfType<TradingPlatform.PresentationLayer.Plugins.ApplicationCommandOpenPlugin>().Last(c => c.Name == "ClosePositionScreen");
        Assert.Contains(Core.Instance.Positions.First(p => p.Id == id), open.Parameters.Values);

        var screen = PanelTests.Open<OrderEntryPanel.ClosePositionScreen>(open.Name, open.Parameters);
        var model = CustomSessionsManagerTests.Get<object>(screen, "ViewModel");
        var submit = (System.Windows.Input.ICommand)typeof(OrderEntryPanel.ViewModels.ModifyScreens.PositionViewModel)
            .GetProperty("SubmitCommand", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(model)!;
        submit.Execute(null);
        Wait(() => Tool(chart, id) == null);

        Assert.Equal(id, Assert.Single(vendor.Closed, c => c == id));
        Assert.Null(Tool(chart, id));
    });

    // Dragging the plate's take-profit preview above the price and letting go places the position's take-profit (the
    // confirmation answered yes): a closing limit order of the position's quantity at the price under the mouse.
    [Fact]
    public void Dragging_a_take_profit_out_of_the_plate_places_a_closing_limit_order() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, vendor, symbol) = TradingChart("CTP3");
        // the closing order takes its time in force and parameters from the chart's embedded order entry
        var entry = PanelTests.Open<OrderEntryPanel.EmbeddedOrderEntryPanel>("EmbeddedOrderEntry");
        entry.PluginState = TradingPlatform.PresentationLayer.Plugins.PluginState.Populated;
        entry.CurrentSymbol = symbol;
        entry.CurrentAccount = chart.Model.Account;
        entry.OnAsyncTimer();
        var panel = CustomSessionsManagerTests.Get<ChartPanel.ChartPanel>(chart.EvnorixChartTradingToolsRenderer, "chartPanelContext");
        typeof(ChartPanel.ChartPanel).GetMethod("EmbedOe", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(panel, [entry]);
        vendor.Quote("CTP3", 100.5, 100.6);
        string id = vendor.OpenPosition("CTP3", Side.Buy, 99.5);
        Wait(() => Tool(chart, id) != null);
        Draw(chart).Dispose();
        var preview = Plate(Tool(chart, id), "tpPreviewController");
        int x = preview.Left + preview.Width / 2, y = preview.Top + preview.Height / 2;
        int target = (int)chart.MainWindow.PointsConverter.GetScreenY(101.2);
        Press(chart, x, y);
        // a small first step keeps the mouse over the plate (the tool starts moving), then on to the target
        foreach (int to in new[] { y - 2, y - 10, (y + target) / 2, target })
            Mouse(chart, "Move", x, to);
        Mouse(chart, "Up", x, target);
        Wait(() => vendor.Placed.Any(p => p.PositionId == id));

        var placed = Assert.Single(vendor.Placed, p => p.PositionId == id);
        Assert.Equal(Side.Sell, placed.Side);
        Assert.Equal(1, placed.Quantity);
        Assert.Equal(symbol.RoundPriceToTickSize(chart.MainWindow.PointsConverter.GetDataY(target)), placed.Price, 2);
        Assert.True(placed.Price > 100.5);
        entry.Dispose();
    });

    // With the profit/loss colouring, a position whose symbol has no price yet (so no P/L) takes the loss colours.
    [Fact]
    public void A_position_without_a_price_takes_the_loss_colours() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, vendor, _) = TradingChart("CTP5");
        string id = vendor.OpenPosition("CTP5", Side.Buy, 99.5);
        Wait(() => Tool(chart, id) != null);
        Assert.Null(Core.Instance.Positions.First(p => p.Id == id).GrossPnL);
        var controller = typeof(TradingToolViewBase).GetField("tradingObjectController", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(Tool(chart, id))!;
        var style = controller.GetType().GetField("positionStyle", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(controller)!;
        style.GetType().GetProperty("ColoringScheme")!.SetValue(style, ColoringScheme.PnL);

        var pen = controller.GetType().GetMethod("GetPriceLinePen")!.Invoke(controller, null);

        Assert.Same(style.GetType().GetProperty("LossPriceLinePen", BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance)!.GetValue(style), pen);
    });
}
