using System.Drawing;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Scalper;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Controls;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace Panels.Tests;

/// <summary>The DOM ladder's broker: a symbol with its book, limit/stop order types; placed orders rest at their price, a
/// market order opens a position at the ask (buy) or bid (sell), a closed position leaves.</summary>
public class DomControlTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels DOM control vendor";
    public const string ACCOUNT_ID = "DOM-ACCOUNT";
    public readonly List<PlaceOrderRequestParameters> Placed = new();
    public readonly List<string> Cancelled = new();
    public readonly List<ModifyOrderRequestParameters> Modified = new();
    public readonly List<string> Closed = new();
    /// <summary>The orders whose modify and cancel the broker rejects.</summary>
    public readonly HashSet<string> Rejected = new();
    public readonly List<Last> History = new();
    private readonly Dictionary<string, (double Bid, double Ask)> quotes = new();
    private int lastId;

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => new List<MessageAccount> { new() { AccountId = ACCOUNT_ID, AccountName = ACCOUNT_ID, Balance = 10000 } };

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        => new List<OrderType> { new MarketOrderType(TimeInForce.Day), new LimitOrderType(TimeInForce.GTC), new StopOrderType(TimeInForce.GTC) };

    public void SendSymbol(string id, double bid, double ask)
    {
        lock (this.quotes)
            this.quotes[id] = (bid, ask);
        this.PushMessage(new MessageSymbol(id) { Name = id, QuotingCurrencyAssetID = "USD", TickSize = 0.5, LotSize = 1, LotStep = 1, MinLot = 1, MaxLot = 100, HistoryType = HistoryType.BidAsk });
        this.PushMessage(new Quote(id, bid, 1, ask, 1, DateTime.UtcNow));
    }

    public void SendBook(string id, (double Price, double Size)[] bids, (double Price, double Size)[] asks)
    {
        var dom = new DOMQuote(id, DateTime.UtcNow);
        dom.Bids.AddRange(bids.Select((b, i) => new Level2Quote(QuotePriceType.Bid, id, "b" + i, b.Price, b.Size, DateTime.UtcNow)));
        dom.Asks.AddRange(asks.Select((a, i) => new Level2Quote(QuotePriceType.Ask, id, "a" + i, a.Price, a.Size, DateTime.UtcNow)));
        this.PushMessage(dom);
    }

    public void SendTrade(string id, double price, double size, AggressorFlag side)
        => this.PushMessage(new Last(id, price, size, DateTime.UtcNow) { AggressorFlag = side });

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters parameters)
    {
        lock (this.History)
            return this.History.Where(l => l.SymbolId == parameters.SymbolId && l.Time >= parameters.FromTime && l.Time <= parameters.ToTime)
                .Select(l => (IHistoryItem)new HistoryItemLast(l)).ToList();
    }

    public void SendPosition(string symbolId, string positionId, Side side, double quantity, double openPrice)
        => this.PushMessage(new MessageOpenPosition(symbolId) { PositionId = positionId, AccountId = ACCOUNT_ID, Side = side, Quantity = quantity, OpenPrice = openPrice, OpenTime = DateTime.UtcNow });

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        lock (this.Placed)
            this.Placed.Add(parameters);
        string id = "D" + Interlocked.Increment(ref this.lastId);
        if (parameters.OrderTypeId == OrderType.Market)
        {
            lock (this.quotes)
                this.PushMessage(new MessageOpenPosition(parameters.SymbolId) { PositionId = id, AccountId = parameters.AccountId, Side = parameters.Side, Quantity = parameters.Quantity,
                    OpenPrice = parameters.Side == Side.Buy ? this.quotes[parameters.SymbolId].Ask : this.quotes[parameters.SymbolId].Bid, OpenTime = DateTime.UtcNow, OpenOrderId = id });
            return TradingOperationResult.CreateSuccess(parameters.RequestId, id);
        }
        this.PushMessage(new MessageOpenOrder(parameters.SymbolId)
        {
            OrderId = id, AccountId = parameters.AccountId, OrderTypeId = parameters.OrderTypeId, Side = parameters.Side, TotalQuantity = parameters.Quantity,
            Price = parameters.Price, TriggerPrice = parameters.TriggerPrice, TimeInForce = TimeInForce.GTC, Status = OrderStatus.Opened, LastUpdateTime = DateTime.UtcNow,
            TakeProfit = parameters.TakeProfit, TakeProfitItems = parameters.TakeProfitItems.ToList()
        });
        return TradingOperationResult.CreateSuccess(parameters.RequestId, id);
    }

    public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
    {
        lock (this.Modified)
            this.Modified.Add(parameters);
        lock (this.Rejected)
            if (this.Rejected.Contains(parameters.OrderId))
                return TradingOperationResult.CreateError(parameters.RequestId, "rejected");
        return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
    }

    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
    {
        lock (this.Closed)
            this.Closed.Add(parameters.PositionId);
        this.PushMessage(new MessageClosePosition { PositionId = parameters.PositionId });
        return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.PositionId);
    }

    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
    {
        lock (this.Cancelled)
            this.Cancelled.Add(parameters.OrderId);
        lock (this.Rejected)
            if (this.Rejected.Contains(parameters.OrderId))
                return TradingOperationResult.CreateError(parameters.RequestId, "rejected");
        this.PushMessage(new MessageCloseOrder { OrderId = parameters.OrderId });
        return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
    }
}

public class DomControlTests
{
    /// <summary>The panel's side of the ladder (ScalperLikePanelBase in the program): one lot of the order type asked,
    /// sent through the core.</summary>
    private sealed class OrderParameters : IGetOrderParameters
    {
        public Symbol Symbol;
        public Account Account;

        public string SendingSource => "DOM test";

        public PlaceOrderRequestParameters CurrentPlaceOrderParameters(OrderType orderType = null)
            => new() { Symbol = this.Symbol, Account = this.Account, Quantity = 1, OrderTypeId = orderType?.Id, TimeInForce = TimeInForce.GTC };

        public void ChartVisualTrading(IOrder parentOrder, ChartTradingOperation tradingOperation, ChartTradingOperationValues tradingOperationValues = null) { }

        public bool TryPlaceOrder(OrderRequestParameters requestParameters, Action onSuccessCallback = null)
            => Core.Instance.PlaceOrder((PlaceOrderRequestParameters)requestParameters).Status == TradingOperationResultStatus.Success;
    }

