using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Renderers.Table;
using OrdersPanelPlugin = OrdersPanel.Orders.OrdersPanel;
using PositionsPanelPlugin = OrdersPanel.Positions.PositionsPanel;
using WatchlistPanelPlugin = WatchlistPanel.WatchlistPanel;

namespace Panels.Tests;

/// <summary>The orders panels' broker: working orders and positions the tests push; cancel, close, modify and market
/// orders answered as a broker does (a market order opens a position, a stop or limit rests in the book).</summary>
public class OrdersTestVendor : Vendor
{
    public const string VENDOR_NAME = "Orders panels vendor";
    public const string ACCOUNT_ID = "ORD-ACCOUNT";
    public readonly List<string> Cancelled = new();
    public readonly List<string> Closed = new();
    public readonly List<PlaceOrderRequestParameters> Placed = new();
    public readonly List<ModifyOrderRequestParameters> Modified = new();
    private int lastId;

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => new List<MessageAccount> { new() { AccountId = ACCOUNT_ID, AccountName = ACCOUNT_ID, Balance = 10000 } };

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        => new List<OrderType> { new MarketOrderType(TimeInForce.Day), new LimitOrderType(TimeInForce.GTC), new StopOrderType(TimeInForce.GTC), new TrailingStopOrderType(TimeInForce.GTC) };

    public Symbol AddSymbol(string prefix, double bid, double ask)
    {
        string id = prefix + Interlocked.Increment(ref this.lastId);
        this.PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.01, LotSize = 1, LotStep = 1, MinLot = 1, MaxLot = 100, HistoryType = HistoryType.BidAsk });
        this.Quote(id, bid, ask);
        return OrdersMarket.Connection.BusinessObjects.GetSymbol(id);
    }

    public void Quote(string id, double bid, double ask) => this.PushMessage(new Quote(id, bid, 1, ask, 1, DateTime.UtcNow));

    public string WorkingOrder(Symbol symbol, string orderTypeId, Side side, double price, string positionId = null)
    {
        string id = "O" + Interlocked.Increment(ref this.lastId);
        this.PushMessage(new MessageOpenOrder(symbol.Id)
        {
            OrderId = id, AccountId = ACCOUNT_ID, OrderTypeId = orderTypeId, Side = side, TotalQuantity = 1, Price = price, TriggerPrice = price,
            TimeInForce = TimeInForce.GTC, Status = OrderStatus.Opened, PositionId = positionId, LastUpdateTime = DateTime.UtcNow
        });
        return id;
    }

    public string OpenPosition(Symbol symbol, Side side, double quantity, double price, string id = null)
    {
        id ??= "P" + Interlocked.Increment(ref this.lastId);
        this.PushMessage(new MessageOpenPosition(symbol.Id) { PositionId = id, AccountId = ACCOUNT_ID, Side = side, Quantity = quantity, OpenPrice = price, OpenTime = DateTime.UtcNow });
        return id;
    }

    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
    {
        lock (this.Cancelled)
            this.Cancelled.Add(parameters.OrderId);
        this.PushMessage(new MessageCloseOrder { OrderId = parameters.OrderId });
        return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
    }

    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
    {
        lock (this.Closed)
            this.Closed.Add(parameters.PositionId);
        this.PushMessage(new MessageClosePosition { PositionId = parameters.PositionId });
        return TradingOperationResult.CreateSuccess(parameters.RequestId);
    }

    public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
    {
        lock (this.Modified)
            this.Modified.Add(parameters);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
    }

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        lock (this.Placed)
            this.Placed.Add(parameters);
        if (parameters.OrderTypeId == OrderType.Market)
            return TradingOperationResult.CreateSuccess(parameters.RequestId, this.OpenPosition(parameters.Symbol, parameters.Side, parameters.Quantity, parameters.Symbol.Ask));
        return TradingOperationResult.CreateSuccess(parameters.RequestId,
            this.WorkingOrder(parameters.Symbol, parameters.OrderTypeId, parameters.Side, parameters.TriggerPrice, parameters.PositionId));
    }
}

public static class OrdersMarket
{
    private static readonly Lazy<Connection> connection = new(() =>
    {
        Core.Instance.Initialize();
        var info = new ConnectionInfo { Name = "Orders panels tests", VendorName = OrdersTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var result = Core.Instance.Connections.CreateConnection(info);
        result.Connect();
        Assert.True(result.Connected);
        return result;
    });

    public static Connection Connection => connection.Value;

    public static OrdersTestVendor Vendor => (OrdersTestVendor)Connection.Vendor;
}

public class OrdersPanelsTests
{
    private static OrdersTestVendor Vendor => OrdersMarket.Vendor;

