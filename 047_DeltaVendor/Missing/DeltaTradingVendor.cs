using DeltaVendor;
using DeltaVendor.WebServer;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace 냶;

/// <summary>
/// The keyed inner vendor (the part's 냶.냶낞, not in the repository): the market-data vendor plus the user's
/// account: its balances, working orders and positions, order placing, changing and cancelling, and closing a
/// position, over DeltaTradingClient. Order, position and margin (balance) updates of the private stream become
/// messages; an order that fills brings its fills as trades.
/// </summary>
internal class DeltaTradingVendor : DeltaMarketDataVendor
{
    private readonly DeltaTradingClient client;
    private string accountId;
    private readonly HashSet<string> tradeIds = new();

    public DeltaTradingVendor(DeltaTradingClient client)
        : base(client)
    {
        this.client = client;
    }

    public override void OnConnected(CancellationToken token)
    {
        this.client.OrderReceived += this.OnOrder;
        this.client.PositionReceived += this.OnPosition;
        this.client.BalanceReceived += this.OnBalance;
        base.OnConnected(token);
    }

    public override void Disconnect()
    {
        this.client.OrderReceived -= this.OnOrder;
        this.client.PositionReceived -= this.OnPosition;
        this.client.BalanceReceived -= this.OnBalance;
        base.Disconnect();
    }

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
    {
        var profile = this.client.GetProfile(token, out var error);
        if (profile == null)
        {
            this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
            return new List<MessageAccount>();
        }

        this.accountId = (string)profile.Id;
        var balance = this.client.GetWalletBalances(token, out _).FirstOrDefault();
        return new List<MessageAccount>
        {
            new MessageCryptoAccount
            {
                AccountId = this.accountId,
                AccountName = profile.AccountName ?? this.accountId,
                AssetId = balance == null ? null : (string)balance.AssetId,
                Balance = balance?.Balance ?? 0,
                NettingType = NettingType.OnePosition
            }
        };
    }

    public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        => this.client.GetWalletBalances(token, out _).Select(this.ToMessage).ToList();

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => new List<OrderType>
    {
        new DeltaMarketOrderType(TimeInForce.IOC),
        new DeltaLimitOrderType(TimeInForce.GTC, TimeInForce.IOC, TimeInForce.FOK),
        new DeltaStopOrderType(TimeInForce.GTC),
        new DeltaStopLimitOrderType(TimeInForce.GTC, TimeInForce.IOC, TimeInForce.FOK)
    };

    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        => this.client.GetOpenOrders(token, out _).Select(this.ToMessage).Where(m => m != null).ToList();

    public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        => this.client.GetPositions(token, out _).Where(p => p.IsOpened && p.Size != null).Select(this.ToMessage).ToList();

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        if (!this.dataCache.TryGetAnySymbol(parameters.SymbolId, out IDeltaSymbol symbol))
            return TradingOperationResult.CreateError(parameters.RequestId, $"Unknown symbol {parameters.SymbolId}");

        var side = parameters.Side == Side.Buy ? DeltaSide.Buy : DeltaSide.Sell;
        var tif = ToDelta(parameters.TimeInForce);
        DeltaPlaceOrderRequest request = parameters.OrderTypeId switch
        {
            OrderType.Market => DeltaPlaceOrderRequest.CreateMarket(symbol, parameters.Quantity, side),
            OrderType.Limit => DeltaPlaceOrderRequest.CreateLimit(symbol, parameters.Quantity, parameters.Price, side, tif),
            OrderType.Stop => DeltaPlaceOrderRequest.CreateStopMarket(symbol, parameters.Quantity, parameters.TriggerPrice, side, tif),
            OrderType.StopLimit => DeltaPlaceOrderRequest.CreateStopLimit(symbol, parameters.Quantity, parameters.TriggerPrice, parameters.Price, side, tif),
            _ => null
        };
        if (request == null)
            return TradingOperationResult.CreateError(parameters.RequestId, $"Order type {parameters.OrderTypeId} is not supported");