    private static readonly Lazy<Connection> connection = new(() =>
    {
        _ = TestMarket.Connection;
        var result = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = "DOM control", VendorName = DomControlTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        result.Connect();
        return result;
    });

    /// <summary>The fonts the renderers take (Resources.Initialize can't build them: the font family is a hidden name).</summary>
    private static void InstallFonts()
    {
        var fonts = Resources.Fonts ?? (Fonts)System.Runtime.CompilerServices.RuntimeHelpers.GetUninitializedObject(typeof(Fonts));
        foreach (var field in typeof(Fonts).GetFields(BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance))
            if (field.GetValue(fonts) == null && field.FieldType == typeof(Font))
                field.SetValue(fonts, new Font(FontFamily.GenericSansSerif, 9f));
            else if (field.GetValue(fonts) == null && field.FieldType == typeof(FontFamily))
                field.SetValue(fonts, FontFamily.GenericSansSerif);
        typeof(Resources).GetProperty(nameof(Resources.Fonts))!.SetValue(null, fonts);
    }

    private static T Field<T>(object o, string name)
    {
        for (var type = o.GetType(); type != null; type = type.BaseType)
            if (type.GetField(name, BindingFlags.NonPublic | BindingFlags.Instance) is { } field)
                return (T)field.GetValue(o);
        throw new MissingFieldException(name);
    }

    private static void Click(DOMControl control, NativeMouseButtons button, Point point)
    {
        var args = new ScalperMouseNativeEventArgs(new NativeMouseEventArgs(button, 1, point.X, point.Y, 0));
        typeof(ScalperControlBase).GetMethod("ProcessMouseMove", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(control, [args]);
        typeof(ScalperControlBase).GetMethod("OnMouseClick", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(control, [args]);
    }

    // The DOM ladder opens on the vendor's symbol and shows the book's rows (bid sizes in the bid column, ask sizes in
    // the ask column); a click on a bid size cell places a buy limit order at that row's price through the core, the buy
    // column then shows the working order at that price (it was keyed by NaN: the core's rounding to a NaN custom tick
    // size, which the ladder passes when it has none, gave NaN), and a right click on it there cancels it.
    [Fact]
    public void Dom_control_shows_the_books_sizes_and_a_click_on_a_bid_size_places_a_buy_limit_there()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMC" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        var account = connection.Value.BusinessObjects.Accounts.Single();
        Headless.InstallApplication();
        InstallFonts();
        var parameters = new OrderParameters { Symbol = symbol, Account = account };
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), parameters, null);
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        control.Account = account;
        var model = Field<DOMDataModelBase>(control, "dataModel");
        var bids = Field<ScalperColumnRendererBase>(control, "bidSizeRenderer");
        var asks = Field<ScalperColumnRendererBase>(control, "askSizeRenderer");
        // the control's own timer rebuilds the rows too: read the rows and cells under the model's lock, as it swaps them
        lock (model.ObjectSynchronizer)
        {
            model.RecalculateItems();
            var row = model.Items.ToDictionary(i => i.Price);
            Assert.Equal(("3", "7", null), (bids.GetCellText(row[99.5]), bids.GetCellText(row[99]), bids.GetCellText(row[100])));
            Assert.Equal(("2", "4", null), (asks.GetCellText(row[100]), asks.GetCellText(row[100.5]), asks.GetCellText(row[99.5])));
        }

        Click(control, NativeMouseButtons.Left, new Point(bids.Rectangle.X + 3, model.PriceToPixel(bids.Rectangle.Top, 99) + 3));

        var placed = Assert.Single(vendor.Placed, p => p.SymbolId == id);
        Assert.Equal((Side.Buy, 99d, OrderType.Limit), (placed.Side, placed.Price, placed.OrderTypeId));
        var buyColumn = Field<IShowInSpread>(control, "bestBidRenderer");
        Assert.True(SpinWait.SpinUntil(() => buyColumn.GetTradeObjectsPrices().Contains(99), 60000));