    private static TableItem Row(Table table, string uniqueId) => table.RowsArray.SingleOrDefault(r => r.item?.ItemId == uniqueId)?.item;

    [Fact]
    public void Orders_panel_lists_working_orders_and_its_cancel_hotkey_cancels_the_selected_one_through_the_core()
    {
        var symbol = Vendor.AddSymbol("ORD", 10.00, 10.02);
        string id = Vendor.WorkingOrder(symbol, OrderType.Limit, Side.Buy, 9.50);
        var panel = TablePanelHost.Open<OrdersPanelPlugin>("OrdersPanel");

        string uniqueId = OrdersMarket.Connection.Id + "|" + id;
        var row = Row(panel.Table, uniqueId);
        Assert.NotNull(row);
        Assert.Equal(symbol.Name, row.GetCellValue(1).value);
        Assert.Equal("9.50", row.GetCellValue(11).formatted);

        panel.Table.SelectRow(uniqueId);
        OrdersPanelPlugin.Hotkeys.OfType<OrdersPanel.Orders.CloseSelectedOrdersHotkey>().Single().Action(panel);

        Assert.True(SpinWait.SpinUntil(() => Row(panel.Table, uniqueId) == null, 60000));
        Assert.Contains(id, Vendor.Cancelled);
        Assert.Null(Core.Instance.GetOrderById(id));
    }

    [Fact]
    public void Positions_panel_lists_positions_closes_the_selected_one_and_keeps_it_as_closed()
    {
        var symbol = Vendor.AddSymbol("POS", 20.00, 20.04);
        string id = Vendor.OpenPosition(symbol, Side.Sell, 3, 20.50);
        var panel = TablePanelHost.Open<PositionsPanelPlugin>("PositionsPanel");

        string uniqueId = OrdersMarket.Connection.Id + "|" + id;
        var row = Row(panel.Table, uniqueId);
        Assert.Equal(-3.0, row.GetCellValue(7).value);
        Assert.Equal(20.04, row.GetCellValue(9).value); // a short closes at the ask

        panel.Table.SelectRow(uniqueId);
        PositionsPanelPlugin.Hotkeys.OfType<OrdersPanel.Positions.CloseSelectedPositionsHotkey>().Single().Action(panel);

        Assert.True(SpinWait.SpinUntil(() => Row(panel.Table, uniqueId)?.DataObject is ClosedPosition, 60000));
        Assert.Contains(id, Vendor.Closed);
        Assert.Null(Core.Instance.GetPositionById(id));
        Assert.Equal(loc._("Closed"), Row(panel.Table, uniqueId).GetCellValue(24).formatted);
    }

    [Fact]
    public void A_closed_position_leaves_the_closed_list_when_a_position_of_its_id_opens_again()
    {
        var symbol = Vendor.AddSymbol("REO", 5, 5.01);
        string id = Vendor.OpenPosition(symbol, Side.Buy, 1, 5);
        var removed = new List<Position>();
        Action<Position> onRemoved = p => removed.Add(p);
        Core.Instance.ClosedPositionRemoved += onRemoved;
        try
        {
            Core.Instance.ClosePosition(Core.Instance.GetPositionById(id));
            var closed = Assert.Single(Core.Instance.ClosedPositions, c => c.Id == id);
            Assert.Equal(5.0, closed.LastTradedPrice); // no last price: the price it would have closed at (the bid)

            Vendor.OpenPosition(symbol, Side.Buy, 1, 5.2, id);

            Assert.DoesNotContain(Core.Instance.ClosedPositions, c => c.Id == id);
            Assert.Same(closed, Assert.Single(removed, p => p.Id == id));
        }
        finally
        {
            Core.Instance.ClosedPositionRemoved -= onRemoved;
        }
    }