        if (parameters.AdditionalParameters.TryGetValue(a.x.넂(), out bool postOnly) && postOnly)
            request.IsPostOnly = true;
        if (parameters.AdditionalParameters.TryGetValue(a.x.냏(), out bool reduceOnly) && reduceOnly)
            request.ReduceOnly = true;
        if (!string.IsNullOrEmpty(parameters.Comment))
            request.ClientOrderId = parameters.Comment;

        var order = this.client.PlaceOrder(request, parameters.CancellationToken, out var error);
        if (order == null)
            return TradingOperationResult.CreateError(parameters.RequestId, error);

        this.OnOrder(order);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, (string)order.Id);
    }

    public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
    {
        if (!this.dataCache.TryGetAnySymbol(parameters.SymbolId ?? parameters.Order?.Symbol?.Id, out IDeltaSymbol symbol))
            return TradingOperationResult.CreateError(parameters.RequestId, $"Unknown symbol {parameters.SymbolId}");

        var request = new OrderModifyRequest(symbol, parameters.OrderId ?? parameters.Order?.Id) { Size = parameters.Quantity };
        if (!double.IsNaN(parameters.Price))
            request.LimitPrice = parameters.Price;
        if (!double.IsNaN(parameters.TriggerPrice))
            request.StopPrice = parameters.TriggerPrice;

        var order = this.client.ModifyOrder(request, parameters.CancellationToken, out var error);
        if (order == null)
            return TradingOperationResult.CreateError(parameters.RequestId, error);

        this.OnOrder(order);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, (string)order.Id);
    }

    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
    {
        if (!this.dataCache.TryGetAnySymbol(parameters.Order?.Symbol?.Id, out IDeltaSymbol symbol))
            return TradingOperationResult.CreateError(parameters.RequestId, $"Unknown order {parameters.OrderId}");

        var order = this.client.CancelOrder(new OrderCancelRequest(symbol, parameters.OrderId), parameters.CancellationToken, out var error);
        if (order == null)
            return TradingOperationResult.CreateError(parameters.RequestId, error);

        this.OnOrder(order);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, (string)order.Id);
    }

    /// <summary>Closes (all or part of) a position with a reduce-only market order on the other side.</summary>
    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
    {
        var position = parameters.Position;
        if (position == null || !this.dataCache.TryGetAnySymbol(position.Symbol?.Id, out IDeltaSymbol symbol))
            return TradingOperationResult.CreateError(parameters.RequestId, $"Unknown position {parameters.PositionId}");

        var quantity = double.IsNaN(parameters.CloseQuantity) ? position.Quantity : parameters.CloseQuantity;
        var request = DeltaPlaceOrderRequest.CreateMarket(symbol, quantity, position.Side == Side.Buy ? DeltaSide.Sell : DeltaSide.Buy);
        request.ReduceOnly = true;

        var order = this.client.PlaceOrder(request, parameters.CancellationToken, out var error);
        if (order == null)
            return TradingOperationResult.CreateError(parameters.RequestId, error);

        this.OnOrder(order);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, (string)order.Id);
    }

    public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        => this.client.GetFills(parameters.From, parameters.To, parameters.CancellationToken, out _).Select(this.ToMessage).ToList();

    private MessageTrade ToMessage(DeltaFill fill) => new()
    {
        TradeId = fill.TradeId,
        SymbolId = fill.ProductId,
        AccountId = this.accountId,
        OrderId = fill.OrderId,
        Side = fill.Side == DeltaSide.Buy ? Side.Buy : Side.Sell,
        Price = fill.Price ?? double.NaN,
        Quantity = fill.Size ?? 0,
        DateTime = fill.Time,
        Fee = fill.Commission == null ? null : new PnLItem { AssetID = fill.SettlingAssetId, Value = -fill.Commission.Value }
    };

    private MessageCryptoAssetBalances ToMessage(DeltaVendor.API.Common.WalletBalance b) => new()
    {
        AccountId = this.accountId,
        AssetId = b.AssetId,
        TotalBalance = b.Balance ?? 0,
        AvailableBalance = b.AvailableBalance ?? 0,
        ReservedBalance = (b.OrderMargin ?? 0) + (b.PositionMargin ?? 0),
        Equity = b.Balance ?? 0
    };

    /// <summary>Pushes the order; once it has filled (some of) its size, its fills not pushed yet become trades.</summary>
    private void OnOrder(DeltaOrder order)
    {
        var message = this.ToMessage(order);
        if (message != null)
            this.PushMessage(message);
        if (message == null || message.FilledQuantity <= 0)
            return;

        foreach (var fill in this.client.GetFills(order.CreateAt, DateTime.UtcNow, CancellationToken.None, out _).Where(f => (string)f.OrderId == (string)order.Id))
        {
            lock (this.tradeIds)
                if (!this.tradeIds.Add(fill.TradeId))
                    continue;
            this.PushMessage(this.ToMessage(fill));
        }
    }

    private void OnBalance(DeltaVendor.API.Common.WalletBalance balance) => this.PushMessage(this.ToMessage(balance));

    private void OnPosition(DeltaPosition position)
    {
        if (position.IsOpened && position.Size != null)
            this.PushMessage(this.ToMessage(position));
        else
            this.PushMessage(new MessageClosePosition { PositionId = position.Id });
    }

    private MessageOpenOrder ToMessage(DeltaOrder order)
    {
        if (!this.dataCache.TryGetAnySymbol(order.ProductId, out IDeltaSymbol symbol))
            return null;

        var stop = order.StopOrderType != DeltaStopOrderKind.None;
        var limit = order.OrderType == DeltaOrderType.LimitOrder;
        var filled = (order.Size ?? 0) - (order.UnfilledSize ?? 0);
        return new MessageOpenOrder(symbol.Id)
        {
            OrderId = order.Id,
            AccountId = this.accountId,
            OrderTypeId = stop ? (limit ? OrderType.StopLimit : OrderType.Stop) : (limit ? OrderType.Limit : OrderType.Market),
            Side = order.Side == DeltaSide.Buy ? Side.Buy : Side.Sell,
            Price = order.LimitPrice ?? double.NaN,
            TriggerPrice = order.StopPrice ?? double.NaN,
            TotalQuantity = order.Size ?? 0,
            FilledQuantity = filled,
            AverageFillPrice = order.AverageFillPrice ?? double.NaN,
            TimeInForce = order.TIF switch { DeltaTimeInForce.Ioc => TimeInForce.IOC, DeltaTimeInForce.Fok => TimeInForce.FOK, _ => TimeInForce.GTC },
            Status = order.State switch
            {
                DeltaOrderState.Closed => OrderStatus.Filled,
                DeltaOrderState.Cancelled => OrderStatus.Cancelled,
                _ => filled > 0 ? OrderStatus.PartiallyFilled : OrderStatus.Opened
            },
            OriginalStatus = order.StateText,
            LastUpdateTime = order.UpdatedAt == default ? order.CreateAt : order.UpdatedAt,
            Comment = order.ClientOrderId
        };
    }

    private MessageOpenPosition ToMessage(DeltaPosition position) => new(position.ProductId)
    {
        PositionId = position.Id,
        AccountId = this.accountId,
        Side = position.Side == DeltaSide.Buy ? Side.Buy : Side.Sell,
        Quantity = Math.Abs(position.Size ?? 0),
        OpenPrice = position.EntryPrice ?? double.NaN,
        OpenTime = position.OpenTime,
        LiquidationPrice = position.LiquidationPrice ?? double.NaN
    };

    private static DeltaTimeInForce ToDelta(TimeInForce timeInForce) => timeInForce switch
    {
        TimeInForce.IOC => DeltaTimeInForce.Ioc,
        TimeInForce.FOK => DeltaTimeInForce.Fok,
        _ => DeltaTimeInForce.Gtc
    };
}
