using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public partial class Connection
{
    private IList<OrderType> orderTypes = new List<OrderType>();

    /// <summary>The order types the vendor allows (loaded on connect).</summary>
    public OrderType[] OrderTypes => this.orderTypes.ToArray();

    /// <summary>What history the vendor serves (loaded on connect).</summary>
    public HistoryMetadata HistoryMetaData { get; private set; } = new();

    /// <summary>Loads what the vendor offers besides accounts and symbols: assets, exchanges, rules, order types, history metadata.</summary>
    private void LoadReferenceData(CancellationToken token)
    {
        foreach (var asset in this.Vendor.GetAssets(token) ?? new List<MessageAsset>())
            this.BusinessObjects.AddOrUpdate(asset);
        foreach (var exchange in this.Vendor.GetExchanges(token) ?? new List<MessageExchange>())
            this.BusinessObjects.AddOrUpdate(exchange);
        foreach (var rule in this.Vendor.GetRules(token) ?? new List<MessageRule>())
            this.ProcessMessage(rule);

        var types = this.Vendor.GetAllowedOrderTypes(token) ?? new List<OrderType>();
        foreach (var type in types)
        {
            type.ConnectionId = this.Id;
            type.BalanceCalculatorFactory ??= this.Vendor;
        }
        this.orderTypes = types;
        this.HistoryMetaData = this.Vendor.GetHistoryMetadata(token) ?? new HistoryMetadata();
    }

    /// <summary>Searches the vendor's instruments; the results are symbols of this connection (not added to its list).</summary>
    public IList<Symbol> SearchSymbols(SearchSymbolsRequestParameters parameters)
    {
        if (!this.Connected)
            return new List<Symbol>();
        return (this.Vendor.SearchSymbols(parameters) ?? new List<MessageSymbolInfo>())
            .Select(info => this.BusinessObjects.GetSymbol(info.Id) ?? new Symbol(ToMessageSymbol(info), this))
            .ToList();
    }

    /// <summary>
    /// The symbol of that id: one of the connection's, else (where the vendor allows a non-fixed list) the vendor's
    /// look-up, which then joins the connection's symbols.
    /// </summary>
    public Symbol GetSymbol(GetSymbolRequestParameters parameters)
    {
        var symbol = this.BusinessObjects.GetSymbol(parameters.SymbolId);
        if (symbol != null || !this.Connected || !this.Vendor.AllowNonFixedList)
            return symbol;

        var message = this.Vendor.GetNonFixedSymbol(parameters);
        return message?.Id == null ? null : this.BusinessObjects.AddOrUpdate(message);
    }

    private static MessageSymbol ToMessageSymbol(MessageSymbolInfo info) => info as MessageSymbol ?? new MessageSymbol(info.Id)
    {
        Name = info.Name,
        Description = info.Description,
        SymbolType = info.SymbolType,
        ExchangeId = info.ExchangeId,
        HistoryType = info.HistoryType,
        UnderlierId = info.UnderlierId,
        ExpirationDate = info.ExpirationDate,
        StrikePrice = info.StrikePrice,
        OptionType = info.OptionType,
        Root = info.Root,
        OptionSerieId = info.OptionSerieId,
        AvailableOptions = info.AvailableOptions,
        AvailableFutures = info.AvailableFutures,
        VariableTickList = info.VariableTickList
    };

    /// <summary>Sends a trading request to the vendor; a refusal or failure comes back as an error result.</summary>
    internal TradingOperationResult Execute(RequestParameters parameters, Func<Vendor, TradingOperationResult> request)
    {
        if (!this.Connected || this.Vendor == null)
            return TradingOperationResult.CreateError(parameters.RequestId, $"Connection '{this.Name}' is not connected");
        // the risk plans assigned to the order's account (046's risk management panel) refuse it before the vendor
        if (parameters is PlaceOrderRequestParameters placeOrder && Core.Instance.RiskManager.CheckOrder(placeOrder) is { } riskRefusal)
            return TradingOperationResult.CreateError(parameters.RequestId, riskRefusal);
        TradingOperationResult result;
        this.OnRequest(parameters);
        try
        {
            result = request(this.Vendor) ?? TradingOperationResult.CreateError(parameters.RequestId, "The vendor gave no answer");
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex, $"{parameters.Type} failed", LoggingLevel.Error, this.Name);
            result = TradingOperationResult.CreateError(parameters.RequestId, ex.Message);
        }
        this.OnPerformedRequest(parameters, result);
        return result;
    }

    private void OnMessageOpenOrder(MessageOpenOrder message)
    {
        if (message.Status is OrderStatus.Filled or OrderStatus.Cancelled or OrderStatus.Refused)
        {
            if (this.BusinessObjects.orders.TryRemove(message.OrderId, out var removed))
            {
                removed.Update(message);
                Core.Instance.OnOrderRemoved(removed);
            }
        }
        else if (this.BusinessObjects.orders.TryGetValue(message.OrderId, out var existing))
            existing.Update(message);
        else
        {
            var order = new Order(message, this);
            this.BusinessObjects.orders[message.OrderId] = order;
            Core.Instance.OnOrderAdded(order);
        }
    }

    private void OnMessageCloseOrder(MessageCloseOrder message)
    {
        if (this.BusinessObjects.orders.TryRemove(message.OrderId, out var removed))
            Core.Instance.OnOrderRemoved(removed);
    }

    private void OnMessageOpenPosition(MessageOpenPosition message)
    {
        if (this.BusinessObjects.positions.TryGetValue(message.PositionId, out var existing))
        {
            existing.Update(message);
            // a changed position is announced as added again (its listeners follow its quantity and side)
            Core.Instance.OnPositionAdded(existing);
        }
        else
        {
            var position = new Position(message, this);
            this.BusinessObjects.positions[message.PositionId] = position;
            Core.Instance.OnPositionAdded(position);
        }
    }

    private void OnMessageClosePosition(MessageClosePosition message)
    {
        if (this.BusinessObjects.positions.TryRemove(message.PositionId, out var removed))
            Core.Instance.OnPositionRemoved(removed);
    }

    private void OnMessageTrade(MessageTrade message)
    {
        var trade = new Trade(message, this);
        this.BusinessObjects.trades[message.TradeId ?? Guid.NewGuid().ToString("N")] = trade;
        Core.Instance.OnTradeAdded(trade);
    }
}