        // a right click on the order in the buy column cancels it through the core
        var buy = (ScalperColumnRendererBase)buyColumn;
        var order = Core.Instance.Orders.Single(o => o.Symbol == symbol);
        Click(control, NativeMouseButtons.Right, new Point(buy.Rectangle.X + 3, model.PriceToPixel(buy.Rectangle.Top, 99) + 3));
        Assert.True(SpinWait.SpinUntil(() => vendor.Cancelled.Contains(order.Id), 60000));
        Assert.True(SpinWait.SpinUntil(() => !buyColumn.GetTradeObjectsPrices().Contains(99), 60000));
    }

    // A working buy limit with an absolute take-profit, placed through the core, stands in the DOM's buy column as the
    // repository's order tool at its price, its TP tool in the sell column (the buy column's linked column) at the TP's
    // price; dragging the order one row down modifies it through the core: the new price, and the TP moved by as many
    // ticks; dragging the TP tool in the sell column moves the TP.
    [Fact]
    public void Dom_control_shows_an_order_and_its_take_profit_and_dragging_them_modifies_the_order_through_the_core()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMD" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        var account = connection.Value.BusinessObjects.Accounts.Single();
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol, Account = account }, null);
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        control.Account = account;
        var model = Field<DOMDataModelBase>(control, "dataModel");
        lock (model.ObjectSynchronizer)
            model.RecalculateItems();

        Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 99, Quantity = 2, TimeInForce = TimeInForce.GTC, TakeProfit = SlTpHolder.CreateTP(101, PriceMeasurement.Absolute) });

        var buy = Field<ScalperColumnRendererBase>(control, "bestBidRenderer");
        var sell = Field<ScalperColumnRendererBase>(control, "bestAskRenderer");
        var byPrice = Field<System.Collections.IDictionary>(buy, "_visibleObjectsByPrice");
        var sellByPrice = Field<System.Collections.IDictionary>(sell, "_visibleObjectsByPrice");
        Assert.True(SpinWait.SpinUntil(() => byPrice.Contains(99d) && sellByPrice.Contains(101d), 60000));
        Assert.Equal(("ScalperOrderTool", "ScalperTakeProfitTool"), (byPrice[99d]!.GetType().Name, sellByPrice[101d]!.GetType().Name));

        var order = Core.Instance.Orders.Single(o => o.Symbol == symbol);
        void Drag(ScalperColumnRendererBase column, double from, double to)
        {
            int x = column.Rectangle.X + column.Rectangle.Width / 2;
            Mouse(control, "OnMouseMove", NativeMouseButtons.None, new Point(x, model.PriceToPixel(column.Rectangle.Top, from) + 3));
            Mouse(control, "OnMouseDown", NativeMouseButtons.Left, new Point(x, model.PriceToPixel(column.Rectangle.Top, from) + 3));
            Mouse(control, "OnMouseMove", NativeMouseButtons.Left, new Point(x, model.PriceToPixel(column.Rectangle.Top, to) + 3));
            Mouse(control, "OnMouseUp", NativeMouseButtons.Left, new Point(x, model.PriceToPixel(column.Rectangle.Top, to) + 3));
        }

        var tp = sellByPrice[101d]!;
        Drag(buy, 99, 98.5);
        int Modified() { lock (vendor.Modified) return vendor.Modified.Count(m => m.OrderId == order.Id); }
        // the DOM sends the modify off its thread and, once it returns, puts the TP tool dragged along back at its price
        Assert.True(SpinWait.SpinUntil(() => Modified() == 1 && double.IsNaN((double)tp.GetType().GetProperty("ParentDraggedPrice")!.GetValue(tp)!), 60000));
        var modified = vendor.Modified.Single(m => m.OrderId == order.Id);
        Assert.Equal((98.5, 100.5), (modified.Price, modified.TakeProfit.Price));

        // the TP tool is under the mouse once the DOM's own timer has laid the column out again: dragged until the modify comes
        for (int i = 0; i < 6 && Modified() < 2; i++)
        {
            SpinWait.SpinUntil(() => sellByPrice.Contains(101d), 10000);
            Drag(sell, 101, 101.5);
            SpinWait.SpinUntil(() => Modified() >= 2, 10000);
        }
        Assert.True(Modified() >= 2);
        lock (vendor.Modified)
            modified = vendor.Modified.Last(m => m.OrderId == order.Id);
        Assert.Equal((99d, 101.5), (modified.Price, modified.TakeProfit.Price));
    }

    // When the broker rejects the modify of a dragged order, or its cancel, the order's tool is free again (it stayed
    // pending: it could no longer be dragged, nor its SL/TP edited).
    [Fact]
    public void Dom_control_order_tool_is_free_again_when_the_broker_rejects_its_modify_or_cancel()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMR" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        var account = connection.Value.BusinessObjects.Accounts.Single();
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol, Account = account }, null);
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        control.Account = account;
        var model = Field<DOMDataModelBase>(control, "dataModel");
        lock (model.ObjectSynchronizer)
            model.RecalculateItems();

        Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 99, Quantity = 1, TimeInForce = TimeInForce.GTC });
        var buy = Field<ScalperColumnRendererBase>(control, "bestBidRenderer");
        var byPrice = Field<System.Collections.IDictionary>(buy, "_visibleObjectsByPrice");
        Assert.True(SpinWait.SpinUntil(() => byPrice.Contains(99d), 60000));
        var order = Core.Instance.Orders.Single(o => o.Symbol == symbol);
        lock (vendor.Rejected)
            vendor.Rejected.Add(order.Id);
        var tool = byPrice[99d]!;
        bool Pending() => (bool)tool.GetType().GetProperty("PendingModify")!.GetValue(tool)!;
        int x = buy.Rectangle.X + buy.Rectangle.Width / 2;
        Point At(double price) => new(x, model.PriceToPixel(buy.Rectangle.Top, price) + 3);

        Mouse(control, "OnMouseMove", NativeMouseButtons.None, At(99));
        Mouse(control, "OnMouseDown", NativeMouseButtons.Left, At(99));
        Mouse(control, "OnMouseMove", NativeMouseButtons.Left, At(98.5));
        Mouse(control, "OnMouseUp", NativeMouseButtons.Left, At(98.5));
        Assert.True(SpinWait.SpinUntil(() => { lock (vendor.Modified) return vendor.Modified.Any(m => m.OrderId == order.Id); }, 60000));
        Assert.True(SpinWait.SpinUntil(() => !Pending() && byPrice.Contains(99d), 20000));

        Click(control, NativeMouseButtons.Right, At(99));
        Assert.True(SpinWait.SpinUntil(() => { lock (vendor.Cancelled) return vendor.Cancelled.Contains(order.Id); }, 60000));
        Assert.True(SpinWait.SpinUntil(() => !Pending(), 20000));
    }

    // An order shown with three take-profit levels and then updated to one keeps only that level on the ladder: the
    // levels above it are taken off from the first one no longer carried.
    [Fact]
    public void Dom_control_drops_the_take_profit_levels_an_updated_order_no_longer_carries()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOML" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        var account = connection.Value.BusinessObjects.Accounts.Single();
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol, Account = account }, null);
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        control.Account = account;

        var levels = new List<SlTpHolder> { SlTpHolder.CreateTP(101, PriceMeasurement.Absolute), SlTpHolder.CreateTP(101.5, PriceMeasurement.Absolute), SlTpHolder.CreateTP(102, PriceMeasurement.Absolute) };
        Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 99, Quantity = 1, TimeInForce = TimeInForce.GTC, TakeProfitItems = levels });
        var buy = Field<ScalperColumnRendererBase>(control, "bestBidRenderer");
        var sellByPrice = Field<System.Collections.IDictionary>(Field<ScalperColumnRendererBase>(control, "bestAskRenderer"), "_visibleObjectsByPrice");
        Assert.True(SpinWait.SpinUntil(() => sellByPrice.Contains(101d) && sellByPrice.Contains(101.5) && sellByPrice.Contains(102d), 60000));

        var order = Core.Instance.Orders.Single(o => o.Symbol == symbol);
        typeof(Vendor).GetMethod("PushMessage", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(vendor, [new MessageOpenOrder(id)
        {
            OrderId = order.Id, AccountId = DomControlTestVendor.ACCOUNT_ID, OrderTypeId = OrderType.Limit, Side = Side.Buy, TotalQuantity = 1, Price = 99,
            TimeInForce = TimeInForce.GTC, Status = OrderStatus.Opened, LastUpdateTime = DateTime.UtcNow, TakeProfit = levels[0], TakeProfitItems = [levels[0]]
        }]);
        typeof(DOMControl).Assembly.GetType("TradingPlatform.PresentationLayer.Renderers.Scalper.TradingObjectsRendererBase")!.GetMethod("AddOrder", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(buy, [order]);

        Assert.Equal((true, false, false), (sellByPrice.Contains(101d), sellByPrice.Contains(101.5), sellByPrice.Contains(102d)));
    }

    // A position opened through the core stands in the DOM's buy column as the repository's position tool at its open
    // price (painted with its side's brushes); a right click on it opens the close screen with the position; with a
    // second position at that price the row is the position group, whose right click closes both through the core.
    [Fact]
    public void Dom_control_shows_an_open_position_at_its_open_price_and_closes_a_row_of_positions_through_the_core()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMQ" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        var account = connection.Value.BusinessObjects.Accounts.Single();
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol, Account = account }, null);
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        control.Account = account;
        var model = Field<DOMDataModelBase>(control, "dataModel");
        lock (model.ObjectSynchronizer)
            model.RecalculateItems();
        var buy = Field<ScalperColumnRendererBase>(control, "bestBidRenderer");
        var byPrice = Field<System.Collections.IDictionary>(buy, "_visibleObjectsByPrice");
        void Open() => Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 1, TimeInForce = TimeInForce.Day });

        Open();
        Assert.True(SpinWait.SpinUntil(() => byPrice.Contains(100d), 60000));
        Assert.Equal("ScalperPositionTool", byPrice[100d]!.GetType().Name);
        using (var bitmap = new Bitmap(600, 400))
        using (var gr = Graphics.FromImage(bitmap))
            buy.Draw(gr);
        var position = Core.Instance.Positions.Single(p => p.Symbol == symbol);
        var row = new Point(buy.Rectangle.X + 3, model.PriceToPixel(buy.Rectangle.Top, 100) + 3);
        Click(control, NativeMouseButtons.Right, row);
        lock (Headless.Commands)
            Assert.Contains(Headless.Commands, c => c is ApplicationCommandOpenPlugin { Parameters: { } p } && p.ContainsValue(position));

        Open();
        Assert.True(SpinWait.SpinUntil(() => byPrice[100d]?.GetType().Name == "ScalperPositionGroupTool", 60000));
        var ids = Core.Instance.Positions.Where(p => p.Symbol == symbol).Select(p => p.Id).ToList();
        Click(control, NativeMouseButtons.Right, row);
        Assert.True(SpinWait.SpinUntil(() => { lock (vendor.Closed) return ids.Count == 2 && ids.All(vendor.Closed.Contains); }, 60000));
        Assert.True(SpinWait.SpinUntil(() => !byPrice.Contains(100d), 60000));
    }

    private static void Mouse(DOMControl control, string method, NativeMouseButtons button, Point point)
        => typeof(ScalperControlBase).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance)!
            .Invoke(control, [new ScalperMouseNativeEventArgs(new NativeMouseEventArgs(button, 1, point.X, point.Y, 0))]);

    // The DOM trader panel (046's LadderViewPanel), opened through its PluginInfo on the vendor's symbol, shows the book's
    // sizes in its DOM ladder; with its embedded order entry (as the host gives it), a click on an ask size cell places a
    // sell limit there through the order entry and the core.
    [Fact]
    public void Dom_trader_panel_opens_on_a_symbol_shows_the_book_and_a_click_on_an_ask_size_sells_there()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMP" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        var account = connection.Value.BusinessObjects.Accounts.Single();
        Headless.InstallApplication();
        InstallFonts();
        var panel = Assert.IsType<LadderViewPanelPlugins.LadderViewPanel>(PanelTests.FindPanels()["LadderViewPanel"].CreatePlugin());
        panel.Window = DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>();
        panel.Initialize();
        panel.Populate(null);
        panel.CurrentAccount = account;
        panel.CurrentSymbol = symbol;
        try
        {
            var control = Field<DOMControl>(panel, "ladder");
            var model = Field<DOMDataModelBase>(control, "dataModel");
            var asks = Field<ScalperColumnRendererBase>(control, "askSizeRenderer");
            // the control's own timer rebuilds the rows too: read the rows and cells under the model's lock, as it swaps them
            lock (model.ObjectSynchronizer)
            {
                model.RecalculateItems();
                var row = model.Items.ToDictionary(i => i.Price);
                Assert.Equal(("2", "4"), (asks.GetCellText(row[100]), asks.GetCellText(row[100.5])));
            }

            var entry = PanelTests.Open<OrderEntryPanel.EmbeddedOrderEntryPanel>("EmbeddedOrderEntry");
            entry.PluginState = PluginState.Populated;
            entry.CurrentSymbol = symbol;
            entry.CurrentAccount = account;
            entry.OnAsyncTimer();
            var oe = (OrderEntryPanel.ViewModels.EmbeddedOrderEntryViewModel)typeof(OrderEntryPanel.OrderEntry<OrderEntryPanel.ViewModels.EmbeddedOrderEntryViewModel, OrderEntryPanel.Views.EmbeddedOrderEntryView>)
                .GetField("ViewModel", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(entry)!;
            oe.AdditionalParameters.GetItemByName("Quantity").Value = 1d;
            typeof(LadderViewPanelPlugins.ScalperLikePanelBase).GetMethod("EmbedOe", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(panel, [entry]);

            Click(control, NativeMouseButtons.Left, new Point(asks.Rectangle.X + 3, model.PriceToPixel(asks.Rectangle.Top, 100.5) + 3));

            Assert.True(SpinWait.SpinUntil(() => vendor.Placed.Any(p => p.SymbolId == id), 60000));
            var placed = vendor.Placed.Single(p => p.SymbolId == id);
            Assert.Equal((Side.Sell, 100.5, OrderType.Limit), (placed.Side, placed.Price, placed.OrderTypeId));
            entry.Dispose();
        }
        finally
        {
            panel.Dispose();
        }
    }

    // The DOM's centre-price line (src/_'s DomCenterPriceLine): switched on with a colour in the DOM's settings, the
    // ladder draws it across the control on the lower edge of the centre price's row.
    [Fact]
    public void Dom_control_draws_its_centre_price_line_once_switched_on_in_its_settings()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMK" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol }, null);
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        var model = Field<DOMDataModelBase>(control, "dataModel");
        lock (model.ObjectSynchronizer)
            model.RecalculateItems();
        var settings = control.Settings;
        var line = settings.OfType<SettingItemGroup>().SelectMany(g => (IList<SettingItem>)g.Value).OfType<SettingItemLineOptions>().Single();
        line.Value = new LineOptions { Enabled = true, Color = Color.Red, Width = 1, LineStyle = LineStyle.Solid, WithCheckBox = true };
        control.Settings = settings;
        Assert.True(control.ShowCenterLine);

        using var bitmap = new Bitmap(600, 400);
        using (var gr = Graphics.FromImage(bitmap))
            typeof(DOMControl).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(control, [gr]);
        var centre = Field<object>(control, "scalperCenteringRenderer");
        var bounds = (Rectangle)centre.GetType().GetProperty("ControlBounds")!.GetValue(centre)!;
        var red = Enumerable.Range(0, bitmap.Height).Where(y => bitmap.GetPixel(bounds.X + bounds.Width / 2, y).ToArgb() == Color.Red.ToArgb()).ToList();
        int rowTop = model.PriceToPixel(bounds.Top, model.GetCenterPrice());
        Assert.Equal([rowTop + model.Tick_HeightPixel], red);
    }

    /// <summary>A theme whose secondary back colour (the new-order hint's plate) is magenta, every other colour gray.</summary>
    public class HintTheme : Headless
    {
        public static readonly Color Plate = Color.FromArgb(255, 200, 0, 200);

        protected override object Invoke(MethodInfo targetMethod, object[] args)
            => targetMethod.Name switch
            {
                "get_SecondaryBackColor" => Plate,
                "get_SelectedTheme" => DispatchProxy.Create<ITheme, HintTheme>(),
                _ when targetMethod.ReturnType == typeof(Color) => Color.Gray,
                _ => base.Invoke(targetMethod, args),
            };
    }

    public class HintApplication : DispatchProxy
    {
        public IApplication Inner;
        private readonly IThemesManager themes = DispatchProxy.Create<IThemesManager, HintTheme>();

        protected override object Invoke(MethodInfo targetMethod, object[] args)
            => targetMethod.Name == "get_Themes" ? this.themes : targetMethod.Invoke(this.Inner, args);
    }

    // The DOM's new-order hint is src/_'s OrderHintRenderer on the control: with the mouse over a bid size cell it takes
    // the order the panel would place there (one lot of the control's order type) on the control's tick and draws it on
    // a plate of the theme's secondary back colour right below the cursor; switched off in the settings, it draws none.
    [Fact]
    public void Dom_control_new_order_hint_shows_beside_the_cursor_over_a_size_cell()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMH" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        var headless = Headless.InstallApplication();
        InstallFonts();
        var themed = DispatchProxy.Create<IApplication, HintApplication>();
        ((HintApplication)(object)themed).Inner = headless;
        typeof(Application).GetProperty(nameof(Application.Instance))!.SetValue(null, themed);
        try
        {
            using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol }, null);
            control.Initialize();
            control.Populate();
            control.Symbol = symbol;
            control.ShowNewOrderTradingToolTip = true;
            control.OnThemeChanged(); // the hint's font and plate come with the theme
            var model = Field<DOMDataModelBase>(control, "dataModel");
            lock (model.ObjectSynchronizer)
                model.RecalculateItems();
            var bids = Field<ScalperColumnRendererBase>(control, "bidSizeRenderer");

            // pixels of the plate's colour on the hint's place below the cursor
            int PlatePixels(Point cursor)
            {
                var move = new ScalperMouseNativeEventArgs(new NativeMouseEventArgs(NativeMouseButtons.None, 0, cursor.X, cursor.Y, 0));
                typeof(ScalperControlBase).GetMethod("OnMouseMove", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(control, [move]);
                control.OnTimerTick();
                using var bitmap = new Bitmap(600, 400);
                using (var gr = Graphics.FromImage(bitmap))
                    typeof(DOMControl).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(control, [gr]);
                return Enumerable.Range(cursor.X + 10, 12).Sum(x => Enumerable.Range(cursor.Y + 18, 15).Count(y => bitmap.GetPixel(x, y).ToArgb() == HintTheme.Plate.ToArgb()));
            }

            // over the bid size cell of the row at 100 (the ladder's rows below it are not of the plate's colour)
            var cursor = new Point(bids.Rectangle.X + 3, model.PriceToPixel(bids.Rectangle.Top, 100) + 3);
            var shown = PlatePixels(cursor);
            Assert.Equal((100d, true), (control.MouseOnPrice, shown > 100));
            control.ShowNewOrderTradingToolTip = false;
            Assert.Equal(0, PlatePixels(cursor));
        }
        finally
        {
            typeof(Application).GetProperty(nameof(Application.Instance))!.SetValue(null, headless);
        }
    }

    // A working limit order stands in the DOM's buy column at its price, labelled with the limit-order label set in the
    // DOM's settings (the order labels are CustomScalper's SmartViewStrings, which pick the label by the order's type id).
    [Fact]
    public void Dom_control_labels_a_working_limit_order_with_the_label_set_in_its_settings()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOML" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        var account = connection.Value.BusinessObjects.Accounts.Single();
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol, Account = account }, null);
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        control.Account = account;
        var settings = control.Settings;
        static IEnumerable<SettingItem> All(IEnumerable<SettingItem> items)
            => items.SelectMany(i => i is SettingItemGroup g ? All((IList<SettingItem>)g.Value) : [i]);
        All(settings).Single(i => i.Name == "{strings.g_ordersTypes}").Value = "BUY-LIMIT";
        control.Settings = settings;

        Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 99, Quantity = 2, TimeInForce = TimeInForce.GTC });

        var byPrice = Field<System.Collections.IDictionary>(Field<object>(control, "bestBidRenderer"), "_visibleObjectsByPrice");
        Assert.True(SpinWait.SpinUntil(() => byPrice.Contains(99d), 60000));
        var order = byPrice[99d]!;
        var texts = (IEnumerable<object>)order.GetType().GetProperty("ToolInfoText", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(order)!;
        Assert.Equal("BUY-LIMIT 2", string.Join(" ", texts.Select(t => t.GetType().GetField("Text")?.GetValue(t) ?? t.GetType().GetProperty("Text")!.GetValue(t))));
    }

    // The DOM's book columns are src/_'s own (SizeColumn, the orders count CountRenderer, the cumulative count CumulativeCountRenderer): with no
    // totals from the feed the size columns total the book's sides, the count column shows each level's orders (one quote
    // each) and the bid cumulative count column the orders summed from the best bid down.
    [Fact]
    public void Dom_control_book_columns_total_the_sizes_and_count_the_orders_of_each_level()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMB" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol }, new FormattedValueProvider());
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        var model = Field<DOMDataModelBase>(control, "dataModel");
        var column = (string name) => Field<ScalperColumnRendererBase>(control, name);
        var cumulative = column("bidCummulativeCountRenderer");
        // the control's own timer rebuilds the rows too: read the rows and cells under the model's lock, as it swaps them
        lock (model.ObjectSynchronizer)
        {
            model.RecalculateItems();
            var row = model.Items.ToDictionary(i => i.Price);
            Assert.Equal((16d, 10d, 6d), (column("sizeRenderer").TotalValue, column("bidSizeRenderer").TotalValue, column("askSizeRenderer").TotalValue));
            Assert.Equal(("1", "1", 4d), (column("countRenderer").GetCellText(row[99]), column("countRenderer").GetCellText(row[100]), column("countRenderer").TotalValue));
            Assert.Equal(("1", "2", null), (cumulative.GetCellText(row[99.5]), cumulative.GetCellText(row[99]), cumulative.GetCellText(row[100])));
        }
    }

    // The DOM's book-changes columns are src/_'s own (ScalperLiquidityChangesRenderer on ScalperRendererWithTradesProfile, fed by the model's
    // liquidity changes): in the bid changes column, with its rise/fall colours set in its settings, a level whose size
    // grew is written in the rise colour, one whose size then fell in the fall colour.
    [Fact]
    public void Dom_control_bid_book_changes_column_writes_a_grown_level_in_the_rise_colour_and_a_shrunk_one_in_the_fall_colour()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMQ" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol }, new FormattedValueProvider());
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        control.ShowBidLiquidityChanges = true;
        var column = Field<ScalperColumnRendererBase>(control, "bidLiquidityChangesRenderer");
        var settings = column.Settings;
        // the rise/fall text colours (their hidden key 남낳: a marker of its index)
        settings.OfType<SettingItemPairColor>().Single(i => i.Name == "{qf#4828}").Value = new PairColor(Color.Green, Color.Red, null, null);
        column.Settings = settings;
        var model = Field<DOMDataModelBase>(control, "dataModel");
        lock (model.ObjectSynchronizer)
            model.RecalculateItems();
        Assert.True(SpinWait.SpinUntil(() =>
        {
            vendor.SendBook(id, [(99.5, 3), (99, 5)], [(100, 2), (100.5, 4)]);
            lock (model.ObjectSynchronizer)
            {
                model.RecalculateItems();
                return model.Items.Any(i => i.Price == 99 && i.Size == 5);
            }
        }, 60000));

        using var bitmap = new Bitmap(600, 400);
        using (var gr = Graphics.FromImage(bitmap))
            typeof(DOMControl).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(control, [gr]);
        var theme = Application.Instance.Themes.SelectedTheme;
        // pixels of the row in the column where red (or green) stands out (the text is drawn smoothed over the row)
        int Count(double price, Func<Color, int> channel)
        {
            int top = model.PriceToPixel(column.Rectangle.Top, price);
            return Enumerable.Range(column.Rectangle.X, column.Rectangle.Width).Sum(x => Enumerable.Range(top, model.Tick_HeightPixel)
                .Select(y => bitmap.GetPixel(x, y)).Count(c => channel(c) - (c.R + c.G + c.B - channel(c)) / 2 > 60));
        }
        Assert.True(column.Rectangle.Width > 0);
        Assert.Equal((true, 0), (Count(99, c => c.R) > 0, Count(99, c => c.G)));
        Assert.Equal((true, 0), (Count(99.5, c => c.G) > 0, Count(99.5, c => c.R)));
    }

    // The DOM's P/L column is Plugins/Scalper's PnlColumn: with a long position of 2 lots opened at 99.5 on the account's
    // one net position, each row shows the amount the position makes if closed at that price (in the symbol's quoting
    // currency), the rows past the open price a profit and those below it a loss.
    [Fact]
    public void Dom_control_pnl_column_shows_the_positions_result_at_each_price()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMN" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        var account = connection.Value.BusinessObjects.Accounts.Single();
        vendor.SendPosition(id, "P" + id, Side.Buy, 2, 99.5);
        Assert.True(SpinWait.SpinUntil(() => Core.Instance.Positions.Any(p => p.Symbol == symbol), 60000));
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol, Account = account }, new FormattedValueProvider());
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        control.Account = account;
        control.ShowProfitLoss = true;
        var model = Field<DOMDataModelBase>(control, "dataModel");
        lock (model.ObjectSynchronizer)
            model.RecalculateItems();
        var column = Field<ScalperColumnRendererBase>(control, "profitLossRenderer");
        var settings = column.Settings;
        settings.OfType<SettingItemPairColor>().Single(i => i.Name == "{LocalStrings.InProfitSetting}").Value = new PairColor(Color.Black, Color.Green, null, null);
        settings.OfType<SettingItemPairColor>().Single(i => i.Name == "{LocalStrings.InLossSetting}").Value = new PairColor(Color.Black, Color.Red, null, null);
        settings.OfType<SettingItemColor>().Single(i => i.Name == "{LocalStrings.OutProfitSetting}").Value = Color.Green;
        settings.OfType<SettingItemColor>().Single(i => i.Name == "{LocalStrings.OutLossSetting}").Value = Color.Red;
        column.Settings = settings;

        using var bitmap = new Bitmap(600, 400);
        using (var gr = Graphics.FromImage(bitmap))
            typeof(DOMControl).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(control, [gr]);
        // pixels of the row in the column where red (or green) stands out
        int Count(double price, Func<Color, int> channel)
        {
            int top = model.PriceToPixel(column.Rectangle.Top, price);
            return Enumerable.Range(column.Rectangle.X, column.Rectangle.Width).Sum(x => Enumerable.Range(top, model.Tick_HeightPixel)
                .Select(y => bitmap.GetPixel(x, y)).Count(c => channel(c) - (c.R + c.G + c.B - channel(c)) / 2 > 60));
        }
        Assert.True(column.Rectangle.Width > 0);
        Assert.Equal((true, 0), (Count(100.5, c => c.G) > 0, Count(100.5, c => c.R)));
        Assert.Equal((true, 0), (Count(99, c => c.R) > 0, Count(99, c => c.G)));
    }

    // In the P/L column's percent mode a row shows the position's return at that price: a long position of 2 lots opened
    // at 99.5 makes 1 / 99.5 = 1.005% at 100.5, whatever its quantity.
    [Fact]
    public void Dom_control_pnl_column_in_percent_mode_shows_the_return_on_the_open_price()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMP" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        var account = connection.Value.BusinessObjects.Accounts.Single();
        vendor.SendPosition(id, "P" + id, Side.Buy, 2, 99.5);
        Assert.True(SpinWait.SpinUntil(() => Core.Instance.Positions.Any(p => p.Symbol == symbol), 60000));
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol, Account = account }, new FormattedValueProvider());
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        control.Account = account;
        control.ShowProfitLoss = true;
        var column = Field<ScalperColumnRendererBase>(control, "profitLossRenderer");
        var settings = column.Settings;
        settings.OfType<SettingItemSelectorLocalized>().Single(i => i.Name == "{LocalStrings.DisplayModeSetting}").Value = 1; // percent
        column.Settings = settings;

        object[] args = [100.5, 0.5, 1, null, null];
        Assert.True((bool)column.GetType().GetMethod("TryGetCellValue", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(column, args)!);
        Assert.Equal(1.005, (double)args[3], 3);
    }

    // The DOM's recent last-trade size column is Plugins/Scalper/Columns' RecentLastTradeSizeColumn: after the price
    // traded up, the last price's row is filled with the column's buy colour (set in its settings) and no other row is.
    [Fact]
    public void Dom_control_recent_last_trade_size_column_marks_the_last_price_in_the_buy_colour_after_a_rise()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMT" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol }, new FormattedValueProvider());
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        control.ShowRecentLastTradeSize = true;
        var column = Field<ScalperColumnRendererBase>(control, "recentLastTradeSizeRenderer");
        var settings = column.Settings;
        settings.OfType<SettingItemPairColor>().Single(i => i.Name == "{InternalSettingNames.ScalperBuyBuy}").Value = new PairColor(Color.Black, Color.Green, null, null);
        column.Settings = settings;
        var model = Field<DOMDataModelBase>(control, "dataModel");
        vendor.SendTrade(id, 100, 2, AggressorFlag.Buy);
        vendor.SendTrade(id, 100.5, 3, AggressorFlag.Buy);
        Assert.True(SpinWait.SpinUntil(() =>
        {
            lock (model.ObjectSynchronizer)
            {
                model.RecalculateItems();
                return model.Items.Any(i => i.Price == 100.5 && i.AdditionalType.HasFlag(ScalperDataItemAdditionalType.Last));
            }
        }, 60000));

        using var bitmap = new Bitmap(600, 400);
        using (var gr = Graphics.FromImage(bitmap))
            typeof(DOMControl).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(control, [gr]);
        // pixels of the row in the column where green stands out
        int Green(double price)
        {
            int top = model.PriceToPixel(column.Rectangle.Top, price);
            return Enumerable.Range(column.Rectangle.X, column.Rectangle.Width).Sum(x => Enumerable.Range(top, model.Tick_HeightPixel)
                .Select(y => bitmap.GetPixel(x, y)).Count(c => c.G - (c.R + c.B) / 2 > 60));
        }
        Assert.True(column.Rectangle.Width > 0);
        Assert.Equal((true, 0), (Green(100.5) > 0, Green(100)));
    }

    // The DOM's recent bid trade-size column is src/ScalperPriceLadder's BidCumulativeColumnBase: the volume sold (traded
    // at the bid) at each price since a reset, from the DOM model's recent cumulative levels, with the side's total, drawn
    // as bars to scale with their texts; the control's reset of that side (the handler the column's menu hands on) starts
    // the count over.
    [Fact]
    public void Dom_control_recent_bid_trade_size_column_sums_the_volume_sold_at_each_price_until_its_reset()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMR" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol }, new FormattedValueProvider());
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        control.ShowRecentBidTradeSize = true;
        control.OnThemeChanged(); // the column's brushes come with the theme
        var column = Field<ScalperColumnRendererBase>(control, "recentBidTradeSizeRenderer");
        var model = Field<DOMDataModelBase>(control, "dataModel");
        double Sold(double price) => (double)column.GetType().GetMethod("GetData")!.Invoke(column, [price])!;
        vendor.SendTrade(id, 99.5, 2, AggressorFlag.Sell);
        vendor.SendTrade(id, 99.5, 3, AggressorFlag.Sell);
        vendor.SendTrade(id, 99, 4, AggressorFlag.Sell);
        vendor.SendTrade(id, 100, 6, AggressorFlag.Buy);
        Assert.True(SpinWait.SpinUntil(() => column.TotalValue == 9, 60000));
        Assert.Equal((5d, 4d, 0d), (Sold(99.5), Sold(99), Sold(100)));

        lock (model.ObjectSynchronizer)
            model.RecalculateItems();
        using (var bitmap = new Bitmap(600, 400))
        using (var gr = Graphics.FromImage(bitmap))
        {
            typeof(DOMControl).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(control, [gr]);
            column.Draw(gr); // the levels' bars and texts
        }
        Assert.True(column.Rectangle.Width > 0);
        control.ResetRecentCumulativeSizeColumns(RecentCumulativeLevelType.Bid);
        Assert.Equal(0d, column.TotalValue);
    }

    // The DOM's comment column is src/_'s price notes column (OrderCommentRenderer): a click on a row asks the host to open the note
    // editor over it (an open-plugin command carrying the note and a callback); the text entered there becomes the row's
    // note, which the row's menu then offers to edit or remove (besides clearing all notes).
    [Fact]
    public void Dom_control_notes_column_keeps_the_note_entered_for_a_row()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMO" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol }, new FormattedValueProvider());
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        control.ShowComments = true;
        var model = Field<DOMDataModelBase>(control, "dataModel");
        lock (model.ObjectSynchronizer)
            model.RecalculateItems();
        var column = Field<ScalperColumnRendererBase>(control, "scalperOrderCommentRenderer");
        var row = new Point(column.Rectangle.X + 3, model.PriceToPixel(column.Rectangle.Top, 99) + 3);
        int MenuItems() => column.GetMenuItems(new NativeMouseEventArgs(NativeMouseButtons.Right, 1, row.X, row.Y, 0)).Count();
        Assert.Equal(1, MenuItems());

        Click(control, NativeMouseButtons.Left, row);
        ApplicationCommandOpenPlugin editor;
        lock (Headless.Commands)
            editor = Headless.Commands.OfType<ApplicationCommandOpenPlugin>().Last(c => c.Parameters != null && c.Parameters.Values.OfType<SettingItemString>().Any());
        editor.Parameters.Values.OfType<Action<object>>().Single()("support");

        Assert.Equal(4, MenuItems());
        Assert.Equal(1, column.GetMenuItems(new NativeMouseEventArgs(NativeMouseButtons.Right, 1, row.X, model.PriceToPixel(column.Rectangle.Top, 100.5) + 3, 0)).Count());
    }

    // The DOM's volume-analysis columns are src/_'s volume profile of a range (VolumeAnalysisRenderer): shown, the volume column adds up
    // the trades of its range (the last day) from the symbol's history, and each price's bar is as wide as its share of
    // the greatest: 6 lots at 100 fill the column, 2 at 99.5 a third of it, none at 99 nothing.
    [Fact]
    public void Dom_control_volume_analysis_column_draws_the_volume_traded_at_each_price_from_the_history()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMV" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        lock (vendor.History)
            vendor.History.AddRange([new Last(id, 100, 4, DateTime.UtcNow.AddHours(-2)) { AggressorFlag = AggressorFlag.Buy },
                new Last(id, 100, 2, DateTime.UtcNow.AddHours(-1)) { AggressorFlag = AggressorFlag.Sell }, new Last(id, 99.5, 2, DateTime.UtcNow.AddHours(-1)) { AggressorFlag = AggressorFlag.Sell }]);
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol }, new FormattedValueProvider());
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        var column = Field<ScalperColumnRendererBase>(control, "volumeAnalysisRenderer2");
        var settings = column.Settings;
        // the volume colours (text black, bar green), no point of control or value area of their own colours
        settings.OfType<SettingItemPairColor>().Single(i => i.Name == "{ScalperResource.ProfilePositiveDeltaColor}").Value = new PairColor(Color.Black, Color.Green, null, null);
        settings.OfType<SettingItemPairColor>().Single(i => i.Name == "{ScalperResource.ProfileVolumeColor}").Checked = false;
        settings.Single(i => i.Name == "{ScalperResource.ProfileShowValueArea}").Value = false;
        settings.Single(i => i.Name == "{ScalperResource.ShowVolumeProfile}2").Value = true;
        column.Settings = settings;
        typeof(DOMControl).GetMethod("LayoutRenderers", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(control, null);
        var model = Field<DOMDataModelBase>(control, "dataModel");
        Assert.True(SpinWait.SpinUntil(() =>
        {
            column.TickAsync();
            return column.TotalValue == 8;
        }, 60000));
        lock (model.ObjectSynchronizer)
            model.RecalculateItems();

        using var bitmap = new Bitmap(600, 400);
        using (var gr = Graphics.FromImage(bitmap))
            typeof(DOMControl).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(control, [gr]);
        // the columns of the row's bar: where green stands out in the row
        int Bar(double price)
        {
            int top = model.PriceToPixel(column.Rectangle.Top, price);
            return Enumerable.Range(column.Rectangle.X, column.Rectangle.Width).Count(x => Enumerable.Range(top + 1, model.Tick_HeightPixel - 2)
                .Select(y => bitmap.GetPixel(x, y)).Any(c => c.G - (c.R + c.B) / 2 > 60));
        }
        Assert.True(column.Rectangle.Width > 0);
        Assert.Equal((column.Rectangle.Width / 3, 0), (Bar(99.5), Bar(99)));
        Assert.InRange(Bar(100), column.Rectangle.Width - 2, column.Rectangle.Width);
    }

    // The DOM's volume-profile table is src/_'s SimpleVolsProfileColumn: shown, it draws the core's volume profile of
    // its range (the day so far) from the symbol's history as a footprint: the price bought at (its field, Ask) is filled,
    // a price never traded is not.
    [Fact]
    public void Dom_control_volume_profile_table_draws_the_footprint_of_the_history_trades()
    {
        var vendor = (DomControlTestVendor)connection.Value.Vendor;
        string id = "DOMF" + Guid.NewGuid().ToString("N")[..6];
        vendor.SendSymbol(id, 99.5, 100);
        vendor.SendBook(id, [(99.5, 3), (99, 7)], [(100, 2), (100.5, 4)]);
        lock (vendor.History)
            vendor.History.Add(new Last(id, 100, 4, DateTime.UtcNow.Date.AddTicks((DateTime.UtcNow - DateTime.UtcNow.Date).Ticks / 2)) { AggressorFlag = AggressorFlag.Buy });
        var symbol = connection.Value.BusinessObjects.GetSymbol(id);
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters { Symbol = symbol }, new FormattedValueProvider());
        control.Initialize();
        control.Populate();
        control.Symbol = symbol;
        var column = Field<ScalperColumnRendererBase>(control, "volumeAnalysisTableRenderer");
        column.Visible = true;
        typeof(DOMControl).GetMethod("LayoutRenderers", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(control, null);
        var model = Field<DOMDataModelBase>(control, "dataModel");
        lock (model.ObjectSynchronizer)
            model.RecalculateItems();

        using var bitmap = new Bitmap(600, 400);
        void Draw()
        {
            using var gr = Graphics.FromImage(bitmap);
            typeof(DOMControl).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(control, [gr]);
        }
        // the column as drawn before its profile is loaded; then the pixels of a row that differ from it
        Draw();
        using var before = (Bitmap)bitmap.Clone();
        int Drawn(double price)
        {
            int top = model.PriceToPixel(column.Rectangle.Top, price);
            return Enumerable.Range(column.Rectangle.X + 1, column.Rectangle.Width - 2).Count(x => Enumerable.Range(top + 1, model.Tick_HeightPixel - 2)
                .Any(y => bitmap.GetPixel(x, y) != before.GetPixel(x, y)));
        }
        Assert.True(column.Rectangle.Width > 0);
        Assert.True(SpinWait.SpinUntil(() =>
        {
            column.TickAsync();
            Draw();
            return Drawn(100) > 0;
        }, 60000));
        Assert.Equal(0, Drawn(99));
    }

    // The volume-profile table's menu (its field choices) opens on a DOM with no symbol yet (it threw: the symbol's
    // volume type was read with no symbol).
    [Fact]
    public void Dom_control_volume_profile_table_menu_opens_with_no_symbol()
    {
        Headless.InstallApplication();
        InstallFonts();
        using var control = new DOMControl(DispatchProxy.Create<INativeWindow, DomSurfaceChartTests.SizedHeadless>(), new OrderParameters(), new FormattedValueProvider());
        control.Initialize();
        control.Populate();
        var column = Field<ScalperColumnRendererBase>(control, "volumeAnalysisTableRenderer");

        var items = (IEnumerable<NativeMenuItem>)column.GetType().GetMethod("냭")!.Invoke(column, null);

        Assert.NotEmpty(items!);
    }
}