    [Fact]
    public void Break_even_is_refused_until_the_price_passes_it_then_places_a_stop_at_the_open_price_plus_the_offset()
    {
        var symbol = Vendor.AddSymbol("BE", 100.00, 100.02);
        var position = Core.Instance.GetPositionById(Vendor.OpenPosition(symbol, Side.Buy, 2, 100.00));

        Assert.Equal(AdvancedTradingOperationResultStatus.Error, Core.Instance.AdvancedTradingOperations.BreakEven(position, 2, "test").Status);

        Vendor.Quote(symbol.Id, 100.10, 100.12);
        Assert.Equal(AdvancedTradingOperationResultStatus.Success, Core.Instance.AdvancedTradingOperations.BreakEven(position, 2, "test").Status);

        var stop = Assert.Single(Vendor.Placed, p => p.Symbol == symbol);
        Assert.Equal((Side.Sell, OrderType.Stop, 100.02, 2.0, position.Id), (stop.Side, stop.OrderTypeId, stop.TriggerPrice, stop.Quantity, stop.PositionId));
        // the stop now closes the position: a second break-even moves it instead of placing another
        Assert.Equal(stop.TriggerPrice, position.StopLoss.TriggerPrice);
        Assert.Equal(AdvancedTradingOperationResultStatus.Success, Core.Instance.AdvancedTradingOperations.BreakEven(position, 0, "test").Status);
        Assert.Equal(100.00, Assert.Single(Vendor.Modified, m => m.OrderId == position.StopLoss.Id).TriggerPrice);
    }

    [Fact]
    public void A_new_trailing_stop_set_as_an_offset_trails_by_that_offset()
    {
        var symbol = Vendor.AddSymbol("TRL", 50.00, 50.02);
        var position = Core.Instance.GetPositionById(Vendor.OpenPosition(symbol, Side.Buy, 1, 50.00));

        OrdersPanel.Positions.PositionOperations.ModifyStopLoss(position, SlTpHolder.CreateSL(20, PriceMeasurement.Offset, isTrailing: true));

        Assert.True(SpinWait.SpinUntil(() => { lock (Vendor.Placed) return Vendor.Placed.Any(p => p.Symbol == symbol); }, 60000));
        var stop = Vendor.Placed.Single(p => p.Symbol == symbol);
        Assert.Equal((OrderType.TrailingStop, Side.Sell, 20.0), (stop.OrderTypeId, stop.Side, stop.TrailOffset));
    }

    [Fact]
    public void Reversing_closes_the_position_and_opens_its_quantity_on_the_other_side_at_market()
    {
        var symbol = Vendor.AddSymbol("REV", 7.00, 7.01);
        string id = Vendor.OpenPosition(symbol, Side.Buy, 4, 6.90);

        Assert.Equal(AdvancedTradingOperationResultStatus.Success,
            Core.Instance.AdvancedTradingOperations.ReversePosition(symbol, OrdersMarket.Connection.BusinessObjects.GetAccount(OrdersTestVendor.ACCOUNT_ID), "test").Status);

        Assert.Contains(id, Vendor.Closed);
        var reversed = Assert.Single(Core.Instance.Positions, p => p.Symbol == symbol);
        Assert.Equal((Side.Sell, 4.0), (reversed.Side, reversed.Quantity));
    }

    private sealed class DraggedSymbol : ICurrentSymbol
    {
        public Symbol CurrentSymbol { get; set; }
    }

    [Fact]
    public void Watchlist_shows_its_symbols_quotes_and_a_dropped_symbol_adds_a_row()
    {
        var first = Vendor.AddSymbol("WL", 3.10, 3.12);
        var panel = TablePanelHost.Open<WatchlistPanelPlugin>("WatchlistPanel", new TradingPlatform.PresentationLayer.Plugins.PluginParameters("PARAMETER", new[] { first }));
        TableItem RowOf(Symbol symbol) => panel.Table.RowsArray.Select(r => r.item).FirstOrDefault(i => i?.CurrentSymbol == symbol);

        // the rows are populated on the panel's loader thread: then they follow the symbol's quotes
        Assert.True(SpinWait.SpinUntil(() => RowOf(first)?.GetCellValue(9).formatted == "3.10", 60000));
        Vendor.Quote(first.Id, 3.15, 3.16);
        Assert.Equal(("3.15", "3.16"), (RowOf(first).GetCellValue(9).formatted, RowOf(first).GetCellValue(11).formatted));

        var second = Vendor.AddSymbol("WL", 8.00, 8.05);
        panel.OnDragDrop(new NativeDragEventArgs(this, new object[] { new DraggedSymbol { CurrentSymbol = second } }, default));

        Assert.True(SpinWait.SpinUntil(() => RowOf(second)?.GetCellValue(11).formatted == "8.05", 60000));
        Assert.Equal(2, panel.Table.RowsArray.Count(r => r.item?.CurrentSymbol != null));
    }
}
