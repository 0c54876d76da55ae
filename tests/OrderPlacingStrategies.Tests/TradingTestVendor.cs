using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace OrderPlacingStrategies.Tests;

/// <summary>
/// The tests' broker: a vendor the core finds in the test's folder and connects like any other, with one account, the
/// symbols the tests add, and its own order matching. Market orders fill at once at the ask (buy) or bid (sell); limit
/// and stop orders wait for a quote that reaches them (or a test's FillOrder). Fills make trades and one net position
/// per symbol; an order's stop-loss and take-profit become an OCO pair of orders when it fills. Every request is kept.
/// </summary>
public class TradingTestVendor : Vendor
{
    public const string VENDOR_NAME = "Order placing test vendor";
    public const string ACCOUNT_ID = "TEST-ACCOUNT";

    private readonly object locker = new();
    private readonly Dictionary<string, (double bid, double ask)> quotes = new();
    private readonly Dictionary<string, MessageOpenOrder> working = new();
    private readonly Dictionary<string, List<SlTpHolder>> pendingBrackets = new();
    private readonly Dictionary<string, MessageOpenPosition> positions = new();
    private readonly List<(PlaceOrderRequestParameters request, DateTime time, string orderId)> placed = new();
    private int lastId;

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => new List<MessageAccount> { new() { AccountId = ACCOUNT_ID, AccountName = ACCOUNT_ID, Balance = 100000 } };

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        => new List<OrderType> { new MarketOrderType(TimeInForce.Day, TimeInForce.GTC), new LimitOrderType(TimeInForce.Day, TimeInForce.GTC), new StopOrderType(TimeInForce.Day, TimeInForce.GTC) };

    /// <summary>The place requests received, with the time each came and the order it made (null when refused).</summary>
    public List<(PlaceOrderRequestParameters request, DateTime time, string orderId)> Placed
    {
        get
        {
            lock (this.locker)
                return this.placed.ToList();
        }
    }

    public MessageOpenOrder[] WorkingOrders(string symbolId)
    {
        lock (this.locker)
            return this.working.Values.Where(o => o.SymbolId == symbolId).Select(o => new MessageOpenOrder(o)).ToArray();
    }

    public void AddSymbol(string id, double tickSize)
        => this.PushMessage(new MessageSymbol(id) { Name = id, TickSize = tickSize, LotStep = 1, MinLot = 1, HistoryType = HistoryType.Last });

    /// <summary>Sets the best bid and ask, announces them, and fills the working orders they reach.</summary>
    public void SetQuote(string symbolId, double bid, double ask)
    {
        lock (this.locker)
            this.quotes[symbolId] = (bid, ask);
        this.PushMessage(new Quote(symbolId, bid, 1, ask, 1, DateTime.UtcNow));

        foreach (var order in this.WorkingOrders(symbolId))
        {
            bool reached = (order.OrderTypeId, order.Side) switch
            {
                (OrderType.Limit, Side.Buy) => ask <= order.Price,
                (OrderType.Limit, Side.Sell) => bid >= order.Price,
                (OrderType.Stop, Side.Buy) => ask >= order.TriggerPrice,
                (OrderType.Stop, Side.Sell) => bid <= order.TriggerPrice,
                _ => false
            };
            if (reached)
                this.FillOrder(order.OrderId, order.OrderTypeId == OrderType.Limit ? order.Price : order.Side == Side.Buy ? ask : bid);
        }
    }

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        string orderId;
        double fillPrice = double.NaN;
        lock (this.locker)
        {
            var index = this.placed.Count;
            this.placed.Add((parameters, DateTime.UtcNow, null));
            string refusal = null;
            this.quotes.TryGetValue(parameters.SymbolId, out var quote);
            if (parameters.Quantity <= 0)
                refusal = "Quantity must be positive";
            else if (parameters.OrderTypeId is not (OrderType.Market or OrderType.Limit or OrderType.Stop))
                refusal = $"Order type {parameters.OrderTypeId} is not supported";
            else if (parameters.OrderTypeId == OrderType.Market && quote == default)
                refusal = "No market";
            else if (IsReduceOnly(parameters) && !this.CanReduce(parameters))
                refusal = "Reduce-only order would open or increase a position";
            if (refusal != null)
                return TradingOperationResult.CreateError(parameters.RequestId, refusal);

            orderId = "O" + Interlocked.Increment(ref this.lastId);
            this.placed[index] = (parameters, this.placed[index].time, orderId);
            var order = new MessageOpenOrder(parameters.SymbolId)
            {
                OrderId = orderId,
                AccountId = parameters.AccountId,
                OrderTypeId = parameters.OrderTypeId,
                Side = parameters.Side,
                Price = parameters.OrderTypeId == OrderType.Limit ? parameters.Price : double.NaN,
                TriggerPrice = parameters.OrderTypeId == OrderType.Stop ? parameters.TriggerPrice : double.NaN,
                TotalQuantity = parameters.Quantity,
                TimeInForce = parameters.TimeInForce,
                Status = OrderStatus.Opened,
                GroupId = parameters.GroupId,
                LastUpdateTime = DateTime.UtcNow
            };
            this.working[orderId] = order;
            var brackets = parameters.StopLossItems.Concat(parameters.TakeProfitItems).ToList();
            if (brackets.Count > 0)
                this.pendingBrackets[orderId] = brackets;
            if (parameters.OrderTypeId == OrderType.Market)
                fillPrice = parameters.Side == Side.Buy ? quote.ask : quote.bid;
        }

        this.PushOrder(orderId, null);
        if (!double.IsNaN(fillPrice))
            this.FillOrder(orderId, fillPrice);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, orderId);
    }

    public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
    {
        lock (this.locker)
        {
            if (!this.working.TryGetValue(parameters.OrderId, out var order))
                return TradingOperationResult.CreateError(parameters.RequestId, "No such working order");
            order.TotalQuantity = parameters.Quantity;
            if (order.OrderTypeId == OrderType.Limit)
                order.Price = parameters.Price;
            if (order.OrderTypeId == OrderType.Stop)
                order.TriggerPrice = parameters.TriggerPrice;
        }
        this.PushOrder(parameters.OrderId, null);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
    }

    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        => this.Close(parameters.OrderId, OrderStatus.Cancelled)
            ? TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId)
            : TradingOperationResult.CreateError(parameters.RequestId, "No such working order");

    /// <summary>Joins orders into one OCO group.</summary>
    public override void SendCustomRequest(RequestParameters parameters)
    {
        if (parameters is not LinkOCORequestParameters link)
            return;
        string groupId = "G" + Interlocked.Increment(ref this.lastId);
        foreach (var order in link.OrdersToLink)
        {
            lock (this.locker)
            {
                if (!this.working.TryGetValue(order.Id, out var message))
                    continue;
                message.GroupId = groupId;
            }
            this.PushOrder(order.Id, null);
        }
    }

    /// <summary>Fills a working order wholly at the price (its own limit or trigger price where none is given).</summary>
    public void FillOrder(string orderId, double price = double.NaN)
    {
        MessageOpenOrder order;
        lock (this.locker)
        {
            if (!this.working.Remove(orderId, out order))
                return;
            order.FilledQuantity = order.TotalQuantity;
            order.AverageFillPrice = double.IsNaN(price) ? (double.IsNaN(order.Price) ? order.TriggerPrice : order.Price) : price;
            order.Status = OrderStatus.Filled;
        }

        this.PushMessage(new MessageOrderHistory(order));
        this.PushMessage(new MessageOpenOrder(order));
        this.PushMessage(new MessageTrade
        {
            TradeId = "T" + Interlocked.Increment(ref this.lastId),
            SymbolId = order.SymbolId,
            AccountId = order.AccountId,
            OrderId = order.OrderId,
            OrderTypeId = order.OrderTypeId,
            PositionId = PositionId(order.SymbolId, order.AccountId),
            Side = order.Side,
            Price = order.AverageFillPrice,
            Quantity = order.TotalQuantity,
            DateTime = DateTime.UtcNow
        });
        this.UpdatePosition(order);

        // the other orders of its OCO group go
        if (!string.IsNullOrEmpty(order.GroupId))
        {
            foreach (var other in this.WorkingOrders(order.SymbolId).Where(o => o.GroupId == order.GroupId))
                this.Close(other.OrderId, OrderStatus.Cancelled);
        }

        List<SlTpHolder> brackets;
        lock (this.locker)
            this.pendingBrackets.Remove(orderId, out brackets);
        if (brackets != null)
            this.PlaceBrackets(order, brackets);
    }

    private void PlaceBrackets(MessageOpenOrder entry, List<SlTpHolder> brackets)
    {
        var connection = Core.Instance.Connections.Connected.First(c => c.Vendor == this);
        var symbol = connection.BusinessObjects.GetSymbol(entry.SymbolId);
        string groupId = "G" + Interlocked.Increment(ref this.lastId);
        foreach (var bracket in brackets)
        {
            int direction = (entry.Side == Side.Buy) == (bracket.Type == CloseOrderType.TakeProfit) ? 1 : -1;
            double price = bracket.PriceMeasurement == PriceMeasurement.Absolute
                ? bracket.Price
                : symbol.CalculatePrice(entry.AverageFillPrice, direction * bracket.Price);
            bool isStop = bracket.Type == CloseOrderType.StopLoss;
            string orderId = "O" + Interlocked.Increment(ref this.lastId);
            lock (this.locker)
            {
                this.working[orderId] = new MessageOpenOrder(entry.SymbolId)
                {
                    OrderId = orderId,
                    AccountId = entry.AccountId,
                    OrderTypeId = isStop ? OrderType.Stop : OrderType.Limit,
                    Side = entry.Side == Side.Buy ? Side.Sell : Side.Buy,
                    Price = isStop ? double.NaN : price,
                    TriggerPrice = isStop ? price : double.NaN,
                    TotalQuantity = double.IsNaN(bracket.Quantity) ? entry.TotalQuantity : bracket.Quantity,
                    Status = OrderStatus.Opened,
                    GroupId = groupId,
                    PositionId = PositionId(entry.SymbolId, entry.AccountId),
                    LastUpdateTime = DateTime.UtcNow
                };
            }
            this.PushOrder(orderId, null);
        }
    }

    private bool Close(string orderId, OrderStatus status)
    {
        MessageOpenOrder order;
        lock (this.locker)
        {
            if (orderId == null || !this.working.Remove(orderId, out order))
                return false;
            this.pendingBrackets.Remove(orderId);
            order.Status = status;
        }
        this.PushMessage(new MessageOrderHistory(order));
        this.PushMessage(new MessageOpenOrder(order));
        return true;
    }

    private void PushOrder(string orderId, MessageOpenOrder order)
    {
        lock (this.locker)
        {
            if (order == null && !this.working.TryGetValue(orderId, out order))
                return;
            order = new MessageOpenOrder(order);
        }
        this.PushMessage(new MessageOrderHistory(order));
        this.PushMessage(order);
    }

    private void UpdatePosition(MessageOpenOrder fill)
    {
        string id = PositionId(fill.SymbolId, fill.AccountId);
        Message message;
        lock (this.locker)
        {
            this.positions.TryGetValue(id, out var position);
            double quantity = fill.FilledQuantity;
            if (position == null)
                position = this.positions[id] = new MessageOpenPosition(fill.SymbolId) { PositionId = id, AccountId = fill.AccountId, Side = fill.Side, Quantity = quantity, OpenPrice = fill.AverageFillPrice, OpenTime = DateTime.UtcNow };
            else if (position.Side == fill.Side)
            {
                position.OpenPrice = (position.OpenPrice * position.Quantity + fill.AverageFillPrice * quantity) / (position.Quantity + quantity);
                position.Quantity += quantity;
            }
            else if (quantity < position.Quantity)
                position.Quantity -= quantity;
            else if (quantity == position.Quantity)
                position = null;
            else
            {
                position.Side = fill.Side;
                position.Quantity = quantity - position.Quantity;
                position.OpenPrice = fill.AverageFillPrice;
            }

            if (position == null)
            {
                this.positions.Remove(id);
                message = new MessageClosePosition { PositionId = id };
            }
            else
                message = new MessageOpenPosition(position.SymbolId) { PositionId = id, AccountId = position.AccountId, Side = position.Side, Quantity = position.Quantity, OpenPrice = position.OpenPrice, OpenTime = position.OpenTime };
        }
        this.PushMessage(message);
    }

    private bool CanReduce(PlaceOrderRequestParameters parameters)
        => this.positions.TryGetValue(PositionId(parameters.SymbolId, parameters.AccountId), out var position)
            && position.Side != parameters.Side && parameters.Quantity <= position.Quantity;

    private static bool IsReduceOnly(OrderRequestParameters parameters)
        => parameters.AdditionalParameters?.GetItemByName("Reduce-Only")?.Value is true;

    private static string PositionId(string symbolId, string accountId) => $"{symbolId}/{accountId}";
}
